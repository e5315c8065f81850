''' <summary>
''' Holds one trigger setting for a graphV and turns it into the values that the sample searches
''' use. Settings arrive as text through the cfgstr setter, or through the click, drag and
''' per-variable set handlers. Most of these paths end in fromVar, which recomputes mask, v1 and v2
''' and refreshes the shared frame-trigger flag in extd. getValTrigger scans stream samples
''' backwards from a position and keeps its hit in trStream, while getFrameTrigger scans a frame's
''' decoded samples forward and keeps its hit in trFrame; both reset trigOK on a hit and increment
''' it on a miss. statstr, cfgstr and legendLSA render the current setting as text or as glyphs
''' beside the bit legend.
''' </summary>
Public Class Trigger

    ''' <summary>
    ''' The order of these members matters: values below bitP are level tests, several methods test
    ''' compare &lt; bitP to mean a level test, and compare - bitX is used as an index into
    ''' compareBitC.
    ''' </summary>
    Public Enum compareE As Integer
        rise = 0
        fall
        equal
        greater
        less
        different
        bitP
        bitX
        bitR
        bitF
        bit0
        bit1
    End Enum
    Public Enum modeE As Integer
        auto = 0
        normal
    End Enum
    Public Enum runModeE As Integer
        off = 0
        continuous
        singleshot
    End Enum

    Public Enum opModeE As Integer
        singlebit
        multibit
        value
        rs232
    End Enum

    ''' <summary>
    ''' The channel the trigger reads; the cfgstr setter and fromVar reassign it from source.
    ''' </summary>
    Public ch As graphCh
    Public runMode As Integer
    Public mode As Integer
    Public ext As Boolean
    Public opMode As Integer
    ''' <summary>
    ''' Set by fromVar for the bit modes: a hit needs the earlier sample ANDed with mask to equal v1
    ''' and the later sample ANDed with mask to equal v2.
    ''' </summary>
    Public mask As Integer
    Public v2 As Integer
    Public v1 As Integer
    Public value As Double
    Public compare As Integer = compareE.bitF
    ''' <summary>
    ''' The position of each character is its compareE level value ('&gt;' rise, '&lt;' fall, '='
    ''' equal, '}' greater, '{' less, '!' different), so the parser maps a config character straight
    ''' to compare with IndexOf.
    ''' </summary>
    Public compareValueC As Char() = "><=}{!___".ToCharArray()
    ''' <summary>
    ''' Indexed by compare - bitX, so bitX gives 'x', bitR gives 'r' and bitF gives 'f'; doLSAClick
    ''' also uses this order to cycle multibit characters.
    ''' </summary>
    Public compareBitC As Char() = "xrf10".ToCharArray()
    Public bit As Integer
    Public baud As Integer
    Public source As Integer
    ''' <summary>
    ''' One character per bit, with index 31 - k holding bit k (index 31 is bit 0); the legal
    ''' characters are 0, 1, r, f and x, and the constructor fills it with 'x'.
    ''' </summary>
    Private bitpattern(31) As Char
    ''' <summary>
    ''' Count of consecutive searches that found no hit; a hit resets it to 0.
    ''' </summary>
    Public trigOK As Integer
    Public lastTrigX As Long
    Public mygraph As graphV
    Public trFrame As Long 'position of the last frame trigger
    ''' <summary>
    ''' Stream position of the last hit from getValTrigger; it is handed back to the caller whenever
    ''' there is no new hit.
    ''' </summary>
    Public trStream As Long

    Public Sub New(ByVal m As graphV)
        mygraph = m
        For i As Integer = 0 To 31
            bitpattern(i) = "x"c
        Next
    End Sub

    Function isactive() As Boolean
        Return (Me.runMode > runModeE.off)
    End Function

    Sub clear()
        runMode = runModeE.off
    End Sub
    ''' <summary>
    ''' Horizontal trigger position on a scale where 16384 equals 10 timeDiv, as gethorzstr converts
    ''' it.
    ''' </summary>
    Public horzv As Integer = 16384
    Property horz() As Integer
        Get
            Return horzv
        End Get
        Set(ByVal value As Integer)
            horzv = value
        End Set
    End Property

    Public Sub sethorz(i As Integer)
        ' Converts the current time offset into timeDiv units, adds i, and scales by 32768/20 =
        ' 1638.4; with a zero offset and i = 2 the result is 3277.
        horz = CInt((CDbl(mygraph.gettimeoffset(0, graphV.timeO.vert)) / mygraph.timeDiv + i) * 32768.0 / 20.0)
    End Sub

    Public Function gethorzstr() As String
        Dim hp As Double = horzv
        ' Reverses the sethorz scale (10/16384 = 1/1638.4): horzv 3277 with timeDiv 0.001 gives
        ' about 0.002 s.
        hp *= 10 / 2 ^ 14
        hp *= mygraph.timeDiv
        Return String.Format("{0} {1}", vbCrLF, extd.sciString(hp, "{0:G3}{1}s", 3))
    End Function

    Shared Property extval As Double
        Get
            ' Maps the stored 0..32767 count onto volts with an offset of -10.5.
            Return CInt(extd.data("exttrigger")) / 32767.0 * 20.0 - 10.5
        End Get
        Set(ByVal value As Double)
            ' Clamps to -10..10 before scaling; for 0 V the store is 10.5/20*32767, about 17203,
            ' which the getter reads back as about 0.0002 V.
            Dim iv As Integer = (10.5 + Math.Min(10.0, Math.Max(-10, value))) / 20.0 * 32767.0
            extd.data("exttrigger") = iv
        End Set
    End Property
    ''' <summary>
    ''' Display text for the trigger. Unlike cfgstr, it marks single-shot with "." and appends the
    ''' formatted time position instead of "+t".
    ''' </summary>
    Function statstr() As String
        Dim s As String
        s = ""
        If runMode > runModeE.off Then
            Try
                If ext Then
                    s = String.Format("{0}{1}{2:F3}", "EXT", compareValueC(compare), extval)
                Else
                    Dim gc As extch = Me.ch.ext
                    Select Case opMode
                        Case opModeE.singlebit
                            ' Subtracting bitX turns bitR or bitF into an index into compareBitC.
                            s = String.Format("{0}[{1}]{2}", gc.name, bit, compareBitC(compare - compareE.bitX))
                        Case opModeE.multibit
                            s = String.Format("{0}[{1}]", gc.name, New String(bitpattern))
                        Case opModeE.value
                            ' In auto mode the level is shown as "auto" rather than as a number.
                            s = String.Format("{0}{1}{2}", gc.name, compareValueC(compare), If(mode = modeE.auto, "auto", gc.tostrn(Me.value)))
                        Case opModeE.rs232
                            s = String.Format("{0}(mode=rs232,bit={1},baud={2})", gc.name, bit, baud)
                    End Select
                End If
                s += If(runMode = runModeE.singleshot, ".", "")
                If extd.mode = ExtData.modeE.dso Then
                    s += gethorzstr()
                End If
                Return s
            Catch ex As Exception
                ' Any formatting failure is only logged, and the method then returns an empty
                ' string.
                Tracer("trigger getcfg:" + ex.Message, 1)
            End Try
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Builds the text that the setter below parses back. The "+t&lt;horz&gt;" suffix comes before
    ''' "!", because the setter strips "!" first and then matches "+t".
    ''' </summary>
    Property cfgstr() As String
        Get
            Dim s As String
            s = ""
            If runMode > runModeE.off Then
                Try
                    If ext Then
                        s = String.Format("{0}{1}{2:F3}", "EXT", compareValueC(compare), extval)
                    Else
                        Dim gc As extch = Me.ch.ext
                        Select Case opMode
                            Case opModeE.singlebit
                                s = String.Format("{0}[{1}]{2}", gc.name, bit, compareBitC(compare - compareE.bitX))
                            Case opModeE.multibit
                                s = String.Format("{0}[{1}]", gc.name, New String(bitpattern))
                            Case opModeE.value
                                ' Outside DSO mode the level is passed through the channel's div
                                ' before formatting; the setter reverses this with unsciU.
                                s = String.Format("{0}{1}{2}", gc.name, compareValueC(compare), If(mode = modeE.auto, "auto", gc.tostrn(If(extd.mode = ExtData.modeE.dso, Me.value, Me.ch.ext.div(Me.value)))))
                            Case opModeE.rs232
                                s = String.Format("{0}(mode=rs232,bit={1},baud={2})", gc.name, bit, baud)
                        End Select
                    End If
                    If extd.mode = ExtData.modeE.dso Then
                        s &= "+t" & horz
                    End If
                    Return s + If(runMode = runModeE.singleshot, "!", "")
                Catch ex As Exception
                    Tracer("trigger getcfg:" + ex.Message, 1)
                End Try
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            ' Any failed parse throws an exception. runMode is already changed before the channel
            ' is parsed, so a bad string can leave the trigger switched on with its old channel
            ' and compare settings.
            Dim cs As String
            Dim ei As Integer
            Dim p(), ps() As String
            value = value.Trim
            ' All spaces are removed, so "v1 > 0.5" parses the same as "v1>0.5".
            value = value.Replace(" ", "") 'no spaces
            If value = "" Then
                runMode = runModeE.off
                Return
            ElseIf value.EndsWith("!") Then
                runMode = runModeE.singleshot
                value = value.Substring(0, value.Length - 1)
            Else
                runMode = runModeE.continuous
            End If
            Dim mh As System.Text.RegularExpressions.Match
            ' For "v1>0.5+t3277", group 1 is "v1>0.5" and group 2 sets horz to 3277.
            mh = System.Text.RegularExpressions.Regex.Match(value, "(.*)\+t(\d+)")
            If mh.Success Then
                value = mh.Groups(1).Value
                horz = vali(mh.Groups(2).Value)
            End If

            ' ei stops at the first character that is neither a letter nor a digit, which marks
            ' the end of the channel name and the start of the operator; for "v1>0.5" ei is 2.
            For ei = 0 To value.Length - 1
                If Not Char.IsLetterOrDigit(value(ei)) Then Exit For
            Next
            ' When every character is alphanumeric, ei ends equal to the length, which means there
            ' is no operator.
            If ei >= value.Length Then Throw New Exception("Illegal trigger configuration: " + value)

            Try
                cs = value.Substring(0, ei) 'first non-alpha char
                ext = False
                ' "EXT" selects the external trigger input instead of a graph channel.
                If cs = "EXT" Then
                    ext = True
                    source = traceD.SourceENUM.none
                Else
                    source = mygraph.lookupint(cs)
                End If
                If source = -1 Then Throw New Exception()
                Me.ch = mygraph.ch(source)
            Catch ex As Exception
                Throw New Exception("Trigger channel not found:'" + value.Substring(0, ei) + "'")
            End Try

            compare = Array.IndexOf(compareValueC, value.Chars(ei))
            Dim vl As Integer = value.Length
            If compare > -1 Then 'ex. v1>0.5
                opMode = opModeE.value
                ' The level part may be the word "auto", which makes getValTrigger and
                ' getFrameTrigger compute the level as an average.
                mode = If(value.Substring(ei + 1).StartsWith("auto"), modeE.auto, modeE.normal)
                If extd.mode = ExtData.modeE.dso Then
                    Me.value = extd.unsci(value.Substring(ei + 1))
                Else
                    Me.value = extd.unsciU(value.Substring(ei + 1), Me.ch.ext)
                End If
                ' For the external input, the parsed level is also written to the stored external
                ' trigger level.
                If ext Then extval = Me.value
            ElseIf (value.Chars(ei) = "[" And value.Chars(vl - 1) = "]") Then 'multi bit
                opMode = opModeE.multibit
                Me.bitpattern = value.Substring(ei + 1, value.Length - ei - 2).ToCharArray()
            ElseIf value.Chars(ei) = "[" And value.Chars(vl - 2) = "]" Then 'single bit value
                opMode = opModeE.singlebit
                bit = vali(value.Substring(ei + 1, value.Length - ei - 3))
                compare = Array.IndexOf(compareBitC, value.Chars(vl - 1))
                If compare = -1 Then Throw New Exception("Trigger compare for singlebit mode must be one of:rf was " + value(vl - 1))
                compare += compareE.bitX
            ElseIf value.Chars(ei) = "(" Then
                opMode = opModeE.rs232
                compare = compareE.bitX
                ' For "D(mode=rs232,bit=0,baud=9600)", the substring drops the "(" and the final
                ' ")", and the remainder splits into name=value pairs.
                p = value.Substring(ei + 1, vl - ei - 2).Split(","c)
                For Each e As String In p
                    ps = e.Split("="c)
                    If ps.Length <> 2 Then Throw New Exception("Trigger configuration must include 'name=value' pairs, was: " + e)
                    Select Case ps(0)
                        ' The mode pair is accepted but its value is not stored.
                        Case "mode" 'ignore all but rs232 ! set at DSO level
                        Case "bit"
                            bit = vali(ps(1))
                        Case "baud"
                            baud = vali(ps(1))
                        Case Else
                            Throw New Exception("Trigger configuration problem: " + e)
                    End Select
                Next
            Else
                Throw New Exception("Illegal trigger configuation: " + value)
            End If
            fromVar(True)
        End Set
    End Property
    ''' <summary>
    ''' Recomputes the derived match values from opMode, bit, bitpattern and compare, then updates
    ''' the shared frame-trigger flag. The setters and click handlers call it after every change. It
    ''' does nothing while source is not below numch.
    ''' </summary>
    Public Sub fromVar(Optional ByVal turnOn As Boolean = False)
        If source >= mygraph.numch Then Return
        ch = Me.mygraph.ch(source)
        Dim bo, b, n, bi, bit0 As Integer
        Dim gc As extch = Me.ch.ext
        Select Case opMode
            Case opModeE.singlebit 'check bit values ( only trigger on one bit)
                If Me.bit < 0 Or Me.bit > 31 Then Throw New Exception("Bit out of range (legal=0-31): " + bit.ToString)
                ' bit 3 gives bo = 8.
                bo = (1 << Me.bit)
                mask = bo
                Select Case compare
                    ' Falling edge: the earlier sample has the bit set and the later sample has it
                    ' clear; bitR is the mirror case.
                    Case compareE.bitF
                        v1 = bo : v2 = 0
                    Case compareE.bitR
                        v1 = 0 : v2 = bo
                    Case compareE.bitX
                        mask = 0
                    Case Else
                        ' Any other compare value is coerced to a falling edge.
                        v1 = bo : v2 = 0 : compare = compareE.bitF
                End Select
            ' Walks the pattern from index 31 (bit 0, n = 1) to index 0 (bit 31). bi builds the
            ' mask, bo the earlier-sample value and b the later-sample value. Example: index 31
            ' 'r', index 30 '1', all others 'x' gives mask 3, v1 2 and v2 3, meaning bit 0 rises
            ' while bit 1 stays high.
            Case opModeE.multibit 'check pattern of bits (mask and compare)
                n = 1 : bo = 0 : b = 0 : bi = 0 : bit0 = 31
                Do
                    bi += n
                    Select Case bitpattern(bit0)
                        Case "1"c : bo += n : b += n
                        Case "r"c : b += n
                        Case "f"c : bo += n
                        ' A don't-care bit adds n to the mask and then takes it off again, so it
                        ' is left out of the mask.
                        Case "x"c : bi -= n
                        Case "0"c 'nothing
                        Case Else : Throw New Exception("Bad character in bitpattern (legal=01rfx): " + bitpattern(bit0))
                    End Select
                    n <<= 1 : bit0 -= 1
                Loop While bit0 >= 0
                mask = bi
                ' A pattern made only of 'x' has no bits to test, so the trigger switches itself
                ' off.
                If bi = 0 Then runMode = runModeE.off
                v1 = bo : v2 = b
                compare = compareE.bitP
            Case opModeE.value
            Case opModeE.rs232
        End Select
        ' A decode channel counts as frame-triggered when the channel it decodes from is a frame
        ' channel.
        If gc.type = extch.typeE.decode Then
            extd.frametriggered = gc.decCh.type = extch.typeE.frame
        Else
            extd.frametriggered = (gc.type = extch.typeE.frame)
        End If
        extd.updateFrame()
        ' The flag is kept only while the trigger is running.
        If extd.frametriggered Then extd.frametriggered = extd.frametriggered And runMode > runModeE.off
    End Sub

    ''' <summary>
    ''' Handles a click on a bit row in the logic view. The row is mapped through bitMap to a bit
    ''' number. In single-bit mode, repeated clicks on the same bit go off, then rising, then
    ''' falling, then off; in multibit mode each click advances that bit's pattern character.
    ''' </summary>
    Public Sub doLSAClick(ByVal b As Integer)
        confirmAmFrame()
        b = mygraph.ch(source).bits.bitMap(b)
        If b < 0 Or b > 31 Then
            Throw New Exception("Bit must be >0 and <32")
        End If
        If Not (opMode = opModeE.singlebit Or opMode = opModeE.multibit) Then
            opMode = opModeE.singlebit
            ' bit = -1 never equals a clicked bit, so the next step starts a rising-edge trigger
            ' on the clicked bit.
            bit = -1
        End If
        Select Case opMode
            Case opModeE.singlebit
                If runMode = runModeE.off Then
                    runMode = runModeE.continuous
                    ' When a trigger first turns on, horz is placed one timeDiv past the current
                    ' offset.
                    sethorz(1)
                    bit = b : compare = compareE.bitR
                ElseIf bit <> b Then
                    bit = b : compare = compareE.bitR
                ElseIf compare = compareE.bitR Then
                    compare = compareE.bitF
                Else
                    ' A third click on the same bit turns the trigger off and returns early.
                    runMode = runModeE.off : fromVar(False) : Return
                End If
            Case opModeE.multibit
                ' Cycles x, r, f, 1, 0 and back to x: for 'f' (index 2), i becomes 10 and selects
                ' compareBitC(3) = '1'; for '0' (index 4), 12 exceeds bit1, so the result wraps to
                ' 'x'.
                Dim i As Integer = Array.IndexOf(compareBitC, bitpattern(31 - b))
                If i = -1 Then Throw New Exception("Illegal char in bitpattern: " + bitpattern(31 - b))
                i += 8
                If i > compareE.bit1 Then i = compareE.bitX
                bitpattern(31 - b) = compareBitC(i - compareE.bitX)
                If runMode = runModeE.off Then runMode = runModeE.continuous
        End Select
        fromVar(True)
    End Sub
    ''' <summary>
    ''' In DSO mode with a frame graph, only one trigger may own extd.frametrigger. Clicking another
    ''' trigger switches off the previous owner, takes ownership, and sets this trigger off so that
    ''' the click handler starts it fresh.
    ''' </summary>
    Public Sub confirmAmFrame()
        If Me.mygraph Is Nothing Then Return
        If extd.framegraph Is Nothing Then Return
        If (extd.frametrigger Is Me) Or (extd.mode <> ExtData.modeE.dso) Then Return
        extd.frametrigger.runMode = runModeE.off
        extd.frametrigger = Me
        runMode = runModeE.off
    End Sub
    Public Sub doDSOClick(ByVal val As Double)
        'this either creates the trigger (in value mode, on a rising edge), switches it to a falling edge,
        'or turns it off

        confirmAmFrame()
        If runMode = runModeE.off Then
            opMode = opModeE.value : compare = compareE.rise : Me.mode = modeE.normal
            ' A new value trigger puts horz two timeDiv past the current offset.
            Me.value = val : runMode = runModeE.continuous : sethorz(2) : fromVar(True)
        Else
            ' An existing trigger set up in a bit mode makes this click fail rather than change
            ' mode.
            If opMode <> opModeE.value Then Throw New Exception("Was expecting trigger to be in value mode")
            If compare = compareE.rise Then
                compare = compareE.fall
            Else
                ' Clearing extd.singleshot re-arms any single-shot capture.
                runMode = runModeE.off : extd.singleshot = False
            End If
            fromVar()
        End If
    End Sub

    Public Sub doDSODrag(ByVal v As Double)
        ' Dragging moves the level by -v and leaves auto mode, because an auto level would
        ' overwrite the dragged one.
        Me.value -= v : mode = modeE.normal
        fromVar()
    End Sub
    ''' <summary>
    ''' Searches backwards from x in steps of xs, over at most numpts steps, for a sample meeting
    ''' the trigger. On a hit, x and trStream become the position of the earlier sample of the
    ''' matching pair. On a miss or an exception, x is set to the previous trStream.
    ''' </summary>
    Public Sub getValTrigger(ByRef x As Long, ByVal xs As Long, ByVal numpts As Integer)
        If runMode = runModeE.off Then
            x = trStream : Return
        End If
        Dim i, vn, vp As Integer
        Dim tt, xc, xd As Long
        Dim gc As extch
        Try
            gc = Me.ch.ext
            ' Auto sets the level to the mean of up to numpts samples spaced 2 * xs back from x,
            ' stopping at the start of the data. This applies only to level compares (below
            ' bitP), not bit patterns.
            If mode = modeE.auto AndAlso compare < compareE.bitP Then
                value = 0             'compute average value
                xc = x : xd = xs * 2 : tt = 0
                For i = 1 To numpts
                    If xc < 0 Then Exit For
                    tt += d.dat.vals(CInt(xc \ d.dat.cconv) * d.dat.intspacket + gc.boffset)
                    xc -= xd
                Next
                ' i - 1 is the number of samples added; after a full loop i is numpts + 1.
                value = tt / (i - 1) 'put correct average data back
            End If

            ' Limits the search so it never steps below 0: with x = 1000, xs = 100 and numpts =
            ' 50, numpts becomes 9, and an edge search reads 1000 and then 900 down to 0.
            numpts = Math.Min(x \ xs, numpts) - 1 'could be less than specified numpts if near start
            ' Fewer than one step of data before x gives position 0 at once.
            If numpts < 0 Then x = 0 : Return
            Select Case compare
                Case compareE.bitP, compareE.bitR, compareE.bitF
                    vp = d.dat.vals(CInt(x \ d.dat.cconv) * d.dat.intspacket + gc.boffset) : x -= xs
                    For i = 0 To numpts
                        vn = d.dat.vals(CInt(x \ d.dat.cconv) * d.dat.intspacket + gc.boffset)
                        ' Because x moves backwards, vn is the earlier sample and vp the later
                        ' one, which matches the v1/v2 meaning set in fromVar.
                        If (vn And mask) = v1 And (vp And mask) = v2 Then GoTo found
                        vp = vn : x -= xs
                    Next
                Case compareE.rise
                    vp = d.dat.vals(CInt(x \ d.dat.cconv) * d.dat.intspacket + gc.boffset) : x -= xs
                    For i = 0 To numpts
                        vn = d.dat.vals(CInt(x \ d.dat.cconv) * d.dat.intspacket + gc.boffset)
                        ' Rising crossing: the earlier sample is below the level and the later
                        ' sample is at or above it.
                        If vn < value And vp >= value Then GoTo found
                        vp = vn : x -= xs
                    Next
                Case compareE.fall
                    vp = d.dat.vals(CInt(x \ d.dat.cconv) * d.dat.intspacket + gc.boffset) : x -= xs
                    For i = 0 To numpts
                        vn = d.dat.vals(CInt(x \ d.dat.cconv) * d.dat.intspacket + gc.boffset)
                        ' Falling crossing: the earlier sample is above the level and the later
                        ' sample is at or below it.
                        If vn > value And vp <= value Then GoTo found
                        vp = vn : x -= xs
                    Next
                Case compareE.equal
                    ' Level tests take no sample pair, and they start checking at x itself.
                    For i = 0 To numpts
                        vn = d.dat.vals(CInt(x \ d.dat.cconv) * d.dat.intspacket + gc.boffset)
                        If vn = value Then GoTo found
                        x -= xs
                    Next
                Case compareE.greater
                    For i = 0 To numpts
                        vn = d.dat.vals(CInt(x \ d.dat.cconv) * d.dat.intspacket + gc.boffset)
                        If vn > value Then GoTo found
                        x -= xs
                    Next
                Case compareE.less
                    For i = 0 To numpts
                        vn = d.dat.vals(CInt(x \ d.dat.cconv) * d.dat.intspacket + gc.boffset)
                        If vn < value Then GoTo found
                        x -= xs
                    Next
                Case compareE.different
                    For i = 0 To numpts
                        vn = d.dat.vals(CInt(x \ d.dat.cconv) * d.dat.intspacket + gc.boffset)
                        If vn <> value Then GoTo found
                        x -= xs
                    Next
            End Select
            trigOK += 1
            x = trStream : Return
found:
            trStream = x
            trigOK = 0
            ' The first hit of a single-shot trigger sets extd.singleshot; setrunmode, takestep
            ' and doDSOClick clear it again to re-arm.
            If runMode = runModeE.singleshot And Not extd.singleshot Then
                extd.singleshot = True
            End If
        Catch ex As Exception
            x = trStream
        End Try
    End Sub

    ''' <summary>
    ''' Searches one frame forward, from sample 1 to framesamples inclusive, for the trigger
    ''' condition and returns the matching index. It returns 0 when ch is not the graph's trigger
    ''' channel, when the trigger is off, in DSO mode, and for bit compares.
    ''' </summary>
    Public Function getFrameTrigger(ByVal ch As graphCh, ByVal skip As Double) As Long
        If Not ch Is Me.mygraph.tr.ch Then Return 0
        If runMode = runModeE.off Then Return 0
        Dim gc As extch = ch.ext
        If mode = modeE.auto AndAlso compare < compareE.bitP Then
            Dim dc As Integer = 0
            Dim tt As Long = 0
            ' The auto level is the mean of decoded samples 0 to framesamples - 50.
            For i As Integer = 0 To d.cfg.framesamples - 50
                Dim v As Integer = gc.decode(extd.qsdata(i))
                tt += v : dc += 1
            Next
            Dim av As Double = tt / dc
            'now compute do the correct setval using the average val
            If extd.mode = ExtData.modeE.dso Then
                value = gc.div(av)
            Else
                ' Example: a level of 1.000 with an average of 1.005 is left unchanged.
                If Math.Abs(av - value) > 0.01 Then 'important to do this to avoid triggering framechanged unless 
                    value = av : extd.updateFrame()
                End If
            End If
        End If
        Dim dp As Integer = 0
        ' In DSO mode only the auto-level update above is done, and no index is returned.
        If extd.mode = ExtData.modeE.dso Then Return 0
        Dim v0 As Integer = 0
        Dim vp As Integer
        Dim lastcount As Integer = d.cfg.framesamples
        Select Case compare
            Case compareE.bitP, compareE.bitR, compareE.bitF
                Return 0
            Case compareE.rise
                vp = gc.decode(extd.qsdata(v0))
                For dp = v0 + 1 To lastcount
                    ' This local v1 is a decoded sample and hides the field v1.
                    Dim v1 As Integer = gc.decode(extd.qsdata(dp))
                    ' Forward scan, so vp is the previous sample: a rise is previous at or below
                    ' the level and current above it.
                    If v1 > Me.value And vp <= value Then GoTo found
                    vp = v1
                Next
            Case compareE.fall
                vp = gc.decode(extd.qsdata(v0))
                For dp = v0 + 1 To lastcount
                    Dim v1 As Integer = gc.decode(extd.qsdata(dp))
                    If v1 < Me.value And vp >= value Then GoTo found
                    vp = v1
                Next
            Case compareE.equal
                For dp = v0 + 1 To lastcount
                    Dim v1 As Integer = gc.decode(extd.qsdata(dp))
                    If v1 = value Then GoTo found
                Next
            Case compareE.greater
                For dp = v0 + 1 To lastcount
                    Dim v1 As Integer = gc.decode(extd.qsdata(dp))
                    If v1 > value Then GoTo found
                Next
            Case compareE.less
                For dp = v0 + 1 To lastcount
                    Dim v1 As Integer = gc.decode(extd.qsdata(dp))
                    If v1 < value Then GoTo found
                Next
            Case compareE.different
                For dp = v0 + 1 To lastcount
                    Dim v1 As Integer = gc.decode(extd.qsdata(dp))
                    If v1 <> value Then GoTo found
                Next
        End Select
        ' After a full loop without a hit, the For counter is lastcount + 1, so a miss returns
        ' framesamples + 1.
        trigOK += 1
        Return dp
found:
        ' v0 is 0, so the stored index is the first sample that met the condition.
        dp -= v0 : trigOK = 0
        trFrame = dp
        Return dp
    End Function

    ''' <summary>
    ''' Draws a 15-pixel-wide, 10-pixel-tall glyph for one pattern character, where y is the high
    ''' level and y + 10 the low: 'r' steps from low to high between x+5 and x+10, 'f' steps the
    ''' other way, '1' and '0' are flat lines, and 'x' draws nothing.
    ''' </summary>
    Public Sub drawb(ByVal g As System.Drawing.Graphics, ByVal c As Char, ByVal br As Brush, ByVal x As Integer, ByVal y As Integer)
        Dim a As Integer = 10
        Dim tW As Integer = 5
        Dim xo2, xo3, xo4, yo2 As Integer
        xo2 = x + tW : xo3 = xo2 + tW : xo4 = xo3 + tW : yo2 = y + a
        Select Case c
            Case "x"c : Return
            Case "r"c
                Dim p(3) As Point
                p(0).X = x : p(1).X = xo2 : p(2).X = xo3 : p(3).X = xo4
                p(0).Y = yo2 : p(1).Y = yo2 : p(2).Y = y : p(3).Y = y
                g.DrawLines(Pens.Black, p)
            Case "f"c
                Dim p(3) As Point
                p(0).X = x : p(1).X = xo2 : p(2).X = xo3 : p(3).X = xo4
                p(0).Y = y : p(1).Y = y : p(2).Y = yo2 : p(3).Y = yo2
                g.DrawLines(Pens.Black, p)
            Case "1"c
                Dim p(1) As Point
                p(0).X = x : p(1).X = xo4
                p(0).Y = y : p(1).Y = y
                g.DrawLines(Pens.Black, p)
            Case "0"c
                Dim p(1) As Point
                p(0).X = x : p(1).X = xo4
                p(0).Y = yo2 : p(1).Y = yo2
                g.DrawLines(Pens.Black, p)
        End Select
    End Sub
    ''' <summary>
    ''' Draws the bit-group names vertically and the bit names to the left of x2, then draws the
    ''' trigger glyph on each row the trigger tests.
    ''' </summary>
    Sub legendLSA(ByRef g As Graphics, ByRef nf As Font, ByVal grid As Rectangle, ByVal lch As graphCh)
        Try
            If lch Is Nothing Then Return
            Dim bits As channelBits = lch.bits
            Dim x, x1, x2 As Integer
            Dim i As Integer, kstr As String, StrFmtV, strFmtH As StringFormat, y, ybase, ystep As Double
            ' Rows sit at odd multiples of the base step: with a grid height of 170 and 8 bits,
            ' the base step is 10, the first row is at grid.Y + 10, and the rows are 20 apart.
            x = grid.X : x1 = x + nf.Height : x2 = x1 + nf.Height * 2 : ystep = grid.Height / (bits.numbits * 2 + 1)
            ybase = grid.Y + ystep : ystep *= 2
            strFmtV = New StringFormat
            strFmtH = New StringFormat
            'a string format to make the text vert
            strFmtV.FormatFlags = StringFormatFlags.DirectionVertical
            'a string format to make the text horz
            strFmtH.Alignment = StringAlignment.Far
            Dim yl As Integer = 0
            y = ybase
            For g1 As Integer = 0 To bits.numbitgroups - 1
                g.DrawString(bits.bitgroup(g1), nf, mbrush(g1 Mod mbrush.Length), x, CInt(y), strFmtV)
                ' yl is not reset per group; bitgroupsep(g1) is the row one past group g1's end,
                ' so each group continues from the previous one.
                For yl = yl To bits.bitgroupsep(g1) - 1
                    kstr = bits.bitName(yl)
                    ' A bit without a name is labelled with its row number.
                    If kstr = "" Then kstr = yl.ToString
                    g.DrawString(kstr, nf, mbrush(g1 Mod mbrush.Length), x2, CInt(y), strFmtH) : y += ystep
                Next
            Next
            strFmtV.Dispose() : strFmtH.Dispose()
            If runMode = runModeE.off Then Return
            If opMode = opModeE.singlebit Or opMode = opModeE.rs232 Then
                ' Finds the row that displays the trigger bit, because the rows are in bitmap
                ' order, not bit order.
                i = Array.IndexOf(bits.bitmap, bit)
                drawb(g, compareBitC(compare - compareE.bitX), Brushes.Black, x2, ybase + i * ystep)
            ElseIf opMode = opModeE.multibit Then
                For i = 0 To bits.numbits - 1
                    ' 31 - bitMap(i) turns the row's bit number into its pattern index.
                    Dim c As Char = bitpattern(31 - bits.bitMap(i))
                    If c <> "x" Then drawb(g, c, Brushes.Black, x2, ybase + i * ystep)
                Next
            End If
        Catch ex As Exception
            Throw New vpex("Legend LSA" + lch.bits.bitStr, ex, "int")
        End Try
    End Sub
    ''' <summary>
    ''' Getter and setter pairs: each getter passes its value through mygraph.modeRet, and each
    ''' setter parses its text with vali and then calls fromVar so the derived match values follow
    ''' the change.
    ''' </summary>
    Function getmode(ByVal varp As Integer, md As Integer) As Object
        Return mygraph.modeRet(md, mode)
    End Function
    Function setmode(ByVal varp As Integer, ByVal v As String) As Boolean
        mode = vali(v) : fromVar()
    End Function
    Function getopmode(ByVal varp As Integer, md As Integer) As Object
        Return mygraph.modeRet(md, opMode)
    End Function
    Function setopmode(ByVal varp As Integer, ByVal v As String) As Boolean
        opMode = vali(v) : fromVar()
    End Function
    Function getrunmode(ByVal varp As Integer, md As Integer) As Object
        Return mygraph.modeRet(md, runMode)
    End Function
    Function setrunmode(ByVal varp As Integer, ByVal v As String) As Boolean
        ' Turning on from off first places horz two timeDiv past the current offset.
        If runMode = runModeE.off Then sethorz(2)
        runMode = vali(v) : extd.singleshot = False : fromVar()
    End Function
    Function takestep(ByVal varp As Integer, ByVal v As String) As Boolean
        ' Arms one more single-shot capture by clearing the global single-shot flag.
        runMode = runModeE.singleshot : extd.singleshot = False : fromVar()
    End Function
    Function getEdge(ByVal varp As Integer, md As Integer) As Object
        Return mygraph.modeRet(md, compare)
    End Function
    Function setEdge(ByVal varp As Integer, ByVal v As String) As Boolean
        compare = vali(v) : fromVar()
    End Function
    Function getSource(ByVal varp As Integer, md As Integer) As Object
        ' In DSO mode the external input is reported as the clk source.
        If extd.mode = ExtData.modeE.dso And ext Then
            Return mygraph.modeRet(md, traceD.SourceENUM.clk)
        End If
        If varp = 0 Then
            Return mygraph.modeRet(md, source)
        Else
            ' varp > 0 selects one bit of source: varp = 3 tests source And 4.
            Dim a As Integer = 1 << (varp - 1)
            Return mygraph.modeRet(md, source And a)
        End If
    End Function
    Function setSource(ByVal varp As Integer, ByVal vs As String) As Boolean
        Dim v As Integer = vali(vs)
        ext = False
        ' In DSO mode, choosing clk selects the external input with no channel source.
        If extd.mode = ExtData.modeE.dso And v = traceD.SourceENUM.clk Then
            v = traceD.SourceENUM.none
            ext = True
        End If
        ' A source equal to numch is stored, but fromVar then returns at once without updating
        ' anything.
        If v <= mygraph.numch Then source = v : fromVar()
    End Function
    Function getExtLevel(ByVal varp As Integer, md As Integer) As Object
        ' Rounds to two decimals: 1.2345 V is reported as 1.23.
        Return mygraph.modeRet(md, CInt(extval * 100.0) / 100.0)
    End Function
    Function setExtLevel(ByVal varp As Integer, ByVal vs As String) As Boolean
        extval = val(vs)
        extd.mainform.dothis(10)
    End Function
    Function getBit(ByVal varp As Integer) As Double
        Return -bit
    End Function
    Sub setBit(ByVal varp As Integer, ByVal v As Double)
        bit = CInt(v) : fromVar()
    End Sub
    Function getBaud(ByVal varp As Integer) As Double
        Return -baud
    End Function
    Sub setBaud(ByVal varp As Integer, ByVal v As Double)
        baud = CInt(v) : fromVar()
    End Sub
End Class
