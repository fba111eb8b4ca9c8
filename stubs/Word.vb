' Stand-in for Microsoft Word, which convert() drives through Microsoft.Office.Interop.Word. It holds
' only what convert() calls: it opens a .docx or a flat XML package, gives the package as flat XML,
' saves the text of the document's paragraphs as HTML, and counts the Word instances that are running.
' It lays out and formats nothing.
Namespace Global.Microsoft.Office.Interop.Word

    Public Enum WdSaveFormat
        wdFormatFilteredHTML = 10
    End Enum

    Public Enum WdSaveOptions
        wdSaveChanges = -1
    End Enum

    Public Class Application
        ''' <summary>
        ''' How many Word instances are running: each Application starts one until its Quit, and so does
        ''' each Document made with New, as Word starts an instance with an empty document for it.
        ''' </summary>
        Public Shared Running As Integer

        Public ReadOnly Property Documents As New Documents()

        Public Sub New()
            Running += 1
        End Sub

        Public Sub Quit()
            Running -= 1
        End Sub
    End Class

    Public Class Documents
        Friend Shared ReadOnly pkg As XNamespace = "http://schemas.microsoft.com/office/2006/xmlPackage"

        ''' <summary>
        ''' Opens a flat XML package (.xml) as it is, or a .docx with each of its parts in a pkg:part.
        ''' </summary>
        Public Function Open(FileName As Object) As Document
            If IO.Path.GetExtension(FileName).ToLower() = ".xml" Then
                Return New Document(XDocument.Load(FileName))
            End If
            Dim package As New XElement(pkg + "package", New XAttribute(XNamespace.Xmlns + "pkg", pkg))
            Using zip As New IO.Compression.ZipArchive(IO.File.OpenRead(FileName))
                For Each entry In zip.Entries.Where(Function(z) z.Name <> "" AndAlso z.FullName <> "[Content_Types].xml")
                    Dim part As New XElement(pkg + "part", New XAttribute(pkg + "name", "/" & entry.FullName))
                    Using stream = entry.Open()
                        If entry.Name.EndsWith(".xml") OrElse entry.Name.EndsWith(".rels") Then
                            part.Add(New XElement(pkg + "xmlData", XElement.Load(stream)))
                        Else
                            Dim bytes As New IO.MemoryStream()
                            stream.CopyTo(bytes)
                            part.Add(New XElement(pkg + "binaryData", Convert.ToBase64String(bytes.ToArray())))
                        End If
                    End Using
                    package.Add(part)
                Next
            End Using
            Return New Document(New XDocument(package))
        End Function
    End Class

    Public Class Document
        Friend Package As XDocument

        Public Sub New()
            Application.Running += 1
        End Sub

        Friend Sub New(package As XDocument)
            Me.Package = package
        End Sub

        Public ReadOnly Property WordOpenXML As String
            Get
                Return Package.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Saves as HTML (the only format convert() asks for): one p for each paragraph of the document
        ''' part, holding the paragraph's text.
        ''' </summary>
        Public Sub SaveAs(FileName As Object, FileFormat As Object)
            Dim pkg As XNamespace = Documents.pkg
            Dim w As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"
            Dim body = Package.Descendants(pkg + "part").First(Function(p) p.Attribute(pkg + "name").Value = "/word/document.xml")
            Dim html As New XElement("html", New XElement("body",
                From p In body.Descendants(w + "p") Select New XElement("p", String.Concat(p.Descendants(w + "t").Select(Function(t) t.Value)))))
            IO.File.WriteAllText(FileName, html.ToString())
        End Sub

        ''' <summary>
        ''' Closes the document. SaveAs has written all there is, so nothing is left to save.
        ''' </summary>
        Public Sub Close(SaveChanges As Object)
        End Sub
    End Class

End Namespace
