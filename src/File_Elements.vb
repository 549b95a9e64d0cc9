Option Strict On

Imports Bravivel.WordProcessingML.BaseElements

#Region "WMLRaw"
#End Region

#Region "WMLSectionProperties"
#End Region


#Region "WMLObject"
#End Region

#Region "WMLPicture"
''' <summary>
''' A w:pict: an image where it holds v:imagedata, else a shape or other drawing.
''' </summary>
<Serializable()> _
Public Class WMLPicture : Inherits WMLElement

    ''' <summary>
    ''' Set at construction; undefined leaves the PictureType getter to work the type out from the
    ''' children on each read.
    ''' </summary>
    Private FPictureType As WMLPictureType

    Public Sub New()
        ' Parameterless construction passes undefined on, so the type is worked out from content
        ' later.
        Me.New(WMLPictureType.undefined)
    End Sub

    Public Sub New(ByVal PictureType As WMLPictureType)
        MyBase.New()
        FPictureType = PictureType
    End Sub

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:pict"
    End Sub

    ''' <summary>Undefined is worked out from the content.</summary>
    Public ReadOnly Property PictureType() As WMLPictureType
        Get
            If FPictureType <> WMLPictureType.undefined Then Return FPictureType
            ' GetElementOfTypeRecursive is used, so a v:imagedata nested below the w:pict, not
            ' only a direct child, makes it an image.
            If Children.GetElementOfTypeRecursive(New WMLInternal._v_imagedata) IsNot Nothing Then Return WMLPictureType.image
            ' For example, a w:pict built with the parameterless constructor that holds a shape
            ' but no v:imagedata reports other.
            Return WMLPictureType.other
        End Get
    End Property

End Class
#End Region

#Region "WMLHyperLink"
''' <summary>
''' A w:hlink: the run that shows its text, and where it leads.
''' </summary>
<Serializable()> _
Public Class WMLHyperlink : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:hlink"
    End Sub

    ''' <summary>
    ''' The run child of the hyperlink; SetHyperlinkText and TextFormatting both go through it, so
    ''' they act on the same run.
    ''' </summary>
    Private ReadOnly Property TextRun() As WMLElement
        Get
            Return Children.GetElementOfType(New WMLRunElement, True, False)
        End Get
    End Property

    Public Sub SetHyperlinkText(ByVal Text As String)
        ' Replaces the text of that run, which is what the link shows; the destination in HRef is
        ' untouched.
        Dim lText As WMLTextElement = CType(TextRun.Children.GetElementOfType(New WMLTextElement, True, False), WMLTextElement)
        lText.Text = Text
    End Sub

    Public Property HRef() As String
        Get
            ' The destination is held as the w:dest value in Properties, not as a child element.
            Return Properties.GetValue("w:dest")
        End Get
        Set(ByVal value As String)
            Properties.SetValue("w:dest", value)
        End Set
    End Property

    Public Property ScreenTooltip() As String
        Get
            Return Properties.GetValue("w:screenTip")
        End Get
        Set(ByVal value As String)
            Properties.SetValue("w:screenTip", value)
        End Set
    End Property

    Public ReadOnly Property TextFormatting() As WMLCharacterFormatting
        Get
            ' Read from the same run whose text SetHyperlinkText sets, so it is the formatting of
            ' the visible link text.
            Return CType(TextRun.Children.GetElementOfType(New WMLCharacterFormatting, True, True), WMLCharacterFormatting)
        End Get
    End Property

End Class
#End Region

#Region "WMLElementFlag"
#End Region

#Region "WMLPositionTab"
#End Region

#Region "WMLBarTab"
#End Region

#Region "WMLFieldCharacter"
#End Region

#Region "WMLInstructionText"
#End Region

#Region "WMLParagraphMark"
#End Region

#Region "WMLColumnBreak"
#End Region

#Region "WMLFootnoteReference"
#End Region

#Region "WMLEndNoteReference"
#End Region
