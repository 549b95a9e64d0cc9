''' <summary>The w:type w:val of a section; the underscore is written as a hyphen.</summary>
Public Enum WMLSectionType
    next_page
    continuous
End Enum

Public Enum WMLStyleType
    Undefined
    Paragraph
    Character
    Table
End Enum

Public Enum WMLProofingState
    dirty
    clean
End Enum

Public Enum WMLUnderline
    ulNone
    ulSingle
End Enum

Public Enum WMLBold
    bdOff
    bdOn
End Enum

Public Enum WMLDocumentWebOpenMode
    attachment
    inBrowser
End Enum

''' <summary>The w:val values of a w:tab.</summary>
Public Enum WMLTabAlignment
    left
    center
    right
    [decimal]
    bar
    clear
    list
End Enum

Public Enum WMLPictureType
    undefined
    image
    other
End Enum

''' <summary>Thrown when a list definition can't be made, as when its ID is taken.</summary>
<Serializable()> _
Public Class WMLExListDefError : Inherits Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

End Class
