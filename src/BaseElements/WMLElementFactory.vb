' Builds WMLElement objects from a tag name. It tries WMLElementCreator first and falls back to a
' WMLStandardElement when that returns Nothing. The XmlNode and XmlReader overloads create the
' element by the node's name, then load its attributes into the element's Properties.
Imports System.Xml

Namespace BaseElements
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
  Public Class WMLElementFactory
    Private Sub New()
      MyBase.New()

    End Sub

    Public Shared Function Create(ByVal ElementTagName As String) As WMLElement
      Dim Element As WMLElement

      Element = WMLElementCreator.GetElement(ElementTagName)

      If Element Is Nothing Then
        Element = New WMLStandardElement(ElementTagName)
      End If

      Return Element
    End Function

    Public Shared Function Create(ByVal ElementXmlNode As XmlNode) As WMLElement
      Create = Create(ElementXmlNode.Name)
      Create.Properties.ReadFromXMLNode(ElementXmlNode)
    End Function

    Public Shared Function Create(ByVal AXMLReader As XmlReader) As WMLElement
      Create = Create(AXMLReader.Name)
      Create.Properties.ReadFromXMLReader(AXMLReader)
    End Function

  End Class
End Namespace
