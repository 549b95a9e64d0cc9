Imports System.Text.RegularExpressions
Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>A paragraph: its w:pPr, then its runs.</summary>
<Serializable()> _
Public Class WMLParagraph : Inherits WMLElement : Implements IWMLTextReplacer

    ''' <summary>
    ''' Cached collection, built on the first read of Hyperlinks.
    ''' </summary>
    Private _Hyperlinks As WMLHyperlinkCollection

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:p"
    End Sub

    ''' <summary>
    ''' Reading this creates a w:pPr when the paragraph has none, so a mere read can change the
    ''' document.
    ''' </summary>
    Public ReadOnly Property Formatting() As WMLParagraphFormatting
        Get
            Return Children.GetElementOfType(New WMLParagraphFormatting, True, True)
        End Get
    End Property

    ''' <summary>
    ''' Creates both w:pPr and w:listPr when missing, even on a read.
    ''' </summary>
    Public ReadOnly Property ListItemProperties() As WMLListProperties
        Get
            Return Formatting.Children.GetElementOfType(New WMLListProperties, True, False)
        End Get
    End Property

    Public ReadOnly Property Hyperlinks() As WMLHyperlinkCollection
        Get
            ' Built once over Children and then reused. Its RefreshCollection runs only in the
            ' constructor, so hyperlinks present at that moment are the ones it reads in.
            If _Hyperlinks Is Nothing Then _Hyperlinks = New WMLHyperlinkCollection(Children)
            Return _Hyperlinks
        End Get
    End Property

    ''' <summary>
    ''' Adds a run holding the text; with PreserveSpace the document keeps the spaces of its text.
    ''' </summary>
    Public Function AddTextElement(ByVal Text As String, ByVal PreserveSpace As Boolean) As WMLTextElement
        ' Builds a new w:r holding one w:t and appends it after the existing children. The caller
        ' receives the w:t and can format it through its Formatting.
        Dim lRun As New WMLRunElement
        Dim lText As New WMLTextElement
        lText.Text = Text
        lRun.Children.Add(lText)
        Children.Add(lRun)
        ' The space setting is applied to the nearest WMLDocument ancestor, so it covers the whole
        ' document rather than this run. When no such ancestor is found, nothing is set.
        If PreserveSpace Then
            Dim lDocument As WMLDocument = Nearest(GetType(WMLDocument))
            If lDocument IsNot Nothing Then lDocument.PreserveXMLSpace()
        End If
        Return lText
    End Function

    ''' <summary>
    ''' Appends a run holding a w:br: a line break inside this paragraph, not a new paragraph.
    ''' </summary>
    Public Sub NewLine()
        Dim lRun As New WMLRunElement
        lRun.Children.Add(New WMLBreak)
        Children.Add(lRun)
    End Sub

    ''' <summary>
    ''' Passes all arguments to the inherited ReplaceStrings and returns its count.
    ''' </summary>
    Public Function ReplaceText(ByVal SearchText As String, ByVal ReplacementText As String, ByVal ReplaceOptions As RegexOptions, ByVal MatchWholeWord As Boolean) As Integer Implements IWMLTextReplacer.ReplaceText
        Return ReplaceStrings(SearchText, ReplacementText, ReplaceOptions, MatchWholeWord)
    End Function

End Class

<Serializable()> _
Public Class WMLParagraphFormatting : Inherits WMLElement : Implements IWMLTabDefContainer

    ''' <summary>
    ''' Cached tab collection, built on the first read of Tabs. GetDirectReference returns this
    ''' field.
    ''' </summary>
    Private _Tabs As WMLTabs

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:pPr"
    End Sub

    ''' <summary>
    ''' True exactly when a w:pageBreakBefore child exists. The setter passes the flag to SetChild.
    ''' </summary>
    Public Property StartOnNewPage() As Boolean
        Get
            Return HasChild(New _w_pageBreakBefore)
        End Get
        Set(ByVal value As Boolean)
            SetChild(New _w_pageBreakBefore, value)
        End Set
    End Property

    Public ReadOnly Property Tabs() As WMLTabs
        Get
            ' Creates w:tabs when missing, then wraps its children. The wrapper is cached, so
            ' later reads return the same object.
            If _Tabs Is Nothing Then _Tabs = New WMLTabs(Children.GetElementOfType(New _w_tabs, True, False).Children)
            Return _Tabs
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing until Tabs has been read once.
    ''' </summary>
    Private Function GetDirectReference() As WMLCollection Implements IWMLTabDefContainer.GetDirectReference
        Return _Tabs
    End Function

End Class

<Serializable()> _
Public Class WMLRunElement : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:r"
    End Sub
End Class

''' <summary>The text of a run.</summary>
<Serializable()> _
Public Class WMLTextElement : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:t"
    End Sub

    ''' <summary>
    ''' Maps directly to the element's InnerText.
    ''' </summary>
    Public Property Text() As String
        Get
            Return InnerText
        End Get
        Set(ByVal value As String)
            InnerText = value
        End Set
    End Property

    ''' <summary>The w:rPr of its run.</summary>
    Public ReadOnly Property Formatting() As WMLCharacterFormatting
        Get
            ' Works through Parent, the w:r holding this text, so it needs the element to be
            ' inside a run. Reading it creates a w:rPr in that run when the run has none.
            Return Parent.Children.GetElementOfType(New WMLCharacterFormatting, True, True)
        End Get
    End Property

    ''' <summary>Replaces each match of SearchText; MatchWholeWord matches only at word bounds.</summary>
    Public Function ReplaceText(ByVal SearchText As String, ByVal ReplacementText As String, ByVal ReplaceOptions As RegexOptions, ByVal MatchWholeWord As Boolean) As Integer
        ' SearchText is used as a regular expression pattern and is not escaped, so characters
        ' such as . or ( keep their pattern meaning.
        Dim lPattern As String = SearchText
        ' With \b on both sides, "cat" matches "cat" in "cat catalog" but not the start of
        ' "catalog": 1 match, 1 replacement.
        If MatchWholeWord Then lPattern = "\b" & lPattern & "\b"
        Dim lRegex As New Regex(lPattern, ReplaceOptions)
        ' Counts matches before replacing. Text is rewritten only when there is at least one
        ' match. ReplacementText goes through Regex.Replace, so $ substitutions such as $1 work.
        Dim lCount As Integer = lRegex.Matches(Text).Count
        If lCount > 0 Then Text = lRegex.Replace(Text, ReplacementText)
        Return lCount
    End Function

    ''' <summary>
    ''' Splits its run so that each match of TextToMatch stands in a run of its own, with the same
    ''' formatting; returns the text elements of the matches.
    ''' </summary>
    Public Function ConvertTextToTextElement(ByVal TextToMatch As String, ByVal MatchCaseSensitive As Boolean) As WMLTextElement()
        ' Case-insensitive unless MatchCaseSensitive is set.
        Dim lOptions As RegexOptions = RegexOptions.None
        If Not MatchCaseSensitive Then lOptions = RegexOptions.IgnoreCase
        Dim lPieces As New ArrayList
        Dim lMatched As New ArrayList
        Dim lPosition As Integer = 0
        ' TextToMatch is escaped, so it matches literally. For "Hi Bob!" and "Bob" the pieces
        ' become "Hi ", "Bob", "!", with index 1 recorded as a match. An empty TextToMatch matches
        ' at every position, so each character gets its own piece, with empty matched pieces
        ' around it.
        For Each lMatch As Match In Regex.Matches(Text, Regex.Escape(TextToMatch), lOptions)
            ' Keeps any text between the previous match and this one as a non-matching piece.
            If lMatch.Index > lPosition Then lPieces.Add(Text.Substring(lPosition, lMatch.Index - lPosition))
            ' Records which piece index is a match, before that piece is added.
            lMatched.Add(lPieces.Count)
            lPieces.Add(lMatch.Value)
            lPosition = lMatch.Index + lMatch.Length
        Next
        ' The text after the last match becomes the final piece.
        If lPosition < Text.Length Then lPieces.Add(Text.Substring(lPosition))
        Dim lResult As New ArrayList
        ' Without a match nothing changes and an empty array is returned.
        If lMatched.Count = 0 Then Return lResult.ToArray(GetType(WMLTextElement))
        ' Parent is assumed to be the w:r holding this text.
        Dim lRun As WMLElement = Parent
        Dim lFollowing As New ArrayList
        ' Collects the run's children that come after this w:t. They are moved to the last new run
        ' at the end, so they still follow the text in document order.
        For I As Integer = Index + 1 To lRun.Children.Count - 1
            lFollowing.Add(lRun.Children(I))
        Next
        ' The run's existing w:rPr, which is not created when missing. Each new run gets a clone
        ' of it, so the split pieces keep the original look.
        Dim lFormatting As WMLElement = lRun.Children.GetElementOfType(New WMLCharacterFormatting, False, False)
        Dim lLastRun As WMLElement = lRun
        ' This element keeps the first piece. When the text starts with a match, that piece is a
        ' match and this element is the first result.
        Text = lPieces(0)
        If lMatched.Contains(0) Then lResult.Add(Me)
        For I As Integer = 1 To lPieces.Count - 1
            Dim lNewRun As New WMLRunElement
            If lFormatting IsNot Nothing Then lNewRun.Children.Add(lFormatting.CloneInternal)
            Dim lNewText As New WMLTextElement
            lNewText.Text = lPieces(I)
            lNewRun.Children.Add(lNewText)
            ' Each new run is inserted right after the one made before it, so the pieces keep
            ' their order. In the "Hi Bob!" example this gives the runs "Hi ", "Bob" and "!", and
            ' only "Bob" is returned.
            lLastRun.Parent.Children.Insert(lLastRun.Index + 1, lNewRun)
            lLastRun = lNewRun
            If lMatched.Contains(I) Then lResult.Add(lNewText)
        Next
        ' Moves the collected trailing children into the final run: each is first detached from
        ' the original run, then appended.
        For Each lElement As WMLElement In lFollowing
            lElement.Remove()
            lLastRun.Children.Add(lElement)
        Next
        Return lResult.ToArray(GetType(WMLTextElement))
    End Function

End Class

''' <summary>The w:rPr of a run.</summary>
<Serializable()> _
Public Class WMLCharacterFormatting : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:rPr"
    End Sub

    ''' <summary>In points; w:sz holds half-points.</summary>
    Public Property FontSize() As Single
        Get
            ' w:sz holds half-points. The value 0 means no size is set. For example, a w:val of 21
            ' reads as 10.5.
            Dim lSize As WMLElement = Children.GetElementOfType(New _w_sz, False, False)
            If lSize Is Nothing Then Return 0
            Return lSize.Properties.GetValueAsInteger("w:val") / 2
        End Get
        Set(ByVal value As Single)
            ' CInt rounds halves to even. So 10.25 pt gives 20.5, which is stored as 20
            ' half-points and reads back as 10.
            Children.GetElementOfType(New _w_sz, True, False).Properties.SetValue("w:val", CInt(value * 2).ToString)
        End Set
    End Property

    Public Property Bold() As WMLBold
        Get
            ' Read from the presence of w:b alone; its w:val is not consulted.
            If HasChild(New _w_b) Then Return WMLBold.bdOn
            Return WMLBold.bdOff
        End Get
        Set(ByVal value As WMLBold)
            SetChild(New _w_b, value = WMLBold.bdOn)
        End Set
    End Property

    ''' <summary>
    ''' Any w:u reads as ulSingle. Setting any value other than ulSingle passes False to SetChild.
    ''' </summary>
    Public Property Underline() As WMLUnderline
        Get
            If HasChild(New _w_u) Then Return WMLUnderline.ulSingle
            Return WMLUnderline.ulNone
        End Get
        Set(ByVal value As WMLUnderline)
            SetChild(New _w_u, value = WMLUnderline.ulSingle)
            ' After SetChild has supplied the w:u, its w:val is set to "single".
            If value = WMLUnderline.ulSingle Then Children.GetElementOfType(New _w_u, False, False).Properties.SetValue("w:val", "single")
        End Set
    End Property

    Public ReadOnly Property Color() As WMLColor
        Get
            ' Reading this creates a w:color element when the run has none.
            Return Children.GetElementOfType(New WMLColor, True, False)
        End Get
    End Property

End Class

<Serializable()> _
Public Class WMLColor : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:color"
    End Sub

    ''' <summary>w:val as RRGGBB; any other value reads as Color.Empty.</summary>
    Public Property Value() As System.Drawing.Color
        Get
            Dim lValue As Integer
            ' For "FF0000", the parse gives 16711680. FromArgb(Integer) would give an alpha of 0,
            ' so the outer FromArgb forces an alpha of 255. A non-hex w:val such as "auto" fails
            ' the parse.
            If Integer.TryParse(Properties.GetValue("w:val", ""), Globalization.NumberStyles.HexNumber, Nothing, lValue) Then
                Return System.Drawing.Color.FromArgb(255, System.Drawing.Color.FromArgb(lValue))
            End If
            Return System.Drawing.Color.Empty
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' Writes two hex digits each for R, G and B, and drops the alpha. Color.Empty has R, G
            ' and B at 0 and is written as "000000".
            Properties.SetValue("w:val", value.R.ToString("X2") & value.G.ToString("X2") & value.B.ToString("X2"))
        End Set
    End Property

End Class

''' <summary>A tab stop in w:tabs (or a tab character in a run).</summary>
<Serializable()> _
Public Class WMLTab : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:tab"
    End Sub

    Public Property Alignment() As WMLTabAlignment
        Get
            ' w:val must spell a WMLTabAlignment member exactly, case included; otherwise
            ' Enum.Parse throws. A missing w:val is parsed as "left".
            Return [Enum].Parse(GetType(WMLTabAlignment), Properties.GetValue("w:val", "left"))
        End Get
        Set(ByVal value As WMLTabAlignment)
            Properties.SetValue("w:val", value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' The tab's w:pos in twips, which are twentieths of a point: 720 twips is half an inch.
    ''' </summary>
    Public Property PositionTwips() As Integer
        Get
            Return Properties.GetValueAsInteger("w:pos")
        End Get
        Set(ByVal value As Integer)
            Properties.SetValue("w:pos", value.ToString)
        End Set
    End Property

End Class

<Serializable()> _
Public Class WMLBreak : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:br"
    End Sub
End Class

''' <summary>The w:listPr of a paragraph.</summary>
<Serializable()> _
Public Class WMLListProperties : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:listPr"
    End Sub

    ''' <summary>The list (w:ilfo) of the paragraph; 0 where it is in none.</summary>
    Public Property ListDefinitionID() As Integer
        Get
            ' Returns 0 when no w:ilfo child exists. The setter creates w:ilfo when needed.
            Dim lList As WMLElement = Children.GetElementOfType(New _w_ilfo, False, False)
            If lList Is Nothing Then Return 0
            Return lList.Properties.GetValueAsInteger("w:val")
        End Get
        Set(ByVal value As Integer)
            Children.GetElementOfType(New _w_ilfo, True, False).Properties.SetValue("w:val", value.ToString)
        End Set
    End Property

End Class

<Serializable()> _
Public Class WMLParagraphBorders : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:pBdr"
    End Sub
End Class

<Serializable()> _
Public Class WMLShadingAndColor : Inherits WMLElement
    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:shd"
    End Sub
End Class
