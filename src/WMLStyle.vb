Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>
''' A w:style as read; the style collections give it as a paragraph, character or table style.
''' </summary>
<Serializable()> _
Public Class WMLStyle : Inherits WMLElement

    ''' <summary>
    ''' Used for a style as read, before its kind is known.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>The same style as RawStyle: both share its attributes and children.</summary>
    Protected Sub New(ByVal RawStyle As WMLStyle)
        MyBase.New()
        Properties = RawStyle.Properties
        Children = RawStyle.Children
    End Sub

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:style"
    End Sub

    ''' <summary>
    ''' Overridden here as a plain WMLStyle. The three subclasses do not override it, so any of them
    ''' also reports a plain WMLStyle.
    ''' </summary>
    Protected Friend Overrides Function CreateAnotherInstance() As WMLElement
        Return New WMLStyle
    End Function

    ''' <summary>A copy of the same kind as this style.</summary>
    Protected Friend Overrides Function CloneInternal() As WMLElement
        ' The base clone is handled as a plain style and then wrapped by its w:type. For example,
        ' a style whose w:type is "table" comes back as a WMLTableStyle sharing the clone's
        ' attributes and children.
        Dim lRaw As WMLStyle = MyBase.CloneInternal()
        Select Case lRaw.StyleType
            Case WMLStyleType.Paragraph
                Return New WMLParagraphStyle(lRaw)
            Case WMLStyleType.Character
                Return New WMLCharacterStyle(lRaw)
            Case WMLStyleType.Table
                Return New WMLTableStyle(lRaw)
        End Select
        ' Styles whose type is Undefined come back unwrapped.
        Return lRaw
    End Function

    Public Property StyleID() As String
        Get
            Return Properties.GetValue("w:styleId", "")
        End Get
        Set(ByVal value As String)
            Properties.SetValue("w:styleId", value)
        End Set
    End Property

    ''' <summary>From w:type; Undefined where it names no kind this library knows.</summary>
    Public ReadOnly Property StyleType() As WMLStyleType
        Get
            Return _StyleType
        End Get
    End Property

    Protected Friend Property _StyleType() As WMLStyleType
        Get
            ' Only the exact lowercase values are matched, so "Paragraph" reads as Undefined.
            Select Case Properties.GetValue("w:type", "")
                Case "paragraph" : Return WMLStyleType.Paragraph
                Case "character" : Return WMLStyleType.Character
                Case "table" : Return WMLStyleType.Table
            End Select
            Return WMLStyleType.Undefined
        End Get
        Set(ByVal value As WMLStyleType)
            ' Writes the lowercased enum name. Setting Undefined writes "undefined", which reads
            ' back as Undefined.
            Properties.SetValue("w:type", value.ToString.ToLowerInvariant)
        End Set
    End Property

    Public Property IsDefault() As Boolean
        Get
            ' Only the exact value "on" counts as true. Setting False removes the attribute rather
            ' than writing "off".
            Return Properties.GetValue("w:default", "") = "on"
        End Get
        Set(ByVal value As Boolean)
            If value Then Properties.SetValue("w:default", "on") Else Properties.RemoveProperty("w:default")
        End Set
    End Property

    Public Property StyleFriendlyName() As String
        Get
            ' Returns an empty string when the style has no w:name. The setter creates w:name when
            ' needed.
            Dim lName As WMLElement = Children.GetElementOfType(New _w_name, False, False)
            If lName Is Nothing Then Return ""
            Return lName.Properties.GetValue("w:val", "")
        End Get
        Set(ByVal value As String)
            Children.GetElementOfType(New _w_name, True, True).Properties.SetValue("w:val", value)
        End Set
    End Property

End Class

''' <summary>A paragraph style over a raw style: both share its attributes and children.</summary>
<Serializable()> _
Public Class WMLParagraphStyle : Inherits WMLStyle

    Public Sub New(ByVal RawStyle As WMLStyle)
        MyBase.New(RawStyle)
    End Sub

End Class

<Serializable()> _
Public Class WMLCharacterStyle : Inherits WMLStyle

    Public Sub New(ByVal RawStyle As WMLStyle)
        MyBase.New(RawStyle)
    End Sub

End Class

<Serializable()> _
Public Class WMLTableStyle : Inherits WMLStyle

    Public Sub New(ByVal RawStyle As WMLStyle)
        MyBase.New(RawStyle)
    End Sub

End Class
