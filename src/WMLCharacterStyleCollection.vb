''' <summary>
''' Specifies a character style collection.
''' </summary>
<Serializable()> _
Public Class WMLCharacterStyleCollection
    Inherits WMLStyleCollection

    Protected Friend Sub New(ByVal BaseElementList As BaseElements.WMLElementList)
        MyBase.New(BaseElementList)
    End Sub

    ''' <summary>
    ''' Keeps only the character styles that the base finds.
    ''' </summary>
    Protected Overrides Sub RefreshCollection()
        MyBase.RefreshCollection()
        Dim TmpColl As New ArrayList
        For Each ws As WMLStyle In FList
            If TypeOf ws Is WMLCharacterStyle Then TmpColl.Add(ws)
        Next
        FList.Clear()
        FList.AddRange(TmpColl)
    End Sub

    Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As WMLCharacterStyle
        Get
            Return DirectCast(FList.Item(Index), WMLCharacterStyle)
        End Get
    End Property

    ''' <summary>
    ''' Create and add a new (empty) character style.
    ''' </summary>
    Public Overloads Function AddNew(ByVal NewStyleID As String) As WMLCharacterStyle
        Return DirectCast(AddNew(WMLStyleType.Character, NewStyleID), WMLCharacterStyle)
    End Function

End Class
