' Stores an element's attributes as two parallel string collections, keys and values, and keeps
' them index-aligned on every add, set, remove and copy. A third, lazily built list can hold, at
' the same index, a WMLCompositeProperty that reads that attribute as sub-key/value pairs. Any
' SetValue on a key empties that key's slot, so the next composite read reparses the current
' string. The attributes are filled from an XmlReader or an XmlNode and written out by Render.
Imports System.Xml
Imports System.Collections
Imports System.Collections.Specialized
Imports EncodedStrings

Namespace BaseElements
  <Serializable()>
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
  Public Class WMLElementAttributeList
    Protected FKeys As StringCollection
    Protected FValues As StringCollection
    ''' <summary>
    ''' Stays Nothing until a composite accessor needs it. Once built, it has one slot per key, and
    ''' Nothing means no parsed composite exists yet for that key.
    ''' </summary>
    Protected FCompositeProperties As ArrayList
    Protected Friend Sub New()
      MyBase.New()

      FKeys = New System.Collections.Specialized.StringCollection
      FValues = New System.Collections.Specialized.StringCollection
    End Sub

    Protected Friend Function Count() As Integer
      Count = FKeys.Count
    End Function

    Protected Friend Sub CopyFrom(ByVal AttList As WMLElementAttributeList)
      Dim akey As String

      Me.FKeys.Clear()
      Me.FValues.Clear()
      ' Cached composites point back at the list they were parsed from, so the cache is dropped
      ' here. GetCompPropStore rebuilds it at the copied key count.
      Me.FCompositeProperties = Nothing

      ' Keys and values are copied in their existing order, so index i still pairs the same key
      ' and value. A null AttList throws here.
      With AttList.FKeys.GetEnumerator()
        While .MoveNext()
          akey = .Current

          Me.FKeys.Add(akey)
        End While
      End With

      With AttList.FValues.GetEnumerator()
        While .MoveNext()
          akey = .Current

          Me.FValues.Add(akey)
        End While
      End With
    End Sub

    Protected Friend Function Contains(ByVal Key As String) As Boolean
      Contains = (Me.FKeys.IndexOf(Key) >= 0)
    End Function

    Protected Friend Overridable Sub SetValue(ByVal Key As String, ByVal Value As String)
      Dim index As Integer

      ' Keys match exactly and case-sensitively through IndexOf. A new key is appended and gets a
      ' matching empty cache slot, so all three lists keep the same length.
      index = FKeys.IndexOf(Key)
      If index >= 0 Then
        FValues(index) = Value
        If FCompositeProperties IsNot Nothing Then
          ' Emptying the slot makes the next composite read parse the new value instead of a stale
          ' one.
          FCompositeProperties(index) = Nothing
        End If
      Else
        FKeys.Add(Key)
        FValues.Add(Value)
        If FCompositeProperties IsNot Nothing Then
          FCompositeProperties.Add(Nothing)
        End If
      End If
    End Sub

    Private Sub RemovePropertyByIndex(ByVal index As Integer)
      FKeys.RemoveAt(index)
      FValues.RemoveAt(index)
      If FCompositeProperties IsNot Nothing Then
        ' The cache slot is removed only when the cache exists, so the lists stay aligned.
        FCompositeProperties.RemoveAt(index)
      End If
    End Sub

    Protected Friend Sub RemoveProperty(ByVal Key As String)
      Dim index As Integer

      index = FKeys.IndexOf(Key)
      If index >= 0 Then
        RemovePropertyByIndex(index)
      End If
    End Sub


    ''' <summary>
    ''' An absent key gives Nothing, which the overload with a default relies on. A present key
    ''' whose value is empty gives the empty string.
    ''' </summary>
    Protected Friend Overridable Function GetValue(ByVal Key As String) As String
      Dim index As Integer
      Dim retval As String = Nothing

      index = FKeys.IndexOf(Key)
      If index >= 0 Then
        retval = FValues(index)
      End If

      GetValue = retval
    End Function

    Protected Friend Overridable Function GetValue(ByVal Key As String, ByVal DefValue As String) As String
      GetValue = GetValue(Key)
      If GetValue Is Nothing Then
        GetValue = DefValue
      End If
    End Function

    Protected Friend Function KeyExists(ByVal Key As String) As Boolean
      KeyExists = (FKeys.IndexOf(Key) >= 0)
    End Function

    Protected Friend Function GetValueAsInteger(ByVal Key As String, Optional ByVal DefaultValue As Integer = 0) As Integer
      Dim retStr As String
      Dim retInt As Integer

      retInt = DefaultValue
      retStr = GetValue(Key)

      ' In VB, a Nothing string equals "", so a missing key and an empty value both return the
      ' default. For "42" the result is 42. For "abc", CInt throws, the error is swallowed, and
      ' DefaultValue is kept.
      If retStr <> "" Then
        Try
          retInt = CInt(retStr)
        Catch
        End Try
      End If

      GetValueAsInteger = retInt
    End Function

    ''' <summary>
    ''' On first use the cache is built with one Nothing per existing key, matching FKeys by index.
    ''' </summary>
    Private Function GetCompPropStore() As ArrayList
      If FCompositeProperties Is Nothing Then
        FCompositeProperties = New ArrayList
        For i As Integer = 0 To FKeys.Count - 1
          FCompositeProperties.Add(Nothing)
        Next
      End If
      Return FCompositeProperties
    End Function

    Protected Friend Function GetCompositeValue(ByVal MainKey As String, ByVal SubKey As String) As String
      Dim index As Integer
      Dim CompositeProperty As WMLCompositeProperty
      Dim retval As String = Nothing

      index = FKeys.IndexOf(MainKey)
      If index >= 0 Then
        ' A key's composite is parsed only once, until a SetValue on that key empties the slot. A
        ' missing MainKey returns Nothing without building the cache.
        CompositeProperty = GetCompPropStore()(index)
        If CompositeProperty Is Nothing Then
          CompositeProperty = New WMLCompositeProperty(MainKey, Me)
          FCompositeProperties(index) = CompositeProperty
        End If

        retval = CompositeProperty.GetValue(SubKey)
      End If

      GetCompositeValue = retval
    End Function

    Protected Friend Function GetCompositeValue(ByVal MainKey As String, ByVal SubKey As String, ByVal DefaultValue As String) As String
      GetCompositeValue = GetCompositeValue(MainKey, SubKey)
      If GetCompositeValue Is Nothing Then
        GetCompositeValue = DefaultValue
      End If
    End Function


    Protected Friend Sub SetCompositeValue(ByVal MainKey As String, ByVal SubKey As String, ByVal Value As String)
      Dim index As Integer
      Dim CompositeProperty As WMLCompositeProperty

      index = FKeys.IndexOf(MainKey)
      ' A missing main key is first added with an empty value. Because SetValue appends, its index
      ' is the last one.
      If index < 0 Then
        SetValue(MainKey, "")
        index = FKeys.Count - 1
      End If

      If index >= 0 Then
        CompositeProperty = GetCompPropStore()(index)
        If CompositeProperty Is Nothing Then
          CompositeProperty = New WMLCompositeProperty(MainKey, Me)
          FCompositeProperties(index) = CompositeProperty
        End If

        ' The composite's SetValue writes its re-joined string back through this list's SetValue,
        ' which empties this key's cache slot again.
        CompositeProperty.SetValue(SubKey, Value)
      End If
    End Sub

    Protected Friend Sub RemoveCompositeValue(ByVal MainKey As String, ByVal SubKey As String)
      Dim index As Integer
      Dim CompositeProperty As WMLCompositeProperty

      index = FKeys.IndexOf(MainKey)
      If index >= 0 Then
        CompositeProperty = GetCompPropStore()(index)
        If CompositeProperty Is Nothing Then
          CompositeProperty = New WMLCompositeProperty(MainKey, Me)
          FCompositeProperties(index) = CompositeProperty
        End If

        ' Here index is reused for the sub-key's position inside the composite.
        index = CompositeProperty.FKeys.IndexOf(SubKey)
        If index >= 0 Then
          CompositeProperty.RemovePropertyByIndex(index)
          ' Removing a sub-key inside the composite does not write back, so the joined string is
          ' stored here explicitly. If the last sub-key goes, the main key stays with an empty
          ' value.
          SetValue(MainKey, CompositeProperty.CompositeValue())
        End If
      End If
    End Sub


    Protected Friend Sub ReadFromXMLReader(ByVal AXmlReader As XmlReader)
      Dim i As Integer

      i = 0
      If AXmlReader.HasAttributes Then
        For i = 0 To (AXmlReader.AttributeCount - 1)
          AXmlReader.MoveToAttribute(i)
          ' Attributes whose names end with a decoded suffix are skipped. The rest are stored as
          ' read, without the WMLDecode step that ReadFromXMLNode applies.
          If Not AXmlReader.Name.EndsWith(StringDecoder.Decode("OgB4AG0AbABuAHMA")) Then
            SetValue(AXmlReader.Name, AXmlReader.Value)
          End If
        Next
      End If
    End Sub

    Protected Friend Sub ReadFromXMLNode(ByVal _xmlnode As XmlNode)
      Dim _xmlattr As XmlAttribute

      ' Nodes that are not elements can have Nothing for Attributes, and then nothing is read.
      If _xmlnode.Attributes Is Nothing Then Exit Sub

      For Each _xmlattr In _xmlnode.Attributes
        Me.SetValue(_xmlattr.Name, WMLUtilities.WMLDecode(_xmlattr.Value))
      Next
    End Sub

    Protected Friend Function GetKeys() As String()
      ' The keys are returned as a new array, so changing it does not affect FKeys.
      Dim keylist As New ArrayList(FKeys)

      GetKeys = CType(keylist.ToArray(GetType(String)), String())
    End Function


    Protected Friend Overridable Sub Render(ByRef StreamWriter As System.IO.TextWriter)
      For i As Integer = 0 To (Me.Count() - 1)
        ' Keys are written as stored, while values pass through WMLEncode between decoded
        ' delimiters.
        StreamWriter.Write(StringDecoder.Decode("IAA=") + FKeys(i) + StringDecoder.Decode("PQAiAA==") + WMLUtilities.WMLEncode(FValues(i)) + StringDecoder.Decode("IgA="))
      Next
    End Sub

  End Class
End Namespace
