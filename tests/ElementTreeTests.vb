Imports System.IO
Imports System.Xml
Imports Bravivel.WordProcessingML.BaseElements
Imports Xunit

Public Class ElementTreeTests

    <Fact>
    Public Sub FactoryGivesTheClassOfATag()
        ' The factory picks a class by tag name and falls back to WMLStandardElement for a tag it
        ' does not know.
        Assert.IsType(Of WMLParagraph)(WMLElementFactory.Create("w:p"))
        Assert.IsType(Of WMLTable)(WMLElementFactory.Create("w:tbl"))
        Assert.IsType(Of WMLSection)(WMLElementFactory.Create("wx:sect"))
        Assert.IsType(Of WMLStandardElement)(WMLElementFactory.Create("w:unknownTag"))
    End Sub

    <Fact>
    Public Sub FactoryReadsTheAttributesFromANodeAndFromAReader()
        Dim lXml As New XmlDocument
        lXml.LoadXml("<w:style xmlns:w='urn:w' w:type='paragraph' w:styleId='Heading1'/>")
        ' The namespace URI here is not the WordprocessingML one, so the class is chosen by the
        ' prefixed name, and the attributes fill StyleID and StyleType.
        Dim lStyle As WMLStyle = Assert.IsType(Of WMLStyle)(WMLElementFactory.Create(lXml.DocumentElement))
        Assert.Equal("Heading1", lStyle.StyleID)
        Assert.Equal(WMLStyleType.Paragraph, lStyle.StyleType)

        Dim lReader As XmlReader = XmlReader.Create(New StringReader("<w:font xmlns:w='urn:w' w:name='Arial'/>"))
        ' A new reader stands before the first node; MoveToContent puts it on the element that the
        ' factory reads.
        lReader.MoveToContent()
        Dim lFont As WMLFontDef = Assert.IsType(Of WMLFontDef)(WMLElementFactory.Create(lReader))
        Assert.Equal("Arial", lFont.Name)
    End Sub

    <Fact>
    Public Sub ElementCountCountsEveryElementBelowTheDocument()
        Dim lDocument As New WMLDocument
        lDocument.Paragraphs.AddNew()
        ' The count is taken after a first paragraph, so whatever a new document already holds
        ' cancels out.
        Dim lBefore As Long = lDocument.ElementCount
        lDocument.Paragraphs.AddNew().AddTextElement("Text", False)
        ' A paragraph, its run and its text.
        Assert.Equal(lBefore + 3, lDocument.ElementCount)
    End Sub

End Class
