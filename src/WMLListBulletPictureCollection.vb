''' <summary>
''' The picture bullets (w:listPicBullet) of the document's w:lists.
''' </summary>
<Serializable()> _
Public Class WMLListBulletPictureCollection
    Inherits WMLCollection

    ''' <summary>
    ''' Reads at once the picture bullets found directly in the given element list.
    ''' </summary>
    Protected Friend Sub New(ByVal BaseElems As BaseElements.WMLElementList)
        Me.BaseElements = BaseElems
        RefreshCollection()
    End Sub

    ''' <summary>
    ''' Takes only w:listPicBullet elements. A Nothing result leaves the collection empty.
    ''' </summary>
    Protected Overrides Sub RefreshCollection()
        Dim x = Me.BaseElements.GetElementsOfType(New WMLListBulletPicture)
        If x IsNot Nothing Then
            Me.FList.AddRange(x)
        End If
    End Sub

    ''' <summary>
    ''' No element type maps to a picture-bullet collection.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        Return Nothing
    End Function

End Class
