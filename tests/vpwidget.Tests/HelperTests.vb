Imports System.Net
Imports vpwidget.globals

Public Class HelperTests
    <Fact>
    Public Sub UploadSendsFieldsAndFilesAsMultipart()
        init()
        ' Port 0 lets the system choose a free port, and the port is released before HttpListener
        ' claims it.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim url = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/up/"
        l.Stop()
        Dim lst As New HttpListener
        lst.Prefixes.Add(url)
        lst.Start()
        Dim body As String = Nothing, contentType As String = Nothing
        ' The server thread records the content type and body, then replies "stored", which
        ' HttpUploadFile is expected to return.
        Dim th As New Threading.Thread(Sub()
                                           Dim c = lst.GetContext()
                                           contentType = c.Request.ContentType
                                           body = New IO.StreamReader(c.Request.InputStream).ReadToEnd
                                           Dim ok = Text.Encoding.ASCII.GetBytes("stored")
                                           c.Response.OutputStream.Write(ok, 0, ok.Length)
                                           c.Response.Close()
                                       End Sub)
        th.Start()
        Dim fn = IO.Path.GetTempFileName()
        IO.File.WriteAllText(fn, "file body")
        Dim empty = IO.Path.GetTempFileName()
        Dim nvc As New Specialized.NameValueCollection From {{"user", "ann"}}
        ' The three files cover a file on disk, a Nothing image that must leave no part at all,
        ' and an empty file that still gets a part with no content.
        Dim files As New List(Of ExtData.fileitem) From {New ExtData.fileitem("log.txt", fn), New ExtData.fileitem("none", CType(Nothing, Image)), New ExtData.fileitem("empty.txt", empty)}
        Assert.Equal("stored", extd.HttpUploadFile(url, nvc, files))
        th.Join()
        lst.Close()
        IO.File.Delete(fn)
        IO.File.Delete(empty)
        ' The boundary is whatever follows "boundary=", a marker 9 characters long.
        Dim boundary = contentType.Substring(contentType.IndexOf("boundary=") + 9)
        Assert.Contains("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""user""" & vbCrLf & vbCrLf & "ann", body)
        Assert.Contains("name=""ufile[]""; filename=""log.txt""" & vbCrLf & "Content-Type: text/text" & vbCrLf & vbCrLf & "file body", body)
        Assert.DoesNotContain("none", body)
        ' For the empty file the blank line after the headers is followed directly by the CRLF
        ' that precedes the next boundary.
        Assert.Contains("filename=""empty.txt""" & vbCrLf & "Content-Type: text/text" & vbCrLf & vbCrLf & vbCrLf & "--" & boundary, body)
        Assert.EndsWith("--" & boundary & "--" & vbCrLf, body)
    End Sub

    <Fact>
    Public Sub PathsXmlTerminalTimesAndDevices()
        Dim x As New dataT
        extd = x
        ' Going from folder /a/b to /a/c/d.txt means one step up, then down into c.
        Assert.Equal("../c/d.txt", x.GetRelativePath("/a/b", "/a/c/d.txt"))
        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<root><a/></root>")
        ' Only the missing b and c are created under the existing a. Calling again with the path
        ' written without its leading slash returns the same node rather than adding another.
        Dim e = x.makeXPath(doc, doc.DocumentElement, "/a/b/c")
        Assert.Equal("<root><a><b><c /></b></a></root>", doc.OuterXml)
        Assert.Same(e, doc.SelectSingleNode("/root/a/b/c"))
        Assert.Same(e, x.makeXPath(doc, doc.DocumentElement, "a/b/c"))
        Assert.Equal("/tmp/f", x.stripExtension("/tmp/f.txt"))

        ' XYZ is placed at 4997 to 4999 and ab at 0 to 1, with termIdx 2. Reading from 4997 yields
        ' XYZab, leaves tidx at 2, and then reads nothing.
        Text.Encoding.ASCII.GetBytes("XYZ", 0, 3, x.terminalIn, 4997)
        Text.Encoding.ASCII.GetBytes("ab", 0, 2, x.terminalIn, 0)
        x.termIdx = 2
        Dim tidx As Integer = 4997
        Assert.Equal("XYZab", x.getterminal(tidx))
        Assert.Equal(2, tidx)
        Assert.Equal("", x.getterminal(tidx))
        Dim bo As Integer
        Dim dv As New hostDevice
        ' init on array 3 makes x.tv share that array's data of 8 entries, with tv.len 32.
        dv.dat.array(3).init(&H500, 8, 0, bo)
        Assert.Equal(32, x.tv.len)
        Assert.Same(dv.dat.array(3).data, x.tv.data)
        Assert.Equal(8, x.tv.data.Length)

        ' The 25 steps run 5-2-1 per decade: 3 in seconds, 9 in ms, 9 in µs and 500, 200, 100 and
        ' 50 ns.
        Dim t = x.getTimes
        Assert.Equal(25, t.Length)
        Assert.Equal({"5s", "2s", "1s", "500ms"}, t.Take(4).ToArray)
        Assert.Equal("50ns", t(24))
        ' Reading the values as consecutive 32-bit words, byte 5 is bits 8 to 15 of the second
        ' word (&H12), and nibble 10 is bits 8 to 11 (&H2).
        Assert.Equal(&H12, x.getbyte(5, {0, &H341200}))
        Assert.Equal(&H2, x.get4bit(10, {0, &H341200}))

        ' .spin switches to Propeller and .bs2 to BS2, while .txt switches nothing.
        x.setdevice(".spin")
        x.setdevice(".bs2")
        x.setdevice(".txt")
        Assert.Equal({"Propeller", "BS2"}, x.seen)
    End Sub

    <Fact>
    Public Sub GlobalsTextRoundTrips()
        init()
        ' The round trip keeps alpha, as the half-transparent colour shows, and an unknown name
        ' throws.
        For Each c In {Color.Red, Color.FromArgb(&H80, 1, 2, 3)}
            Assert.Equal(c.ToArgb, conv.str2color(conv.color2str(c)).ToArgb)
        Next
        Assert.Equal(&HFFF7F7F7, conv.str2color("taupe").ToArgb)
        Assert.Equal(Color.Red.ToArgb, conv.str2color("red").ToArgb)
        Assert.Throws(Of Exception)(Function() conv.str2color("nocolour"))
        ' The font string holds family_size followed by +b and +i. After one conversion it is
        ' stable.
        Dim f = str2font("Serif_12+b+i")
        Assert.True(f.Bold And f.Italic)
        Assert.Equal(12.0F, f.Size)
        Assert.Equal(font2str(f), font2str(str2font(font2str(f))))
        ' pval strips units and letter prefixes, e.g. "w-3" gives -3 and "none" gives 0. vali2
        ' takes the entry at index 1 of a comma list.
        Assert.Equal({12.5, 0.5, -3.0, 0}, {pval("12.5px"), pval(".5em"), pval("w-3"), pval("none")})
        Assert.Equal({0, 7, 0}, {vali("1.5"), vali2("3,7,9", 1), valci("9e99")})
        Assert.Equal(10, inrange(12, 0, 10))

        ' traceit 2 enables Tracer, and 101 entries make the trace wrap. The newest entry sits
        ' just before traceIdx.
        traceit = 2
        For i As Integer = 1 To 101
            Tracer("t" & i)
        Next
        traceit = 0
        Assert.True(traceWrap)
        Assert.EndsWith("t101", traceStr(traceIdx - 1))
    End Sub

    Private Class sensorRun
        Inherits runC
        ''' <summary>
        ''' Sets only the first sensor, and the test expects paint to have called it.
        ''' </summary>
        Public Overrides Sub updatesensors()
            sensors(0).val = "12V"
        End Sub
    End Class

    <Fact>
    Public Sub RunPaintsItsSensorRows()
        Dim r As New sensorRun
        r.sensors.Add(New sensorc("battery", Nothing))
        r.sensors.Add(New sensorc("speed", Nothing))
        Dim bmp As New Bitmap(200, 40)
        Using g = Graphics.FromImage(bmp)
            r.paint(g, New Font(FontFamily.GenericSansSerif, 8))
        End Using
        ' The test counts bluish pixels in the right quarter and any drawn pixel in the second
        ' row's left half.
        Dim blue = 0, row2 = 0
        For x As Integer = 0 To 199
            For y As Integer = 0 To 39
                Dim p = bmp.GetPixel(x, y)
                If x >= 150 AndAlso p.B > 100 AndAlso p.R < 100 Then blue += 1
                If y >= 12 AndAlso x < 100 AndAlso p.A > 0 Then row2 += 1
            Next
        Next
        Assert.True(blue > 0)
        Assert.True(row2 > 0)
        Assert.Equal("12V", r.sensors(0).val)
    End Sub
End Class
