Imports Bravivel.WordProcessingML.BaseElements.WMLInternal
Imports System.Text.RegularExpressions

''' <summary>
''' Specifies a paragraph collection.
''' </summary>
<Serializable()> _
Public Class WMLParagraphCollection
    Inherits WMLCollection
    Implements IWMLTextReplacer

    Private SectionRetrieve As Boolean = False

#Region " New "
    ''' <summary>
    ''' Initializes the paragraph collection.
    ''' </summary>
    ''' <param name="RetrieveFromSections">If <b>True</b> only the paragraphs from all sections of the main document text will be included in the collection, otherwise all paragraphs will be included.</param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal BaseElementList As BaseElements.WMLElementList, ByVal RetrieveFromSections As Boolean)
        SectionRetrieve = RetrieveFromSections
        Me.BaseElements = BaseElementList
        RefreshCollection()
    End Sub

    ''' <summary>
    ''' Initializes the paragraph collection.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub New()
    End Sub
#End Region

#Region " List "

    ''' <summary>
    ''' Create an empty paragraph and add it to the collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Function AddNew(Optional ByVal StartNewPage As Boolean = False) As WMLParagraph
        Dim p As New WMLParagraph
        Me.Add(p)
        If StartNewPage = True Then
            p.Formatting.StartOnNewPage = True
        End If
        Return p
    End Function

    ''' <summary>
    ''' Adds a paragraph to the collection.
    ''' </summary>
    ''' <param name="Paragraph">Paragraph to be added.</param>
    ''' <remarks></remarks>
    Public Overridable Sub Add(ByVal Paragraph As WMLParagraph)
        BaseAdd(Paragraph)
    End Sub

    ''' <summary>
    ''' Inserts a paragraph at the specified index.
    ''' </summary>
    ''' <param name="Index">Position at which paragraph will be inserted.</param>
    ''' <param name="Paragraph">Paragraph to be inserted.</param>
    ''' <remarks></remarks>
    Public Overridable Sub Insert(ByVal Index As Integer, ByVal Paragraph As WMLParagraph)
        BaseInsert(Index, Paragraph)
    End Sub

    ''' <summary>
    ''' Returns a paragraph at the specified index.
    ''' </summary>
    ''' <remarks></remarks>
    Default Public Overridable ReadOnly Property Item(ByVal Index As Integer) As WMLParagraph
        Get
            Return CType(FList.Item(Index), WMLParagraph)
        End Get
    End Property
    ''' <summary>
    ''' Retrieves the paragraphs from the specified element list.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub RetrieveSubSectionsAndParagraphs(ByVal BaseElems As BaseElements.WMLElementList)
        Dim pp As New WMLParagraph
        If SectionRetrieve = True Then
            Dim rv, x As System.Collections.ICollection
            rv = BaseElems.GetElementsOfType(New WMLSection)
            If rv IsNot Nothing Then
                Dim el As WMLElement
                For Each el In rv
                    x = el.Children.GetElementsOfType(pp)
                    If x IsNot Nothing Then
                        Me.FList.AddRange(x)
                    End If
                Next
            End If
        Else
            Dim x As System.Collections.ICollection
            x = BaseElems.GetElementsOfType(pp)
            If x IsNot Nothing Then
                Me.FList.AddRange(x)
            End If
        End If
    End Sub
#End Region

#Region " Other Methods "

    Public Function ReplaceText(ByVal SearchText As String, ByVal ReplacementText As String, ByVal ReplaceOptions As RegexOptions, ByVal MatchWholeWord As Boolean) As Integer Implements IWMLTextReplacer.ReplaceText
        Dim total As Integer = 0
        For Each wp As WMLParagraph In FList
            total += wp.ReplaceText(SearchText, ReplacementText, ReplaceOptions, MatchWholeWord)
        Next
        Return total
    End Function

    Public Function GetListParagraphs(ByVal ListDefinitionID As Integer, ByVal StartIndex As Integer) As WMLParagraph()
        Dim listArray As ArrayList = New ArrayList()

        Dim tIndex As Integer = 0
        Dim pStarted As Boolean = False
        For Each p As WMLParagraph In FList
            'check index
            If tIndex >= StartIndex Then
                'check if this is the list:
                If p.ListItemProperties.ListDefinitionID = ListDefinitionID Then
                    listArray.Add(p)
                    pStarted = True
                ElseIf pStarted Then
                    'we found another list so exit this for/next
                    Exit For
                End If
            End If
            tIndex += 1
        Next
        Return DirectCast(listArray.ToArray(GetType(WMLParagraph)), WMLParagraph())
    End Function

#End Region

#Region " Overrides "


    ''' <summary>
    ''' Refreshes the contents of the collection.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RefreshCollection()
        RetrieveSubSectionsAndParagraphs(Me.BaseElements)
    End Sub

    ''' <summary>
    ''' Returns a collection with the specified element.
    ''' </summary>
    Protected Overrides Function TryGetCollectionOfElementsType(ByVal CheckElementForCollection As WMLElement) As WMLCollection
        If TypeOf CheckElementForCollection Is IWMLParagraphContainer Then
            Return DirectCast(CheckElementForCollection, IWMLParagraphContainer).GetDirectReference
        End If
        Return Nothing
    End Function

#End Region

End Class
