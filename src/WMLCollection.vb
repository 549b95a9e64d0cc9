Imports System.Runtime.Serialization
Imports Bravivel.WordProcessingML.BaseElements

''' <summary>
''' The base of every collection: a list of elements found in the tree below BaseElements.
''' </summary>
<Serializable()> _
Public MustInherit Class WMLCollection
    Implements ICollection

    Protected FList As New ArrayList
    ''' <summary>Where RefreshCollection looks.</summary>
    Protected Friend BaseElements As WMLElementList
    ''' <summary>Where BaseAdd puts new elements; Nothing: BaseElements.</summary>
    Protected Friend BaseElementsForAdd As WMLElementList
    Protected Friend SearchRecursive As Boolean
    Protected Friend DontSearchElementsOfType As Type

    ''' <summary>One uninitialized instance of each collection class, asked which collection an element holds.</summary>
    Private Shared FCollectionKinds As ArrayList

    Protected Sub New()
    End Sub

    ''' <summary>Appends the elements found to FList.</summary>
    Protected MustOverride Sub RefreshCollection()

    ''' <summary>The collection of this kind that the element holds, or Nothing.</summary>
    Protected MustOverride Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection

    ''' <summary>
    ''' A new list is filled, so an enumeration of the old one goes on undisturbed.
    ''' </summary>
    Protected Friend Sub Refresh()
        FList = New ArrayList
        RefreshCollection()
    End Sub

    Protected Sub BaseAdd(ByVal Element As WMLElement)
        If BaseElementsForAdd Is Nothing Then BaseElements.Add(Element) Else BaseElementsForAdd.Add(Element)
        If Not FList.Contains(Element) Then FList.Add(Element)
    End Sub

    ''' <summary>
    ''' Puts the element into the tree just before the item now at Index; at Count, as BaseAdd does.
    ''' </summary>
    Protected Sub BaseInsert(ByVal Index As Integer, ByVal Element As WMLElement)
        If Index >= FList.Count Then
            BaseAdd(Element)
            Return
        End If
        Dim lBefore As WMLElement = CType(FList(Index), WMLElement)
        lBefore.Parent.Children.Insert(lBefore.Index, Element)
        If Not FList.Contains(Element) Then FList.Insert(Index, Element)
    End Sub

    Public Overridable Sub Remove(ByVal Element As WMLElement)
        Element.Remove()
        FList.Remove(Element)
    End Sub

    Public Overridable Sub Clear()
        For Each lElement As WMLElement In FList.ToArray
            lElement.Remove()
        Next
        FList.Clear()
    End Sub

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return FList.Count
        End Get
    End Property

    Public ReadOnly Property First() As WMLElement
        Get
            If FList.Count = 0 Then Return Nothing
            Return CType(FList(0), WMLElement)
        End Get
    End Property

    Public ReadOnly Property Last() As WMLElement
        Get
            If FList.Count = 0 Then Return Nothing
            Return CType(FList(FList.Count - 1), WMLElement)
        End Get
    End Property

    Public Function IndexOf(ByVal Element As WMLElement) As Integer
        Return FList.IndexOf(Element)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return FList.GetEnumerator()
    End Function

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
        FList.CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return FList.SyncRoot
        End Get
    End Property

    ''' <summary>
    ''' Refreshes each collection that Element holds, of every collection class, and with
    ''' IncludeAncestors those of its ancestors too.
    ''' </summary>
    Protected Friend Sub ClearAllCollectionsForElement(ByVal Element As WMLElement, ByVal IncludeAncestors As Boolean)
        RefreshHeldCollections(Element, IncludeAncestors)
    End Sub

    Friend Shared Sub RefreshHeldCollections(ByVal Element As WMLElement, ByVal IncludeAncestors As Boolean)
        If FCollectionKinds Is Nothing Then
            Dim lKinds As New ArrayList
            For Each lType As Type In GetType(WMLCollection).Assembly.GetTypes
                If lType.IsSubclassOf(GetType(WMLCollection)) AndAlso Not lType.IsAbstract Then
                    lKinds.Add(FormatterServices.GetUninitializedObject(lType))
                End If
            Next
            FCollectionKinds = lKinds
        End If
        Dim lRefreshed As New ArrayList
        Do While Element IsNot Nothing
            For Each lKind As WMLCollection In FCollectionKinds
                Dim lHeld As WMLCollection = lKind.TryGetCollectionOfElementsType(Element)
                If lHeld IsNot Nothing AndAlso Not lRefreshed.Contains(lHeld) Then
                    lRefreshed.Add(lHeld)
                    lHeld.Refresh()
                End If
            Next
            If Not IncludeAncestors Then Exit Do
            Element = Element.Parent
        Loop
    End Sub

End Class
