''' <summary>A w:font of the document's w:fonts.</summary>
<Serializable()> _
Public Class WMLFontDef : Inherits WMLElement

    ''' <summary>
    ''' The tag name that maps this class to the w:font element.
    ''' </summary>
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:font"
    End Sub

    ''' <summary>
    ''' Reads and writes the w:name attribute. The getter gives an empty string when the attribute
    ''' is absent.
    ''' </summary>
    Public Property Name() As String
        Get
            Return Properties.GetValue("w:name", "")
        End Get
        Set(ByVal value As String)
            Properties.SetValue("w:name", value)
        End Set
    End Property

End Class
