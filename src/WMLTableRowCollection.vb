''' <summary>
''' Keeps a list of table rows drawn from a shared element list, and adds new rows whose cells
''' follow the table's column layout. The constructor must set BaseElements before RefreshCollection
''' runs, because the refresh copies the rows found there into FList. Adding goes through BaseAdd.
''' TryGetCollectionOfElementsType returns the row collection of an element that holds rows.
''' </summary>
<Serializable()> _
Public Class WMLTableRowCollection : Inherits WMLCollection

    Protected Friend Sub New(ByVal BaseElementList As BaseElements.WMLElementList)
        BaseElements = BaseElementList
        RefreshCollection()
    End Sub

    Public Function AddNew() As WMLTableRow
        Dim MyTableRow As New WMLTableRow
        Add(MyTableRow)
        ' This loop runs after Add and reads the columns through the row's Table, making one cell
        ' per column; a column width of 0 or less leaves that cell's width unset.
        For i As Integer = 1 To MyTableRow.Table.Columns.Count
            Dim MyColumnDef = MyTableRow.Table.Columns(i - 1)
            Dim MyNewCell = MyTableRow.Cells.AddNew()
            Dim MyWidth = MyColumnDef.Width.InTwips
            If MyWidth > 0 Then MyNewCell.Width.InTwips = MyWidth
        Next
        Return MyTableRow
    End Function

    Public Sub Add(ByVal Row As WMLTableRow)
        BaseAdd(Row)
    End Sub

    Public Sub Insert(ByVal Index As Integer, ByVal Row As WMLTableRow)
        BaseInsert(Index, Row)
    End Sub
    Default Public Property Item(ByVal Index As Integer) As WMLTableRow
        Get
            Return FList(Index)
        End Get
        Set(ByVal Value As WMLTableRow)
            FList(Index) = Value
        End Set
    End Property

    Protected Overrides Sub RefreshCollection()
        Dim CollectionToAdd As ICollection = BaseElements.GetElementsOfType(New WMLTableRow())
        If Not CollectionToAdd Is Nothing Then FList.AddRange(CollectionToAdd)
    End Sub

    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf (CheckElementForCollection) Is IWMLTableRowContainer Then Return CType(CheckElementForCollection, IWMLTableRowContainer).GetDirectReference()
        Return Nothing
    End Function

    ''' <summary>
    ''' Write-only: sets CantSplit on the rows in FList at the time of the call, so rows added later
    ''' keep their own value.
    ''' </summary>
    Public WriteOnly Property CantSplit() As Boolean
        Set(ByVal Value As Boolean)
            For Each MyTableRow As WMLTableRow In FList
                MyTableRow.CantSplit = Value
            Next
        End Set
    End Property
End Class
