''' <summary>
''' The hyperlinks of a paragraph.
''' </summary>
<Serializable()> _
Public Class WMLHyperlinkCollection
    Inherits WMLCollection

    Protected Friend Sub New(ByVal BaseElems As BaseElements.WMLElementList)
        Me.BaseElements = BaseElems
        RefreshCollection()
    End Sub

    ''' <summary>
    ''' Creates a hyperlink at the end of the paragraph and returns it.
    ''' </summary>
    Public Function AddNew() As WMLHyperlink
        Dim h As New WMLHyperlink
        BaseAdd(h)
        Return h
    End Function

    Protected Overrides Sub RefreshCollection()
        Dim x = Me.BaseElements.GetElementsOfType(New WMLHyperlink)
        If x IsNot Nothing Then
            Me.FList.AddRange(x)
        End If
    End Sub

    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        Return Nothing
    End Function

End Class
