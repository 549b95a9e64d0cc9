Imports System.IO
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports System.Xml
Imports Xunit

''' <summary>
''' Runs WMLDocument.SendToClient against a real HttpContext whose worker request records what
''' reaches the wire, so headers and body can be checked after the call.
''' </summary>
Public Class SendToClientTests

    ''' <summary>A real System.Web request whose response headers and body are kept.</summary>
    Private Class RecordingRequest : Inherits SimpleWorkerRequest

        ''' <summary>
        ''' Keyed by header name, so a header sent twice keeps only its last value.
        ''' </summary>
        Public ReadOnly Headers As New Dictionary(Of String, String)
        ''' <summary>
        ''' Collects every chunk the response writes, in order, so the whole body can be parsed as
        ''' one XML document afterwards.
        ''' </summary>
        Public ReadOnly Body As New MemoryStream

        Public Sub New()
            ' The StringWriter is the base class's output, but the body goes through the
            ' SendResponseFromMemory override instead.
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, "page.aspx", "", New StringWriter)
        End Sub

        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
            ' Known headers arrive as an index; turning the index back into its name lets the
            ' tests look up "Content-Type" and "Content-Disposition" by name.
            Headers(GetKnownResponseHeaderName(index)) = value
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
            Headers(name) = value
        End Sub

        Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
            ' Only the first length bytes of data are valid, so the copy stops there.
            Body.Write(data, 0, length)
        End Sub

    End Class

    Private Shared Function Send(ByVal OpenType As WMLDocumentWebOpenMode) As RecordingRequest
        Dim lRequest As New RecordingRequest
        Dim lContext As New HttpContext(lRequest)
        Dim lDocument As New WMLDocument
        ' A single text run gives the body a value the test can find again.
        lDocument.Paragraphs.AddNew().AddTextElement("Sent", False)
        Try
            ' The path has a directory part, but the tests expect only "report.xml" in the
            ' Content-Disposition header.
            lDocument.SendToClient(lContext.Response, Path.Combine("out", "report.xml"), OpenType)
        Catch ex As ThreadAbortException
            ' If SendToClient ends the response by aborting the thread, ResetAbort cancels the
            ' abort so the test can go on; otherwise it would be raised again at the end of the
            ' Catch.
            Thread.ResetAbort()
        End Try
        ' Flushing pushes any headers and body still buffered through to the recording request
        ' before it is inspected.
        lContext.Response.Flush()
        Return lRequest
    End Function

    <Fact>
    Public Sub TheResponseCarriesTheDocumentAsAttachmentOrInline()
        Dim lAttachment As RecordingRequest = Send(WMLDocumentWebOpenMode.attachment)
        Dim lInline As RecordingRequest = Send(WMLDocumentWebOpenMode.inBrowser)
        For Each lRequest As RecordingRequest In {lAttachment, lInline}
            Dim lXml As New XmlDocument
            lXml.Load(New MemoryStream(lRequest.Body.ToArray))
            Assert.Contains("Sent", Texts(lXml))
            ' Both modes must name a content type, and both must parse as XML holding the text.
            Assert.NotEmpty(lRequest.Headers("Content-Type"))
            ' EndsWith rather than Equal because the inline header's start differs from the
            ' attachment form.
            Assert.EndsWith("report.xml", lRequest.Headers("Content-Disposition"))
        Next
        Assert.Equal("attachment; filename=report.xml", lAttachment.Headers("Content-Disposition"))
        Assert.NotEqual(lAttachment.Headers("Content-Disposition"), lInline.Headers("Content-Disposition"))
        ' The mode changes only the disposition, never the content type.
        Assert.Equal(lAttachment.Headers("Content-Type"), lInline.Headers("Content-Type"))
    End Sub

End Class
