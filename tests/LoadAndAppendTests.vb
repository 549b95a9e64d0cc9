Imports System.IO
Imports System.Xml
Imports Xunit

Public Class LoadAndAppendTests

    <Fact>
    Public Sub AHandWrittenFileIsReadIntoTypedElements()
        Dim lDocument As WMLDocument = WMLDocument.FromFile(DataFile("handwritten.xml"))
        Assert.Equal(2, lDocument.Sections.Count)
        Assert.Equal(3, lDocument.Paragraphs.Count)
        ' The leading and trailing spaces and the ampersand come through as written.
        Assert.Equal("  Fish & chips  ", lDocument.TextElements(0).Text)
        Dim lTable As WMLTable = lDocument.FirstTable
        Assert.Equal(2, lTable.Columns.Count)
        ' Columns(1) is the second w:gridCol, and its width is read from its own w:w.
        Assert.Equal(3000, lTable.Columns(1).Width.InTwips)
        Assert.Equal(2, lTable.Rows(0).Cells.Count)
        Assert.Equal(WMLStyleType.Paragraph, lDocument.Styles.GetStyleByID("Heading1").StyleType)
        ' A character style is read into its own class and is also the first entry of
        ' CharacterStyles.
        Assert.IsType(Of WMLCharacterStyle)(lDocument.Styles.GetStyleByID("Strong"))
        Assert.Equal("Strong", lDocument.CharacterStyles(0).StyleID)
        Assert.True(lDocument.ListDefs.Exists(3))
        Assert.Equal(1, lDocument.ListBulletPictures.Count)
        ' The second paragraph's list reference matches the list definition found above.
        Assert.Equal(3, lDocument.Paragraphs(1).ListItemProperties.ListDefinitionID)
        Assert.Equal("Georgia", lDocument.FontDefs.DefaultFontName)
        Assert.NotNull(lDocument.FontDefs.GetByName("Georgia"))
        Assert.Equal(WMLSectionType.continuous, lDocument.LastSection.Settings.Type)
    End Sub

    <Fact>
    Public Sub ALoadedDocumentSavesAgainWithItsContent()
        Dim lDocument As WMLDocument
        Using lStream As FileStream = File.OpenRead(DataFile("handwritten.xml"))
            lDocument = WMLDocument.FromStream(lStream)
        End Using
        ' Rendering after the Using block shows the document no longer needs its stream once it
        ' has been read.
        Dim lXml As XmlDocument = Rendered(lDocument)
        Dim lTexts As List(Of String) = Texts(FindOne(lXml, "w:body"))
        Assert.Contains("  Fish & chips  ", lTexts)
        Assert.Contains("B1", lTexts)
        Assert.Contains("Second section", lTexts)
        Assert.Equal("on", FindOne(lXml, "w:keepTogether").GetAttribute("w:val"))
        Assert.Equal(2, Find(lXml, "wx:sect").Count)
        ' Two sections and two styles are rendered, as in the file, with nothing added.
        Assert.Equal(2, Find(lXml, "w:style").Count)
    End Sub

    <Fact>
    Public Sub ADocumentThisLibrarySavedIsReadBack()
        Dim lOriginal As New WMLDocument
        lOriginal.Paragraphs.AddNew().AddTextElement("Saved text", False).Formatting.Bold = WMLBold.bdOn
        lOriginal.Tables.AddNew().Columns.AddNew()
        Dim lStream As New MemoryStream
        lOriginal.Save(lStream)
        ' Save leaves the position at the end of what it wrote, so it is moved back to 0 before
        ' reading.
        lStream.Position = 0
        Dim lDocument As WMLDocument = WMLDocument.FromStream(lStream)
        Dim lText As WMLTextElement = lDocument.TextElements.GetByText("Saved text", False, 0)
        Assert.Equal(WMLBold.bdOn, lText.Formatting.Bold)
        Assert.Equal(1, lDocument.Tables.Count)
        Assert.Equal(567, lDocument.FirstTable.Columns(0).Width.InTwips)
        ' One section comes back, so saving and reading again adds none.
        Assert.Equal(1, lDocument.Sections.Count)
    End Sub

    ''' <summary>
    ''' The document to append holds one text, a Heading1 style that the file also holds, a new
    ''' Quote style and a Courier font.
    ''' </summary>
    Private Shared Function Appendable() As WMLDocument
        Dim lDocument As New WMLDocument
        lDocument.Paragraphs.AddNew().AddTextElement("Appended", False)
        lDocument.ParagraphStyles.AddNew("Heading1")
        lDocument.ParagraphStyles.AddNew("Quote")
        Dim lFont As New WMLFontDef
        lFont.Name = "Courier"
        lDocument.FontDefs.Add(lFont)
        Return lDocument
    End Function

    <Fact>
    Public Sub AppendingADocumentAddsItsSectionsStylesAndFonts()
        Dim lDocument As WMLDocument = WMLDocument.FromFile(DataFile("handwritten.xml"))
        ' With True, the appended document comes in as one more section, of type next_page.
        lDocument.AppendDocument(Appendable, True)
        Assert.Equal(3, lDocument.Sections.Count)
        Assert.Equal(WMLSectionType.next_page, lDocument.LastSection.Settings.Type)
        Assert.NotNull(lDocument.Styles.GetStyleByID("Quote"))
        Assert.NotNull(lDocument.FontDefs.GetByName("Courier"))
        ' The receiving document keeps its own default font.
        Assert.Equal("Georgia", lDocument.FontDefs.DefaultFontName)

        Dim lXml As XmlDocument = Rendered(lDocument)
        Assert.Contains("Appended", Texts(Find(lXml, "wx:sect")(2)))
        ' A style that both documents hold stays once.
        Assert.Single(Find(lXml, "w:style").Cast(Of XmlElement).Where(Function(s) s.GetAttribute("w:styleId") = "Heading1"))
        ' There are three styles: the file's two plus Quote.
        Assert.Equal(3, Find(lXml, "w:style").Count)
    End Sub

    <Fact>
    Public Sub AContinuousAppendOfAFileTakesThisDocumentsPageSettings()
        Dim lFile As String = Path.GetTempFileName
        Dim lOther As WMLDocument = WMLDocument.FromFile(DataFile("handwritten.xml"))
        ' The file is saved to a temporary path so that AppendDocument can take a path.
        lOther.Save(lFile)
        Dim lDocument As New WMLDocument
        lDocument.Paragraphs.AddNew().AddTextElement("Mine", False)
        lDocument.AppendDocument(lFile, False)
        ' The file is deleted before the asserts, so what was appended no longer depends on it.
        File.Delete(lFile)
        ' The document has one section of its own plus the file's two.
        Assert.Equal(3, lDocument.Sections.Count)
        Dim lSettings As XmlNodeList = Find(Rendered(lDocument), "w:sectPr")
        ' With False, the first appended section is continuous and writes no w:pgSz of its own,
        ' while the last one keeps its page size.
        Assert.Equal("continuous", FindOne(lSettings(1), "w:type").GetAttribute("w:val"))
        Assert.Null(FindOne(lSettings(1), "w:pgSz"))
        Assert.Equal("15840", FindOne(lSettings(2), "w:pgSz").GetAttribute("w:w"))
    End Sub

End Class
