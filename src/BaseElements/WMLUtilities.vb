Namespace BaseElements
  Friend Class WMLUtilities
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Escapes the characters that attribute values and text may not hold as they are.
    ''' </summary>
    Public Shared Function WMLEncode(ByVal Text As String) As String
      Return Replace(Replace(Replace(Replace(Text, "&", "&amp;"), "<", "&lt;"), ">", "&gt;"), """", "&quot;")
    End Function

    Public Shared Function WMLDecode(ByVal Text As String) As String
      Return Replace(Replace(Replace(Replace(Text, "&quot;", """"), "&gt;", ">"), "&lt;", "<"), "&amp;", "&")
    End Function
  End Class
End Namespace
