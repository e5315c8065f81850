' Base class for a device and its compiler. It holds the connection state, the configuration and
' the data channels in datac, plus a variable map that copies values from other devices.
' Subclasses override the compile, load, image and reset hooks; the base versions with no body
' return False. The nested mapc is driven by a polling loop: the shared domaps visits each device
' in extd.devices about every 50 ms and calls its domap. LoadResult and CompileErr carry the log,
' the valid ports and the error details of a load or compile.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public MustInherit Class compilerC
    Public name As String
    Public Shared text As String
    Public ftitle As String = "file"
    Public hw As String = ""
    Public livedit As String = ""
    Public debugg As Boolean
    Public cfg As New vpcfgC
    Public mark As Boolean
    Public haslivevalues As Boolean
    Public livevalues As Boolean
    Public runtype As runE
    Public Enum doS
        nada
        connectC
        loadC
        loadconnectC
        versionC
        compiledocsC
        compilestringC
        compilefileC
        compilenadaC
    End Enum
    ''' <summary>
    ''' Builds a settings key from this instance's lower-cased name, e.g. name "ABC" and s "port"
    ''' give "hw.abc.port".
    ''' </summary>
    Public Function hwkey(ByVal s As String) As String
        Return String.Format("hw.{0}.{1}", name.ToLower(), s)
    End Function
    ''' <summary>
    ''' The base version has no body, so it returns 0 unless a subclass overrides it.
    ''' </summary>
    Public Overridable Function controlvaraddr(ByVal n As Integer) As Integer
    End Function
    Public Overridable Function stopbot() As Boolean
        Return False
    End Function
    Public Function connectstr() As String
        If Not connected Then
            Return "Disconnected"
        End If
        ' Using / makes a Double, so 115200 baud shows as "Connected at 115.2 kbps.".
        Return String.Format("Connected at {0} kbps.", (actualbaud / 1000))
    End Function
    Public Function tostr() As String
        ' The marker is "***" only when d is this same object, otherwise three spaces, so rows
        ' stay aligned. com, portd and dat are all dereferenced here, so each must be set first.
        Return String.Format("{0}name={1},compiler={2},link={3},port={4},data={5},map={6}", If(d Is Me, "***", "   "), nick, name, com.tostr(), portd.text, dat.tostr(), map.mapstr)
    End Function
    Public Overridable Function info() As String
        Return name & compileinfo
    End Function
    Public Class mapc
        Public myd As compilerC
        Public param As candraw
        ''' <summary>
        ''' Runs until extd.running turns false. Each pass copies the device values into a new list,
        ''' so the loop does not iterate the live collection. An exception from one device's map is
        ''' swallowed so the remaining devices are still processed.
        ''' </summary>
        Public Shared Sub domaps()
            While extd.running
                Dim extl As New List(Of compilerC)
                extl.AddRange(extd.devices.Values)
                For Each dev As compilerC In extl
                    Try
                        dev.map.domap()
                    Catch ex As Exception
                    End Try
                Next
                Thread.Sleep(50)
            End While
        End Sub
        Public Sub New(ByVal _myd As compilerC)
            myd = _myd
        End Sub
        ''' <summary>
        ''' One map entry of the form local=device.channel: myv names a channel here, thd the key in
        ''' extd.devices and thv the remote channel. oldv is the last value seen and upd is the
        ''' redraw countdown.
        ''' </summary>
        Public Class varmapc
            Public myv As String
            Public thd As String
            Public thv As String
            Public oldv As Integer
            Public upd As Integer
            Public Property tostr() As String
                Get
                    Return String.Format("{0}={1}.{2}", myv, thd, thv)
                End Get
                Set(ByVal value As String)
                    ' Both greedy groups split at the last '=' and then at the last '.', e.g.
                    ' "a=dev.x" gives a, dev, x and "a=b.c.d" gives a, b.c, d. A string that does
                    ' not match leaves all three fields empty.
                    Dim m As Match = Regex.Match(value, "(.+)=(.+)\.(.+)")
                    myv = m.Groups(1).Value
                    thd = m.Groups(2).Value
                    thv = m.Groups(3).Value
                End Set
            End Property
        End Class
        Public varl As New List(Of varmapc)
        Public devToVar As New Dictionary(Of String, List(Of varmapc))
        ''' <summary>
        ''' An entry whose value was just copied skips the countdown for that pass. Otherwise upd
        ''' drops by one per pass, and at 1 it is reset to 0 with a final drawme. A copy that sets
        ''' upd to 5 therefore triggers its closing redraw five unchanged passes later.
        ''' </summary>
        Public Sub domap()
            For Each m As varmapc In varl
                If dovar(m) Then
                    Continue For
                End If
                If m.upd = 0 Then
                    Continue For
                ElseIf m.upd = 1 Then
                    trace("off")
                    m.upd = 0
                    param.drawme()
                Else
                    trace(m.upd.ToString)
                    m.upd -= 1
                End If
            Next
        End Sub
        ''' <summary>
        ''' Returns True only when the remote device exists, both devices are connected, both
        ''' channels resolve, the remote value differs from oldv and the send succeeds. oldv is
        ''' updated before sending, so a value that fails to send is not retried until it changes
        ''' again.
        ''' </summary>
        Private Function dovar(ByVal m As varmapc) As Boolean
            If Not extd.devices.ContainsKey(m.thd) Then
                Return False
            End If
            Dim remd = extd.devices(m.thd)
            If Not remd.connected Then
                Return False
            End If
            Dim remch = remd.dat.lookup(m.thv, False)
            Dim hereCh = myd.dat.lookup(m.myv, False)
            If hereCh Is Nothing Or remch Is Nothing Then
                Return False
            End If
            Dim newval = remch.getint
            If newval = m.oldv Then
                Return False
            End If
            m.oldv = newval
            Try
                If myd.connected Then
                    ' Each channel slot is four bytes past varptr, e.g. boffset 3 writes at varptr
                    ' + 12.
                    myd.com.Send(myd.cfg.varptr + hereCh.boffset * 4, newval, True)
                    m.upd = 5
                    param.drawme()
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function
        ''' <summary>
        ''' The getter joins the entries with commas in the form the setter parses.
        ''' </summary>
        Public Property mapstr() As String
            Get
                Dim a As New List(Of String)
                For Each v As varmapc In varl
                    a.Add(v.tostr)
                Next
                Return joinc(a, ",")
            End Get
            Set(ByVal value As String)
                ' The setter rebuilds varl and the per-device index devToVar from scratch, so no
                ' entries from an earlier string survive. An empty string still yields one entry
                ' with empty fields, because Split returns a single empty item.
                varl.Clear()
                devToVar.Clear()
                For Each m As String In value.Split(","c)
                    Dim vm As New varmapc
                    vm.tostr = m
                    If Not devToVar.ContainsKey(vm.thd) Then
                        devToVar(vm.thd) = New List(Of varmapc)
                    End If
                    devToVar(vm.thd).Add(vm)
                    varl.Add(vm)
                Next
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Each instance owns one map bound to itself, and domaps reaches it through dev.map.
    ''' </summary>
    Public map As New mapc(Me)
    Public dostop As Boolean
    Public initvar As String = "{0}={1}"
    Public whenshown As String = "Debug your program"
    Public doconfig As Boolean
    Public hidemenu As Boolean
    Public noconnect As Boolean
    Public Overridable Function rmcompile() As Boolean
    End Function
    Public nick As String
    Public rslt As String
    Public fn As String
    Public canconnect As Boolean = True
    Public Overridable Function compile(ByRef didcom As Boolean) As Boolean
    End Function
    Public cbinary As String
    Public ext As String
    Public Overridable Function getDocs() As Boolean
        Return False
    End Function
    Public Overridable Function img2string() As Boolean
    End Function
    Public Overridable Function img2file() As Boolean
    End Function
    Public Overridable Function doReset() As Boolean
    End Function
    ''' <summary>
    ''' Collects a timestamped log and the outcome of one load or compile. init resets the result
    ''' fields and port choices but leaves the log, which only clearlog replaces.
    ''' </summary>
    Public Class LoadResult
        Private log As New StringBuilder("Log:" & vbCrLf)
        Public logstr As String
        Public Compile As CompileErr
        Public connectid As Integer
        Public dbgfile As String
        Public overview As String
        Public identify As String
        Public config As String
        Public load As String
        Public build As String
        Public port As String
        Public noswitchview As Boolean
        Public auto As Boolean
        Public found As Boolean
        Public Exception As System.Exception
        Public cfgb As Integer
        Public validPortDict As New Dictionary(Of String, String)
        Public Sub clearlog()
            log = New StringBuilder("Log:")
        End Sub
        Public Function getlog() As String
            Return log.ToString
        End Function
        Public Sub logm(ByVal m As String)
            ' The prefix holds only seconds and hundredths, e.g. "07:42 ". Each entry is also
            ' echoed to the console.
            m = Date.Now.ToString("ss:ff ") & m
            log.AppendLine(m)
            Console.WriteLine(m)
        End Sub
        Public Sub init()
            load = ""
            build = ""
            config = ""
            identify = ""
            Exception = Nothing
            Compile = New CompileErr
            validPortDict.Clear()
        End Sub
    End Class
    ''' <summary>
    ''' Being a structure, it is copied on assignment, so editing a copy read from lresult.Compile
    ''' leaves the stored value unchanged.
    ''' </summary>
    Public Structure CompileErr
        Public Filename As String
        Public l1 As String
        Public l2 As String
        Public l3 As String
        Public ByteStart As Integer
        Public ByteLength As Integer
        Public line As Integer
        Public [Error] As String
        Public msg As String
        Public Detail As String
        Public log As String
    End Structure

    Public lresult As New LoadResult

    Public com As ComlinkC
    Public portd As portd
    Public actualbaud As Integer
    Public connected As Boolean
    Public custom As customC.nodeC
    Public id As Integer
    Public itype As Integer
    Public compileinfo As String

    Public how As doS
    Public noVP As Boolean
    Public wDBg As Boolean
    Public compileO As Boolean
    Public toEEPROM As Boolean
    Public dontShowCompileError As Boolean
    Public vars As Dictionary(Of String, String)

    Public dat As datac

    Public Overridable Function loadimg(ByVal mode As Integer) As Boolean
    End Function

    Public Overridable Function dispose2() As Boolean
        ' com must already be set or this throws. With no Return statement, the function returns
        ' False.
        com.Close()
    End Function

    ''' <summary>
    ''' Subclasses may return a specialised runner; the base returns a plain runC.
    ''' </summary>
    Public Overridable Function getrunner() As runC
        Return New runC
    End Function
End Class
