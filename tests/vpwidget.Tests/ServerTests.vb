Imports System.Net
Imports vpwidget.globals

Public Class ServerTests
    Public Class calc
        Inherits xmlrpcServer.ListenerService
        ''' <summary>
        ''' The test sends an i4 and a double, so the reply must be 2 + 0.5 = 2.5 encoded as a
        ''' double value.
        ''' </summary>
        Public Function add(ByVal a As Integer, ByVal b As Double) As Double
            Return a + b
        End Function
        Public Function fail(ByVal s As String) As Boolean
            ' Called with "luck", this must show up in the fault as "no luck", so the exception
            ' message reaches the client.
            Throw New InvalidOperationException("no " & s)
        End Function
        Public Function slow(ByVal ms As Integer) As Integer
            ' Holds a request busy for the given time, so a client can hang up before the answer
            ' is written.
            Threading.Thread.Sleep(ms)
            Return ms
        End Function
    End Class

    ''' <summary>
    ''' Wraps method and params in a methodCall envelope; params are pasted in raw, so callers pass
    ''' ready-made param elements, and UploadString sends them as a POST.
    ''' </summary>
    Private Shared Function post(ByVal url As String, ByVal method As String, ByVal params As String) As String
        Using wc As New WebClient
            Return wc.UploadString(url, "<?xml version=""1.0""?><methodCall><methodName>" & method &
                "</methodName><params>" & params & "</params></methodCall>")
        End Using
    End Function

    <Fact>
    Public Sub ServerAnswersCallsAndStops()
        init()
        ' Binding port 0 makes the OS pick a free port, which is released at once so the server
        ' can claim it.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim url = "http://127.0.0.1:" & port & "/"
        ' No start call follows, so the server must already accept requests once constructed.
        Dim srv As New xmlrpcServer(New calc, url)
        Dim r = post(url, "add", "<param><value><i4>2</i4></value></param><param><value><double>0.5</double></value></param>")
        Assert.Contains("<params><param><value><double>2.5</double></value></param></params>", r)
        r = post(url, "fail", "<param><value><string>luck</string></value></param>")
        Assert.Contains("<fault>", r)
        Assert.Contains("no luck", r)
        r = post(url, "nothere", "")
        Assert.Contains("<fault>", r)
        ' A string for the Integer argument must come back as a fault, not break the server.
        r = post(url, "add", "<param><value><string>x</string></value></param><param><value>1</value></param>")
        Assert.Contains("<fault>", r)
        ' DownloadString sends a GET, which must be refused with status 405.
        Dim ex = Assert.Throws(Of WebException)(Function() New WebClient().DownloadString(url))
        Assert.Equal(405, CInt(DirectCast(ex.Response, HttpWebResponse).StatusCode))

        ' a client that leaves before its answer costs the server only that request
        Dim body = Text.Encoding.ASCII.GetBytes("<?xml version=""1.0""?><methodCall><methodName>slow</methodName><params><param><value><i4>500</i4></value></param></params></methodCall>")
        ' Sends a complete slow(500) call, then closes after 200 ms with zero linger, so Dispose
        ' resets the connection while the server is still sleeping.
        Using gone As New Sockets.TcpClient("127.0.0.1", port)
            Dim head = Text.Encoding.ASCII.GetBytes("POST / HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & vbCrLf)
            gone.GetStream.Write(head, 0, head.Length)
            gone.GetStream.Write(body, 0, body.Length)
            Threading.Thread.Sleep(200)
            gone.LingerState = New Sockets.LingerOption(True, 0)
        End Using
        ' 200 + 600 ms outlasts the 500 ms call, so the server has tried and failed to answer the
        ' dropped client before the next request.
        Threading.Thread.Sleep(600)
        Dim rq = DirectCast(WebRequest.Create(url), HttpWebRequest)
        rq.Method = "POST"
        rq.Timeout = 5000
        Using w As New IO.StreamWriter(rq.GetRequestStream)
            w.Write("<?xml version=""1.0""?><methodCall><methodName>slow</methodName><params><param><value><i4>1</i4></value></param></params></methodCall>")
        End Using
        Using rs = rq.GetResponse, rd As New IO.StreamReader(rs.GetResponseStream)
            Assert.Contains("<i4>1</i4>", rd.ReadToEnd)
        End Using

        ' Starting a listener on the same port only succeeds if dostop really released it.
        srv.dostop()
        l = New Sockets.TcpListener(IPAddress.Loopback, port)
        l.Start()
        l.Stop()
    End Sub
End Class
