Option Strict On

Imports Bravivel.WordProcessingML.BaseElements

#Region "WMLRaw"
#End Region

#Region "WMLSectionProperties"
#End Region


#Region "WMLObject"
#End Region

#Region "WMLPicture"
#End Region

#Region "WMLHyperLink"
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
