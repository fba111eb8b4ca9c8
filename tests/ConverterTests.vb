''' <summary>
''' Converts Word documents as a user does: fills the Converter window's two fields and clicks Convert.
''' </summary>
Public Class ConverterTests
    ''' <summary>
    ''' Each test gets a new random temp folder, so the listing checked at the end of the second
    ''' test starts from an empty folder.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    ''' <summary>
    ''' Writes a .docx whose body is the given WordprocessingML paragraphs.
    ''' </summary>
    Private Function WriteDocx(body As String) As String
        ' The name is fixed, so the conversion's output is expected as paper.xml, and a second
        ' call in one test would overwrite the first file.
        Dim fileName = Path.Combine(folder, "paper.docx")
        Using zip As New ZipArchive(File.Create(fileName), ZipArchiveMode.Create)
            For Each part In {
                ("[Content_Types].xml", "<Types xmlns='http://schemas.openxmlformats.org/package/2006/content-types'><Default Extension='rels' ContentType='application/vnd.openxmlformats-package.relationships+xml'/><Default Extension='xml' ContentType='application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml'/></Types>"),
                ("_rels/.rels", "<Relationships xmlns='http://schemas.openxmlformats.org/package/2006/relationships'><Relationship Id='rId1' Type='http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument' Target='word/document.xml'/></Relationships>"),
                ("word/document.xml", "<w:document xmlns:w='http://schemas.openxmlformats.org/wordprocessingml/2006/main' xmlns:m='http://schemas.openxmlformats.org/officeDocument/2006/math'><w:body>" & body & "</w:body></w:document>")}
                ' Disposing the writer closes the entry, which a ZipArchive in Create mode
                ' requires before the next CreateEntry.
                Using writer As New StreamWriter(zip.CreateEntry(part.Item1).Open())
                    writer.Write(part.Item2)
                End Using
            Next
        End Using
        Return fileName
    End Function

    ''' <summary>
    ''' Shows a Converter, fills its fields, clicks Convert and closes each message box that it shows.
    ''' Returns how many message boxes were shown, and checks that no Word is left running.
    ''' </summary>
    Private Function ConvertFromWindow(wordFile As String, outputFolder As String) As Integer
        ' Application.New and Document.New raise this count and only Quit lowers it, so an equal
        ' count afterwards shows the conversion quit each Word it started.
        Dim wordsRunning = Microsoft.Office.Interop.Word.Application.Running
        Dim boxes As New HashSet(Of Form)
        Using window As New Converter(), timer As New Timer() With {.Interval = 100}
            ' Ticks run while a shown box pumps messages, closing every form except the window;
            ' the set counts a form once even if it is seen on more than one tick.
            AddHandler timer.Tick, Sub()
                                       ' ToList copies OpenForms first, because Close changes that
                                       ' collection during the loop.
                                       For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot window).ToList()
                                           boxes.Add(box)
                                           box.Close()
                                       Next
                                   End Sub
            ' PerformClick raises Click only for a button that can be selected, which needs the
            ' window shown.
            window.Show()
            window.Controls("WordFileTextBox").Text = wordFile
            window.Controls("OutputFolderTextBox").Text = outputFolder
            timer.Start()
            ' The click handler runs synchronously, so the conversion has finished and its boxes
            ' are closed when the Using block ends.
            CType(window.Controls("ConvertButton"), Button).PerformClick()
        End Using
        Assert.Equal(wordsRunning, Microsoft.Office.Interop.Word.Application.Running)
        Return boxes.Count
    End Function

    <Fact>
    Public Sub ConvertsEachEquationToMathMLInItsPlace()
        Dim equations As New List(Of (omml As String, mathml As String))
        ' Twelve plain equations x=i (i = 0 to 11) with their expected MathML; three slots are
        ' then replaced below.
        For i = 0 To 11
            equations.Add(($"<m:r><m:t>x={i}</m:t></m:r>", $"<mi>x</mi><mo>=</mo><mn>{i}</mn>"))
        Next
        equations(2) = ("<m:f><m:num><m:r><m:t>1</m:t></m:r></m:num><m:den><m:r><m:t>a+b</m:t></m:r></m:den></m:f>",
                        "<mfrac><mrow><mn>1</mn></mrow><mrow><mi>a</mi><mo>+</mo><mi>b</mi></mrow></mfrac>")
        equations(5) = ("<m:sSup><m:e><m:r><m:t>y</m:t></m:r></m:e><m:sup><m:r><m:t>2</m:t></m:r></m:sup></m:sSup>",
                        "<msup><mrow><mi>y</mi></mrow><mrow><mn>2</mn></mrow></msup>")
        ' The degree is hidden, so the expected result is msqrt rather than mroot.
        equations(10) = ("<m:rad><m:radPr><m:degHide m:val='1'/></m:radPr><m:deg/><m:e><m:r><m:t>z</m:t></m:r></m:e></m:rad>",
                         "<msqrt><mi>z</mi></msqrt>")
        ' Each equation follows a text paragraph, so equation i is expected in paragraph 2i+1 and
        ' "Paragraph i" in paragraph 2i.
        Dim wordFile = WriteDocx(String.Concat(equations.Select(Function(eq, i) _
            $"<w:p><w:r><w:t>Paragraph {i}</w:t></w:r></w:p><w:p><m:oMathPara><m:oMath>{eq.omml}</m:oMath></m:oMathPara></w:p>")))
        ' Neither folder exists yet, so the conversion must create both levels.
        Dim outputFolder = Path.Combine(folder, "new", "out")

        ' A successful run shows exactly one box.
        Assert.Equal(1, ConvertFromWindow(wordFile, outputFolder))

        Dim text = File.ReadAllText(Path.Combine(outputFolder, "paper.xml"))
        Assert.StartsWith("<?xml-stylesheet type=""text/xsl"" href=""pmathml.xsl""?>", text)
        Assert.DoesNotContain("laceholder_", text)
        Assert.True(File.Exists(Path.Combine(outputFolder, "pmathml.xsl")))
        ' Ignore skips any DOCTYPE instead of failing on it, and dropping whitespace leaves the
        ' math element as the equation paragraph's only node.
        Dim output = XDocument.Load(XmlReader.Create(New StringReader(text), New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .IgnoreWhitespace = True}))
        Dim paragraphs = output.Descendants(XName.Get("p", "http://www.w3.org/1999/xhtml")).ToList()
        Assert.Equal(24, paragraphs.Count)
        For i = 0 To 11
            Assert.Equal($"Paragraph {i}", paragraphs(2 * i).Value)
            Dim math = Assert.Single(paragraphs(2 * i + 1).Nodes())
            ' DisableFormatting gives the one-line form the expected string uses.
            Assert.Equal($"<math xmlns=""http://www.w3.org/1998/Math/MathML"">{equations(i).mathml}</math>",
                         math.ToString(SaveOptions.DisableFormatting))
        Next
    End Sub

    <Fact>
    Public Sub ReportsAMissingWordFileOrAnOutputFolderThatIsAFile()
        Dim wordFile = WriteDocx("<w:p><m:oMathPara><m:oMath><m:r><m:t>x</m:t></m:r></m:oMath></m:oMathPara></w:p>")
        Dim taken = Path.Combine(folder, "taken")
        File.WriteAllText(taken, "")

        ' The output folder path is valid here; only the Word file is missing.
        Assert.Equal(1, ConvertFromWindow(Path.Combine(folder, "missing.docx"), Path.Combine(folder, "out")))
        Assert.Equal(1, ConvertFromWindow(wordFile, taken))

        ' Only the empty file and the .docx remain, so neither failed run created an output folder
        ' or file.
        Assert.Equal({taken, wordFile}.OrderBy(Function(f) f), Directory.GetFileSystemEntries(folder).OrderBy(Function(f) f))
        ' The file standing in the folder's place is left unchanged.
        Assert.Equal("", File.ReadAllText(taken))
    End Sub
End Class
