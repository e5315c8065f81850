' Runs the serial conversation with a device. open prepares the port at 115200 baud. connect then
' starts the stream and waits in havecfg until cfg is filled, setting iomode to KeepClear and then
' ReadCfg along the way. Variable blocks in the byte buffer b are copied by readvars into
' myd.dat.vals at the ring index that updateidx advances. The packet, decode and error counters
' are shared fields: initdata clears them all together, and getIOStats and is_ok report on them.
Imports System.Threading
Imports System.Text

Public MustInherit Class ComlinkC
    Public _port As portc
    Public Const m1 As Byte = CByte(&HA5), m2 As Byte = CByte(&H5A), m3 As Byte = CByte(&H5B)
    Public myd As compilerC
    Dim tracestats As Boolean
    Public Shared topen As Boolean
    Public Event updhere(h As Int32)
    Public cfg$()
    Public iomode As Int32
    Public MustOverride Function tostr() As String

    Public Sub doupdhere(h As Int32)
        RaiseEvent updhere(h)
    End Sub
    Public Sub pause()
        If myd.connected Then Sendcmd(cmd.pause, True)
    End Sub
    ''' <summary>
    ''' A port already open under the same name is reused: its stream is stopped and its baud reset
    ''' to 115200. A port open under another name is closed and reopened. After Open, isopen is
    ''' polled 20 times at 100 ms, about 2 s. Any failure is logged, and the port is closed and set
    ''' to Nothing so the next call starts fresh.
    ''' </summary>
    Public Overridable Function open(pt As portd) As Boolean
        Try
            If _port Is Nothing Then
                myd.lresult.logm("Opened new port to " & pt.name)
                _port = portc.getport
            ElseIf _port.isopen Then
                If _port.portname = pt.port Then
                    myd.lresult.logm("Reset port " & pt.name)
                    _port.StopStream()
                    _port.baudrate = 115200
                    Return True
                End If
                _port.close()
                myd.lresult.logm("Closed and opened port to " & pt.name)
            Else
                myd.lresult.logm("Opened port to " & pt.name)
            End If
            _port.Open(pt.port, 115200)
            _port.readtimeout = 2000
            Dim i = 20
            While Not _port.isopen
                Threading.Thread.Sleep(100)
                i -= 1
                If i = 0 Then Throw New Exception(" device not ready")
            End While
        Catch ex As Exception
            myd.lresult.logm("Could not open:" & pt.name & " :" & ex.Message)
            _port.close()
            _port = Nothing
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns False at once while extd.stresult is nonzero. On success, connectid is 1 when
    ''' extd.cfgcurrent is absent, when cfg differs from it, or when bit 0 of conduitstate is clear;
    ''' otherwise it is 0. An IOException only records its message and falls through to return
    ''' False, while other exceptions are recorded and rethrown.
    ''' </summary>
    Public Function connect() As Boolean
        ' Supplies a default customization node named Propeller, with maxBaud 2000000, when none
        ' exists.
        If myd.custom Is Nothing Then
            myd.custom = New customC.nodeC("Propeller")
            myd.custom.maxBaud = 2000000
        End If

        If extd.stresult Then Return False
        Try
            ProgressD.upd("Connecting", 1)
            myd.lresult.logm("Starting connect")
            myd.lresult.config = "Problem reading configuration from device"
            iomode = iom.KeepClear
            InitStream()
            ' Cleared so havecfg can tell a newly received configuration from an old one.
            cfg = Nothing
            Dim cnt = 2000
            extd.infile = False
            myd.lresult.logm("Before connecting:" & getIOStats(False))
            myd.lresult.config = ""
            iomode = iom.ReadCfg
            If havecfg() Then
                myd.lresult.logm(getIOStats(False))
                myd.connected = True
                If extd.cfgcurrent Is Nothing OrElse Not ArrayEquals(cfg, extd.cfgcurrent) OrElse _
                    (conduitstate And 1) = 0 Then
                    myd.lresult.connectid = 1
                Else
                    myd.lresult.connectid = 0
                End If
                Return True
            Else
                myd.lresult.logm(getIOStats)
            End If
        Catch iox As IO.IOException
            myd.lresult.config = "Problem with port:" & iox.Message
        Catch exx As Exception
            myd.lresult.config = "Problem reading configuration" & exx.Message
            Throw
        End Try
        dosync = False
        Return False
    End Function
    ''' <summary>
    ''' Maps an error code to its counter: 1 counts an RX overflow, 2 an overrun, and any other
    ''' value an IO error. Exceptions raised inside are swallowed.
    ''' </summary>
    Protected Sub doerr(ByRef i As Int32)
        Try
            Select Case i
                Case 1
                    rxover += 1
                    myd.lresult.logm("RXOver at packet " & packetn)
                Case 2
                    overrun += 1
                    myd.lresult.logm(String.Format("Overrun at {0}:{1}", packetn, overrun))
                Case Else
                    ioErr += 1
            End Select
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Checks the lengths first, then compares each element with ordinal String.Equals. The caller
    ''' tests extd.cfgcurrent for Nothing beforehand, because Length would throw on it.
    ''' </summary>
    Private Function ArrayEquals(a$(), b$()) As Boolean
        If a.Length <> b.Length Then Return False
        For i = 0 To a.Length - 1
            If Not String.Equals(a(i), b(i)) Then Return False
        Next
        Return True
    End Function
    Public Overridable Sub InitStream()
    End Sub
    Public Overridable Sub Flush()
    End Sub
    Public Overridable Function Read(addr As Int32, ByRef res As Int32) As Boolean
    End Function
    Public Overridable Sub Close()
    End Sub
    Public overrun As Int32
    Protected conduitstate As Int32
    Public connectSince As DateTime = DateTime.Now
    ''' <summary>
    ''' Makes up to 21 passes of 50 ms each, about 1 s in all. It requests the configuration at
    ''' passes 0, 5, 10 and 15 and returns True as soon as cfg is non-Nothing. An overrun above
    ''' 500000 baud drops the baud to 500000, empties the input buffer and restarts the wait; once
    ''' the port is at 500000, that branch no longer fires. Exceptions go to extd.errTrace and end
    ''' in the timeout result.
    ''' </summary>
    Public Overridable Function havecfg() As Boolean
        Dim n As Int32
        Try
LP1:
            While True
                ' Reset on each pass so that only overruns seen during this wait trigger the
                ' slower baud.
                overrun = 0
                myd.lresult.logm("Looking for good cfg 20x")
                For i = 0 To 20
                    If i = 0 Or i = 10 Or i = 5 Or i = 15 Then
                        myd.lresult.logm("Sent request for configuration")
                        Sendcmd(cmd.cfg, True)
                    End If
                    Thread.Sleep(50)
                    If overrun > 0 AndAlso myd.com._port.baudrate > 500000 Then
                        n = 500000
                        myd.lresult.logm("Switched to slower baud:" & n & " because rxover=" & overrun)
                        myd.com._port.discardinbuffer()
                        myd.com._port.baudrate = n
                        overrun = 0
                        cfg = Nothing
                        GoTo LP1
                    End If
                    If Not cfg Is Nothing Then
                        myd.lresult.logm("Configuration success after:" & i)
                        Return True
                    End If
                    If extd.stresult > 0 Then
                        myd.lresult.logm("Interrupted while configuring")
                        Return False
                    End If
                Next
                Exit While
            End While
        Catch ex As Exception
            extd.errTrace(ex)
        End Try
        myd.lresult.logm("Timeout out reading configuration")
        myd.lresult.config = "Unable to communicate with device to read configuration data"
        Return False
    End Function
    Public Overridable Function doload(bi() As Byte, dest As Int32) As Boolean
    End Function
    Enum cmd As Byte
        attention = &H0
        start = &HAA
        done = &H14
        zer = 0
        reload = 1
        dat = 2
        rstqs = 3
        bkpt = 4
        mem = 5
        cfg = 7
        pause = 6
        trm = 10
        lng = 11
        readl = 12
    End Enum
    Public Overridable Sub Sendterm(sI As Byte, Optional doflush As Boolean = False)
        Send(0, sI, doflush)
    End Sub
    Public Overridable Sub Sendcmd(sI As Byte, Optional doflush As Boolean = False)
        Send(0, sI, doflush)
    End Sub
    Public Overridable Sub Send(bp As Int32, sI As Int32, Optional doflush As Boolean = False)
    End Sub
    ''' <summary>
    ''' varlen counts bytes. The block is copied from b at pstart into vals at byte offset
    ''' nowintidx*4, so a nowintidx of 10 fills from vals(10) onward; pstart then moves past the
    ''' block.
    ''' </summary>
    Protected Overridable Sub readvars(ByRef pstart As Int32)
        copy(pstart, myd.dat.vals, myd.dat.nowintidx * 4, myd.cfg.varlen)
        pstart += myd.cfg.varlen
    End Sub
    Protected Sub copy(srcOffset As Int32, dst() As Int32, dstOffset As Int32, count As Int32)
        Buffer.BlockCopy(b, srcOffset, dst, dstOffset, count)
    End Sub
    ''' <summary>
    ''' connectSince and lastupd start from the same instant, so the first updateidx interval and
    ''' the connected time agree.
    ''' </summary>
    Sub initdata()
        connectSince = DateTime.Now
        packetn = 0
        decodeN = 0
        decodeMax = 0
        bytesRcv = 0
        ioErr = 0
        rcvError = 0
        rxover = 0
        overrun2 = 0
        overrun = 0
        rxErr = 0
        rxEsc = 0
        rxMism = 0
        rx26 = 0
        rxStartSync = 0
        rxContSync = 0
        rxBadSync = 0
        lastupd = connectSince
        extd.endms = 0
    End Sub
    ''' <summary>
    ''' Adds the time since the last call to extd.endms, then moves nowintidx on by intspacket. The
    ''' index wraps to 0 and sets wrapped when one more packet after the new index would reach
    ''' maxInts. For example, with maxInts 1000, intspacket 100 and index 800, v is 900, and 900+100
    ''' reaches 1000, so the index becomes 0. While extd.firsttime is set, the index stays put once
    ''' and the flag is cleared.
    ''' </summary>
    Public Sub updateidx()
        Dim v As Int32, n As DateTime
        v = myd.dat.nowintidx + myd.dat.intspacket
        n = DateTime.Now
        extd.endms += CLng(n.Subtract(lastupd).TotalMilliseconds)
        lastupd = n
        If v + myd.dat.intspacket >= myd.dat.maxInts Then
            myd.dat.wrapped = True
            myd.dat.nowintidx = 0
        ElseIf extd.firsttime Then
            extd.firsttime = False
        Else
            myd.dat.nowintidx = v
        End If
    End Sub
    ''' <summary>
    ''' Returns False when it sets s. s is set only after 3 s connected and after enough time for 5
    ''' samples. With samplehz 0 the floating division gives infinity, so nothing is checked.
    ''' </summary>
    Public Function is_ok(ByRef s$) As Boolean
        Dim tt = CInt(DateTime.Now.Subtract(connectSince).TotalSeconds)
        If Not myd.connected Or tt < 3 Or tt < 5 / extd.samplehz Then Return True
        trace("got " & decodeN & " after " & tt)
        If packetn = 0 Then
            s = "No data received"
        ElseIf (decodeN / tt) < (extd.samplehz / 2) Then
            s = "Too few packets decoded"
        Else
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' labels and vls are parallel arrays of 13 entries and must stay in the same order. second is
    ''' at least 1, so rates never divide by zero. Zero counts are left out; rxover 30 after 10 s
    ''' prints RXover:30=3.0/s. KB received uses integer division, so 2500 bytes shows as 2.
    ''' </summary>
    Public Function getIOStats(Optional checkconn As Boolean = True) As String
        If checkconn AndAlso Not myd.connected Then Return "Not connected"
        Dim i As Int32, ls As New StringBuilder, labels$() = split("KB received,Frame Errors,RXover,Overrun,IOErr,rxErr,rxEsc" & _
            ",rxMism,rxStartSync,rxContSync,rxBadSync,Overrun2,RX26", ","), vls() As Long = {bytesRcv \ 1000, _
            rcvError, rxover, overrun, ioErr, rxErr, rxEsc, rxMism, rxStartSync, rxContSync, rxBadSync, _
            overrun2, rx26}, second As Int32 = Math.Max(1, CInt(DateTime.Now.Subtract(connectSince).TotalSeconds))
        ' Auto mode returns only the nonzero counters on one line, with no packet summary.
        If myd.lresult.auto Then
            For i = 0 To vls.Length - 1
                If vls(i) > 0 Then ls.AppendFormat("{0}:{1}={2:f1}/s ", labels(i), vls(i), vls(i) / second)
            Next
            Return ls.ToString
        End If
        ls.AppendFormat("Packet Length={0} bytes: variables={1}, QuickSample={2}, Fuzzy Logic={3}", myd.cfg.wirePacketLen, myd.cfg.varlen, extd.qslen, extd.fzlen)
        ls.AppendLine()
        If myd.connected Then ls.AppendFormat("Connected for {0} seconds", second) : ls.AppendLine()
        For i = 0 To vls.Length - 1
            If vls(i) > 0 Then ls.AppendFormat("{0}:{1}={2:f1}/s ", labels(i), vls(i), vls(i) / second)
        Next
        ls.AppendLine()
        ' When packetn or decodeN is 0, the / division gives a non-finite Double instead of
        ' throwing.
        ls.AppendFormat("Packets={0} Avg={1:f0} Max={2} Receive rate {3:f1}/s", packetn, bytesRcv / packetn, packetMax, packetn / second)
        ls.AppendLine()
        ls.AppendFormat("Decodes={0} Avg={1:f0} Max={2} Decode rate {3:f1}/s", decodeN, bytesRcv / decodeN, decodeMax, decodeN / second)
        Return ls.ToString
    End Function
    Enum iom
        KeepClear = 0
        ReadCfg = 1
        ReadData = 2
        doNothing = 4
        ReadMem = 5
        loadReply = 6
    End Enum
    Public packetn As Int32
    Public overrun2 As Int32
    Public rxover As Int32
    ''' <summary>
    ''' inMax and outMax must be declared before b and bout, because field initializers run in
    ''' declaration order and the arrays are sized from them.
    ''' </summary>
    Protected inMax As Int32 = 400000,
    outMax As Int32 = 33000, memlen As Int32
    Protected b As Byte() = New Byte(inMax - 1) {}
    Protected bout As Byte() = New Byte(outMax - 1) {}
    Protected packetMax As Int32
    Public mempos As Int32, memp As Int32
    Protected hasV As Boolean, newV As Int32
    Protected decodeN As Int32, decodeMax As Int32
    Protected ioErr As Int32
    Protected rcvError As Int32
    Protected rxErr As Int32
    Protected rx26 As Int32
    Protected rxEsc As Int32
    Protected rxMism As Int32
    Protected rxStartSync As Int32
    Protected rxContSync As Int32
    Protected rxBadSync As Int32
    Protected bytesRcv As Long
    Dim lastupd As DateTime
End Class
