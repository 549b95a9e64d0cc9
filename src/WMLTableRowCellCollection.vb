Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>
''' Contains a collection of table cells.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class WMLTableRowCellCollection
    Inherits WMLCollection

#Region " Constructors "

    Protected Friend Sub New(ByVal BaseElementList As BaseElements.WMLElementList, ByVal RetrieveAllCellsOfTable As Boolean)
        RetrieveAllCells = RetrieveAllCellsOfTable
        Me.BaseElements = BaseElementList
        RefreshCollection()
    End Sub

#End Region

#Region " List "

    ''' <summary>
    ''' Creates a new cell, adds it and returns it.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddNew() As WMLTableRowCell
        Dim wc As New WMLTableRowCell
        Add(wc)
        If wc.Table.Columns.Count - 1 >= wc.CellIndex Then
            wc.Width.InTwips = wc.Table.Columns.Item(wc.CellIndex).Width.InTwips
        Else
            wc.Width.InCentimeters = 1
        End If
        Return wc
    End Function

    ''' <summary>
    ''' Adds a cell to the end of collection.
    ''' </summary>
    ''' <remarks><b>Note</b>: the new cell is always added to the end of the row.</remarks>
    Public Sub Add(ByVal Cell As WMLTableRowCell)
        Me.BaseAdd(Cell)
    End Sub

    ''' <summary>
    ''' Inserts a cell at the specified index.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Insert(ByVal index As Integer, ByVal Cell As WMLTableRowCell)
        BaseInsert(index, Cell)
    End Sub

    ''' <summary>
    ''' Returns a cell at the specified index.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As WMLTableRowCell
        Get
            Return CType(FList.Item(Index), WMLTableRowCell)
        End Get
    End Property


    ''' <summary>
    ''' Refreshes the collection.
    ''' </summary>
    Protected Overrides Sub RefreshCollection()
        If RetrieveAllCells = True Then
            Dim x As System.Collections.ICollection
            Dim Row As WMLTableRow
            x = Me.BaseElements.GetElementsOfTypeRecursive(New WMLTableRow)
            If x IsNot Nothing Then
                For Each Row In x
                    Me.FList.AddRange(Row.Cells)
                Next
            End If
        Else
            Dim r = Me.BaseElements.GetElementsOfType(New WMLTableRowCell)
            If r IsNot Nothing Then
                Me.FList.AddRange(r)
            End If
        End If


    End Sub


    Private RetrieveAllCells As Boolean = False
#End Region

#Region " Other Methods "

    ''' <summary>
    ''' Merges cells from StartCellIndex to EndCellIndex inclusive.
    ''' </summary>
    ''' <param name="StartCellIndex">Starting cell index.</param>
    ''' <param name="EndCellIndex">Ending cell index.</param>
    ''' <remarks></remarks>
    Public Sub MergeHorizontal(ByVal StartCellIndex As Integer, ByVal EndCellIndex As Integer)
        Dim i As Integer
        For i = StartCellIndex To EndCellIndex Step 1
            Me.Item(i).MergedHorizontal = True
        Next
    End Sub

    ''' <summary>
    ''' Merges cells from StartCellIndex to the last cell of this collection (inclusive).
    ''' </summary>
    ''' <param name="StartCellIndex">Starting cell index.</param>
    ''' <remarks></remarks>
    Public Sub MergeHorizontal(ByVal StartCellIndex As Integer)
        Dim i As Integer
        For i = StartCellIndex To Me.Count - 1
            Me.Item(i).MergedHorizontal = True
        Next
    End Sub

    ''' <summary>
    ''' Merges all cells of this collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MergeAllHorizontal()
        If Me.Count > 0 Then
            Me.MergeHorizontal(0, Me.Count - 1)
        End If
    End Sub

    ''' <summary>
    ''' Un-merges all cells of this collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UnMergeAll()
        Dim cl As WMLTableRowCell
        For Each cl In Me
            cl.MergedHorizontal = False
        Next
    End Sub

    ''' <summary>
    ''' Copies cell formatting to all cells, except the originating ones.
    ''' </summary>
    ''' <param name="Cell"></param>
    ''' <remarks></remarks>
    Public Sub CopyFormattingFrom(ByVal Cell As WMLTableRowCell)
        If Cell Is Nothing Then
            Exit Sub
        End If
        Dim cl As WMLTableRowCell
        Dim fmt As WMLTableRowCellFormatting

        For Each cl In FList
            If Cell IsNot cl Then
                fmt = CType(Cell.Formatting.CloneInternal, WMLTableRowCellFormatting)
                cl.SetFormatting(fmt)
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Returns a collection with the specified element.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf CheckElementForCollection Is IWMLTableRowCellContainer Then
            Return DirectCast(CheckElementForCollection, IWMLTableRowCellContainer).GetDirectReference
        End If
        Return Nothing
    End Function

End Class
