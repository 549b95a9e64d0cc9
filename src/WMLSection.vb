Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>
''' A section of the document body: its paragraphs and tables, and last its w:sectPr.
''' </summary>
<Serializable()> _
Public Class WMLSection : Inherits WMLElement : Implements IWMLParagraphContainer

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "wx:sect"
    End Sub

    ''' <summary>
    ''' Reading this creates a w:sectPr when the section has none.
    ''' </summary>
    Public ReadOnly Property Settings() As WMLSectionSettings
        Get
            Return Children.GetElementOfType(New WMLSectionSettings, True, False)
        End Get
    End Property

    ''' <summary>Puts the w:sectPr last, after what was added since.</summary>
    Protected Friend Sub CheckSectPr()
        ' Reading Settings first ensures a w:sectPr exists. When w:sectPr is not the last child,
        ' for example [p, sectPr, p] with index 1 < 2, it is moved to the end, giving [p, p,
        ' sectPr]. Call this after adding content to the section.
        Dim lSettings As WMLSectionSettings = Settings
        If lSettings.Index < Children.Count - 1 Then
            Children.Remove(lSettings, False)
            Children.Add(lSettings)
        End If
    End Sub

    Public ReadOnly Property FirstParagraph(Optional ByVal ForceIfNotExists As Boolean = False) As WMLParagraph Implements IWMLParagraphContainer.FirstParagraph
        Get
            ' Creates a paragraph only when ForceIfNotExists is set; otherwise the result may be
            ' Nothing.
            Return Children.GetElementOfType(New WMLParagraph, ForceIfNotExists, True)
        End Get
    End Property

    Public ReadOnly Property LastParagraph(Optional ByVal ForceIfNotExists As Boolean = False) As WMLParagraph
        Get
            ' Returns the last of the section's paragraphs. With none and ForceIfNotExists, a new
            ' paragraph is appended to the end of Children, which puts it after any w:sectPr until
            ' CheckSectPr runs.
            Dim lParagraphs As ICollection = Children.GetElementsOfType(New WMLParagraph)
            If lParagraphs IsNot Nothing Then Return CType(lParagraphs, IList)(lParagraphs.Count - 1)
            If Not ForceIfNotExists Then Return Nothing
            Dim lParagraph As New WMLParagraph
            Children.Add(lParagraph)
            Return lParagraph
        End Get
    End Property

    ''' <summary>
    ''' Finds, among the w:sectPr children, the element of the template's kind whose w:type equals
    ''' HeaderType. Going through Settings creates a w:sectPr when it is missing.
    ''' </summary>
    Private Function GetHeaderFooter(ByVal Template As WMLElement, ByVal HeaderType As String) As WMLElement
        Return Settings.Children.GetElementOfType(Template, "w:type", HeaderType, False, True, False)
    End Function

    Public ReadOnly Property PageHeaderFirst() As WMLHeader
        Get
            Return GetHeaderFooter(New WMLHeader, "first")
        End Get
    End Property

    Public ReadOnly Property PageHeaderEven() As WMLHeader
        Get
            Return GetHeaderFooter(New WMLHeader, "even")
        End Get
    End Property

    Public ReadOnly Property PageHeaderDefaultOrOdd() As WMLHeader
        Get
            ' In WordprocessingML, w:type "odd" also serves as the default header used on every
            ' page.
            Return GetHeaderFooter(New WMLHeader, "odd")
        End Get
    End Property

    Public ReadOnly Property PageFooterDefaultOrOdd() As WMLFooter
        Get
            Return GetHeaderFooter(New WMLFooter, "odd")
        End Get
    End Property

    ''' <summary>
    ''' A section keeps no paragraph collection of its own to hand over.
    ''' </summary>
    Private Function GetDirectReference() As WMLCollection Implements IWMLParagraphContainer.GetDirectReference
        Return Nothing
    End Function

End Class

''' <summary>The w:sectPr of a section.</summary>
<Serializable()> _
Public Class WMLSectionSettings : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:sectPr"
    End Sub

    Public Property Type() As WMLSectionType
        Get
            ' Only "continuous" is recognised. Anything else, or a missing w:type, reads as
            ' next_page.
            Dim lType As WMLElement = Children.GetElementOfType(New _w_type, False, False)
            If lType IsNot Nothing AndAlso lType.Properties.GetValue("w:val") = "continuous" Then Return WMLSectionType.continuous
            Return WMLSectionType.next_page
        End Get
        Set(ByVal value As WMLSectionType)
            ' The enum name is written with underscores turned into hyphens, so next_page is
            ' stored as "next-page".
            Children.GetElementOfType(New _w_type, True, False).Properties.SetValue("w:val", value.ToString.Replace("_"c, "-"c))
        End Set
    End Property

    Public Property UsesTitlePage() As Boolean
        Get
            ' True exactly when a w:titlePg child exists, which means the first page of the
            ' section has its own header and footer.
            Return HasChild(New _w_titlePg)
        End Get
        Set(ByVal value As Boolean)
            SetChild(New _w_titlePg, value)
        End Set
    End Property

    ''' <summary>Takes the other section's attributes and a copy of its settings.</summary>
    Public Sub CopyFrom(ByVal Other As WMLSectionSettings)
        ' Children are replaced with clones rather than the other section's own elements, so the
        ' two sections share no child element. Other is left unchanged.
        Properties.CopyFrom(Other.Properties)
        Children.Clear()
        For Each lChild As WMLElement In Other.Children
            Children.Add(lChild.CloneInternal)
        Next
    End Sub

End Class

''' <summary>What a page header and a page footer share: the paragraphs they hold.</summary>
<Serializable()> _
Public MustInherit Class WMLHeaderFooter : Inherits WMLElement : Implements IWMLParagraphContainer

    ''' <summary>
    ''' Cached collection, built on the first read of Paragraphs. GetDirectReference returns this
    ''' field.
    ''' </summary>
    Private _Paragraphs As WMLParagraphCollection

    Public ReadOnly Property Paragraphs() As WMLParagraphCollection
        Get
            If _Paragraphs Is Nothing Then _Paragraphs = New WMLParagraphCollection(Children, False)
            Return _Paragraphs
        End Get
    End Property

    Public ReadOnly Property FirstParagraph(Optional ByVal ForceIfNotExists As Boolean = False) As WMLParagraph Implements IWMLParagraphContainer.FirstParagraph
        Get
            Return Children.GetElementOfType(New WMLParagraph, ForceIfNotExists, True)
        End Get
    End Property

    Private Function GetDirectReference() As WMLCollection Implements IWMLParagraphContainer.GetDirectReference
        ' Returns Nothing until Paragraphs has been read once.
        Return _Paragraphs
    End Function

End Class

<Serializable()> _
Public Class WMLHeader : Inherits WMLHeaderFooter

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:hdr"
    End Sub

End Class

<Serializable()> _
Public Class WMLFooter : Inherits WMLHeaderFooter

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:ftr"
    End Sub

End Class

<Serializable()> _
Public Class WMLPageSize : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:pgSz"
    End Sub
End Class

<Serializable()> _
Public Class WMLPageMargins : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:pgMar"
    End Sub
End Class

<Serializable()> _
Public Class WMLPageBorders : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:pgBorders"
    End Sub
End Class

<Serializable()> _
Public Class WMLSectionColumns : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:cols"
    End Sub
End Class

<Serializable()> _
Public Class WMLSectionColumn : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:col"
    End Sub
End Class
