Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>A table: its w:tblPr, its w:tblGrid of columns, then its rows.</summary>
<Serializable()> _
Public Class WMLTable : Inherits WMLElement : Implements IWMLTableRowContainer

    ''' <summary>
    ''' Both collections are built on first use and then cached. _Columns is built again whenever
    ''' Columns has to create a new w:tblGrid.
    ''' </summary>
    Private _Rows As WMLTableRowCollection
    Private _Columns As WMLTableColumnCollection

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:tbl"
    End Sub

    ''' <summary>
    ''' The collection is built over the table's own child list, so rows added through it become
    ''' direct children of the w:tbl, next to w:tblPr and w:tblGrid.
    ''' </summary>
    Public ReadOnly Property Rows() As WMLTableRowCollection
        Get
            If _Rows Is Nothing Then _Rows = New WMLTableRowCollection(Children)
            Return _Rows
        End Get
    End Property

    ''' <summary>The columns of its w:tblGrid, which is made before the rows when missing.</summary>
    Public ReadOnly Property Columns() As WMLTableColumnCollection
        Get
            ' With both flags False the lookup can return Nothing, which the next line tests for.
            Dim lGrid As WMLElement = Children.GetElementOfType(New _w_tblGrid, False, False)
            If lGrid Is Nothing Then
                Dim lTableSettings As WMLElement = Children.GetElementOfType(New WMLTableFormatting, False, False)
                lGrid = New _w_tblGrid
                ' The grid goes right after w:tblPr, or at the start when there is none, so the
                ' order tblPr, tblGrid, rows holds. For example, with w:tblPr at index 0 the grid
                ' goes to index 1.
                Children.Insert(If(lTableSettings Is Nothing, 0, lTableSettings.Index + 1), lGrid)
                ' A cached collection wraps the children of the grid it was made for, so it is
                ' dropped here and the next line builds one over the new grid.
                _Columns = Nothing
            End If
            If _Columns Is Nothing Then _Columns = New WMLTableColumnCollection(lGrid.Children, Me)
            Return _Columns
        End Get
    End Property

    Private Function GetDirectReference() As WMLCollection Implements IWMLTableRowContainer.GetDirectReference
        Return _Rows
    End Function

End Class

<Serializable()> _
Public Class WMLTableRow : Inherits WMLElement : Implements IWMLTableRowCellContainer

    Private _Cells As WMLTableRowCellCollection

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:tr"
    End Sub

    Public ReadOnly Property Cells() As WMLTableRowCellCollection
        Get
            If _Cells Is Nothing Then _Cells = New WMLTableRowCellCollection(Children, False)
            Return _Cells
        End Get
    End Property

    Public ReadOnly Property Table() As WMLTable
        Get
            Return Parent
        End Get
    End Property

    Public Property CantSplit() As Boolean
        Get
            ' Reading passes False for both flags and treats a missing w:trPr as false, so the
            ' getter adds no elements.
            Dim lRowSettings As WMLElement = Children.GetElementOfType(New _w_trPr, False, False)
            Return lRowSettings IsNot Nothing AndAlso lRowSettings.HasChild(New _w_cantSplit)
        End Get
        Set(ByVal value As Boolean)
            ' Writing passes True for both flags and uses the result without a null check, relying
            ' on the lookup to supply w:trPr. The value is handed to SetChild, so the same call
            ' serves both true and false.
            Children.GetElementOfType(New _w_trPr, True, True).SetChild(New _w_cantSplit, value)
        End Set
    End Property

    Private Function GetDirectReference() As WMLCollection Implements IWMLTableRowCellContainer.GetDirectReference
        Return _Cells
    End Function

End Class

''' <summary>A cell: its w:tcPr, then its paragraphs; it always holds one paragraph at least.</summary>
<Serializable()> _
Public Class WMLTableRowCell : Inherits WMLElement : Implements IWMLParagraphContainer

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:tc"
    End Sub

    Public ReadOnly Property Table() As WMLTable
        Get
            ' A cell's parent is its row, and the row's parent is the table.
            Return Parent.Parent
        End Get
    End Property

    ''' <summary>Its place among the cells of its row.</summary>
    Public ReadOnly Property CellIndex() As Integer
        Get
            ' Only siblings of the cell's own type are counted, so other children of the row do
            ' not shift the index. The first cell is 0.
            Return CType(Parent.Children.GetElementsOfType(Me), IList).IndexOf(Me)
        End Get
    End Property

    Public ReadOnly Property Formatting() As WMLTableRowCellFormatting
        Get
            ' Both flags are True and callers use the result without a null check, so reading
            ' Formatting may itself bring a w:tcPr into the cell.
            Return Children.GetElementOfType(New WMLTableRowCellFormatting, True, True)
        End Get
    End Property

    ''' <summary>Replaces its w:tcPr.</summary>
    Public Sub SetFormatting(ByVal CellFormatting As WMLTableRowCellFormatting)
        ' Going through Formatting means there is always a w:tcPr to remove. Inserting at index 0
        ' keeps the new w:tcPr ahead of the paragraphs.
        Formatting.Remove()
        Children.Insert(0, CellFormatting)
    End Sub

    ''' <summary>The w:w of its w:tcPr/w:tcW, in twips (w:type dxa).</summary>
    Public ReadOnly Property Width() As WMLWidth
        Get
            Dim lWidth As WMLElement = Formatting.Children.GetElementOfType(New _w_tcW, True, False)
            ' w:type is set to dxa on every read, so a width of another type becomes dxa once
            ' Width is read. The w:tcW itself is asked for with the first flag True.
            lWidth.Properties.SetValue("w:type", "dxa")
            Return New WMLWidth(lWidth)
        End Get
    End Property

    ''' <summary>
    ''' w:hmerge: restart on the first merged cell of a run, continue on the cells after it.
    ''' </summary>
    Public Property MergedHorizontal() As Boolean
        Get
            ' Only whether w:hmerge is present decides the result; its w:val is not read.
            Return Formatting.HasChild(New _w_hmerge)
        End Get
        Set(ByVal value As Boolean)
            Formatting.SetChild(New _w_hmerge, value)
            ' Setting False leaves the neighbour cells as they are, so a later cell marked
            ' continue keeps that value.
            If value Then
                Dim lCells As IList = Parent.Children.GetElementsOfType(Me)
                Dim lIndex As Integer = lCells.IndexOf(Me)
                Dim lMergeType As String = "restart"
                ' The value depends on the previous cell at the moment of the call, so order
                ' matters. Setting cells 0, 1, 2 of a row to True in that order gives restart,
                ' continue, continue. Setting cell 1 before cell 0 gives both cells restart.
                If lIndex > 0 AndAlso CType(lCells(lIndex - 1), WMLTableRowCell).MergedHorizontal Then lMergeType = "continue"
                ' The w:hmerge that SetChild just added is fetched back with both flags False so
                ' its w:val can be written.
                Formatting.Children.GetElementOfType(New _w_hmerge, False, False).Properties.SetValue("w:val", lMergeType)
            End If
        End Set
    End Property

    Public ReadOnly Property FirstParagraph(Optional ByVal ForceIfNotExists As Boolean = False) As WMLParagraph Implements IWMLParagraphContainer.FirstParagraph
        Get
            Return Children.GetElementOfType(New WMLParagraph, True, False)
        End Get
    End Property

    Protected Overrides Sub PreRender()
        ' The result is discarded; the lookup is made for its effect, so that a rendered cell
        ' holds a paragraph as the class summary requires.
        Children.GetElementOfType(New WMLParagraph, True, False)
    End Sub

    Private Function GetDirectReference() As WMLCollection Implements IWMLParagraphContainer.GetDirectReference
        Return Nothing
    End Function

End Class

''' <summary>A w:gridCol of the table's w:tblGrid.</summary>
<Serializable()> _
Public Class WMLTableColumnDef : Inherits WMLElement

    Protected Friend FCollection As WMLTableColumnCollection
    Protected Friend DataColumnName As String

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:gridCol"
    End Sub

    Public ReadOnly Property Width() As WMLWidth
        Get
            ' A w:gridCol carries its own w:w attribute, so the width wraps the column element
            ' itself rather than a child.
            Return New WMLWidth(Me)
        End Get
    End Property

End Class

''' <summary>
''' The w:w of an element (a w:tcW, or a w:gridCol itself), in twips or in centimeters.
''' </summary>
Public Class WMLWidth

    ''' <summary>
    ''' No value is cached: each read and write goes straight to the element's w:w attribute.
    ''' </summary>
    Private FElement As WMLElement

    Protected Friend Sub New(ByVal Element As WMLElement)
        FElement = Element
    End Sub

    Public Property InTwips() As Integer
        Get
            Return FElement.Properties.GetValueAsInteger("w:w")
        End Get
        Set(ByVal value As Integer)
            ' The integer is stored as its decimal string.
            FElement.Properties.SetValue("w:w", value.ToString)
        End Set
    End Property

    Public Property InCentimeters() As Double
        Get
            ' There are 1440 twips and 2.54 cm to an inch, so 3000 twips read as 3000 × 2.54 /
            ' 1440 ≈ 5.29 cm.
            Return InTwips * 2.54 / 1440
        End Get
        Set(ByVal value As Double)
            ' CInt rounds to the nearest whole twip, with halves going to even. So 1 cm stores
            ' 566.93 rounded to 567, which reads back as about 1.0001 cm.
            InTwips = CInt(value * 1440 / 2.54)
        End Set
    End Property

End Class

''' <summary>
''' This class and those after it only fix a tag name. A cell finds its w:tcPr by this class, and
''' Columns finds w:tblPr by WMLTableFormatting.
''' </summary>
<Serializable()> _
Public Class WMLTableRowCellFormatting : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:tcPr"
    End Sub
End Class

<Serializable()> _
Public Class WMLTableFormatting : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:tblPr"
    End Sub
End Class

<Serializable()> _
Public Class WMLFloatingTableSettings : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:tblpPr"
    End Sub
End Class

<Serializable()> _
Public Class WMLTableFormattingOverride : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:tblStylePr"
    End Sub
End Class

<Serializable()> _
Public Class WMLTableBorders : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:tblBorders"
    End Sub
End Class

<Serializable()> _
Public Class WMLTableRowCellBorders : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:tcBorders"
    End Sub
End Class

<Serializable()> _
Public Class WMLTableRowCellMargins : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:tcMar"
    End Sub
End Class
