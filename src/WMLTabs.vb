''' <summary>
''' Holds the tab definitions found in a shared element list and creates new ones. The constructor
''' sets BaseElements before RefreshCollection copies the tab elements into FList. Both AddNew
''' overloads end in BaseAdd. TryGetCollectionOfElementsType returns the tab collection of an
''' element that holds tab definitions.
''' </summary>
<Serializable()> _
Public Class WMLTabs : Inherits WMLCollection

    Protected Friend Sub New(ByVal BaseElementList As BaseElements.WMLElementList)
        BaseElements = BaseElementList
        RefreshCollection()
    End Sub

    Protected Overrides Sub RefreshCollection()
        Dim CollectionToCopy As ICollection = BaseElements.GetElementsOfType(New WMLTab())
        If Not CollectionToCopy Is Nothing Then FList.AddRange(CollectionToCopy)
    End Sub

    ''' <summary>
    ''' The indexer is read-only, so tabs can be added here but not replaced by index.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As WMLTab
        Get
            Return FList(index)
        End Get
    End Property

    Public Sub Add(ByVal Tab As WMLTab)
        BaseAdd(Tab)
    End Sub

    Public Function AddNew() As WMLTab
        Dim MyTab As New WMLTab
        Me.Add(MyTab)
        Return MyTab
    End Function

    ''' <summary>
    ''' Builds on the plain AddNew and then sets the alignment and the position in twips; the
    ''' Nothing check keeps the setters from running on a missing tab.
    ''' </summary>
    Public Function AddNew(ByVal Alignment As WMLTabAlignment, ByVal PositionTWIPS As Integer) As WMLTab
        Dim MyTab As WMLTab = AddNew()
        If Not MyTab Is Nothing Then
            MyTab.Alignment = Alignment
            MyTab.PositionTwips = PositionTWIPS
        End If
        Return MyTab
    End Function

    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf (CheckElementForCollection) Is IWMLTabDefContainer Then Return CType(CheckElementForCollection, IWMLTabDefContainer).GetDirectReference()
        Return Nothing
    End Function
End Class
