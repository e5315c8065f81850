' Serves as the abstract base for the application's shared state and services. Public fields hold
' view, terminal, capture-buffer, directory and editing state. MustOverride members leave device
' communication, messaging and number formatting to a derived class, while concrete helpers handle
' clipboard images, multipart uploads, paths, temp names, menus and packed-byte access. Several
' helpers read state through extd rather than Me, so the terminal ring, buffers and mac flag they
' use are that instance's. Nested extArray binds a block of device memory to one of the shared
' integer buffers, and getbyte/get4bit decode bytes and nibbles from those packed integers.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml

Public MustInherit Class ExtData
    Public autobot As portd
    Public portd As portd
    Public mono As Boolean
    Public idem As Boolean
    Public ts As Boolean
    Public ignorecfg As Boolean
    Public paused As Integer
    Public stepped As Boolean
    Public devices As New Dictionary(Of String, compilerC)
    Public progmode As Integer = 2
    Public parallaxDir As String = ""
    ''' <summary>
    ''' A Graphics on a 1x1 bitmap, so MeasureString and MeasureStringspace can measure text without
    ''' any visible control.
    ''' </summary>
    Public gfxnull As Graphics = Graphics.FromImage(New Bitmap(1, 1))
    Public mainform As mform
    Public basecnv() As Integer = New Integer() {10, -3, 16, 2, -2, -1}
    Public terminalinput As New List(Of Byte)
    Public inactive As Boolean
    Public trigstatus As Integer
    Public centeredtext As StringFormat
    Public vpmode As Integer
    Public weburl As String
    Public hasdac As Boolean
    Public showtrig As Boolean
    Public mode As Integer
    Public mode2 As Integer
    Public libdir As String
    Public portlist As portlC
    Public picCache As New Dictionary(Of String, Image)
    ''' <summary>
    ''' Time-per-division steps in a 1-2-5 sequence, rising from 50 ns to 5 s; getTimes emits them
    ''' in reverse order.
    ''' </summary>
    Private timedivS() As Double = New Double() {0.00000005, 0.0000001, 0.0000002, 0.0000005, 0.000001, 0.000002, 0.000005, 0.00001, 0.00002, 0.00005, 0.0001, 0.0002, 0.0005, 0.001, 0.002, 0.005, 0.01, 0.02, 0.05, 0.1, 0.2, 0.5, 1, 2, 5}
    Public dir As String
    ''' <summary>
    ''' Receive ring read by getterminal, which wraps at index 5000 and treats termIdx as the
    ''' position of the next write.
    ''' </summary>
    Public terminalIn() As Byte = New Byte(0 To 5000) {}
    Public clipped As Integer
    Public termIdx As Integer
    Public termmode As Integer
    Public obj As New Dictionary(Of String, Object)
    Public data As New Dictionary(Of String, Object)
    Public editor As Object
    Public reqwidget As New List(Of String)
    Public hasDebug As Boolean
    Public appname As String
    Public videosource As String
    Public stack() As Byte = New Byte(0 To 20) {}
    Public here As Integer
    Public spinrun As Boolean
    Public altchop As Boolean
    ''' <summary>
    ''' Parallel to scival: each prefix belongs to the multiplier at the same index, e.g. index 4
    ''' pairs "k" with 1000 and index 0 pairs "n" with 1E-09.
    ''' </summary>
    Public sciStr() As String = New String() {"n", "µ", "m", "", "k", "M", "G"}
    Public scival() As Double = New Double() {1E-09, 0.000001, 0.001, 1, 1000, 1000000, 1000000000}
    Public mtitle As String
    Public cfgcurrent() As String
    Public mac As Boolean
    Public timeAll As Double = 100
    Public timeSample As Double = 0.1
    Public timeFrame As Double
    Public timeFrameTmp As Double
    Public ldir As New List(Of String)
    Public bigr As Boolean
    Public savealll As Integer
    Public triggot As Integer
    Public curpos As Point
    Public scrpos As Point
    Public appdir As String
    Public userdir As String
    Public visdir As String
    Public cfgdir As String
    Public datadir As String
    Public docsdir As String
    Public plugindir As String
    Public curxml As String
    Public grlastgraphed As DateTime = DateTime.Now
    Public starttime As DateTime = DateTime.Now
    Public endms As Long
    Public editing As Boolean
    Public singleshot As Boolean
    Public draw As Boolean
    Public drawing As Boolean
    Public ignoreoffset As Boolean
    Public indrag As wc
    Public autoscaledelay As Double
    Public basetype As Type
    Public base2type As Type
    Public ctrll As New List(Of wc)
    Public selctrl As wc
    Public curctrl As wc
    Public copiedctrl As xmlelement2
    Public curmode As Integer
    Public hovmode As Integer
    Public hovctrl As wc
    Public imgresize As Rectangle
    Public WithEvents framegraph As graphV
    Public WithEvents frametrigger As Trigger
    Public updatel As New List(Of wc)
    Public greenL As Image
    Public redL As Image
    Public stresult As Integer = 1
    Public startview As Integer
    Public stmsg As String
    Public scrr As Rectangle
    Public act As New List(Of var2action)
    Public savegraph As graphV
    Public allgraphs As New List(Of graphV)
    Public undoX As xmldocument2
    Public freshinstall As Boolean
    Public numpaint As Integer
    Public mspaint As Integer
    ''' <summary>
    ''' qsdata and fzdata become the data arrays of extArray blocks initialised with types 2 and 3,
    ''' which also set qslen/qsptr and fzlen/fzptr.
    ''' </summary>
    Public qsdata() As Integer = New Integer(0 To 1500) {}
    Public fzdata() As Integer = New Integer(0 To 400) {}
    Public allmem() As Byte = New Byte(0 To 33000) {}
    Public qslen As Integer
    ''' <summary>
    ''' Has no compilerC; an extArray.init with type 0 gives this instance a fresh array and byte
    ''' length.
    ''' </summary>
    Public tv As New extArray(Nothing)
    Public fzlen As Integer
    Public memptr As Integer
    Public qsptr As Integer
    Public fzptr As Integer
    Public dbptr As Integer
    Public propclk As Integer
    Public framects As Integer
    Public samplehz As Integer
    Public firsttime As Boolean = True
    Public running As Boolean = True
    Public infile As Boolean
    Public spinObject As TreeNode
    Public compileInfo As String
    Public newmem As Boolean
    Public frametriggered As Boolean
    Public changeviewonconnect As Boolean
    Public lastview As String
    Private clipboardtext As String

    Public MustOverride Sub addrecent(ByVal fn As String)

    Public MustOverride Function pause() As Boolean

    Public MustOverride Sub doeeprom(ByVal s As String)

    Public MustOverride Sub viewtext(ByVal s As String, ByVal t As String)

    Public MustOverride Sub switchdevice(ByVal f As String, Optional ByRef nick As String = "Default")

    Public MustOverride Sub enddevices()

    Public MustOverride Function getmy(ByVal s As String) As Object

    Public MustOverride Sub finishcfg(ByVal md As compilerC)

    Public MustOverride Function ReadHub(ByVal addr As Integer, ByRef res As Integer) As Boolean

    Public MustOverride Function allow(ByVal b As Integer) As Boolean

    Public MustOverride Sub sendStrToCh(ByVal c As extch, ByVal str As String)

    Public MustOverride Sub sendDefaults()

    Public MustOverride Function getcfgtext(Optional ByVal fmt As String = "{0}:{1}{2}") As String

    Public MustOverride Function initfirm(ByVal sdir As String, ByVal ext As String) As Boolean

    Public MustOverride Function makeFileShort(ByVal bd As String, ByVal f As String) As String

    Public MustOverride Function makeFileLong(ByVal bd As String, ByVal inp As String) As String

    Public MustOverride Sub addUndo()

    Public MustOverride Function GetShortPath(ByVal longPath As String) As String

    Public MustOverride Sub updateFrame()

    Public MustOverride Sub reset()

    Public MustOverride Sub msg(ByVal m As String, Optional ByVal r As String = "Error")

    Public MustOverride Sub msgl(ByVal m As String, ByVal link As String, Optional ByVal t As String = "Error")

    Public MustOverride Function errmsg(ByVal ex As System.Exception, ByVal exp As String, Optional ByVal l As String = "") As Boolean

    Public MustOverride Function callDos(ByVal setd As Dictionary(Of String, String), ByVal app As String, ByVal workingdir As String, ByVal arg As String, ByVal err As DataReceivedEventHandler) As Process

    Public MustOverride Function connectProp(Optional ByVal wait As Boolean = False) As Boolean

    Public MustOverride Function disconnectProp() As Boolean

    Public MustOverride Function str2val(ByVal str As String) As Double

    Public MustOverride Function send(ByVal cfg As Integer, ByVal val As Double, Optional ByVal flush As Boolean = True) As UInteger

    Public MustOverride Sub sendterm(ByVal val As Byte, Optional ByVal flush As Boolean = True)

    Public MustOverride Sub sendcmd(ByVal val As Byte, Optional ByVal flush As Boolean = True)

    Public MustOverride Function send(ByVal cfg As Integer, ByVal val() As Byte, ByVal num As Integer, ByVal terminate As Boolean, Optional ByVal flush As Boolean = True) As UInteger

    Public MustOverride Function send(ByVal cfg As Integer, ByVal val As String, Optional ByVal flush As Boolean = True) As String

    Public MustOverride Function send(ByVal cfg As Integer, ByVal val As Integer, Optional ByVal flush As Boolean = True) As UInteger

    Public MustOverride Function fbyte(ByVal n As Integer) As Integer

    Public MustOverride Sub setfbyte(ByVal n As Integer, ByVal v As Integer)

    Public MustOverride Function fromfloat(ByVal i As Integer) As Double

    Public MustOverride Function niceScale(ByVal r As Double, ByRef off As Integer) As Double

    Public MustOverride Function unsciU(ByVal v As String, ByVal ch As extch) As Double

    Public MustOverride Function unsci(ByVal v As String) As Double

    Public MustOverride Function sciString(ByVal v As Double, ByVal fmt As String, Optional ByVal n As Integer = 3) As String

    Public MustOverride Function getunit(ByVal v As Double) As Integer

    Public MustOverride Sub firstview2()

    Public MustOverride Function getcom(ByVal d As compilerC) As ComlinkC

    ''' <summary>
    ''' Builds "t" plus a random number plus extension e in the temp folder, retrying until no file
    ''' of that name exists. Only a name is returned; no file is created.
    ''' </summary>
    Public Shared Function gettemp(ByVal e As String) As String
        Dim fn As String
        Do
            fn = pcmb(Path.GetTempPath(), "t" & (New Random()).Next() & e)
        Loop While File.Exists(fn)
        Return fn
    End Function

    ''' <summary>
    ''' Places the image on the clipboard in two formats, as a Bitmap and as a DIB, so programs that
    ''' accept only one of them can still paste it.
    ''' </summary>
    Public Sub saveimgtoclip(ByVal bmp As Image)
        Dim bmpStream As New MemoryStream()
        Dim dib As New MemoryStream()
        bmp.Save(bmpStream, System.Drawing.Imaging.ImageFormat.Bmp)
        ' A BMP stream starts with a 14-byte file header; dropping it leaves the bare
        ' device-independent bitmap that the Dib format expects.
        dib.Write(bmpStream.GetBuffer(), 14, CInt(bmpStream.Length - 14))
        bmpStream.Position = 0
        Dim dataObject As New DataObject()
        dataObject.SetData(DataFormats.Bitmap, bmp)
        dataObject.SetData(DataFormats.Dib, dib)
        ' False means the data is not kept on the clipboard after this process exits.
        Clipboard.SetDataObject(dataObject, False)
    End Sub

    ''' <summary>
    ''' POSTs a multipart/form-data body containing each name/value field and each named file, then
    ''' returns the response text. Only GetResponse and reading the reply are guarded: a failure
    ''' there returns Nothing, while errors while building or sending the request propagate to the
    ''' caller.
    ''' </summary>
    Public Function HttpUploadFile(ByVal url As String, ByVal nvc As System.Collections.Specialized.NameValueCollection, ByVal fnvc As List(Of fileitem)) As String
        Dim boundary As String = "---------------------------" & DateTime.Now.Ticks.ToString("x")
        ' The delimiter begins with CRLF so that each part's content ends before the next boundary
        ' line. The boundary itself is the tick count in hex, so it varies from call to call.
        Dim delimiter() As Byte = Encoding.ASCII.GetBytes(vbCrLF & "--" & boundary & vbCrLF)
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
        ' Clearing Proxy sends the request directly and skips automatic proxy detection.
        request.Proxy = Nothing
        request.ContentType = "multipart/form-data; boundary=" & boundary
        request.Method = "POST"
        request.KeepAlive = True
        request.Credentials = CredentialCache.DefaultCredentials
        Dim requestStream As Stream = request.GetRequestStream()
        Dim fieldTemplate As String = "Content-Disposition: form-data; name=""{0}""" & vbCrLF & vbCrLF & "{1}"
        For Each key As String In nvc.Keys
            requestStream.Write(delimiter, 0, delimiter.Length)
            Dim field() As Byte = Encoding.UTF8.GetBytes(String.Format(fieldTemplate, key, nvc(key)))
            requestStream.Write(field, 0, field.Length)
        Next
        requestStream.Write(delimiter, 0, delimiter.Length)
        ' Every file part is sent under the field name ufile[] with content type text/text,
        ' whatever the bytes actually are. A delimiter follows each part.
        Dim headerTemplate As String = "Content-Disposition: form-data; name=""{0}""; filename=""{1}""" & vbCrLF & "Content-Type: {2}" & vbCrLF & vbCrLF
        For Each item As fileitem In fnvc
            ' A fileitem built from a Nothing image keeps name as Nothing, so it is skipped here
            ' and contributes no part.
            If item.name IsNot Nothing Then
                Dim header() As Byte = Encoding.UTF8.GetBytes(String.Format(headerTemplate, "ufile[]", item.name, "text/text"))
                requestStream.Write(header, 0, header.Length)
                ' An empty file leaves data as Nothing and sends an empty part.
                If item.data IsNot Nothing Then requestStream.Write(item.data, 0, item.data.Length)
                requestStream.Write(delimiter, 0, delimiter.Length)
            End If
        Next
        Dim trailer() As Byte = Encoding.ASCII.GetBytes(vbCrLF & "--" & boundary & "--" & vbCrLF)
        requestStream.Write(trailer, 0, trailer.Length)
        requestStream.Close()
        Dim response As WebResponse = Nothing
        Try
            response = request.GetResponse()
            Dim reader As New StreamReader(response.GetResponseStream())
            Dim body As String = reader.ReadToEnd()
            reader.Close()
            response.Close()
            Return body
        Catch ex As Exception
            If response IsNot Nothing Then response.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Does the same as saveimgtoclip but first sets the image directly. It then replaces that with
    ''' a Bitmap+DIB data object, retrying up to 3 times 50 ms apart if the clipboard is busy.
    ''' </summary>
    Public Sub pasteimg(ByVal img As Image)
        Clipboard.SetImage(img)
        Dim bmpStream As New MemoryStream()
        Dim dib As New MemoryStream()
        img.Save(bmpStream, System.Drawing.Imaging.ImageFormat.Bmp)
        dib.Write(bmpStream.GetBuffer(), 14, CInt(bmpStream.Length - 14))
        bmpStream.Position = 0
        Dim dataObject As New DataObject()
        dataObject.SetData(DataFormats.Bitmap, img)
        dataObject.SetData(DataFormats.Dib, dib)
        Clipboard.SetDataObject(dataObject, False, 3, 50)
    End Sub

    ''' <summary>
    ''' Path.GetDirectoryName throws on invalid path characters. In that case the text before the
    ''' last separator is used instead; if there is no separator, Substring(0, -1) throws too and f
    ''' is returned whole.
    ''' </summary>
    Public Function getdir(ByVal f As String) As String
        Dim directoryName As String
        Try
            directoryName = Path.GetDirectoryName(f)
        Catch ex As Exception
            Try
                directoryName = f.Substring(0, f.LastIndexOf(Path.DirectorySeparatorChar))
            Catch ex2 As Exception
                directoryName = f
            End Try
        End Try
        Return directoryName
    End Function

    ''' <summary>
    ''' Maps a file extension, including its dot and case-sensitively, to a device name and switches
    ''' extd to it with the "Default" nickname. For example ".spin" and ".c" both select Propeller.
    ''' Any other extension, including ".SPIN", leaves the device unchanged.
    ''' </summary>
    Public Sub setdevice(ByVal ext As String)
        If ext = ".12b" OrElse ext = ".side" OrElse ext = ".cpp" OrElse ext = ".c" OrElse ext = ".h" OrElse ext = ".spin" Then
            extd.switchdevice("Propeller", "Default")
            Return
        End If
        If ext = ".bs2" Then
            extd.switchdevice("BS2", "Default")
            Return
        End If
        If ext = ".pbas" Then
            extd.switchdevice("PropBasic", "Default")
        End If
    End Sub

    ''' <summary>
    ''' Does nothing by default; derived classes may override it.
    ''' </summary>
    Public Overridable Sub showreg(ByVal s As String)
    End Sub

    ''' <summary>
    ''' Nibble i lies in byte i \ 2: even i takes the low 4 bits and odd i the high 4. E.g. i = 5
    ''' reads the high nibble of byte 2. A negative i gives a negative Mod and returns 0.
    ''' </summary>
    Public Function get4bit(ByVal i As Integer, ByVal ia() As Integer) As Byte
        Select Case i Mod 2
            Case 0
                Return CByte(getbyte(i \ 2, ia) And 15)
            Case 1
                Return getbyte(i \ 2, ia) >> 4
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Bytes are packed little-endian, four per Integer: byte i is in ia(i \ 4) at shift 8 * (i Mod
    ''' 4). E.g. i = 6 returns bits 16-23 of ia(1). The And 255 is needed because &gt;&gt; on
    ''' Integer keeps the sign, and an unmasked negative value would overflow CByte. A negative i
    ''' returns 0.
    ''' </summary>
    Public Function getbyte(ByVal i As Integer, ByVal ia() As Integer) As Byte
        Select Case i Mod 4
            Case 0
                Return CByte(ia(i \ 4) And 255)
            Case 1
                Return CByte((ia(i \ 4) >> 8) And 255)
            Case 2
                Return CByte((ia(i \ 4) >> 16) And 255)
            Case 3
                Return CByte((ia(i \ 4) >> 24) And 255)
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' CInt rounds the measured float size to the nearest integer.
    ''' </summary>
    Public Function MeasureString(ByVal s As String, ByVal f As Font) As Size
        Dim sz As SizeF = gfxnull.MeasureString(s, f)
        Return New Size(CInt(sz.Width), CInt(sz.Height))
    End Function

    ''' <summary>
    ''' MeasureTrailingSpaces makes trailing blanks count toward the width; by default MeasureString
    ''' ignores them.
    ''' </summary>
    Public Function MeasureStringspace(ByVal s As String, ByVal f As Font) As Size
        Dim sz As SizeF = gfxnull.MeasureString(s, f, New Point(0, 0), New StringFormat(StringFormatFlags.MeasureTrailingSpaces))
        Return New Size(CInt(sz.Width), CInt(sz.Height))
    End Function

    ''' <summary>
    ''' Joins f to dir and normalises the result with GetFullPath. When the file is missing or fails
    ''' to load, a blank 1x1 bitmap is returned, so callers never receive Nothing.
    ''' </summary>
    Public Function getpic(ByVal f As String, ByVal dir As String) As Image
        f = Path.GetFullPath(pcmb(dir, f))
        Try
            If File.Exists(f) Then
                Return Image.FromFile(f)
            End If
        Catch ex As Exception
        End Try
        Return New Bitmap(1, 1)
    End Function

    ''' <summary>
    ''' Insert(0) reverses timedivS, so the list runs from 5 s down to 50 ns, each entry formatted
    ''' through sciString with 3 as its last argument.
    ''' </summary>
    Public Function getTimes() As String()
        Dim a As New List(Of String)
        For Each b As Double In timedivS
            a.Insert(0, sciString(b, "{0}{1}s", 3))
        Next
        Return a.ToArray()
    End Function

    Public Sub doevent()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Returns the terminal text received since tidx and advances tidx to extd.termIdx, so repeated
    ''' calls return only new data. When the write position has wrapped, the text is the tail from
    ''' tidx to 5000 plus the head up to termIdx. E.g. tidx 4990 and termIdx 10 give bytes 4990-4999
    ''' followed by 0-9. Equal indexes give an empty string.
    ''' </summary>
    Public Function getterminal(ByRef tidx As Integer) As String
        Dim ascii As New ASCIIEncoding()
        Dim text As String
        If extd.termIdx >= tidx Then
            text = ascii.GetString(extd.terminalIn, tidx, extd.termIdx - tidx)
        Else
            text = ascii.GetString(extd.terminalIn, tidx, 5000 - tidx) & ascii.GetString(extd.terminalIn, 0, extd.termIdx)
        End If
        tidx = extd.termIdx
        Return text
    End Function

    ''' <summary>
    ''' True as soon as one entry equals b after trimming both; an empty list gives False.
    ''' </summary>
    Public Function matchesl(ByVal f As List(Of String), ByVal b As String) As Boolean
        For Each c As String In f
            If matches(c, b) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function matchesl(ByVal f() As String, ByVal b As String) As Boolean
        For Each a As String In f
            If matches(a, b) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Compares case-sensitively after removing leading and trailing whitespace from both sides.
    ''' </summary>
    Public Function matches(ByVal f As String, ByVal b As String) As Boolean
        Return f.Trim() = b.Trim()
    End Function

    ''' <summary>
    ''' Walks the InnerException chain and joins the messages with spaces. If any exception in the
    ''' chain is a ThreadAbortException, it returns True at once and traces nothing. Otherwise it
    ''' passes the text to Tracer with level 1 and returns False.
    ''' </summary>
    Public Function errTrace(ByVal ex As Exception) As Boolean
        Dim a As New StringBuilder()
        Do While ex IsNot Nothing
            a.Append(ex.Message & " ")
            If TypeOf ex Is ThreadAbortException Then
                Return True
            End If
            ex = ex.InnerException
        Loop
        Tracer(a.ToString(), 1)
        Return False
    End Function

    ''' <summary>
    ''' Adds one menu item per PDF in extd.parallaxDir just above the last two entries of m, with
    ''' the file's full path in Tag for dop to open. Because every insert uses the same pos, later
    ''' files land above earlier ones, and the separator inserted last ends up above them all. E.g.
    ''' with 5 items, pos is 3. With fewer than 2 items, or a missing folder, nothing changes.
    ''' </summary>
    Public Sub addparallaxhelp(ByVal m As ToolStripMenuItem)
        Dim added As Boolean
        Dim pos As Integer
        Dim item As ToolStripMenuItem
        If Not Directory.Exists(extd.parallaxDir) Then
            Return
        End If
        Dim drop As ToolStripItemCollection = m.DropDownItems
        pos = drop.Count - 2
        If pos >= 0 Then
            For Each fileInfo As FileInfo In New DirectoryInfo(extd.parallaxDir).GetFiles("*.pdf")
                item = New ToolStripMenuItem(Path.GetFileNameWithoutExtension(fileInfo.Name), Nothing, AddressOf dop)
                item.Tag = fileInfo.FullName
                drop.Insert(pos, item)
                added = True
            Next
            If added Then
                drop.Insert(pos, New ToolStripSeparator())
            End If
        End If
    End Sub

    Public Sub dop(ByVal s As Object, ByVal e As EventArgs)
        openDos(CStr(DirectCast(s, ToolStripMenuItem).Tag))
    End Sub

    ''' <summary>
    ''' Processes submenus depth-first, then adapts this item's shortcut text. On Windows, custom
    ''' display strings are cleared. On a Mac they get a ⌘ prefix and the item's font is replaced.
    ''' Any exception, including a cast failure on a non-separator item that is not a menu item,
    ''' silently stops processing of this item.
    ''' </summary>
    Public Sub domenui(ByVal m As ToolStripMenuItem, ByVal f As Font)
        Dim shortcut As Integer
        Dim shown As String
        Dim display As String
        Try
            For Each current As ToolStripItem In m.DropDownItems
                If Not TypeOf current Is ToolStripSeparator Then
                    domenui(DirectCast(current, ToolStripMenuItem), f)
                End If
            Next
            shortcut = m.ShortcutKeys
            display = m.ShortcutKeyDisplayString
            If extd.mac Then
                m.Font = f
            End If
            If display > "" Then
                If Not extd.mac Then
                    m.ShortcutKeyDisplayString = ""
                Else
                    m.ShortcutKeyDisplayString = "⌘" & display
                    ' The new shortcut is the character code of the display string's first
                    ' character combined with Alt.
                    m.ShortcutKeys = CType(asc(display(0)) + Keys.Alt, Keys)
                End If
            ElseIf shortcut = Keys.Delete And extd.mac Then
                m.ShortcutKeys = Keys.None
                m.ShortcutKeyDisplayString = ""
            ElseIf shortcut > 47 And extd.mac Then
                Dim keyCode As Integer = shortcut And Keys.KeyCode
                ' Codes above 97 are shifted so that function keys become digits: F5 (116) gives
                ' 116 - 111 + 48 = 53, shown as "⌘5" and bound to D5 with Alt.
                If keyCode > 97 Then
                    keyCode = (keyCode - 111) + 48
                    shown = "⌘" & ChrW(keyCode)
                    m.ShortcutKeys = CType(keyCode + Keys.Alt, Keys)
                Else
                    ' For other keys the shown text is the key code as a character, e.g. Keys.S
                    ' (83) shows "S". Shift adds an "o" prefix and Control adds a "⌘" prefix.
                    shown = ChrW(keyCode)
                    If (shortcut And Keys.Shift) > 0 Then
                        shown = "o" & shown
                    End If
                    If (shortcut And Keys.Control) > 0 Then
                        shown = "⌘" & shown
                        m.ShortcutKeys = CType(shortcut + Keys.Control, Keys)
                    End If
                End If
                m.ShortcutKeyDisplayString = shown
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A single item is returned bare; any other count is joined through joinc with a comma and
    ''' wrapped in brackets.
    ''' </summary>
    Public Function list2str(ByVal l As List(Of String)) As String
        If l.Count = 1 Then
            Return l(0)
        End If
        Return String.Format("[{0}]", joinc(l, ","))
    End Function

    ''' <summary>
    ''' Gives the path to toPath relative to the directory fromPath. Both paths are joined to the
    ''' current directory and split on the separator, and shared leading segments are dropped,
    ''' compared case-insensitively. Each remaining fromPath segment then becomes "..". E.g. from
    ''' C:\a\b to C:\a\c\d.txt leaves ["b"] and ["c","d.txt"], giving ..\c\d.txt. With no shared
    ''' first segment (e.g. different drives) toPath is returned unchanged.
    ''' </summary>
    Public Function GetRelativePath(ByVal fromPath As String, ByVal toPath As String) As String
        Dim found As Boolean
        Dim fromParts As New List(Of String)(Path.Combine(Environment.CurrentDirectory, fromPath).Split(Path.DirectorySeparatorChar))
        Dim toParts As New List(Of String)(Path.Combine(Environment.CurrentDirectory, toPath).Split(Path.DirectorySeparatorChar))

        While fromParts.Count > 0 AndAlso (toParts.Count > 0 AndAlso StringComparer.OrdinalIgnoreCase.Compare(fromParts(0), toParts(0)) = 0)
            fromParts.RemoveAt(0)
            toParts.RemoveAt(0)
            found = True
        End While
        If Not found Then
            Return toPath
        End If
        Dim rel As New StringBuilder()

        For i As Integer = 0 To fromParts.Count - 1
            If rel.Length > 0 Then
                rel.Append(Path.DirectorySeparatorChar)
            End If
            rel.Append("..")
        Next
        For Each part As String In toParts
            If rel.Length > 0 Then
                rel.Append(Path.DirectorySeparatorChar)
            End If
            rel.Append(part)
        Next
        Return rel.ToString()
    End Function

    ''' <summary>
    ''' GetTempFileName creates an empty file; the text is appended to it, and the file is then
    ''' opened in Notepad.
    ''' </summary>
    Public Sub showfile(ByVal s As String)
        Dim tempFileName As String = My.Computer.FileSystem.GetTempFileName()
        My.Computer.FileSystem.WriteAllText(tempFileName, s, True)
        Me.opennotepad(tempFileName)
    End Sub

    Public Sub opennotepad(ByVal webaddress As String)
        Try
            ' Any failure to start Notepad is ignored.
            Process.Start("notepad", webaddress)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lets the shell open the path with its associated program. If that throws, it falls back to
    ''' Notepad, and a failure there is not caught.
    ''' </summary>
    Public Sub openDos(ByVal webaddress As String)
        Try
            Process.Start(webaddress)
        Catch ex As Exception
            Process.Start("notepad", webaddress)
        End Try
    End Sub

    Public Sub dbg(ByVal t As String)
        Console.Out.WriteLine(t)
    End Sub

    ''' <summary>
    ''' With ModifyString, MeasureText writes the path-ellipsised text into the string it is given,
    ''' shortening the middle of the path to fit width. String.Copy makes that a separate string
    ''' from full.
    ''' </summary>
    Public Function makeFileShort(ByVal full As String, ByVal width As Integer, ByVal ft As Font) As String
        Dim fname As String = String.Copy(full)
        TextRenderer.MeasureText(fname, ft, New Size(width, 0), TextFormatFlags.ModifyString Or TextFormatFlags.PathEllipsis)
        Return fname
    End Function

    ''' <summary>
    ''' Finds or creates one element per slash-separated segment, recursing from parent, and returns
    ''' the deepest element. For "/a/b", item is "a" and 1 + 2 characters are skipped, leaving "b".
    ''' That step then leaves "", which returns the element. SelectSingleNode treats each segment as
    ''' an XPath step, so a plain name reuses the first child element with that name.
    ''' </summary>
    Public Function makeXPath(ByVal doc As XmlDocument, ByVal parent As XmlNode, ByVal xpath As String) As XmlElement
        Dim node As XmlNode
        Dim item As String = xpath.Trim("/"c).Split("/"c)(0)
        If String.IsNullOrEmpty(item) Then
            Return DirectCast(parent, XmlElement)
        End If
        node = parent.SelectSingleNode(item)
        If node Is Nothing Then
            node = parent.AppendChild(doc.CreateElement(item))
        End If
        Return makeXPath(doc, node, xpath.Substring(Math.Min(xpath.Length, item.Length + If(xpath(0) = "/"c, 2, 1))))
    End Function

    ''' <summary>
    ''' Whitespace-only text is skipped, since Clipboard.SetText rejects an empty string.
    ''' </summary>
    Private Sub doclip()
        If clipboardtext.Trim() > "" Then
            Clipboard.SetText(clipboardtext)
        End If
    End Sub

    ''' <summary>
    ''' The clipboard needs a single-threaded apartment, so the copy runs on a new STA thread. Join
    ''' blocks until it finishes, which keeps clipboardtext unchanged while doclip reads it.
    ''' </summary>
    Public Sub setclipboardtxt(ByVal t As String)
        clipboardtext = t
        Dim th As Thread = New Thread(New ThreadStart(AddressOf Me.doclip))
        th.SetApartmentState(ApartmentState.STA)
        th.Start()
        th.Join()
    End Sub

    ''' <summary>
    ''' Loops until the GUID-based name is unused in the temp folder. Unlike makeUTempDir, nothing
    ''' is created on disk.
    ''' </summary>
    Public Function makeUFile(ByVal ext As String) As String
        Dim fn As String

        Do
            fn = pcmb(Path.GetTempPath(), Guid.NewGuid().ToString() & ext)
        Loop While File.Exists(fn)
        Return fn
    End Function

    Public Function makeUTempDir() As String
        Dim tempDir As String

        Do
            tempDir = pcmb(Path.GetTempPath(), Guid.NewGuid().ToString())
        Loop While Directory.Exists(tempDir)
        Directory.CreateDirectory(tempDir)
        Return tempDir
    End Function

    ''' <summary>
    ''' Rejoins the directory with the file name minus its extension through pcmb, keeping the path
    ''' and dropping only the final extension.
    ''' </summary>
    Public Function stripExtension(ByVal ff As String) As String
        Return pcmb(Path.GetDirectoryName(ff), Path.GetFileNameWithoutExtension(ff))
    End Function

    ''' <summary>
    ''' centeredtext centres text horizontally.
    ''' </summary>
    Public Sub New()
        centeredtext = New StringFormat()
        centeredtext.Alignment = StringAlignment.Center
    End Sub

    ''' <summary>
    ''' Holds one upload part: the name sent as the filename and the raw bytes.
    ''' </summary>
    Public Class fileitem
        Public name As String

        Public data() As Byte

        ''' <summary>
        ''' Encodes the image as PNG and then disposes it, so the caller must not use the image
        ''' afterwards. With a Nothing image both fields stay Nothing.
        ''' </summary>
        Public Sub New(ByVal n As String, ByVal b As Image)
            If b Is Nothing Then
                Return
            End If
            Dim png As New MemoryStream()
            b.Save(png, System.Drawing.Imaging.ImageFormat.Png)
            data = png.ToArray()
            b.Dispose()
            name = n
            png.Close()
        End Sub

        ''' <summary>
        ''' Reads the whole file at path v. A zero-length file leaves data as Nothing, and CInt
        ''' throws for files larger than the Integer range.
        ''' </summary>
        Public Sub New(ByVal n As String, ByVal v As String)
            Dim length As Integer
            Using fileStream As FileStream = New FileInfo(v).OpenRead()
                length = CInt(fileStream.Length)
                If length > 0 Then
                    ReDim data(0 To length - 1)
                    fileStream.Read(data, 0, length)
                End If
            End Using
            name = n
        End Sub
    End Class

    Public Class TPage
        Inherits TabPage

        ''' <summary>
        ''' The empty override suppresses the default background fill of the tab page.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        End Sub
    End Class

    ''' <summary>
    ''' Describes a block of device memory of ln longs at address propPtr. The block is backed by a
    ''' shared or private Integer array chosen by type in init, and its bytes are read through
    ''' getbyte, get4bit and getb.
    ''' </summary>
    Public Class extArray
        Public boffset As Integer
        Public frame As Integer
        Public len As Integer
        Public extra As Integer
        Public propPtr As Integer
        Public type As Integer
        Public data() As Integer
        Public myd As compilerC

        Public Sub New(ByVal _myd As compilerC)
            myd = _myd
        End Sub

        Public Function getbyte(ByVal i As Integer) As Byte
            Return extd.getbyte(i, data)
        End Function

        Public Function get4bit(ByVal i As Integer) As Byte
            Return extd.get4bit(i, data)
        End Function

        ''' <summary>
        ''' Returns the block's size in bytes (ln * 4) and resets boffset to -1. For ln = 0 it
        ''' returns 0 and leaves everything else untouched. Type 0 gives extd.tv a new array; 1 uses
        ''' myd.dat.vals and records the length and address in myd.cfg; 2 uses qsdata; 3 uses
        ''' fzdata. Type 4 only stores the address of the last long in dbptr, e.g. ptr 100 and ln 3
        ''' give 108. Types 2 and above 4 take the next buffer offset from bo and advance it.
        ''' </summary>
        Public Function init(ByVal ptr As Integer, ByVal ln As Integer, ByVal t As Integer, ByRef bo As Integer) As Integer
            boffset = -1
            len = 0
            If ln = 0 Then
                Return 0
            End If
            len = ln * 4
            propPtr = ptr
            type = t
            Select Case t
                Case 0
                    extd.tv.len = len
                    extd.tv.data = New Integer(ln - 1) {}
                    data = extd.tv.data
                Case 1
                    myd.cfg.varlen = len
                    myd.cfg.varptr = ptr
                    data = myd.dat.vals
                Case 2
                    extd.qslen = len
                    extd.qsptr = ptr
                    data = extd.qsdata
                    boffset = bo
                    bo = bo + 1
                Case 3
                    extd.fzlen = len
                    extd.fzptr = ptr
                    data = extd.fzdata
                Case 4
                    extd.dbptr = ptr + len - 4
                Case Else
                    data = New Integer(ln - 1) {}
                    boffset = bo
                    bo = bo + 1
            End Select
            Return len
        End Function

        ''' <summary>
        ''' The length in longs: len holds bytes, four per Integer.
        ''' </summary>
        Public Function leni() As Integer
            Return len \ 4
        End Function

        ''' <summary>
        ''' Does the same little-endian extraction as getbyte but returns an Integer. A negative i
        ''' returns 0.
        ''' </summary>
        Public Function getb(ByVal i As Integer) As Integer
            Select Case i Mod 4
                Case 3
                    Return (data(i \ 4) >> 24) And 255
                Case 2
                    Return (data(i \ 4) >> 16) And 255
                Case 1
                    Return (data(i \ 4) >> 8) And 255
                Case 0
                    Return data(i \ 4) And 255
                Case Else
                    Return 0
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Exposes picI, names and descs through the read-only properties Image, Name and Description;
    ''' fname has no property.
    ''' </summary>
    Public Class firmwareData
        Public picI As Image
        Public names As String
        Public descs As String
        Public fname As String

        Public ReadOnly Property Image() As Image
            Get
                Return picI
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return names
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return descs
            End Get
        End Property

        Public Sub New(ByVal a1 As Image, ByVal b2 As String, ByVal c2 As String, ByVal d2 As String)
            picI = a1
            names = b2
            descs = c2
            fname = d2
        End Sub
    End Class

    Public Interface doer
        Function dothis(ByVal x As Integer, Optional ByVal y As Object = Nothing) As Integer
    End Interface

    ''' <summary>
    ''' Explicit values leave gaps: close is 0 through deactivated 6, doupdate 10 through showbug
    ''' 14, debug 16, and compiledocs 19 through compiledocsnovp 24. Inserting or reordering members
    ''' shifts the numbers that follow.
    ''' </summary>
    Public Enum does
        close
        preconnect
        postconnected
        parsedconfig
        switchedtab
        activate
        deactivated
        doupdate = 10
        setvert0
        setvert1
        gomain
        showbug
        debug = 16
        compiledocs = 19
        runram
        runeeprom
        loadram
        loadeeprom
        compiledocsnovp
    End Enum

    ''' <summary>
    ''' Numbered 0 (off) through 4 (ignored) in declaration order.
    ''' </summary>
    Public Enum tstatus
        off
        stale
        waiting
        current
        ignored
    End Enum

    ''' <summary>
    ''' Values of mode. In dso mode the trigger carries its horizontal position.
    ''' </summary>
    Public Enum modeE
        dso = 1
    End Enum
End Class
