Namespace BaseElements
  ''' <summary>
  ''' The child elements of one element, its owner. Every change refreshes the collections that the
  ''' owner and its ancestors hold, unless the root of the tree has collection updating off.
  ''' </summary>
  <Serializable()>
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
  Public Class WMLElementList
    Implements IEnumerable

    Private FOwner As WMLElement
    Private FItems As New ArrayList
    Private FDoCollectionUpdating As Boolean = True

    Protected Friend Sub New(ByVal Owner As WMLElement)
      MyBase.New()
      FOwner = Owner
    End Sub

    ''' <summary>
    ''' Read from the root of the tree, so the document's setting holds for every list below it.
    ''' </summary>
    Protected Friend Property DoCollectionUpdating() As Boolean
      Get
        Dim lRoot As WMLElement = FOwner
        Do While lRoot.Parent IsNot Nothing
          lRoot = lRoot.Parent
        Loop
        Return lRoot.Children.FDoCollectionUpdating
      End Get
      Set(ByVal value As Boolean)
        FDoCollectionUpdating = value
      End Set
    End Property

    Private Sub UpdateCollections()
      If DoCollectionUpdating Then WMLCollection.RefreshHeldCollections(FOwner, True)
    End Sub

    Protected Friend Sub Add(ByVal Element As WMLElement)
      FItems.Add(Element)
      Element.FParent = FOwner
      UpdateCollections()
    End Sub

    Protected Friend Sub Insert(ByVal Index As Integer, ByVal Element As WMLElement)
      FItems.Insert(Index, Element)
      Element.FParent = FOwner
      UpdateCollections()
    End Sub

    Protected Friend Sub Remove(ByVal Element As WMLElement, ByVal UpdateCollections As Boolean)
      FItems.Remove(Element)
      Element.FParent = Nothing
      If UpdateCollections Then Me.UpdateCollections()
    End Sub

    Protected Friend Sub Clear()
      For Each lElement As WMLElement In FItems
        lElement.FParent = Nothing
      Next
      FItems.Clear()
      UpdateCollections()
    End Sub

    Protected Friend ReadOnly Property Count() As Integer
      Get
        Return FItems.Count
      End Get
    End Property

    Default Protected Friend ReadOnly Property Item(ByVal Index As Integer) As WMLElement
      Get
        Return CType(FItems(Index), WMLElement)
      End Get
    End Property

    Protected Friend Function IndexOf(ByVal Element As WMLElement) As Integer
      Return FItems.IndexOf(Element)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return FItems.GetEnumerator()
    End Function

    ''' <summary>
    ''' The first child of the Template's class or a subclass of it. None found: Nothing, or with
    ''' CreateIfNotExists the Template itself, put in first or last.
    ''' </summary>
    Protected Friend Function GetElementOfType(ByVal Template As WMLElement, ByVal CreateIfNotExists As Boolean, ByVal InsertAtStart As Boolean) As WMLElement
      Return GetElementOfType(Template, Nothing, Nothing, False, CreateIfNotExists, InsertAtStart)
    End Function

    ''' <summary>
    ''' As above, among the elements whose property PropertyName is PropertyValue; a created one gets
    ''' that property.
    ''' </summary>
    Protected Friend Function GetElementOfType(ByVal Template As WMLElement, ByVal PropertyName As String, ByVal PropertyValue As String, ByVal SearchRecursive As Boolean, ByVal CreateIfNotExists As Boolean, ByVal InsertAtStart As Boolean) As WMLElement
      Dim lFound As ICollection
      If SearchRecursive Then lFound = GetElementsOfTypeRecursive(Template) Else lFound = GetElementsOfType(Template)
      If lFound IsNot Nothing Then
        For Each lElement As WMLElement In lFound
          If PropertyName Is Nothing OrElse lElement.Properties.GetValue(PropertyName) = PropertyValue Then Return lElement
        Next
      End If
      If Not CreateIfNotExists Then Return Nothing
      If PropertyName IsNot Nothing Then Template.Properties.SetValue(PropertyName, PropertyValue)
      If InsertAtStart Then Insert(0, Template) Else Add(Template)
      Return Template
    End Function

    Protected Friend Function GetElementsOfType(ByVal Template As WMLElement) As ICollection
      Dim lResult As New ArrayList
      For Each lElement As WMLElement In FItems
        If Template.GetType.IsInstanceOfType(lElement) Then lResult.Add(lElement)
      Next
      If lResult.Count = 0 Then Return Nothing
      Return lResult
    End Function

    ''' <summary>
    ''' All levels in document order, not entering elements of DontSearchElementsOfType.
    ''' </summary>
    Protected Friend Function GetElementsOfTypeRecursive(ByVal Template As WMLElement, Optional ByVal DontSearchElementsOfType As Type = Nothing) As ICollection
      Dim lResult As New ArrayList
      CollectRecursive(Template.GetType, DontSearchElementsOfType, lResult)
      If lResult.Count = 0 Then Return Nothing
      Return lResult
    End Function

    Private Sub CollectRecursive(ByVal ElementType As Type, ByVal DontSearchElementsOfType As Type, ByVal Result As ArrayList)
      For Each lElement As WMLElement In FItems
        If ElementType.IsInstanceOfType(lElement) Then Result.Add(lElement)
        If DontSearchElementsOfType Is Nothing OrElse Not DontSearchElementsOfType.IsInstanceOfType(lElement) Then
          lElement.Children.CollectRecursive(ElementType, DontSearchElementsOfType, Result)
        End If
      Next
    End Sub

    Protected Friend Function GetElementOfTypeRecursive(ByVal Template As WMLElement) As WMLElement
      Dim lFound As ICollection = GetElementsOfTypeRecursive(Template)
      If lFound Is Nothing Then Return Nothing
      Return CType(CType(lFound, IList)(0), WMLElement)
    End Function

  End Class
End Namespace
