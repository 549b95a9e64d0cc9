' Keeps one attribute of a parent attribute list as its own key/value list, where the attribute's
' value holds pairs split by ";" and, within each pair, by ":". The constructor parses the
' parent's current value into this list. After that, each SetValue writes the re-joined string
' back to the parent under the same attribute name. A flag stops those write-backs while the
' parsing itself calls SetValue.
Imports EncodedStrings

Namespace BaseElements
  <Serializable()>
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
  Public Class WMLCompositeProperty
    Inherits WMLElementAttributeList

    Private fPropertyName As String
    Private FSourceProperties As WMLElementAttributeList
    Private FUpdatingFromXMLString As Boolean = False
    Protected Friend Sub New(ByVal PropName As String, ByVal SourceProps As WMLElementAttributeList)
      MyBase.New()

      fPropertyName = PropName
      FSourceProperties = SourceProps
      ExtractCompositeProperty()
    End Sub

    Protected Sub ExtractCompositeProperty()
      Dim ArrCompositeProps() As String
      Dim ArrPropValue() As String
      Dim propval As String
      Dim delimChars() As Char = {";"c}
      Dim propChars() As Char = {":"c}

      If FSourceProperties.KeyExists(fPropertyName) Then
        FUpdatingFromXMLString = True

        Try
          ' Get the property value
          propval = FSourceProperties.GetValue(fPropertyName)

          ' Split the properties
          ArrCompositeProps = propval.Split(delimChars, StringSplitOptions.RemoveEmptyEntries)

          ' Loop through each sub property
          For Each PropNameValue As String In ArrCompositeProps
            ' Pull out the subproperty and value
            ArrPropValue = PropNameValue.Split(propChars, StringSplitOptions.RemoveEmptyEntries)

            ' Pairs are kept only if splitting gives exactly two parts. Empty parts are dropped by
            ' RemoveEmptyEntries, so "a:" is skipped, and "a:b:c" gives three parts and is also
            ' skipped.
            If ArrPropValue.Length = 2 Then
              ' Set the composite property
              Me.SetValue(ArrPropValue(0), ArrPropValue(1))
            End If
          Next
        Finally
          ' Resetting in Finally means that later edits still reach the parent even if parsing
          ' threw.
          FUpdatingFromXMLString = False
        End Try
      End If
    End Sub

    Protected Friend Overrides Sub SetValue(ByVal Key As String, ByVal Value As String)
      MyBase.SetValue(Key, Value)
      ' Outside parsing, the whole list is re-joined and stored in the parent, so the parent's
      ' attribute always holds the latest string.
      If Not FUpdatingFromXMLString Then
        FSourceProperties.SetValue(fPropertyName, Me.CompositeValue)
      End If

    End Sub

    Protected Friend Overrides Sub Render(ByRef StreamWriter As System.IO.TextWriter)
      StreamWriter.Write(ToString)

    End Sub

    Protected Friend Function CompositeValue() As String
      Dim SB As System.Text.StringBuilder
      Dim MaxIndex As Integer

      ' With no keys MaxIndex is -1, so the result is the empty string.
      MaxIndex = Count() - 1
      If MaxIndex >= 0 Then
        SB = New System.Text.StringBuilder(256)
        For i As Integer = 0 To MaxIndex
          ' Each key is joined to its value by one decoded separator, and pairs are joined by
          ' another, with none after the last pair.
          SB.Append(FKeys(i) + StringDecoder.Decode("OgA=") + FValues(i))
          If i < MaxIndex Then
            SB.Append(StringDecoder.Decode("OwA="))
          End If
        Next

        CompositeValue = SB.ToString()

      Else
        CompositeValue = ""
      End If
    End Function

    Public Overrides Function ToString() As String
      ' Produces the property name, a decoded opening string, the joined value and a decoded
      ' closing string.
      Return fPropertyName + StringDecoder.Decode("PQAiAA==") + CompositeValue() + StringDecoder.Decode("IgA=")
    End Function


  End Class
End Namespace
