Imports System.Globalization
Imports Bravivel.WordProcessingML.BaseElements.WMLInternal

''' <summary>The document's w:docPr.</summary>
<Serializable()> _
Public Class WMLDocumentSettings : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "w:docPr"
    End Sub

    ''' <summary>
    ''' Reads one attribute of the w:proofState child. Only the exact text clean gives clean, so a
    ''' missing child, a missing attribute or any other value reads as dirty. Passing False for
    ''' creation means a read never adds the element.
    ''' </summary>
    Private Function GetProofingState(ByVal Name As String) As WMLProofingState
        Dim lState As WMLElement = Children.GetElementOfType(New _w_proofState, False, False)
        If lState IsNot Nothing AndAlso lState.Properties.GetValue(Name) = "clean" Then Return WMLProofingState.clean
        Return WMLProofingState.dirty
    End Function

    Private Sub SetProofingState(ByVal Name As String, ByVal Value As WMLProofingState)
        ' Adds w:proofState at the end of the children when it is missing. It then writes the
        ' enum's name (dirty or clean) as the attribute text, which is what GetProofingState
        ' compares against.
        Children.GetElementOfType(New _w_proofState, True, False).Properties.SetValue(Name, Value.ToString)
    End Sub

    ''' <summary>
    ''' Spelling and grammar share the one w:proofState element, each as its own attribute, so
    ''' setting one keeps the other.
    ''' </summary>
    Public Property SpellingErrorsState() As WMLProofingState
        Get
            Return GetProofingState("w:spelling")
        End Get
        Set(ByVal value As WMLProofingState)
            SetProofingState("w:spelling", value)
        End Set
    End Property

    Public Property GrammarErrorsState() As WMLProofingState
        Get
            Return GetProofingState("w:grammar")
        End Get
        Set(ByVal value As WMLProofingState)
            SetProofingState("w:grammar", value)
        End Set
    End Property

    Public Property UseEvenAndOddHeaders() As Boolean
        Get
            ' The flag is on when the child is present. Setting True adds a child only if none
            ' exists, so repeated sets never duplicate it. Setting False removes the first such
            ' child.
            Return HasChild(New _w_evenAndOddHeaders)
        End Get
        Set(ByVal value As Boolean)
            SetChild(New _w_evenAndOddHeaders, value)
        End Set
    End Property

End Class

''' <summary>The document's o:DocumentProperties.</summary>
<Serializable()> _
Public Class WMLDocumentProperties : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "o:DocumentProperties"
    End Sub

    ''' <summary>
    ''' Pairs with SetText below. A missing child reads as an empty string, and reading never adds
    ''' one.
    ''' </summary>
    Private Function GetText(ByVal Template As WMLElement) As String
        Dim lElement As WMLElement = Children.GetElementOfType(Template, False, False)
        If lElement Is Nothing Then Return ""
        Return lElement.InnerText
    End Function

    Private Sub SetText(ByVal Template As WMLElement, ByVal Value As String)
        ' Creates the child at the end when it is absent. Even an empty value therefore leaves the
        ' element in the tree.
        Children.GetElementOfType(Template, True, False).InnerText = Value
    End Sub

    ''' <summary>
    ''' The new instance only names the class searched for. It becomes the child only when no
    ''' element of that class exists yet.
    ''' </summary>
    Public Property Author() As String
        Get
            Return GetText(New _o_Author)
        End Get
        Set(ByVal value As String)
            SetText(New _o_Author, value)
        End Set
    End Property

    Public Property Description() As String
        Get
            Return GetText(New _o_Description)
        End Get
        Set(ByVal value As String)
            SetText(New _o_Description, value)
        End Set
    End Property

    Public Property Keywords() As String
        Get
            Return GetText(New _o_Keywords)
        End Get
        Set(ByVal value As String)
            SetText(New _o_Keywords, value)
        End Set
    End Property

    ''' <summary>The document's o:CustomDocumentProperties, made after this element when missing.</summary>
    Public ReadOnly Property Custom() As WMLDocumentCustomProperties
        Get
            ' Looks among this element's siblings, so the element must already have a parent; when
            ' Parent is Nothing this line throws.
            Dim lCustom As WMLElement = Parent.Children.GetElementOfType(New WMLDocumentCustomProperties, False, False)
            If lCustom Is Nothing Then
                lCustom = New WMLDocumentCustomProperties
                ' Index + 1 puts the new element right after this one. Reading the property can
                ' therefore change the tree, and Insert refreshes the collections held above it.
                Parent.Children.Insert(Index + 1, lCustom)
            End If
            Return lCustom
        End Get
    End Property

End Class

''' <summary>The document's o:CustomDocumentProperties: one element a property, named by its tag.</summary>
<Serializable()> _
Public Class WMLDocumentCustomProperties : Inherits WMLElement

    Protected Overrides Sub SetTagName(ByRef TagName As String)
        TagName = "o:CustomDocumentProperties"
    End Sub

    ''' <summary>The property o:Name, made when missing.</summary>
    Default Public ReadOnly Property Item(ByVal Name As String) As WMLDocumentCustomProperty
        Get
            For Each lElement As WMLElement In Children
                ' The whole tag, prefix included, must match, so the name Client finds o:Client
                ' and the first match wins. Each call returns a new wrapper around the same
                ' element.
                If lElement.TagName = "o:" & Name Then Return New WMLDocumentCustomProperty(lElement)
            Next
            ' An unknown name adds an empty element at the end, so a lookup alone writes the
            ' property into the document.
            Dim lNew As New WMLStandardElement("o:" & Name)
            Children.Add(lNew)
            Return New WMLDocumentCustomProperty(lNew)
        End Get
    End Property

End Class

''' <summary>The value of one custom document property: the text of its element.</summary>
Public Class WMLDocumentCustomProperty

    Private FElement As WMLElement

    Protected Friend Sub New(ByVal Element As WMLElement)
        FElement = Element
    End Sub

    Public Property Value() As String
        Get
            Return FElement.InnerText
        End Get
        Set(ByVal value As String)
            FElement.InnerText = value
        End Set
    End Property

    ''' <summary>The same text as an ISO 8601 date and time.</summary>
    Public Property DateValue() As Date
        Get
            ' Parses with the invariant culture. An empty or unreadable value throws
            ' FormatException rather than giving a default date.
            Return Date.Parse(Value, CultureInfo.InvariantCulture)
        End Get
        Set(ByVal value As Date)
            ' The s format writes the sortable form with no time zone and no fractions of a
            ' second, so those parts are lost on a round trip.
            Me.Value = value.ToString("s", CultureInfo.InvariantCulture)
        End Set
    End Property

End Class
