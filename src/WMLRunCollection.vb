Imports Bravivel.WordProcessingML.BaseElements.WMLInternal
''' <summary>
''' The WMLRunCollection is used internally by the WMLHyperlink, WMLSimpleField and WMLSdt elements.
''' </summary>
<Serializable()> _
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
Public Class WMLRunCollection
    Inherits WMLCollection

#Region " New "
    ''' <summary>
    ''' Initializes the WMLRunCollection.
    ''' </summary>
    ''' <param name="BaseElementList"></param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal BaseElementList As BaseElements.WMLElementList)
        Me.BaseElements = BaseElementList
        Me.RefreshCollection()
    End Sub
#End Region

#Region " List "

    ''' <summary>
    ''' Create a run and add it to the collection.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub Add(ByVal Run As WMLRunElement)
        BaseAdd(Run)
    End Sub

    ''' <summary>
    ''' Create a run and add it to the collection.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub Insert(ByVal Index As Integer, ByVal Run As WMLRunElement)
        BaseInsert(Index, Run)
    End Sub

    ''' <summary>
    ''' Create a blank run and add it to the collection. Use this method if the run will be empty to start with.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Function AddNew() As WMLRunElement
        Dim r As New WMLRunElement
        Add(r)
        Return r
    End Function
    ''' <summary>
    ''' Returns all run elements that contain the specified element.
    ''' </summary>
    ''' <param name="runElement"></param>
    Protected Friend Function GetRunsContainingType(ByVal runElement As WMLElement) As WMLRunElement()
        Dim al As New ArrayList
        Dim nr As WMLRunElement
        For Each nr In FList
            If nr.Children.GetElementOfType(runElement, False, False) IsNot Nothing Then
                al.Add(nr)
            End If
        Next
        Return DirectCast(al.ToArray(GetType(WMLRunElement)), WMLRunElement())
    End Function

#End Region

#Region " Overrides "


    ''' <summary>
    ''' Refreshes the content.
    ''' </summary>
    Private Sub RefreshRuns()
        Dim x As System.Collections.ICollection
        x = Me.BaseElements.GetElementsOfTypeRecursive(New WMLRunElement)
        If x IsNot Nothing Then
            Me.FList.AddRange(x)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the collection.
    ''' </summary>
    Protected Overrides Sub RefreshCollection()
        RefreshRuns()
    End Sub


    ''' <summary>
    ''' Retrieves the run at the specified index.
    ''' </summary>
    Default Protected Friend Overloads ReadOnly Property Item(ByVal index As Integer) As WMLRunElement
        Get
            Return DirectCast(Me.FList(index), WMLRunElement)
        End Get
    End Property

    ''' <summary>
    ''' Returns a collection with the specified element.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        Return Nothing
    End Function

#End Region

End Class
