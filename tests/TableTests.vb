Imports System.Xml
Imports Xunit

''' <summary>
''' Checks tables, their columns, rows and cells, and how merging and formatting copies show in the
''' rendered XML.
''' </summary>
Public Class TableTests

    ''' <summary>
    ''' Builds a fresh document through the ByRef parameter so callers can render it; columns are
    ''' added before rows so each new row gets one cell per column.
    ''' </summary>
    Private Shared Function TableOf(ByVal Columns As Integer, ByVal Rows As Integer, ByRef Document As WMLDocument) As WMLTable
        Document = New WMLDocument
        Dim lTable As WMLTable = Document.Tables.AddNew()
        For I As Integer = 1 To Columns
            lTable.Columns.AddNew()
        Next
        For I As Integer = 1 To Rows
            lTable.Rows.AddNew()
        Next
        Return lTable
    End Function

    ''' <summary>
    ''' Gives one entry per cell in order, "m" where the cell is merged horizontally and "-" where
    ''' it is not.
    ''' </summary>
    Private Shared Function MergeValues(ByVal Row As WMLTableRow) As String()
        Dim lValues As New List(Of String)
        For Each lCell As WMLTableRowCell In Row.Cells
            lValues.Add(If(lCell.MergedHorizontal, "m", "-"))
        Next
        Return lValues.ToArray
    End Function

    <Fact>
    Public Sub TablesAreAddedInsertedAndGoIntoTheLastSection()
        Dim lDocument As New WMLDocument
        ' Two sections are made so the test can show that new tables land in the last one only.
        lDocument.AddSection()
        Dim lLast As WMLSection = lDocument.AddSection()
        Dim lSecond As WMLTable = lDocument.Tables.AddNew()
        Dim lFirst As New WMLTable
        ' Insert at 0 puts this table ahead of the one AddNew already placed.
        lDocument.Tables.Insert(0, lFirst)
        Dim lThird As New WMLTable
        lDocument.Tables.Add(lThird)
        Assert.Same(lFirst, lDocument.FirstTable)
        Assert.Same(lSecond, lDocument.Tables(1))
        Assert.Same(lThird, lDocument.Tables.Last)
        Assert.Same(lThird, lDocument.LastTable)
        ' The first section ends up with no tables and the last one with all three.
        Dim lSections As XmlNodeList = Find(Rendered(lDocument), "wx:sect")
        Assert.Empty(Find(lSections(0), "w:tbl"))
        Assert.Equal(3, Find(lSections(1), "w:tbl").Count)
    End Sub

    <Fact>
    Public Sub ColumnsGiveRowsTheirCells()
        Dim lDocument As WMLDocument = Nothing
        Dim lTable As WMLTable = TableOf(2, 2, lDocument)
        ' A new column is 567 twips wide, and each cell takes its width from its column.
        Assert.Equal(567, lTable.Columns(0).Width.InTwips)
        Assert.All(lTable.Rows.Cast(Of WMLTableRow), Sub(r) Assert.Equal(2, r.Cells.Count))
        Assert.Equal(567, lTable.Rows(0).Cells(1).Width.InTwips)

        lTable.Rows(0).Cells(0).FirstParagraph.AddTextElement("Kept", False)
        ' Inserting a column at 0 adds a cell at the front of every row, so the cell holding
        ' "Kept" moves to rendered index 1.
        Dim lInserted As WMLTableColumnDef = lTable.Columns.InsertNew(0)
        Assert.Same(lInserted, lTable.Columns(0))
        Assert.Equal(3, lTable.Rows(1).Cells.Count)
        Assert.Contains("Kept", Texts(Find(Find(Rendered(lDocument), "w:tr")(0), "w:tc")(1)))

        ' Removing a column takes its cell out of every row, so rows and columns stay aligned.
        lTable.Columns.Remove(lTable.Columns(1))
        ' Column 1 is now the original first column, so its cells, "Kept" among them, are removed.
        Assert.Equal(2, lTable.Columns.Count)
        Assert.All(lTable.Rows.Cast(Of WMLTableRow), Sub(r) Assert.Equal(2, r.Cells.Count))
        Assert.DoesNotContain("Kept", Texts(FindOne(Rendered(lDocument), "w:tbl")))
    End Sub

    <Fact>
    Public Sub ClearingColumnsClearsRowsUnlessAskedNotTo()
        Dim lDocument As WMLDocument = Nothing
        Dim lTable As WMLTable = TableOf(2, 2, lDocument)
        ' Clear(False) removes the columns but keeps the two rows.
        lTable.Columns.Clear(False)
        Assert.Equal(0, lTable.Columns.Count)
        Assert.Equal(2, lTable.Rows.Count)
        lTable.Columns.AddNew()
        ' Without an argument, Clear also removes every row.
        lTable.Columns.Clear()
        Assert.Equal(0, lTable.Rows.Count)
    End Sub

    <Fact>
    Public Sub RowsAreAddedInsertedAndCantSplit()
        Dim lDocument As WMLDocument = Nothing
        Dim lTable As WMLTable = TableOf(1, 1, lDocument)
        ' 2 cm is 1134 twips (2 × 567), and rows added later take that width for their cell.
        lTable.Columns(0).Width.InCentimeters = 2
        Dim lAdded As New WMLTableRow
        lTable.Rows.Add(lAdded)
        Dim lInserted As New WMLTableRow
        ' Insert at 0 shifts the row made by TableOf to index 1 and lAdded to index 2.
        lTable.Rows.Insert(0, lInserted)
        Dim lNew As WMLTableRow = lTable.Rows.AddNew()
        Assert.Same(lInserted, lTable.Rows(0))
        Assert.Same(lAdded, lTable.Rows(2))
        Assert.Equal(1134, lNew.Cells(0).Width.InTwips)
        ' Setting CantSplit on the collection sets it on each of the four rows, which gives four
        ' w:cantSplit elements, each inside w:trPr.
        lTable.Rows.CantSplit = True
        Assert.True(lNew.CantSplit)
        Dim lXml As XmlDocument = Rendered(lDocument)
        Assert.Equal(4, Find(lXml, "w:cantSplit").Count)
        Assert.Equal("w:trPr", FindOne(lXml, "w:cantSplit").ParentNode.Name)
    End Sub

    <Fact>
    Public Sub CellsAreAddedAndInsertedAndHoldAParagraph()
        Dim lDocument As WMLDocument = Nothing
        Dim lRow As WMLTableRow = TableOf(2, 1, lDocument).Rows(0)
        Dim lInserted As New WMLTableRowCell
        ' Inserting shifts the original second cell to index 2, so CellIndex follows each cell's
        ' position: 1 for lInserted, 3 for lAdded and 4 for lNew.
        lRow.Cells.Insert(1, lInserted)
        Dim lAdded As New WMLTableRowCell
        lRow.Cells.Add(lAdded)
        Dim lNew As WMLTableRowCell = lRow.Cells.AddNew()
        Assert.Equal(1, lInserted.CellIndex)
        Assert.Equal(3, lAdded.CellIndex)
        Assert.Same(lNew, lRow.Cells(4))
        lInserted.FirstParagraph.AddTextElement("In cell", False)

        Dim lXml As XmlDocument = Rendered(lDocument)
        Dim lTable As XmlNode = FindOne(lXml, "w:tbl")
        ' The column grid is written before any row.
        Assert.Equal("w:tblGrid", lTable.FirstChild.Name)
        Dim lCells As XmlNodeList = Find(lTable, "w:tc")
        Assert.Equal(5, lCells.Count)
        ' Every cell is written with exactly one paragraph, even an empty one.
        Assert.All(lCells.Cast(Of XmlNode), Sub(c) Assert.Equal(1, Find(c, "w:p").Count))
        Assert.Equal({"In cell"}, Texts(lCells(1)).ToArray)
    End Sub

    <Fact>
    Public Sub MergingWritesRestartThenContinue()
        Dim lDocument As WMLDocument = Nothing
        Dim lRow As WMLTableRow = TableOf(4, 1, lDocument).Rows(0)
        ' On four cells, (1, 2) marks the cells at indexes 1 and 2 as merged.
        lRow.Cells.MergeHorizontal(1, 2)
        Assert.Equal({"-", "m", "m", "-"}, MergeValues(lRow))
        Dim lMerges As XmlNodeList = Find(Rendered(lDocument), "w:hmerge")
        ' The first merged cell writes "restart" and the next writes "continue", both inside
        ' w:tcPr; unmerged cells write no w:hmerge.
        Assert.Equal({"restart", "continue"}, lMerges.Cast(Of XmlElement).Select(Function(m) m.GetAttribute("w:val")).ToArray)
        Assert.Equal("w:tcPr", lMerges(0).ParentNode.Name)

        lRow.Cells.UnMergeAll()
        ' With one argument, here 2, the merge runs from index 2 to the last cell.
        lRow.Cells.MergeHorizontal(2)
        Assert.Equal({"-", "-", "m", "m"}, MergeValues(lRow))
        lRow.Cells.MergeAllHorizontal()
        Assert.Equal({"m", "m", "m", "m"}, MergeValues(lRow))
        lRow.Cells.UnMergeAll()
        Assert.Empty(Find(Rendered(lDocument), "w:hmerge"))
    End Sub

    <Fact>
    Public Sub CopyFormattingGivesEveryOtherCellACopy()
        Dim lDocument As WMLDocument = Nothing
        Dim lRow As WMLTableRow = TableOf(3, 1, lDocument).Rows(0)
        lRow.Cells(0).Width.InTwips = 2000
        ' Every cell, the source included, gets the source's 2000-twip width.
        lRow.Cells.CopyFormattingFrom(lRow.Cells(0))
        Assert.All(lRow.Cells.Cast(Of WMLTableRowCell), Sub(c) Assert.Equal(2000, c.Width.InTwips))
        ' The copies are separate, so changing cell 1 leaves cell 0 at 2000.
        lRow.Cells(1).Width.InTwips = 100
        Assert.Equal(2000, lRow.Cells(0).Width.InTwips)
        ' Each of the three cells writes its own w:tcPr.
        Assert.Equal(3, Find(Rendered(lDocument), "w:tcPr").Count)
    End Sub

End Class
