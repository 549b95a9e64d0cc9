''' <summary>A w:listDef of the document's w:lists.</summary>
<Serializable()> _
Public Class WMLListDef : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:listDef"
    End Sub

    ''' <summary>
    ''' The w:listDefId attribute read as an integer.
    ''' </summary>
    Public ReadOnly Property ID() As Integer
        Get
            Return Properties.GetValueAsInteger("w:listDefId")
        End Get
    End Property

    ''' <summary>
    ''' Only library code may assign an ID. It is stored as a decimal string in w:listDefId.
    ''' </summary>
    Protected Friend Sub SetID(ByVal ID As Integer)
        Properties.SetValue("w:listDefId", ID.ToString)
    End Sub

End Class

''' <summary>
''' The w:lvl element, which holds one level of a list definition.
''' </summary>
<Serializable()> _
Public Class WMLListDefLevel : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:lvl"
    End Sub
End Class

''' <summary>
''' The picture used as a bullet; WMLListBulletPictureCollection gathers these.
''' </summary>
<Serializable()> _
Public Class WMLListBulletPicture : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:listPicBullet"
    End Sub
End Class
