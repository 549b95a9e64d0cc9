' Reads Base64 text into bytes and returns those bytes read as UTF-16 little-endian text.
Imports Bravivel.WordProcessingML
Namespace Global.EncodedStrings
  Friend Class StringDecoder
    Friend Shared Function Decode(ByVal Text As String) As String
      Dim Bytes() As Byte = Convert.FromBase64String(Text)
      Dim Result As String = System.Text.Encoding.Unicode.GetString(Bytes, 0, Bytes.Length)
      Return Result
    End Function
  End Class
End Namespace
