''' <summary>
''' Specifies a paragraph style collection.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class WMLParagraphStyleCollection
    Inherits WMLStyleCollection


    Protected Friend Sub New(ByVal BaseElementList As BaseElements.WMLElementList)
        MyBase.New(BaseElementList)
    End Sub
    ''' <summary>
    ''' Refreshes the content of the collection.  INTENDED FOR INTERNAL USE ONLY!
    ''' </summary>
    Protected Overrides Sub RefreshCollection()
        MyBase.RefreshCollection()
        Dim TmpColl As New ArrayList
        Dim ws As WMLStyle

        'Filter "raw" styles
        For Each ws In FList
            If TypeOf ws Is WMLParagraphStyle Then
                TmpColl.Add(ws)
            End If
        Next ws
        FList.Clear()
        FList.AddRange(TmpColl)
    End Sub

    Default Public Overloads Property Item(ByVal Index As Integer) As WMLParagraphStyle
        Get
            Return DirectCast(FList.Item(Index), WMLParagraphStyle)
        End Get
        Set(ByVal value As WMLParagraphStyle)
            FList.Item(Index) = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a collection with the specified element.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf CheckElementForCollection Is IWMLParagraphStyleContainer Then
            Return DirectCast(CheckElementForCollection, IWMLParagraphStyleContainer).GetDirectReference
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Create and add a new (empty) paragraph style.
    ''' </summary>
    Public Overloads Function AddNew(ByVal NewStyleID As String) As WMLParagraphStyle
        Return DirectCast(AddNew(WMLStyleType.Paragraph, NewStyleID), WMLParagraphStyle)
    End Function


End Class
