Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Bravivel.WordProcessingML.BaseElements

''' <summary>
''' The base of every element of the tree: a tag, its attributes, its text and its child elements.
''' </summary>
<Serializable()> _
Public MustInherit Class WMLElement

    Protected Friend Properties As WMLElementAttributeList
    Protected Friend Children As WMLElementList
    Protected Friend TagName As String
    Protected Friend InnerText As String = ""
    Friend FParent As WMLElement

    Protected Friend Shared LicenseChecked As Boolean = False

    Public Sub New()
        MyBase.New()
        Properties = New WMLElementAttributeList
        Children = New WMLElementList(Me)
        SetTagName(TagName)
    End Sub

    ''' <summary>
    ''' The classes of BaseElements.WMLInternal take their tag from their name: _w_rStyle is w:rStyle.
    ''' </summary>
    Protected Overridable Sub SetTagName(ByRef TagName As String)
        Dim lName As String = Me.GetType.Name.Substring(1)
        Dim lSplit As Integer = lName.IndexOf("_"c)
        TagName = lName.Substring(0, lSplit) & ":" & lName.Substring(lSplit + 1)
    End Sub

    Protected Friend Overridable Function CreateAnotherInstance() As WMLElement
        Return CType(Activator.CreateInstance(Me.GetType, True), WMLElement)
    End Function

    Protected Friend ReadOnly Property Parent() As WMLElement
        Get
            Return FParent
        End Get
    End Property

    Protected Friend ReadOnly Property Index() As Integer
        Get
            If FParent Is Nothing Then Return -1
            Return FParent.Children.IndexOf(Me)
        End Get
    End Property

    ''' <summary>
    ''' The nearest paragraph among this element and its ancestors.
    ''' </summary>
    Protected Friend ReadOnly Property _paragraph() As WMLParagraph
        Get
            Return Nearest(GetType(WMLParagraph))
        End Get
    End Property

    ''' <summary>The nearest element of that type among this element and its ancestors, or Nothing.</summary>
    Friend Function Nearest(ByVal ElementType As Type) As WMLElement
        Dim lElement As WMLElement = Me
        Do While lElement IsNot Nothing AndAlso Not ElementType.IsInstanceOfType(lElement)
            lElement = lElement.FParent
        Loop
        Return lElement
    End Function

    Public Overridable Sub Remove()
        If FParent IsNot Nothing Then FParent.Children.Remove(Me, True)
    End Sub

    Protected Friend Overridable Function CloneInternal() As WMLElement
        Dim lClone As WMLElement = CreateAnotherInstance()
        lClone.Properties.CopyFrom(Properties)
        lClone.InnerText = InnerText
        For Each lChild As WMLElement In Children
            lClone.Children.Add(lChild.CloneInternal)
        Next
        Return lClone
    End Function

    Public Function Clone() As WMLElement
        Return CloneInternal()
    End Function

    Protected Overridable Sub PreRender()
    End Sub

    Protected Friend Overridable Sub Render(ByVal StreamWriter As TextWriter)
        PreRender()
        StreamWriter.Write("<" & TagName)
        Properties.Render(StreamWriter)
        If Children.Count = 0 AndAlso String.IsNullOrEmpty(InnerText) Then
            StreamWriter.Write("/>")
            Return
        End If
        StreamWriter.Write(">" & WMLUtilities.WMLEncode(InnerText))
        For Each lChild As WMLElement In Children
            lChild.Render(StreamWriter)
        Next
        StreamWriter.Write("</" & TagName & ">")
    End Sub

    ''' <summary>
    ''' Writes UTF-8 without a byte order mark and leaves the stream open.
    ''' </summary>
    Protected Friend Sub Render(ByVal Stream As Stream)
        Dim lWriter As New StreamWriter(Stream, New UTF8Encoding(False), 65536)
        Render(lWriter)
        lWriter.Flush()
    End Sub

    ''' <summary>A flag child, such as w:titlePg, on when present.</summary>
    Friend Function HasChild(ByVal Template As WMLElement) As Boolean
        Return Children.GetElementOfType(Template, False, False) IsNot Nothing
    End Function

    Friend Sub SetChild(ByVal Template As WMLElement, ByVal Value As Boolean)
        Dim lChild As WMLElement = Children.GetElementOfType(Template, Value, False)
        If Not Value AndAlso lChild IsNot Nothing Then lChild.Remove()
    End Sub

    Protected Friend Function GetElementCountRecur() As Long
        Dim lCount As Long = Children.Count
        For Each lChild As WMLElement In Children
            lCount += lChild.GetElementCountRecur()
        Next
        Return lCount
    End Function

    Protected Friend Function ReplaceStrings(ByVal SearchText As String, ByVal ReplacementText As String, ByVal ReplaceOptions As RegexOptions, ByVal MatchWholeWord As Boolean) As Integer
        Dim lTotal As Integer = 0
        Dim lTextElements As ICollection = Children.GetElementsOfTypeRecursive(New WMLTextElement)
        If lTextElements IsNot Nothing Then
            For Each lTextElement As WMLTextElement In lTextElements
                lTotal += lTextElement.ReplaceText(SearchText, ReplacementText, ReplaceOptions, MatchWholeWord)
            Next
        End If
        Return lTotal
    End Function

    ''' <summary>
    ''' True only while serving an HTTP request that is local.
    ''' </summary>
    Protected Friend Shared Function IslocalRequest() As Boolean
        Dim lContext As System.Web.HttpContext = System.Web.HttpContext.Current
        Return lContext IsNot Nothing AndAlso lContext.Request.IsLocal
    End Function

    ''' <summary>
    ''' The library has no licence key: the check records that it ran, and every rendered document
    ''' stays the unlicensed demo with its notes.
    ''' </summary>
    Protected Friend Shared Sub CheckLicense()
        LicenseChecked = True
    End Sub

End Class

''' <summary>
''' An element of a tag that no class holds; it keeps the tag it was made with.
''' </summary>
<Serializable()> _
Public Class WMLStandardElement : Inherits WMLElement

    Public Sub New(ByVal TagName As String)
        MyBase.New()
        Me.TagName = TagName
    End Sub

    Protected Overrides Sub SetTagName(ByRef TagName As String)
    End Sub

    Protected Friend Overrides Function CreateAnotherInstance() As WMLElement
        Return New WMLStandardElement(TagName)
    End Function

End Class
