Imports System.Xml
Imports Xunit

Public Class FieldsAndRangesTests

    Private Shared Function Loaded() As WMLDocument
        ' Each call reads the file again, so a test that changes or closes its document leaves the
        ' others untouched.
        Return WMLDocument.FromFile(DataFile("fields.xml"))
    End Function

    <Fact>
    Public Sub FieldsAreFoundByIndexAndByName()
        Dim lDocument As WMLDocument = Loaded()
        Assert.Equal(2, lDocument.Fields.Count)
        Assert.Equal("MERGEFIELD", lDocument.Fields(0).FieldName)
        ' The second field is found by name as well as by index, and an unknown name gives Nothing
        ' rather than an error.
        Assert.Same(lDocument.Fields(1), lDocument.Fields("date"))
        Assert.Null(lDocument.Fields("TIME"))
        Assert.Equal(2, lDocument.ComplexFields.Count)
    End Sub

    <Fact>
    Public Sub MergeFieldsAreFoundWhetherSimpleOrComplex()
        Dim lDocument As WMLDocument = Loaded()
        Dim lMergeFields As List(Of Object) = lDocument.MergeFields.Cast(Of Object).ToList
        Assert.Equal(2, lMergeFields.Count)
        ' Merge fields come from both kinds: the simple field first, then the first complex field.
        Assert.Same(lDocument.Fields(0), lMergeFields(0))
        Assert.Same(lDocument.ComplexFields.First, lMergeFields(1))
    End Sub

    <Fact>
    Public Sub BookmarksFootnotesAndPicturesAreListed()
        Dim lDocument As WMLDocument = Loaded()
        Assert.Equal(2, lDocument.Bookmarks.Count)
        Assert.IsType(Of WMLFootNote)(Assert.Single(lDocument.FootNotes.Cast(Of Object)))
        Dim lImage As WMLPicture = Assert.IsType(Of WMLPicture)(Assert.Single(lDocument.Images.Cast(Of Object)))
        Assert.Equal(WMLPictureType.image, lImage.PictureType)
        ' A picture with image data is no shape.
        Dim lShape As WMLPicture = Assert.Single(lDocument.Shapes.Cast(Of WMLPicture))
        Assert.Equal(WMLPictureType.other, lShape.PictureType)
        ' AllPictures lists the image first and then the shape.
        Assert.Equal({lImage, lShape}, lDocument.AllPictures)
    End Sub

    <Fact>
    Public Sub ShapesAreAddedToTheLastParagraphOnce()
        Dim lDocument As WMLDocument = Loaded()
        Dim lAdded As New WMLPicture(WMLPictureType.other)
        lDocument.Shapes.Add(lAdded)
        Dim lInserted As New WMLPicture(WMLPictureType.other)
        ' Insert at 0 goes first and Add goes last, around the shape the file already held.
        lDocument.Shapes.Insert(0, lInserted)
        Assert.Equal(3, lDocument.Shapes.Count)
        Assert.Same(lInserted, lDocument.Shapes(0))
        Assert.Same(lAdded, lDocument.Shapes(2))
        Dim lXml As XmlDocument = Rendered(lDocument)
        ' There are four w:pict, the three shapes and the image, so no shape is written twice.
        Assert.Equal(4, Find(lXml, "w:pict").Count)
        ' The paragraph that holds the v:rect holds three w:pict, so both new shapes went into it.
        Assert.Equal(3, Find(FindOne(lXml, "v:rect").SelectSingleNode("ancestor::*[name()='w:p']"), "w:pict").Count)
    End Sub

    <Fact>
    Public Sub RangesHoldTheElementsBetweenTheirEnds()
        Dim lDocument As New WMLDocument
        Dim lStart As WMLParagraph = lDocument.Paragraphs.AddNew()
        Dim lFirstTable As WMLTable = lDocument.Tables.AddNew()
        Dim lRow As New WMLTableRow
        lFirstTable.Rows.Add(lRow)
        Dim lMiddle As WMLParagraph = lDocument.Paragraphs.AddNew()
        Dim lLastTable As WMLTable = lDocument.Tables.AddNew()
        Dim lEnd As WMLParagraph = lDocument.Paragraphs.AddNew()

        ' Both ends are left out, but a row inside a table is listed right after its table. The
        ' four calls vary which end is a table.
        Assert.Equal({lFirstTable, lRow, lMiddle, lLastTable}, lDocument.GetRange(lStart, lEnd).Cast(Of WMLElement))
        Assert.Equal({lFirstTable, lRow, lMiddle}, lDocument.GetRange(lStart, lLastTable).Cast(Of WMLElement))
        ' Starting at a table leaves out that table but still includes its row.
        Assert.Equal({lRow, lMiddle, lLastTable}, lDocument.GetRange(lFirstTable, lEnd).Cast(Of WMLElement))
        Assert.Equal({lRow, lMiddle}, lDocument.GetRange(lFirstTable, lLastTable).Cast(Of WMLElement))
    End Sub

    <Fact>
    Public Sub CollectionsSeeChangesMadeWhileUpdatingWasOff()
        Dim lDocument As New WMLDocument
        Dim lSection As WMLSection = lDocument.AddSection()
        Dim lParagraphs As WMLParagraphCollection = lDocument.Paragraphs
        lDocument.BeginUpdating()
        Dim lThroughSection As WMLParagraph = lSection.LastParagraph(True)
        ' While updating is on, the collection taken earlier does not see a paragraph that a
        ' section makes; EndUpdating(True) brings it in.
        Assert.Equal(0, lParagraphs.Count)
        lDocument.EndUpdating(True)
        Assert.Equal(1, lParagraphs.Count)
    End Sub

    <Fact>
    Public Sub ClosingAndDisposingEmptyTheDocument()
        Dim lDocument As WMLDocument = Loaded()
        Assert.True(lDocument.ElementCount > 0)
        lDocument.Close()
        ' Close empties both the tree and the field list, and Dispose on a fresh copy empties the
        ' tree too.
        Assert.Equal(0, lDocument.ElementCount)
        Assert.Equal(0, lDocument.Fields.Count)
        lDocument = Loaded()
        lDocument.Dispose()
        Assert.Equal(0, lDocument.ElementCount)
    End Sub

End Class
