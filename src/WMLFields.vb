''' <summary>A w:fldSimple.</summary>
<Serializable()> _
Public Class WMLSimpleField : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:fldSimple"
    End Sub

    ''' <summary>The first word of its w:instr.</summary>
    Public ReadOnly Property FieldName() As String
        Get
            Return Properties.GetValue("w:instr", "").Trim.Split(" "c)(0)
        End Get
    End Property

End Class

''' <summary>A w:fldChar: the begin, separate or end mark of a complex field.</summary>
<Serializable()> _
Public Class WMLComplexField : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:fldChar"
    End Sub
End Class

''' <summary>An aml:annotation; of w:type Word.Bookmark.Start, a bookmark.</summary>
<Serializable()> _
Public Class WMLBookmark : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "aml:annotation"
    End Sub
End Class

<Serializable()> _
Public Class WMLFootNote : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:footnote"
    End Sub
End Class

<Serializable()> _
Public Class WMLBackgroundPicture : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:bgPict"
    End Sub
End Class
