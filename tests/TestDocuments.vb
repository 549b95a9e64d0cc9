Imports System.IO
Imports System.Xml

''' <summary>Reads what a document renders, and finds elements by their qualified name.</summary>
Friend Module TestDocuments

    Function Rendered(ByVal Document As WMLDocument) As XmlDocument
        Dim lXml As New XmlDocument
        lXml.LoadXml(Document.RenderAsString)
        Return lXml
    End Function

    Function Find(ByVal Node As XmlNode, ByVal Name As String) As XmlNodeList
        Return Node.SelectNodes(".//*[name()='" & Name & "']")
    End Function

    Function FindOne(ByVal Node As XmlNode, ByVal Name As String) As XmlElement
        Return CType(Node.SelectSingleNode(".//*[name()='" & Name & "']"), XmlElement)
    End Function

    ''' <summary>The text of every w:t below the node, in order.</summary>
    Function Texts(ByVal Node As XmlNode) As List(Of String)
        Dim lTexts As New List(Of String)
        For Each lText As XmlNode In Find(Node, "w:t")
            lTexts.Add(lText.InnerText)
        Next
        Return lTexts
    End Function

    Function DataFile(ByVal Name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", Name)
    End Function

End Module
