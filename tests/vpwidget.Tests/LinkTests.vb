Imports vpwidget.globals

''' <summary>
''' Stands in for the board at the portc level: always open, nothing to read.
''' </summary>
Public Class portT
    Inherits portc
    ''' <summary>
    ''' baudrate reads and writes rate, so tests can set a port's speed. Every other member does
    ''' nothing, and reads find no data.
    ''' </summary>
    Public name As String = "COM7", rate As Integer = 115200
    Public Overrides Function isopen() As Boolean
        Return True
    End Function
    Public Overrides Sub OpenStream(ByVal _dodata As iod, ByVal _doerr As iod, ByVal baud As Integer, ByVal _b() As Byte)
    End Sub
    Public Overrides Sub StopStream()
    End Sub
    Public Overrides Sub Open(ByVal portN As String, ByVal baud As Integer)
    End Sub
    Public Overrides Sub flush(ByVal bout() As Byte, ByRef boend As Integer)
    End Sub
    Public Overrides Sub close()
    End Sub
    Public Overrides Sub clear()
    End Sub
    Public Overrides Function read(ByVal b() As Byte, ByVal i As Integer, ByVal l As Integer) As Integer
        Return 0
    End Function
    Public Overrides Function readbyte() As Integer
        Return -1
    End Function
    Public Overrides Sub discardinbuffer()
    End Sub
    Public Overrides Sub write(ByVal b() As Byte, ByVal i As Integer, ByVal l As Integer)
    End Sub
    Public Overrides WriteOnly Property dtrenable() As Boolean
        Set(ByVal value As Boolean)
        End Set
    End Property
    Public Overrides Property baudrate() As Integer
        Get
            Return rate
        End Get
        Set(ByVal value As Integer)
            rate = value
        End Set
    End Property
    Public Overrides ReadOnly Property bytestoread() As Integer
        Get
            Return 0
        End Get
    End Property
    Public Overrides ReadOnly Property portname() As String
        Get
            Return name
        End Get
    End Property
    Public Overrides WriteOnly Property readtimeout() As Integer
        Set(ByVal value As Integer)
        End Set
    End Property
End Class

''' <summary>
''' A link as a program writes one: it streams from its port and records what is sent. Its board
''' answers a configuration request with its configuration, or with an overrun above 500000 baud.
''' </summary>
Public Class linkT
    Inherits ComlinkC
    ''' <summary>
    ''' Each Send is recorded as {bp, sI}, in call order.
    ''' </summary>
    Public sent As New List(Of Integer())
    Public board() As String = {"var:a,b"}
    ''' <summary>
    ''' Links device and link both ways before any open or connect.
    ''' </summary>
    Public Sub New(ByVal dv As compilerC, ByVal state As Integer)
        myd = dv
        dv.com = Me
        conduitstate = state
    End Sub
    Public Overrides Function tostr() As String
        Return "test link"
    End Function
    Public Overrides Sub InitStream()
        ' doerr is the error callback, and New Byte(99) is a 100-byte buffer.
        _port.OpenStream(Nothing, AddressOf doerr, _port.baudrate, New Byte(99) {})
    End Sub
    Public Overrides Sub Send(ByVal bp As Integer, ByVal sI As Integer, Optional ByVal doflush As Boolean = False)
        sent.Add({bp, sI})
        ' Only a bp 0 configuration request gets a reply. Above 500000 baud the reply is doerr(2),
        ' which the tests expect to log an overrun and step the rate down to 500000.
        If bp <> 0 OrElse sI <> cmd.cfg Then Return
        If _port IsNot Nothing AndAlso _port.baudrate > 500000 Then doerr(2) Else cfg = board
    End Sub
End Class

Public Class LinkTests
    Private Class drawn
        Implements candraw
        ''' <summary>
        ''' Counts drawme calls made by the map thread, which the test polls.
        ''' </summary>
        Public n As Integer
        Public Sub drawme() Implements candraw.drawme
            n += 1
        End Sub
    End Class

    <Fact>
    Public Sub MapCopiesARemoteChannelIntoALocalVariable()
        ' speed is the second local variable, and the expected send {104, 42} fits varptr 100 plus
        ' 4 for that variable, carrying the remote motor value 42.
        Dim local = init("var:x,speed")
        local.cfg.varptr = 100
        local.connected = True
        Dim link As New linkT(local, 0)
        Dim remote As New hostDevice
        remote.cfg.process(remote, {"var:motor"})
        remote.connected = True
        extd.devices("here") = local
        extd.devices("bot2") = remote
        local.map.mapstr = "speed=bot2.motor"
        Dim dr As New drawn
        local.map.param = dr
        Assert.Equal("speed=bot2.motor", local.map.mapstr)
        remote.dat.vals(remote.dat.nowintidx) = 42

        Dim th As New Threading.Thread(AddressOf compilerC.mapc.domaps)
        th.Start()
        Dim until = Date.Now.AddSeconds(5)
        ' The test waits for two draws or five seconds, then clears running to end domaps. Only
        ' one send is expected for the unchanged value, and the map entry's upd ends at 0.
        While dr.n < 2 AndAlso Date.Now < until
            Threading.Thread.Sleep(20)
        End While
        extd.running = False
        th.Join()
        Assert.Equal(1, link.sent.Count)
        Assert.Equal({104, 42}, link.sent(0))
        Assert.Equal(2, dr.n)
        Assert.Equal(0, local.map.varl(0).upd)
    End Sub

    <Fact>
    Public Sub PortListScansDevAndKeepsSavedPorts()
        init()
        ' Creating a link under /dev makes a port the scan must find. The saved list holds entries
        ' ending in |.| with n, p, s, b and a fields.
        Dim dev = "/dev/ttyUSBvp" & Process.GetCurrentProcess.Id
        Dim target = IO.Path.GetTempFileName()
        Process.Start("ln", "-s " & target & " " & dev).WaitForExit()
        Try
            Dim saved = "n=board,p=COM9,s=9600,b=,a=1|.|n=BT,p=COM4,s=115200,b=0_1,a=0|.|"
            extd.portlist = New portlC(saved)
            ' The scan marks the linked device present and the saved COM9 absent, and list holds
            ' only the present ports.
            Assert.True(extd.portlist.d(dev).present)
            Assert.False(extd.portlist.d("COM9").present)
            Assert.Equal({dev}, extd.portlist.list.ConvertAll(Function(p) p.port))
            Dim text = extd.portlist.text
            ' The text keeps the saved entries first, and reparsing it gives the same text. The b
            ' field 0_1 reads back as "0,1".
            Assert.StartsWith(saved, text)
            extd.portlist = New portlC(text)
            Assert.Equal(text, extd.portlist.text)
            Assert.Equal("0,1", extd.portlist.d("COM4").bluetooth)
            Dim other As New portlC("n=probe,p=/dev/ttyS9,s=9600,b=,a=1|.|")
            Assert.StartsWith("n=probe,p=/dev/ttyS9,", other.text)

            ' findcfg finds the saved port by name, and an unknown one falls back to extd.autobot.
            ' Entry text without a port throws.
            Assert.Same(extd.portlist.d("COM9"), portd.findcfg("-1_COM9"))
            extd.autobot = New portd
            Assert.Same(extd.autobot, portd.findcfg("-1_COM99"))
            Assert.True(extd.portlist.isautomode)
            Assert.Throws(Of Exception)(Sub() extd.portlist.d("COM9").text = "n=x,p=,s=1")
        Finally
            IO.File.Delete(dev)
            IO.File.Delete(target)
        End Try
        ' getport picks linuxport while extd.mono is set, and winport otherwise.
        Assert.IsType(Of linuxport)(portc.getport)
        extd.mono = False
        Assert.IsType(Of winport)(portc.getport)
    End Sub

    <Fact>
    Public Sub ConnectReadsTheConfigurationThroughTheLink()
        Dim dv = init()
        ' open logs a port reset. connect then reads the board's configuration into cfg and sets
        ' connectid 1, or 0 once extd.cfgcurrent matches it.
        Dim link As New linkT(dv, 1)
        link._port = New portT
        Assert.True(link.open(New portd("COM7", "board")))
        Assert.Contains("Reset port", dv.lresult.getlog)
        Assert.True(link.connect())
        Assert.True(dv.connected)
        Assert.Equal(link.board, link.cfg)
        Assert.Equal(1, dv.lresult.connectid)
        Assert.Contains("Connected for", link.getIOStats)
        extd.cfgcurrent = {"var:a,b"}
        Assert.True(link.connect())
        Assert.Equal(0, dv.lresult.connectid)
        link.pause()
        Assert.Equal({0, CInt(ComlinkC.cmd.pause)}, link.sent(link.sent.Count - 1))
        Dim s As String = Nothing
        ' At 100 Hz, a link connected ten seconds ago that has received nothing reports "No data
        ' received".
        extd.samplehz = 100
        link.connectSince = Date.Now.AddSeconds(-10)
        Assert.False(link.is_ok(s))
        Assert.Equal("No data received", s)

        ' a second device's link works on its own device and port
        link._port.baudrate = 2000000
        ' dv2's board answers 2,000,000 baud with an overrun, so link2 steps down to 500000 and
        ' records 2,000,000 as maxbaud. The log entry lands only on dv2, and link keeps its own
        ' rate.
        Dim dv2 As New hostDevice
        Dim link2 As New linkT(dv2, 1)
        link2._port = New portT With {.rate = 2000000}
        Assert.True(link2.connect())
        Assert.Equal({2000000, 500000}, {link._port.baudrate, link2._port.baudrate})
        Assert.Contains("Overrun at", dv2.lresult.getlog)
        Assert.DoesNotContain("Overrun at", dv.lresult.getlog)
        Assert.Equal(2000000, dv2.custom.maxbaud)
        dv2.lresult.auto = True
        Assert.DoesNotContain("Packet Length", link2.getIOStats)

        ' connecting twice over one winport counts each serial error once
        link2._port = New winport
        ' The overrun is raised on the winport's private SerialPort through reflection. It counts
        ' once after two connects, so the error handler is attached once.
        link2.connect()
        link2.connect()
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim sp = GetType(winport).GetField("sp", flags).GetValue(link2._port)
        Dim e = Activator.CreateInstance(GetType(IO.Ports.SerialErrorReceivedEventArgs), flags, Nothing, {IO.Ports.SerialError.Overrun}, Nothing)
        sp.GetType.GetMethod("OnErrorReceived", flags).Invoke(sp, {e})
        Assert.Equal(1, link2.overrun)

        ' Without a board reply connect fails and reports it in config. It also fails when
        ' extd.stresult is 1.
        link.board = Nothing
        Assert.False(link.connect())
        Assert.Contains("Unable to communicate", dv.lresult.config)
        extd.stresult = 1
        Assert.False(link.connect())
    End Sub

    <Fact>
    Public Sub OpenOfAMissingPortFailsAndSaysWhy()
        Dim dv = init()
        Dim link As New linkT(dv, 0)
        ' A device that doesn't exist makes open return False, leave _port Nothing and log the
        ' path.
        Assert.False(link.open(New portd("/dev/ttyUSBnone", "gone")))
        Assert.Null(link._port)
        Assert.Contains("Could not open:/dev/ttyUSBnone", dv.lresult.getlog)
    End Sub

    <Fact>
    Public Sub UpdateidxWrapsTheBuffer()
        Dim dv = init("var:a,b")
        Dim link As New linkT(dv, 0)
        ' After a size change with firsttime set, the first updateidx stays at 0 and the next
        ' advances by one two-int packet. From maxInts-4 the index wraps to 0 and sets wrapped.
        dv.dat.changebuffersize("1")
        extd.firsttime = True
        link.updateidx()
        Assert.Equal(0, dv.dat.nowintidx)
        link.updateidx()
        Assert.Equal(2, dv.dat.nowintidx)
        dv.dat.nowintidx = dv.dat.maxInts - 4
        link.updateidx()
        Assert.Equal(0, dv.dat.nowintidx)
        Assert.True(dv.dat.wrapped)
    End Sub
End Class
