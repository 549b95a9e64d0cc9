''' <summary>
''' Narrows the general style collection to table styles. The base refresh loads every style into
''' FList, then this refresh keeps only the WMLTableStyle entries, in their original order.
''' </summary>
<Serializable()> _
Public Class WMLTableStyleCollection : Inherits WMLStyleCollection

    Protected Friend Sub New(ByVal BaseElementList As BaseElements.WMLElementList)
        MyBase.New(BaseElementList)
    End Sub

    Protected Overrides Sub RefreshCollection()
        MyBase.RefreshCollection()
        ' Matches are copied to a separate list first, because FList cannot be changed while For
        ' Each is walking it.
        Dim NewCollection As New ArrayList
        For Each MyStyle As WMLStyle In FList
            If TypeOf (MyStyle) Is WMLTableStyle Then NewCollection.Add(MyStyle)
        Next
        FList.Clear()
        FList.AddRange(NewCollection)
    End Sub

    Default Public Shadows Property Item(ByVal Index As Integer) As WMLTableStyle
        Get
            Return FList(Index)
        End Get
        Set(ByVal Value As WMLTableStyle)
            FList(Index) = Value
        End Set
    End Property

    Public Shadows Function AddNew(ByVal NewStyleID As String) As WMLTableStyle
        ' Asks the base for a Table style and casts the result, so a non-Nothing result that is
        ' not a WMLTableStyle would throw.
        Return CType(MyBase.AddNew(WMLStyleType.Table, NewStyleID), WMLTableStyle)
    End Function

    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf (CheckElementForCollection) Is IWMLTableStyleContainer Then Return CType(CheckElementForCollection, IWMLTableStyleContainer).GetDirectReference()
        Return Nothing
    End Function

End Class
