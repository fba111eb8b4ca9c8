' Converts the equations of a Word document into MathML inside an XHTML-style output file by
' swapping each equation for a text marker and back. ConvertButton_Click takes the paths from the
' form and calls convert, which uses Word through interop to get the document's flat XML and tags
' each Office math paragraph with an uppercase text marker and a matching lowercase math marker.
' It then runs omml2mml.xsl over the whole XML, strips the equations and has Word write the
' remaining text as filtered HTML. After CreateXHTML tidies that HTML, the MathML between
' consecutive lowercase markers is wrapped in a math element and substituted for the uppercase
' marker. The marker arrays and counters are shared fields that convert resets and fills on each
' run.
Imports Microsoft.Office.Interop
Imports System.Xml.Xsl
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports Microsoft.Office.Interop.Word
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Reflection.Assembly
Imports System.Runtime.InteropServices.Marshal


Public Class Converter
    Dim currAppIndex As Integer = 0
    Dim numApps As Integer = 0
    Dim numEquations As Integer = 0
    Dim numElements As Integer = 0
    ''' <summary>
    ''' Lowercase markers, indexed by equation number, that the transform turns into MathML mi
    ''' elements; slot n pairs with slot n of placeHolderString, and both arrays hold indexes 0 to
    ''' 1000.
    ''' </summary>
    Dim placeHolderArray(1000) As String
    ''' <summary>
    ''' Uppercase markers left as plain text in the Word body and therefore in the HTML, where they
    ''' are later replaced by MathML.
    ''' </summary>
    Dim placeHolderString(1000) As String
    Dim prevHTMLFileName As String = ""
    Dim userWordFileName As String
    Dim userMathMLFileDirectory As String

    ''' <summary>
    ''' Takes the Word file and the output folder from the window and converts.
    ''' </summary>
    Private Sub ConvertButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConvertButton.Click
        userWordFileName = WordFileTextBox.Text
        userMathMLFileDirectory = OutputFolderTextBox.Text
        convert()
    End Sub

    Public Sub convert()

        Dim fileName As String
        fileName = System.IO.Path.GetFileName(userWordFileName)

        Dim docX As Microsoft.Office.Interop.Word.Document
        Dim app As New Word.Application()
        Dim wordXML As String

        Dim MathML As XNamespace = "http://www.w3.org/1998/Math/MathML"
        Dim Math As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/math"
        Dim Wordml As XNamespace = "http://schemas.openxmlformats.org/wordprocessingml/2006/main"

        Try

            ' The document is opened by the Word instance created above; the catch block quits
            ' that instance if any later step fails.
            docX = app.Documents.Open(userWordFileName)

            ' WordOpenXML gives the whole document as one flat XML string, which is parsed and
            ' edited here instead of the .docx file itself.
            wordXML = docX.WordOpenXML


            ' Counters are reset so a second conversion from the same form starts numbering
            ' markers at 0 again.
            numElements = 0
            numEquations = 0

            Dim oXDoc As XDocument = XDocument.Parse(wordXML)

            Dim query = From mathElement As XElement In oXDoc.Descendants(Math + "oMathPara")
                        Select mathElement

            Dim equationList As New List(Of XElement)

            Dim index As Integer
            index = 1

            For Each c As XElement In query

                Dim dig1 As Integer
                ' The count is split into three decimal digits, each mapped to a letter from A:
                ' element 0 gives AAA, and element 37 gives dig1 0, dig2 3, dig3 7, so ADH.
                dig1 = Int(numElements / 100)

                Dim dig2 As Integer
                dig2 = Int((numElements - (100 * dig1)) / 10)

                Dim dig3 As Integer
                dig3 = numElements - ((100 * dig1) + (10 * dig2))

                placeHolderString(numElements) = "Placeholder_" & Chr(dig1 + 65) & Chr(dig2 + 65) & Chr(dig3 + 65)

                Dim newplaceHolderString As XElement = New XElement(Wordml + "r",
                                                                    New XElement(Wordml + "t", placeHolderString(numElements)))

                numElements = numElements + 1

                ' The marker run is appended as the last child of the equation's parent, so it
                ' follows the equation, and the equation is queued for removal later.
                c.Parent.Add(newplaceHolderString)
                equationList.Add(c)
                index = index + 1
            Next

            ' Selects the text nodes of the markers just added; Contains is case-sensitive, so
            ' only the uppercase markers match.
            Dim query2 = From p As XElement In oXDoc.Descendants(Wordml + "t")
                         Where p.Value.Contains("Placeholder_")
                         Select p

            index = 0

            For Each p As XElement In query2


                Dim dig1 As Integer
                dig1 = Int(numEquations / 100)

                Dim dig2 As Integer
                dig2 = Int((numEquations - (100 * dig1)) / 10)

                Dim dig3 As Integer
                dig3 = numEquations - ((100 * dig1) + (10 * dig2))

                placeHolderArray(numEquations) = "placeholder_" & Chr(dig1 + 65) & Chr(dig2 + 65) & Chr(dig3 + 65)


                ' Each marker run gets a small math paragraph holding the lowercase form of the
                ' same code, so after the transform a MathML mi with that text follows the
                ' equation's own MathML.
                Dim temporaryOM As XElement = New XElement(Math + "oMathPara",
                    New XElement(Math + "oMath",
                        New XElement(Math + "r",
                            New XElement(Wordml + "rPr",
                                New XElement(Wordml + "rFonts",
                                    New XAttribute(Wordml + "ascii", "Cambria Math"),
                                    New XAttribute(Wordml + "hAnsi", "Cambria Math"))),
                            New XElement(Math + "t", placeHolderArray(numEquations)))))

                numEquations = numEquations + 1


                p.Parent.Add(temporaryOM)
                ' Queued as well, so the temporary math is removed before the HTML export along
                ' with the real equations.
                equationList.Add(temporaryOM)
                index = index + 1

            Next

            ' Create the transform that turns the Office math markup into MathML
            Dim mathmlTR As New XslCompiledTransform()

            ' Load the omml2mml.xsl style sheet, which is kept in the same
            ' directory as the executable.
            Dim exePath As String = System.Windows.Forms.Application.StartupPath
            mathmlTR.Load(exePath + "/omml2mml.xsl")

            ' Execute the transformation and save the results to a file.
            Dim mathmlContents As New XmlDocument
            Dim mathmlDocument As New XmlDocument
            ' With no resolver, loading the serialized document does not fetch external resources.
            mathmlDocument.XmlResolver = Nothing

            mathmlDocument.LoadXml(oXDoc.ToString())

            ' The transform writes into mathmlContents through a navigator writer; ending the
            ' Using block completes the output before it is saved and read again.
            Using mathmlWriter As XmlWriter = mathmlContents.CreateNavigator.AppendChild
                mathmlTR.Transform(mathmlDocument, mathmlWriter)
            End Using

            If System.IO.Directory.Exists(userMathMLFileDirectory & "/tempMath") = False Then
                System.IO.Directory.CreateDirectory(userMathMLFileDirectory & "/tempMath")
            End If

            ' The name is built from day of year, hour, minute and second, so day 45 at 9:05:07
            ' gives tempfile_45_9_5_7.xml; the transform result is also kept in memory for the
            ' steps below.
            Dim mathmlFileName As String = userMathMLFileDirectory & "/tempMath/tempfile_" _
                            & Now.DayOfYear.ToString & "_" _
                            & Now.Hour.ToString & "_" _
                            & Now.Minute.ToString & "_" _
                            & Now.Second.ToString _
                            & ".xml"
            mathmlContents.Save(mathmlFileName)

            ' Removing both the original equations and the temporary math paragraphs leaves only
            ' the uppercase marker runs where equations were.
            For Each item As XElement In equationList
                item.Remove()
            Next

            Dim tempWordFileName As String = userMathMLFileDirectory & "/tempMath/" & "temp_" & Now.DayOfYear.ToString & "_" & Now.Hour.ToString & "_" & Now.Minute.ToString & "_" & Now.Second.ToString & ".xml"
            oXDoc.Save(tempWordFileName)

            ' Word's filtered HTML is written next to the temp XML, with .htm in place of .xml.
            Dim htmlFileName As String = Split(tempWordFileName, ".xml")(0) & ".htm"
            Dim tempXMLDoc As Microsoft.Office.Interop.Word.Document
            tempXMLDoc = app.Documents.Open(tempWordFileName)

            tempXMLDoc.SaveAs(htmlFileName, Word.WdSaveFormat.wdFormatFilteredHTML)

            tempXMLDoc.Close(Word.WdSaveOptions.wdSaveChanges)
            tempXMLDoc = Nothing


            ' Word is quit and app set to Nothing, so the catch block does not quit it a second
            ' time.
            app.Quit()
            app = Nothing

            ' Put the MathML of each equation in place of its placeholder in the HTML

            Dim sr As StreamReader = New StreamReader(htmlFileName)
            Dim fileHTML As String = sr.ReadToEnd()
            sr.Close()

            ' Clean and Tidy the HTML from Word

            Dim tidyHTMLtxt As String = CreateXHTML(fileHTML)

            Dim htmString As String
            htmString = tidyHTMLtxt

            ' The transform output is reloaded as LINQ to XML so that the siblings of each marker
            ' can be searched.
            Dim tempOMDoc As XDocument = XDocument.Parse(mathmlContents.OuterXml)

            Dim query3 = From ph As XElement In tempOMDoc.Descendants(MathML + "mi")
                         Where ph.Value.Contains("placeholder_")
                         Select ph


            index = 0

            For Each ph As XElement In query3

                Dim singlePLACEHOLDER As XElement

                ' The marker is looked up by the index-th stored lowercase code rather than taken
                ' from ph, so markers pair with equations in numbering order.
                singlePLACEHOLDER = (From p As XElement In tempOMDoc.Descendants(MathML + "mi")
                                     Where p.Value = placeHolderArray(index)
                                     Select p).ElementAtOrDefault(0)

                Dim beforeElem1 As IEnumerable(Of XElement)
                beforeElem1 = singlePLACEHOLDER.ElementsBeforeSelf

                Dim afterElem As IEnumerable(Of XElement)

                If index - 1 >= 0 Then
                    ' if there is a placeholder_ component preceding then find it and
                    ' keep only the elements that come after it
                    Dim secondPLACEHOLDER As XElement


                    secondPLACEHOLDER = (From p As XElement In tempOMDoc.Descendants(MathML + "mi")
                                         Where p.Value = placeHolderArray(index - 1)
                                         Select p).ElementAtOrDefault(0)

                    afterElem = secondPLACEHOLDER.ElementsAfterSelf

                    ' Intersect keeps the siblings that lie both after the previous marker and
                    ' before this one, which is the MathML of this equation when the transform
                    ' left both as siblings; the first equation takes everything before its
                    ' marker.
                    afterElem = afterElem.Intersect(beforeElem1)
                Else
                    afterElem = beforeElem1
                End If

                Dim newMATH2 As New XElement(MathML + "math")

                For Each elem As XElement In afterElem
                    newMATH2.Add(elem)
                Next


                ' The uppercase code with the same index is replaced in the HTML text by the
                ' serialized math element.
                htmString = htmString.Replace(placeHolderString(index), newMATH2.ToString())
                index = index + 1
            Next


            ' The stylesheet instruction points to pmathml.xsl, which is copied beside the output
            ' below if it is not there yet.
            htmString = "<?xml-stylesheet type=""text/xsl"" href=""pmathml.xsl""?>" & htmString

            ' The output keeps the input name up to .docx, so report.docx becomes report.xml in
            ' the chosen folder.
            Dim outputFileName As String = userMathMLFileDirectory & "/" & Split(fileName, ".docx")(0) & ".xml"

            Dim xmlfile As New StreamWriter(outputFileName)

            xmlfile.Write(htmString)
            xmlfile.Flush()
            xmlfile.Close()
            xmlfile = Nothing

            If Not (System.IO.File.Exists(userMathMLFileDirectory + "/pmathml.xsl")) Then
                System.IO.File.Copy((exePath & "/pmathml.xsl"), userMathMLFileDirectory + "/pmathml.xsl")
            End If

            MsgBox(outputFileName & " was created successfully")

        Catch ex As Exception
            ' Word is quit here too, unless it was quit before the exception.
            If app IsNot Nothing Then app.Quit()
            ' Errors from Word, the transform, file access or CreateXHTML all end here and are
            ' shown as a message instead of being rethrown.
            MsgBox(ex.Message())
        End Try

    End Sub


    ''' <summary>
    ''' Runs HTML Tidy through native calls to turn Word's HTML into XHTML, returning the cleaned
    ''' text or throwing with Tidy's error text when no output was produced.
    ''' </summary>
    Private Function CreateXHTML(ByVal sInput As String) As String
        'Create Tidy doc
        Dim tdoc As IntPtr = tidyCreate()
        Dim tbuf As TidyBuffer


        'Allocate error buffer
        Dim idx As Integer = tidyBufAlloc(tbuf, 4096)
        idx = tidySetErrorBuffer(tdoc, tbuf)

        'Ask for XHTML output
        idx = tidyOptSetBool(tdoc, TidyOption.TidyXhtmlOut, 1)

        Dim errorText As String = ""

        'Parse and clean the output
        If tidyParseString(tdoc, sInput) <> 0 Then 'Process the input string
            'Keep any errors
            errorText = PtrToStringAnsi(tbuf.bp)
        End If

        If tidyCleanAndRepair(tdoc) <> 0 Then 'Actually clean the document  
            'Keep any errors
            errorText = PtrToStringAnsi(tbuf.bp)
        End If

        'Allocate output buffer
        Dim tbufout As TidyBuffer
        ' The output buffer starts at 2 ^ 14, that is 16384 bytes.
        idx = tidyBufAlloc(tbufout, 2 ^ 14)
        'Save output
        If tidySaveBuffer(tdoc, tbufout) <> 0 Then
            'Keep any errors
            errorText = PtrToStringAnsi(tbuf.bp)
        End If

        ' The output is copied into a managed string before the native buffers are freed, since bp
        ' is not read again after tidyBufFree.
        Dim res As String = PtrToStringAnsi(tbufout.bp)
        'Free memory first!
        tidyBufFree(tbufout)
        tidyBufFree(tbuf)
        tidyRelease(tdoc)
        ' Tidy writes nothing when the HTML has errors; they are then reported instead.
        If res = "" Then Throw New Exception(errorText)
        Return res
    End Function

End Class
