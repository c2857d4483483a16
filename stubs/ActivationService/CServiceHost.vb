' Stands in for xsp4 (Debian's xsp4 4.2 does not start on Mono 6.8: its Server and XSPWebSource
' classes need Mono.Security TLS types that Mono 6 no longer has): serves this folder's .asmx
' through ASP.NET's own runtime on 127.0.0.1.
' Usage: mono bin/ActivationService.exe [port] [folder]   (defaults 8085 and the current folder)
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Web.Hosting

Public Class CServiceHost
    Inherits MarshalByRefObject

    Public Shared Sub Main(ByVal args() As String)
        Dim iPort As Integer = 8085
        Dim sRoot As String = Directory.GetCurrentDirectory
        If args.Length > 0 Then iPort = CInt(args(0))
        If args.Length > 1 Then sRoot = Path.GetFullPath(args(1))

        Dim host As CServiceHost = CType(ApplicationHost.CreateApplicationHost(GetType(CServiceHost), "/", sRoot), CServiceHost)
        host.Serve("http://127.0.0.1:" & iPort & "/")
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub Serve(ByVal sPrefix As String)
        Dim listener As New HttpListener
        listener.Prefixes.Add(sPrefix)
        listener.Start()
        Console.WriteLine("Activation service stand-in: " & sPrefix & "Service.asmx")
        Do
            HttpRuntime.ProcessRequest(New CListenerWorkerRequest(listener.GetContext()))
        Loop
    End Sub
End Class

Public Class CListenerWorkerRequest
    Inherits SimpleWorkerRequest

    Private m_ctx As HttpListenerContext
    Private m_abBody() As Byte
    Private m_msOut As New MemoryStream

    Public Sub New(ByVal ctx As HttpListenerContext)
        MyBase.New(ctx.Request.Url.AbsolutePath.TrimStart("/"c), ctx.Request.Url.Query.TrimStart("?"c), Nothing)
        m_ctx = ctx
        Dim ms As New MemoryStream
        ctx.Request.InputStream.CopyTo(ms)
        m_abBody = ms.ToArray
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return m_ctx.Request.HttpMethod
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return m_ctx.Request.Headers(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        Return m_ctx.Request.Headers(name)
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return m_abBody
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        m_ctx.Response.StatusCode = statusCode
        m_ctx.Response.StatusDescription = statusDescription
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value)
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Select Case name.ToLowerInvariant
            Case "content-type"
                m_ctx.Response.ContentType = value
            ' These headers are dropped; HttpListener writes its own, and the length is set from
            ' the buffered body at EndOfRequest.
            Case "content-length", "transfer-encoding", "connection", "keep-alive"
            Case Else
                m_ctx.Response.AddHeader(name, value)
        End Select
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
        m_msOut.Write(data, 0, length)
    End Sub

    ''' <summary>
    ''' Empty, so output stays in m_msOut and is sent whole at EndOfRequest; nothing reaches the
    ''' client before the request ends, where xsp4 sends output as it is flushed.
    ''' </summary>
    Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
    End Sub

    Public Overrides Sub EndOfRequest()
        m_ctx.Response.ContentLength64 = m_msOut.Length
        m_msOut.WriteTo(m_ctx.Response.OutputStream)
        m_ctx.Response.Close()
    End Sub
End Class
