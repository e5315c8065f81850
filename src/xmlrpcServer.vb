' Serves XML-RPC calls over HTTP by adapting HttpListener's request and response objects to the
' IHttpRequest and IHttpResponse interfaces that XML-RPC.NET's XmlRpcHttpServerProtocol consumes.
' The constructor registers the URI prefix, starts the listener and then starts a background
' thread running serve. That thread blocks for each incoming request and hands it to the supplied
' ListenerService subclass. dostop aborts the listener, which ends the blocked wait, and then
' aborts the thread.
Imports CookComputing.XmlRpc
Imports System.Net
Imports System.IO
Imports System.Threading

Public Class xmlrpcServer

    ' #begin_code mod#
    ' http://www.codeproject.com/Tips/427364/Creating-an-XML-RPC-server-with-Hexa-XML-RPC-net

    Dim listener As New HttpListener()

    ''' <summary>
    ''' Read-only view of an incoming request that exposes only the body stream and HTTP verb to the
    ''' XML-RPC handler.
    ''' </summary>
    Class ListenerRequest
        Implements IHttpRequest
        Private request As HttpListenerRequest

        Public Sub New(ByVal request As HttpListenerRequest)
            Me.request = request
        End Sub

        ReadOnly Property InputStream() As Stream Implements IHttpRequest.InputStream
            Get
                Return request.InputStream
            End Get
        End Property

        ReadOnly Property HttpMethod() As String Implements IHttpRequest.HttpMethod
            Get
                Return request.HttpMethod
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Passes the handler's content type, status and body writes straight through to the listener
    ''' response.
    ''' </summary>
    Class ListenerResponse
        Implements IHttpResponse
        Private response As HttpListenerResponse

        Public Sub New(ByVal response As HttpListenerResponse)
            Me.response = response
        End Sub

        Private Property ContentType() As String Implements IHttpResponse.ContentType
            Get
                Return response.ContentType
            End Get
            Set(ByVal value As String)
                response.ContentType = value
            End Set
        End Property

        ''' <summary>
        ''' Each access wraps the response stream in a new, separate writer.
        ''' </summary>
        Private ReadOnly Property Output() As TextWriter Implements IHttpResponse.Output
            Get
                Return New StreamWriter(response.OutputStream)
            End Get
        End Property

        Private ReadOnly Property OutputStream() As Stream Implements IHttpResponse.OutputStream
            Get
                Return response.OutputStream
            End Get
        End Property

        Private Property StatusCode() As Int32 Implements IHttpResponse.StatusCode
            Get
                Return response.StatusCode
            End Get
            Set(ByVal value As Int32)
                response.StatusCode = value
            End Set
        End Property

        Private Property StatusDescription() As String Implements IHttpResponse.StatusDescription
            Get
                Return response.StatusDescription
            End Get
            Set(ByVal value As String)
                response.StatusDescription = value
            End Set
        End Property

    End Class

    MustInherit Class ListenerService
        Inherits XmlRpcHttpServerProtocol

        ''' <summary>
        ''' On success the output stream is closed to complete the response; on any failure the
        ''' client gets status 500 with the exception message as the description.
        ''' </summary>
        Public Overridable Sub ProcessRequest(ByVal RequestContext As HttpListenerContext)
            Try

                Dim httpReq As IHttpRequest = New ListenerRequest(RequestContext.Request)
                Dim httpRsp As IHttpResponse = New ListenerResponse(RequestContext.Response)
                MyBase.HandleHttpRequest(httpReq, httpRsp)
                RequestContext.Response.OutputStream.Close()
            Catch ex As Exception
                RequestContext.Response.StatusCode = 500
                RequestContext.Response.StatusDescription = ex.Message
                RequestContext.Response.Close()
            End Try
        End Sub

    End Class

    ' #code_derived_from code base on xml-rpc.net from:
    '      http://www.codeproject.com/Articles/37410/XML-RPC-NET-with-SSL
    Dim svc As ListenerService
    ''' <summary>
    ''' Aborting the listener unblocks serve; errors from aborting the thread are ignored, and once
    ''' t is cleared a later call fails inside the same catch.
    ''' </summary>
    Public Sub dostop()
        listener.Abort()
        Try
            t.Abort()
        Catch ex As Exception

        End Try

        t = Nothing

    End Sub
    ''' <summary>
    ''' Field initializers run before this body, so t already holds an unstarted thread; the
    ''' listener is started first so that serve has something to wait on.
    ''' </summary>
    Sub New(ByVal _svc As ListenerService, ByVal uri As String)

        svc = _svc
        listener.Prefixes.Add(uri)
        listener.Start()

        'http://msdn.microsoft.com/en-us/library/aa288459(v=vs.71).aspx
        '"Threads are used as a way to allow an application to perform several tasks at once."
        t.Start()
    End Sub

    Dim t As New Thread(AddressOf serve)
    ''' <summary>
    ''' Requests are handled one at a time on this thread while the running flag holds; after the
    ''' listener is aborted, GetContext throws and the outer catch ends the thread quietly.
    ''' </summary>
    Public Sub serve()
        Try
            While globals.extd.running
                Dim context As HttpListenerContext = listener.GetContext()
                Try
                    svc.ProcessRequest(context)
                Catch ex As Exception
                    ' A request whose error answer fails too is dropped, and serving goes on.
                    context.Response.Abort()
                End Try
            End While

        Catch ex As Exception

        End Try
    End Sub

End Class
