Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>
''' Specifies a table collection.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class WMLTableCollection
    Inherits WMLCollection

    Private SectionRetrieve As Boolean = False
    Private RecursiveRetrieve As Boolean = False

    Protected Friend Sub New(ByVal BaseElementList As BaseElements.WMLElementList, ByVal RetrieveFromSections As Boolean, Optional ByVal Recursive As Boolean = False)
        MyBase.New()
        SectionRetrieve = RetrieveFromSections
        RecursiveRetrieve = Recursive
        Me.BaseElements = BaseElementList
        RefreshCollection()
    End Sub
#Region " List "

    ''' <summary>
    ''' Creates a new table, adds it to the collection and returns it.
    ''' </summary>
    Public Function AddNew() As WMLTable
        Dim t As New WMLTable
        Add(t)
        Return t
    End Function

    ''' <summary>
    ''' Adds a table into the collection.
    ''' </summary>
    ''' <param name="Table">Table to be added.</param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal Table As WMLTable)
        BaseAdd(Table)
    End Sub

    ''' <summary>
    ''' Inserts a table into the collection.
    ''' </summary>
    ''' <param name="Index">Position at which the table will be inserted.</param>
    ''' <param name="Table">Table to be inserted.</param>
    ''' <remarks></remarks>
    Public Sub Insert(ByVal Index As Integer, ByVal Table As WMLTable)
        BaseInsert(Index, Table)
    End Sub
    ''' <summary>
    ''' Retrieves all tables in this document.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RetrieveSubTables(ByVal BaseElems As BaseElements.WMLElementList)
        Dim x, xs As System.Collections.ICollection
        Dim e As WMLElement
        If SectionRetrieve = True Then
            xs = BaseElems.GetElementsOfType(New WMLSection)
            If xs IsNot Nothing Then
                For Each e In xs
                    x = e.Children.GetElementsOfType(New WMLTable)
                    If x IsNot Nothing Then
                        Me.FList.AddRange(x)
                    End If
                Next
            End If
        Else
            If RecursiveRetrieve = False Then
                x = BaseElems.GetElementsOfType(New WMLTable)
            Else
                x = BaseElems.GetElementsOfTypeRecursive(New WMLTable)
            End If

            If x IsNot Nothing Then
                Me.FList.AddRange(x)
            End If
        End If
    End Sub

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Refreshes the content of the collection.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RefreshCollection()
        RetrieveSubTables(Me.BaseElements)
    End Sub

    ''' <summary>
    ''' Retrieves the last table element.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Shadows ReadOnly Property Last() As WMLTable
        Get
            Return CType(MyBase.Last, WMLTable)
        End Get
    End Property

    ''' <summary>
    ''' Retrieves a table element at the specified index.
    ''' </summary>
    ''' <param name="index"></param>
    ''' <value></value>
    ''' <remarks></remarks>
    Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As WMLTable
        Get
            Return CType(Me.FList.Item(index), WMLTable)
        End Get
    End Property

    ''' <summary>
    ''' Returns a collection with the specified element.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf CheckElementForCollection Is IWMLTableContainer Then
            Return DirectCast(CheckElementForCollection, IWMLTableContainer).GetDirectReference
        End If
        Return Nothing
    End Function

#End Region


End Class
