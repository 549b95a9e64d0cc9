Imports System.IO
Imports System.Xml
Imports Bravivel.WordProcessingML.BaseElements

''' <summary>
''' Reads WordprocessingML into a document: the root's attributes go into the document, every other
''' element comes from WMLElementFactory and goes under its parent.
''' </summary>
Friend Class WMLBaseReader

    Private FStream As Stream
    Private FOwnsStream As Boolean

    Private Sub New(ByVal InputStream As Stream, ByVal OwnsStream As Boolean)
        FStream = InputStream
        FOwnsStream = OwnsStream
    End Sub

    Public Shared Function Create(ByVal FileName As String) As WMLBaseReader
        Return New WMLBaseReader(New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read), True)
    End Function

    Public Shared Function Create(ByVal InputStream As Stream) As WMLBaseReader
        Return New WMLBaseReader(InputStream, False)
    End Function

    ''' <summary>
    ''' Text is kept as written; white space between elements is not content, but the whole text of a
    ''' w:t is, spaces too.
    ''' </summary>
    Public Sub StartReading(ByVal Document As WMLDocument)
        Dim lSettings As New XmlReaderSettings
        lSettings.DtdProcessing = DtdProcessing.Ignore
        Dim lReader As XmlReader = XmlReader.Create(FStream, lSettings)
        Dim lOpen As New Stack(Of WMLElement)
        lOpen.Push(Document)
        Try
            Do While lReader.Read()
                Select Case lReader.NodeType
                    Case XmlNodeType.Element
                        Dim lIsEmpty As Boolean = lReader.IsEmptyElement
                        If lReader.Depth = 0 Then
                            Document.Properties.ReadFromXMLReader(lReader)
                        Else
                            Dim lElement As WMLElement = WMLElementFactory.Create(lReader)
                            lOpen.Peek.Children.Add(lElement)
                            If Not lIsEmpty Then lOpen.Push(lElement)
                        End If
                    Case XmlNodeType.EndElement
                        If lOpen.Count > 1 Then lOpen.Pop()
                    Case XmlNodeType.Text, XmlNodeType.CDATA
                        lOpen.Peek.InnerText &= lReader.Value
                    Case XmlNodeType.Whitespace, XmlNodeType.SignificantWhitespace
                        If TypeOf lOpen.Peek Is WMLTextElement Then lOpen.Peek.InnerText &= lReader.Value
                End Select
            Loop
        Finally
            lReader.Close()
            If FOwnsStream Then FStream.Close()
        End Try
    End Sub

End Class
