Imports System.Text.RegularExpressions

''' <summary>Each container hands its collection of that kind to WMLCollection.ClearAllCollectionsForElement.</summary>
Public Interface IWMLFontDefContainer
    ''' <summary>
    ''' The implementations shown return a cached collection field, which stays Nothing until its
    ''' property first builds it (WMLHeaderFooter, WMLParagraphFormatting), or return Nothing
    ''' outright (WMLSection).
    ''' </summary>
    Function GetDirectReference() As WMLCollection
End Interface

''' <summary>
''' Implemented by WMLSection and WMLHeaderFooter, whose paragraphs sit directly among their
''' children.
''' </summary>
Public Interface IWMLParagraphContainer
    Function GetDirectReference() As WMLCollection
    ''' <summary>
    ''' With ForceIfNotExists, the implementations shown create a paragraph when none exists;
    ''' otherwise the result can be Nothing.
    ''' </summary>
    ReadOnly Property FirstParagraph(Optional ByVal ForceIfNotExists As Boolean = False) As WMLParagraph
End Interface

''' <summary>
''' FirstSection and LastSection give the two ends of the section sequence.
''' </summary>
Public Interface IWMLSectionCollection
    Function GetDirectReference() As WMLCollection
    ReadOnly Property FirstSection() As WMLSection
    ReadOnly Property LastSection() As WMLSection
End Interface

Public Interface IWMLImageContainer
    Function GetDirectReference() As WMLCollection
End Interface

Public Interface IWMLShapeCollection
    Function GetDirectReference() As WMLCollection
End Interface

''' <summary>
''' FirstTable and LastTable give the two ends of the container's tables.
''' </summary>
Public Interface IWMLTableContainer
    Function GetDirectReference() As WMLCollection
    ReadOnly Property FirstTable() As WMLTable
    ReadOnly Property LastTable() As WMLTable
End Interface

Public Interface IWMLListDefsCollection
    Function GetDirectReference() As WMLCollection
End Interface

''' <summary>
''' LastTextElement gives the final text element of the container.
''' </summary>
Public Interface IWMLTextElementCollection
    Function GetDirectReference() As WMLCollection
    ReadOnly Property LastTextElement() As WMLTextElement
End Interface

Public Interface IWMLSimpleFieldCollection
    Function GetDirectReference() As WMLCollection
End Interface

Public Interface IWMLComplexFieldCollection
    Function GetDirectReference() As WMLCollection
End Interface

Public Interface IWMLParagraphStyleContainer
    Function GetDirectReference() As WMLCollection
End Interface

Public Interface IWMLStyleContainer
    Function GetDirectReference() As WMLCollection
End Interface

Public Interface IWMLTableRowCellContainer
    Function GetDirectReference() As WMLCollection
End Interface

Public Interface IWMLTableRowContainer
    Function GetDirectReference() As WMLCollection
End Interface

Public Interface IWMLTableStyleContainer
    Function GetDirectReference() As WMLCollection
End Interface

Public Interface IWMLTabDefContainer
    Function GetDirectReference() As WMLCollection
End Interface

''' <summary>
''' WMLParagraph implements this by forwarding to ReplaceStrings. The result is the number of
''' replacements, so 0 means the text was left unchanged.
''' </summary>
Public Interface IWMLTextReplacer
    Function ReplaceText(ByVal SearchText As String, ByVal ReplacementText As String, ByVal ReplaceOptions As RegexOptions, ByVal MatchWholeWord As Boolean) As Integer
End Interface
