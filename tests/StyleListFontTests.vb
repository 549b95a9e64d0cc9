Imports System.Xml
Imports Xunit

''' <summary>
''' Checks how styles, list definitions and fonts are added, looked up, made default and written
''' into the rendered XML.
''' </summary>
Public Class StyleListFontTests

    <Fact>
    Public Sub StylesAreAddedAndFound()
        Dim lDocument As New WMLDocument
        Dim lHeading As WMLParagraphStyle = lDocument.ParagraphStyles.AddNew("Heading1")
        lHeading.StyleFriendlyName = "heading 1"
        Dim lGrid As WMLTableStyle = lDocument.TableStyles.AddNew("Grid")
        Dim lStrong As WMLCharacterStyle = lDocument.CharacterStyles.AddNew("Strong")
        Dim lRaw As New WMLStyle
        lRaw.StyleID = "Raw"
        ' A plain WMLStyle added through Styles has no kind of its own, yet it is still found by
        ' ID.
        lDocument.Styles.Add(lRaw)
        ' ID lookup ignores case: "Raw" is found with "raw".
        Assert.Same(lRaw, lDocument.Styles.GetStyleByID("raw"))
        Assert.Equal("heading 1", Assert.IsType(Of WMLParagraphStyle)(lDocument.Styles.GetStyleByID("Heading1", WMLStyleType.Paragraph)).StyleFriendlyName)
        ' Passing a kind filters the lookup, so the paragraph style's ID gives Nothing when a
        ' table style is asked for.
        Assert.Null(lDocument.Styles.GetStyleByID("Heading1", WMLStyleType.Table))
        ' Friendly-name lookup ignores case as well: "heading 1" is found with "Heading 1".
        Assert.Equal("Heading1", lDocument.Styles.GetStyleByFriendLyName("Heading 1").StyleID)
        ' Each typed collection holds only its own kind, so Grid and Strong are each at index 0
        ' even though Styles holds all four.
        Assert.Same(lGrid, lDocument.TableStyles(0))
        Assert.Same(lStrong, lDocument.CharacterStyles(0))
        Assert.Equal(1, lDocument.ParagraphStyles.Count)

        Dim lStyles As XmlNodeList = Find(FindOne(Rendered(lDocument), "w:styles"), "w:style")
        ' Heading1, Grid, Strong and Raw are written in the order they were added, which is why
        ' index 0 is the paragraph style and index 1 the table style.
        Assert.Equal(4, lStyles.Count)
        Dim lWritten As XmlElement = CType(lStyles(0), XmlElement)
        Assert.Equal("paragraph", lWritten.GetAttribute("w:type"))
        Assert.Equal("Heading1", lWritten.GetAttribute("w:styleId"))
        Assert.Equal("heading 1", FindOne(lWritten, "w:name").GetAttribute("w:val"))
        Assert.Equal("table", CType(lStyles(1), XmlElement).GetAttribute("w:type"))
    End Sub

    <Fact>
    Public Sub EachKindHasOneDefaultStyle()
        Dim lDocument As New WMLDocument
        Dim lNormal As WMLParagraphStyle = lDocument.ParagraphStyles.AddNew("Normal")
        Dim lBody As WMLParagraphStyle = lDocument.ParagraphStyles.AddNew("Body")
        Dim lStrong As WMLCharacterStyle = lDocument.CharacterStyles.AddNew("Strong")
        Dim lGrid As WMLTableStyle = lDocument.TableStyles.AddNew("Grid")
        Assert.Null(lDocument.DefaultParagraphStyle)
        ' Setting a second default of the same kind takes the mark from the first, so Normal ends
        ' with IsDefault False.
        lDocument.DefaultParagraphStyle = lNormal
        lDocument.DefaultParagraphStyle = lBody
        lDocument.DefaultCharacterStyle = lStrong
        lDocument.DefaultTableStyle = lGrid
        Assert.Same(lBody, lDocument.DefaultParagraphStyle)
        Assert.False(lNormal.IsDefault)
        Assert.Same(lStrong, lDocument.DefaultCharacterStyle)
        Assert.Same(lGrid, lDocument.DefaultTableStyle)
        ' Defaults are written as w:default="on", and exactly one style of each kind carries it
        ' here.
        Dim lDefaults = Find(Rendered(lDocument), "w:style").Cast(Of XmlElement).Where(Function(s) s.GetAttribute("w:default") = "on")
        Assert.Equal({"Body", "Strong", "Grid"}, lDefaults.Select(Function(s) s.GetAttribute("w:styleId")).ToArray)
    End Sub

    <Fact>
    Public Sub ListsAreDefinedAndFound()
        Dim lDocument As New WMLDocument
        ' AddNew keeps the ID it is given.
        Dim lList As WMLListDef = lDocument.ListDefs.AddNew(5)
        Assert.Equal(5, lList.ID)
        Assert.Same(lList, lDocument.ListDefs.GetByID(5))
        Assert.True(lDocument.ListDefs.Exists(5))
        Assert.False(lDocument.ListDefs.Exists(6))
        ' A missing ID gives Nothing unless creation is asked for, as in the next call.
        Assert.Null(lDocument.ListDefs.GetByID(6))
        ' With True, the missing ID 6 is created and returned.
        Dim lMade As WMLListDef = lDocument.ListDefs.GetByID(6, True)
        Assert.Equal(6, lMade.ID)
        Dim lAdded As New WMLListDef
        ' Add appends without setting an ID, so this definition is written with an empty
        ' w:listDefId.
        lDocument.ListDefs.Add(lAdded)
        Assert.Same(lAdded, lDocument.ListDefs(2))
        ' Adding a second definition with ID 5 throws WMLExListDefError.
        Assert.Throws(Of WMLExListDefError)(Function() lDocument.ListDefs.AddNew(5))

        Dim lXml As XmlDocument = Rendered(lDocument)
        Assert.Equal({"5", "6", ""}, Find(lXml, "w:listDef").Cast(Of XmlElement).Select(Function(l) l.GetAttribute("w:listDefId")).ToArray)
        ' Each definition is also written as a w:list whose w:ilfo is its ID and whose w:ilst
        ' points back to the same ID.
        Dim lWrittenList As XmlElement = Find(lXml, "w:list").Cast(Of XmlElement).Single(Function(l) l.GetAttribute("w:ilfo") = "5")
        Assert.Equal("5", FindOne(lWrittenList, "w:ilst").GetAttribute("w:val"))
    End Sub

    <Fact>
    Public Sub ListParagraphsAreTheRunOfOneList()
        Dim lDocument As New WMLDocument
        lDocument.ListDefs.AddNew(1)
        Dim lParagraphs As New List(Of WMLParagraph)
        ' 0 leaves a paragraph outside any list; 1 puts it in list 1.
        For Each lList As Integer In {0, 1, 1, 0, 1}
            Dim lParagraph As WMLParagraph = lDocument.Paragraphs.AddNew()
            If lList <> 0 Then lParagraph.ListItemProperties.ListDefinitionID = lList
            lParagraphs.Add(lParagraph)
        Next
        ' Starting at index 0 skips paragraph 0 and returns the run of paragraphs 1 and 2;
        ' paragraph 3 is outside the list, so it ends the run.
        Assert.Equal({lParagraphs(1), lParagraphs(2)}, lDocument.Paragraphs.GetListParagraphs(1, 0))
        ' Starting at 3 skips that paragraph and returns only paragraph 4, the next run of list 1.
        Assert.Equal({lParagraphs(4)}, lDocument.Paragraphs.GetListParagraphs(1, 3))
        ' A paragraph's list is written as w:ilfo inside w:listPr, with the list ID as its value.
        Dim lWritten As XmlElement = FindOne(Rendered(lDocument), "w:ilfo")
        Assert.Equal("w:listPr", lWritten.ParentNode.Name)
        Assert.Equal("1", lWritten.GetAttribute("w:val"))
    End Sub

    <Fact>
    Public Sub FontsAreAddedAndFoundByName()
        Dim lDocument As New WMLDocument
        ' An unknown font name gives Nothing rather than an error.
        Assert.Null(lDocument.FontDefs.GetByName("Arial"))
        Dim lArial As New WMLFontDef
        lArial.Name = "Arial"
        lDocument.FontDefs.Add(lArial)
        ' The default font name is written as the w:ascii attribute of w:defaultFonts.
        lDocument.FontDefs.DefaultFontName = "Arial"
        Assert.Same(lArial, lDocument.FontDefs.GetByName("Arial"))
        Assert.Equal("Arial", lDocument.FontDefs.DefaultFontName)
        Dim lFonts As XmlElement = FindOne(Rendered(lDocument), "w:fonts")
        Assert.Equal("Arial", FindOne(lFonts, "w:defaultFonts").GetAttribute("w:ascii"))
        Assert.Equal("Arial", FindOne(lFonts, "w:font").GetAttribute("w:name"))
    End Sub

End Class
