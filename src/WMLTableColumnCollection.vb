''' <summary>
''' Contains a collection of column definitions.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class WMLTableColumnCollection
    Inherits WMLCollection

    Private FTable As WMLTable

#Region " Constructors "

    Protected Friend Sub New(ByVal BaseElems As BaseElements.WMLElementList, ByVal Table As WMLTable)
        FTable = Table
        Me.BaseElements = BaseElems
        RefreshCollection()
    End Sub

#End Region


#Region " List Members "
    ''' <summary>
    ''' Clears the column definitions and removes all cells from table.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Clear()
        MyBase.Clear()
        FTable.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Clears the collection and, depending on <paramref name="RemoveTableContents"></paramref>, removes the table rows.
    ''' </summary>
    ''' <param name="RemoveTableContents">Set to TRUE if you want to remove all table cells constained in table rows, FALSE if not.</param>
    ''' <remarks></remarks>
    Public Overloads Sub Clear(ByVal RemoveTableContents As Boolean)
        MyBase.Clear()
        If RemoveTableContents Then
            FTable.Rows.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Returns the number of columns that have data bound to them.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend ReadOnly Property DataBoundColumnsCount() As Integer
        Get
            Dim x As Integer = 0
            Dim cd As WMLTableColumnDef
            For Each cd In Me
                If cd.DataColumnName IsNot Nothing Then
                    x += 1
                End If
            Next
            Return x
        End Get
    End Property

    ''' <summary>
    ''' Adds the cell to the table.
    ''' </summary>
    ''' <param name="Index">Where does the cell get inserted. If it is negative, the cell is added to the end of the collection.</param>
    ''' <remarks></remarks>
    Private Sub AddCell(ByVal Index As Integer)
        Dim r As WMLTableRow
        For Each r In FTable.Rows
            Do While r.Cells.Count < Me.Count
                If Index < 0 Then
                    r.Cells.AddNew()
                Else
                    r.Cells.Insert(Index, New WMLTableRowCell)
                End If
            Loop
        Next
    End Sub

    ''' <summary>
    ''' Create a new column, set its width to 1 centimeter, insert it at the specified index and return it.
    ''' </summary>
    Public Function InsertNew(ByVal Index As Integer) As WMLTableColumnDef
        Dim col As New WMLTableColumnDef
        col.Width.InCentimeters = 1
        Me.Insert(Index, col)
        AddCell(Index)
        Return col
    End Function

    ''' <summary>
    ''' Create a new column, set its width to 1 centimeter, add it to the collection and return it.
    ''' </summary>
    Public Function AddNew() As WMLTableColumnDef
        Dim col As New WMLTableColumnDef
        col.Width.InCentimeters = 1
        Me.Add(col)
        AddCell(-1)
        Return col
    End Function

    ''' <summary>
    ''' Adds a column to the table.
    ''' </summary>
    Protected Friend Overloads Sub Add(ByVal Col As WMLTableColumnDef)
        Col.FCollection = Me
        Me.BaseAdd(Col)
    End Sub
    ''' <summary>
    ''' Inserts a column at the specified index.
    ''' </summary>
    Protected Friend Overloads Sub Insert(ByVal index As Integer, ByVal Col As WMLTableColumnDef)
        Col.FCollection = Me
        Me.BaseInsert(index, Col)
    End Sub

    ''' <summary>
    ''' Refreshes the collection of columns.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RefreshCollection()
        Dim x = Me.BaseElements.GetElementsOfType(New WMLTableColumnDef)
        If x IsNot Nothing Then
            Dim td As WMLTableColumnDef
            For Each td In x
                td.FCollection = Me
                Me.FList.Add(td)
            Next
        End If
    End Sub

    Protected Friend Overloads Sub RemoveLeaveCells(ByVal Element As WMLElement)
        MyBase.Remove(Element)
    End Sub
    ''' <summary>
    ''' Removes the specified element and also removes the cells from the table's rows.
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides Sub Remove(ByVal Element As WMLElement)
        Dim tIndex As Integer = IndexOf(Element)
        MyBase.Remove(Element)
        Dim r As WMLTableRow
        For Each r In FTable.Rows
            If r.Cells.Count - 1 >= tIndex Then
                r.Cells.Item(tIndex).Remove()
            End If
        Next
        FList.Remove(Element)
    End Sub

    ''' <summary>
    ''' Retrieves a column definition at the specified index.
    ''' </summary>
    ''' <remarks></remarks>
    Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As WMLTableColumnDef
        Get
            Return CType(Me.FList(index), WMLTableColumnDef)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns a collection with the specified element.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        Return Nothing
    End Function
End Class
