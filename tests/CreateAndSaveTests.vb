Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Xunit

Public Class CreateAndSaveTests

    ''' <summary>
    ''' A new document is built on each call, so each save form below works on a document that no
    ''' earlier save has touched. The first run is bold, 14 point, single underlined and red; the
    ''' second is plain.
    ''' </summary>
    Private Shared Function FormattedDocument() As WMLDocument
        Dim lDocument As New WMLDocument
        With lDocument.Paragraphs.AddNew().AddTextElement("First", False).Formatting
            .Bold = WMLBold.bdOn
            .FontSize = 14
            .Underline = WMLUnderline.ulSingle
            .Color.Value = System.Drawing.Color.Red
        End With
        lDocument.Paragraphs.AddNew().AddTextElement("Second", False)
        Return lDocument
    End Function

    Private Shared Sub AssertHoldsTheText(ByVal Xml As String)
        Dim lXml As New XmlDocument
        lXml.LoadXml(Xml)
        Assert.Equal("w:wordDocument", lXml.DocumentElement.Name)
        ' Assert.Single fails if either text appears twice in the body, and the index check fixes
        ' their order.
        Dim lTexts As List(Of String) = Texts(FindOne(lXml, "w:body"))
        Assert.Single(lTexts.FindAll(Function(t) t = "First"))
        Assert.Single(lTexts.FindAll(Function(t) t = "Second"))
        Assert.True(lTexts.IndexOf("First") < lTexts.IndexOf("Second"))
    End Sub

    <Fact>
    Public Sub EverySaveFormGivesTheDocument()
        Dim lFile As String = Path.GetTempFileName
        ' Saving to a path, saving to a stream, and rendering to a string and to a StringBuilder
        ' must each give the same two texts.
        FormattedDocument.Save(lFile)
        AssertHoldsTheText(File.ReadAllText(lFile))
        File.Delete(lFile)

        Dim lStream As New MemoryStream
        FormattedDocument.Save(lStream)
        ' A closed MemoryStream still allows ToArray, so CanRead is what shows that Save leaves
        ' the given stream open.
        Assert.True(lStream.CanRead)
        ' The stream's bytes are decoded as UTF-8 before parsing.
        AssertHoldsTheText(Text.Encoding.UTF8.GetString(lStream.ToArray))

        AssertHoldsTheText(FormattedDocument.RenderAsString)
        AssertHoldsTheText(FormattedDocument.RenderAsStringBuilder.ToString)
    End Sub

    <Fact>
    Public Sub TextFormattingIsWrittenAsWordprocessingML()
        Dim lXml As XmlDocument = Rendered(FormattedDocument)
        ' The run is found through its w:t by text and then taken as that node's parent, since the
        ' body holds other runs too.
        Dim lRun As XmlNode = Find(lXml, "w:t").Cast(Of XmlNode).First(Function(t) t.InnerText = "First").ParentNode
        Assert.NotNull(FindOne(lRun, "w:b"))
        ' w:sz counts half points, so FontSize 14 is written as 28.
        Assert.Equal("28", FindOne(lRun, "w:sz").GetAttribute("w:val"))
        Assert.Equal("single", FindOne(lRun, "w:u").GetAttribute("w:val"))
        ' Color.Red is written as six hex digits of red, green and blue.
        Assert.Equal("FF0000", FindOne(lRun, "w:color").GetAttribute("w:val"))
    End Sub

    <Fact>
    Public Sub SectionsAreAddedInsertedAndHoldHeadersAndFooters()
        Dim lDocument As New WMLDocument
        Dim lFirst As WMLSection = lDocument.AddSection()
        Dim lLast As WMLSection = lDocument.Sections.AddNew(WMLSectionType.continuous)
        Dim lInserted As New WMLSection
        ' After this insert and the add below, the order is inserted, first, last, added, which
        ' fixes the indexes asserted further down.
        lDocument.Sections.Insert(0, lInserted)
        Dim lAdded As New WMLSection
        lDocument.Sections.Add(lAdded)
        Assert.Same(lInserted, lDocument.FirstSection)
        Assert.Same(lFirst, lDocument.Sections(1))
        Assert.Same(lAdded, lDocument.LastSection)
        Assert.Equal(WMLSectionType.continuous, lLast.Settings.Type)
        lFirst.PageHeaderDefaultOrOdd.Paragraphs.AddNew().AddTextElement("Header text", False)
        lFirst.PageFooterDefaultOrOdd.Paragraphs.AddNew().AddTextElement("Footer text", False)
        lFirst.PageHeaderEven.Paragraphs.AddNew().AddTextElement("Even header", False)

        Dim lSections As XmlNodeList = Find(Rendered(lDocument), "wx:sect")
        Assert.Equal(4, lSections.Count)
        ' Index 2 is the section made by AddNew(continuous), and its type is read from its
        ' w:sectPr.
        Assert.Equal("continuous", FindOne(FindOne(lSections(2), "w:sectPr"), "w:type").GetAttribute("w:val"))
        ' PageHeaderDefaultOrOdd renders as a w:hdr of type odd, and Single also checks that the
        ' section holds only one such header.
        Dim lHeader As XmlNode = Find(lSections(1), "w:hdr").Cast(Of XmlElement).Single(Function(h) h.GetAttribute("w:type") = "odd")
        Assert.Contains("Header text", Texts(lHeader))
        Assert.Contains("Footer text", Texts(FindOne(lSections(1), "w:ftr")))
        ' The test never sets this flag; using PageHeaderEven turned it on.
        Assert.True(lDocument.Settings.UseEvenAndOddHeaders)
    End Sub

    <Fact>
    Public Sub ASectionKeepsItsSettingsLast()
        Dim lDocument As New WMLDocument
        lDocument.Paragraphs.AddNew().AddTextElement("Before", False)
        ' Settings are touched between two paragraphs, and the paragraph added afterwards must
        ' still come before w:sectPr in each section.
        lDocument.LastSection.Settings.Type = WMLSectionType.continuous
        lDocument.Paragraphs.AddNew().AddTextElement("After", False)
        For Each lSection As XmlNode In Find(Rendered(lDocument), "wx:sect")
            Assert.Equal("w:sectPr", lSection.LastChild.Name)
        Next
    End Sub

    <Fact>
    Public Sub ParagraphsAreAddedInsertedAndFound()
        Dim lDocument As New WMLDocument
        Dim lSecond As WMLParagraph = lDocument.Paragraphs.AddNew()
        lSecond.AddTextElement("Second", False)
        Dim lFirst As New WMLParagraph
        lDocument.Paragraphs.Insert(0, lFirst)
        lFirst.AddTextElement("First", False)
        Dim lThird As New WMLParagraph
        lDocument.Paragraphs.Add(lThird)
        Dim lNewPage As WMLParagraph = lDocument.Paragraphs.AddNew(True)
        ' The order is now first, second, third, new page.
        Assert.Same(lFirst, lDocument.FirstParagraph)
        Assert.Same(lSecond, lDocument.Paragraphs(1))
        Assert.Same(lNewPage, lDocument.LastParagraph)
        Assert.True(lNewPage.Formatting.StartOnNewPage)
        Assert.False(lSecond.Formatting.StartOnNewPage)

        ' A paragraph that a section makes is seen by the document's collection.
        Dim lThroughSection As WMLParagraph = lDocument.AddSection().LastParagraph(True)
        ' The new section's paragraph is the last of the whole document, so it sits at Count - 1.
        Assert.Same(lThroughSection, lDocument.Paragraphs(lDocument.Paragraphs.Count - 1))

        Dim lXml As XmlDocument = Rendered(lDocument)
        Dim lBreak As XmlNode = FindOne(lXml, "w:pageBreakBefore")
        ' StartOnNewPage is written as w:pageBreakBefore inside the paragraph's w:pPr, and only
        ' the paragraph from AddNew(True) gets one.
        Assert.Equal("w:pPr", lBreak.ParentNode.Name)
        Assert.Equal(1, Find(lXml, "w:pageBreakBefore").Count)
    End Sub

    <Fact>
    Public Sub TextElementsAreAddedAndFound()
        Dim lDocument As New WMLDocument
        lDocument.Paragraphs.AddNew().AddTextElement("Alpha beta", False)
        Dim lGamma As WMLTextElement = lDocument.TextElements.AddNew("Gamma")
        Dim lFirst As New WMLTextElement
        lFirst.Text = "Zero"
        lDocument.TextElements.Insert(0, lFirst)
        Dim lAdded As New WMLTextElement
        lAdded.Text = "beta again"
        lDocument.TextElements.Add(lAdded)
        ' The order is now Zero, Alpha beta, Gamma, beta again.
        Assert.Same(lFirst, lDocument.TextElements(0))
        Assert.Same(lAdded, lDocument.LastTextElement)
        ' With the flag True, "BETA" finds both "Alpha beta" and "beta again"; with False it finds
        ' none. "gam" finds Gamma as a part of its text.
        Assert.Equal(2, lDocument.TextElements.GetAllByText("BETA", True, 0).Length)
        Assert.Empty(lDocument.TextElements.GetAllByText("BETA", False, 0))
        Assert.Same(lGamma, lDocument.TextElements.GetByText("gam", True, 0))
        ' The search from index 1 finds nothing although "Zero" exists, because "Zero" sits at
        ' index 0.
        Assert.Null(lDocument.TextElements.GetByText("Zero", False, 1))
    End Sub

    <Fact>
    Public Sub ConvertingTextPutsEachMatchInARunOfItsOwn()
        Dim lDocument As New WMLDocument
        lDocument.Paragraphs.AddNew().AddTextElement("One big word", False).Formatting.Bold = WMLBold.bdOn
        Dim lMatches As WMLTextElement() = lDocument.TextElements.ConvertTextToTextElements("BIG", False)
        ' The single match keeps the document's own casing, "big", although "BIG" was searched
        ' for.
        Assert.Equal("big", Assert.Single(lMatches).Text)

        Dim lRuns As XmlNodeList = Find(FindOne(Rendered(lDocument), "w:body"), "w:r")
        ' Only runs whose text lies within the sentence are kept, which leaves out the other runs
        ' of the rendered body.
        Dim lMine = lRuns.Cast(Of XmlNode).Where(Function(r) FindOne(r, "w:t") IsNot Nothing AndAlso "One big word".Contains(r.InnerText)).ToList
        Assert.Equal({"One ", "big", " word"}, lMine.Select(Function(r) r.InnerText).ToArray)
        ' Each of the three runs keeps the w:b of the run it was cut from.
        Assert.All(lMine, Sub(r) Assert.NotNull(FindOne(r, "w:b")))
    End Sub

    <Fact>
    Public Sub ReplaceTextCountsAndReplaces()
        Dim lDocument As New WMLDocument
        Dim lParagraph As WMLParagraph = lDocument.Paragraphs.AddNew()
        Dim lText As WMLTextElement = lParagraph.AddTextElement("cat Cat category", False)
        ' The match is case-sensitive: "cat" matches at the start and inside "category" but not
        ' "Cat", so 2 matches give "dog Cat dogegory".
        Assert.Equal(2, lDocument.ReplaceText("cat", "dog", RegexOptions.None, False))
        Assert.Equal("dog Cat dogegory", lText.Text)
        ' With IgnoreCase only "Cat" is left to match, so the count is 1.
        Assert.Equal(1, lDocument.Paragraphs.ReplaceText("CAT", "cow", RegexOptions.IgnoreCase, False))
        Assert.Equal("dog cow dogegory", lText.Text)
        lText.Text = "cat category"
        ' With the last argument True, only one of the two places where "cat" appears in "cat
        ' category" is replaced.
        Assert.Equal(1, lDocument.TextElements.ReplaceText("cat", "dog", RegexOptions.None, True))
        Assert.Equal("dog category", lText.Text)
        Assert.Equal(1, lParagraph.ReplaceText("dog", "cat", RegexOptions.None, True))
    End Sub

    <Fact>
    Public Sub TabStopsAreWrittenWithAlignmentAndPosition()
        Dim lDocument As New WMLDocument
        Dim lTabs As WMLTabs = lDocument.Paragraphs.AddNew().Formatting.Tabs
        Dim lTab As New WMLTab
        lTab.PositionTwips = 1440
        lTabs.Add(lTab)
        lTabs.AddNew().Alignment = WMLTabAlignment.center
        lTabs.AddNew(WMLTabAlignment.decimal, 720)
        Assert.Equal(3, lTabs.Count)
        Dim lWritten As XmlNodeList = Find(FindOne(Rendered(lDocument), "w:tabs"), "w:tab")
        ' The tabs are written in the order they were added, whichever of the three ways made
        ' them.
        Assert.Equal("1440", CType(lWritten(0), XmlElement).GetAttribute("w:pos"))
        Assert.Equal("center", CType(lWritten(1), XmlElement).GetAttribute("w:val"))
        Assert.Equal("decimal", CType(lWritten(2), XmlElement).GetAttribute("w:val"))
        Assert.Equal("720", CType(lWritten(2), XmlElement).GetAttribute("w:pos"))
    End Sub

    <Fact>
    Public Sub DocumentPropertiesAndSettingsReadBackAndRender()
        Dim lDocument As New WMLDocument
        lDocument.DocumentProperties.Author = "Ann"
        lDocument.DocumentProperties.Description = "Minutes"
        lDocument.DocumentProperties.Keywords = "meeting"
        lDocument.DocumentProperties.Custom("Project").Value = "Apollo"
        Dim lDate As New Date(2024, 5, 1, 10, 30, 0)
        ' A custom property can hold a date as well as text, and both read back as set.
        lDocument.DocumentProperties.Custom("Due").DateValue = lDate
        lDocument.Settings.SpellingErrorsState = WMLProofingState.clean
        lDocument.Settings.UseEvenAndOddHeaders = True
        Assert.Equal("Ann", lDocument.DocumentProperties.Author)
        Assert.Equal("Minutes", lDocument.DocumentProperties.Description)
        Assert.Equal("Apollo", lDocument.DocumentProperties.Custom("Project").Value)
        Assert.Equal(lDate, lDocument.DocumentProperties.Custom("Due").DateValue)
        Assert.Equal(WMLProofingState.clean, lDocument.Settings.SpellingErrorsState)
        ' The grammar state is never set here, so dirty is the value a new document holds.
        Assert.Equal(WMLProofingState.dirty, lDocument.Settings.GrammarErrorsState)
        Assert.True(lDocument.Settings.UseEvenAndOddHeaders)

        Dim lXml As XmlDocument = Rendered(lDocument)
        ' Contains is used rather than Equal, since the rendered value may hold more than was set,
        ' as the last test shows for the description.
        Assert.Contains("meeting", FindOne(lXml, "o:Keywords").InnerText)
        Assert.Contains("Minutes", FindOne(lXml, "o:Description").InnerText)
        Assert.Equal("Apollo", FindOne(lXml, "o:Project").InnerText)
        Assert.Equal("clean", FindOne(lXml, "w:proofState").GetAttribute("w:spelling"))
        Dim lProperties As XmlNode = FindOne(lXml, "o:DocumentProperties")
        ' The custom properties must follow the document properties directly.
        Assert.Equal("o:CustomDocumentProperties", lProperties.NextSibling.Name)
    End Sub

    <Fact>
    Public Sub EveryRenderedDocumentCarriesTheDemoNotes()
        Dim lDocument As New WMLDocument
        lDocument.Paragraphs.AddNew().AddTextElement("Mine", False)
        Dim lXml As XmlDocument = Rendered(lDocument)
        ' The document sets only one text, yet the render holds an odd header, a footer, extra
        ' body text, a hyperlink, a description and exactly one custom property.
        Dim lHeader As XmlElement = Find(lXml, "w:hdr").Cast(Of XmlElement).Single(Function(h) h.GetAttribute("w:type") = "odd")
        Assert.NotEmpty(Texts(lHeader))
        Assert.NotEmpty(Texts(FindOne(lXml, "w:ftr")))
        Assert.True(Texts(FindOne(lXml, "w:body")).Count > 1)
        Assert.NotNull(FindOne(lXml, "w:hlink"))
        Assert.NotEmpty(FindOne(lXml, "o:Description").InnerText)
        Assert.Equal(1, FindOne(lXml, "o:CustomDocumentProperties").ChildNodes.Count)
    End Sub

End Class
