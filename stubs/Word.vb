' Stand-in for Microsoft Word, which convert() drives through Microsoft.Office.Interop.Word. It holds
' only what convert() calls: it opens a .docx or a flat XML package, gives the package as flat XML,
' and saves the text of the document's paragraphs as HTML. It lays out and formats nothing.
Namespace Global.Microsoft.Office.Interop.Word

    Public Enum WdSaveFormat
        wdFormatHTML = 8
        wdFormatFilteredHTML = 10
    End Enum

    Public Enum WdSaveOptions
        wdSaveChanges = -1
    End Enum

    Public Class Application
        Public ReadOnly Property Documents As New Documents()

        Public Sub Quit()
        End Sub
    End Class

    Public Class Documents
        Friend Shared ReadOnly pkg As XNamespace = "http://schemas.microsoft.com/office/2006/xmlPackage"

        ''' <summary>
        ''' Opens a flat XML package (.xml) as it is, or a .docx with each of its parts in a pkg:part.
        ''' </summary>
        Public Function Open(FileName As Object) As Document
            Dim doc As New Document()
            If IO.Path.GetExtension(FileName).ToLower() = ".xml" Then
                doc.Package = XDocument.Load(FileName)
                Return doc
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
            doc.Package = New XDocument(package)
            Return doc
        End Function
    End Class

    Public Class Document
        Friend Package As XDocument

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
