''' <summary>
''' Parses configuration lines of the form "name: value" into md.cfg as sections, where each section
''' maps keys to values. It then turns the "var" section into the channel list of md.dat and can
''' write the sections back out as text. process clears all state, checks the quick-sample length
''' and varlen, and fills the sections from the lines. It then assigns channelList from the "var"
''' list and adds default "lsa" and "dso" views when the input has none. The channelList setter lays
''' out channels in a fixed order: named variables, then array channels, then filler "v" channels,
''' and gives each an offset and an address. getcfgtext goes the other way: it refreshes start,
''' title, var and terminal, then formats every non-empty section.
''' </summary>
Public Class vpcfgC
    ''' <summary>
    ''' Size of the shared variable block in bytes, four per variable. A value of -1 makes the
    ''' channelList setter use four times the number of listed names, and process rejects anything
    ''' below -1 or above 20000.
    ''' </summary>
    Public varlen As Integer
    ''' <summary>
    ''' Base address for variable channels; each one gets varptr plus four times its word offset.
    ''' </summary>
    Public varptr As Integer
    Public wirePacketLen As Integer
    ''' <summary>
    ''' Reset by clearall so that each index holds its own value minus one, with index 0 held at 0.
    ''' </summary>
    Public functprofile(255) As Long
    ''' <summary>
    ''' Section name mapped to its key/value pairs. An empty value means the key is written bare,
    ''' without "=value".
    ''' </summary>
    Dim cfg As New Dictionary(Of String, Dictionary(Of String, String))
    Public title As String
    ''' <summary>
    ''' Set by process from the quick-sample length: smallFrame gives 360, largeFrame gives 1440,
    ''' 4324 gives 1072 and 0 gives 0.
    ''' </summary>
    Public framesamples As Integer
    Public Const smallFrame As Integer = 1464
    Public Const largeFrame As Integer = 5784

    ''' <summary>
    ''' Builds the default view text for "dso" (the second channel) or "lsa" (the first channel and
    ''' its bits). Any other name, or any exception while reading the channels (for example, too few
    ''' of them), yields an empty string.
    ''' </summary>
    Public Function defaultcfg(ByVal s As String) As String

        Try
            Select Case s
                Case "dso"
                    Return String.Format("view=[{0}],timescale=10ms", d.dat.ch(1).name)
                Case "lsa"
                    Return String.Format("view={0}(bits={1}),timescale=10ms",
                                        d.dat.ch(0).name, d.dat.ch(0).bits.bitStr)
                Case Else
                    Return ""
            End Select

        Catch e As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Writes the current state into md.cfg and formats each section with fmt, where {0} is the
    ''' section name, {1} its comma-joined entries and {2} a line break. The title, var and terminal
    ''' sections are removed rather than left stale when they have nothing to hold. The micro sign
    ''' (U+00B5) in the output is replaced by "u".
    ''' </summary>
    Public Function getcfgtext(ByVal md As compilerC, ByVal start As String, ByVal w As wc, ByVal fmt As String) As String
        Dim q As New System.Text.StringBuilder()

        extd.ignoreoffset = True
        md.cfg.cfgstring("start") = start
        If md.cfg.title > "" Then
            md.cfg.cfgstring("title") = md.cfg.title
        Else
            md.cfg.remove("title")
        End If

        ' The default property getter rebuilds the list from md.dat.ch, so the "var" section
        ' reflects the current channels, not the parsed text.
        If Me(md).Count > 0 Then
            md.cfg.cfglist("var") = Me(md)
        Else
            md.cfg.remove("var")
        End If

        If extd.termmode = 1 Then
            md.cfg.cfgstring("terminal") = "1"
        Else
            md.cfg.remove("terminal")
        End If

        If w IsNot Nothing Then w._tocfg("")
        extd.ignoreoffset = False
        md.cfg.addFormat(q, fmt)
        Return q.ToString.Replace(ChrW(181), "u")
    End Function

    ''' <summary>
    ''' Resets the profile table, the channel data, the frame sample count and every section of
    ''' md.cfg, so that process starts from nothing.
    ''' </summary>
    Public Sub clearall(ByVal md As compilerC)
        Dim i As Integer
        For i = 0 To 255
            functprofile(i) = i - 1
        Next
        functprofile(0) = 0
        md.dat.clear()
        framesamples = 0
        md.cfg.clear()
        extd.firsttime = True
    End Sub

    ' Get channel list
    Default Public Property channelList(ByVal md As compilerC) As List(Of String)
        Get
            ' Each channel's ToString becomes one entry, so assigning this list back through the
            ' setter should reproduce the channels.
            Dim r As New List(Of String)
            Dim c As extch
            For Each c In md.dat.ch
                r.Add(c.ToString)
            Next
            Return r
        End Get
        Set(ByVal value As List(Of String))
            Dim i, v As Integer
            Dim og As New List(Of Integer)
            Dim p As Integer
            Dim t, j, ofs As Integer
            Dim strt As Integer
            With md.dat
                .ch.Clear()
                ' An "addr=" past the first character of the first entry selects direct mode. Each
                ' entry is parsed as is, takes its list index as word offset and its own parsed
                ' address, and skips array and filler channels entirely.
                If value.Count > 0 AndAlso value(0).IndexOf("addr=") > 0 Then
                    .numCh = value.Count
                    .intspacket = .numCh
                    For i = 0 To value.Count - 1
                        Dim c = New extch(md)
                        c.parse(value(i))
                        c.boffset = i
                        c.addr = c.maddr
                        c.type = extch.typeE.data
                        If c.base = 0 Then c.base = 10
                        .ch.Add(c)
                    Next
                    If extd.ts Then
                        .intspacket += 1
                    End If
                    Exit Property
                End If

                ' Worked layout: varlen 12 with no arrays and no timestamp gives intspacket 3 and
                ' t 2. The names ["a","b"] become a, b and a filler v1, so numCh is 3, and they
                ' sit at varptr, varptr+4 and varptr+8.
                If varlen = -1 Then varlen = value.Count * 4
                t = varlen \ 4 - 1
                If extd.qslen > 0 Then t += 1

                .intspacket = varlen \ 4
                Dim x As ExtData.extArray
                ' Each array entry with a length and a valid offset adds one packet word and one
                ' array channel, and its index is recorded in og. The count p is used below as the
                ' bound for array-based layout.
                For Each x In .array
                    If x.len > 0 AndAlso x.boffset > -1 Then
                        og.Add(i)
                        md.dat.intspacket += 1
                        p += 1
                    End If
                    i += 1
                Next
                ' t is the last packet index before the optional timestamp word. Filler channels
                ' are created up to t, and any channel past t that is still data becomes a control
                ' channel.
                t = .intspacket - 1

                ' add extra intspacket for TIMESTAMP if we are using it.
                If extd.ts Then .intspacket += 1

                For i = 0 To value.Count - 1
                    .ch.Add(New extch(md))
                    strt = value(i).IndexOf("(")
                    If strt = -1 Then
                        .ch(i).name = value(i)
                    Else
                        .ch(i).name = value(i).Substring(0, strt)
                    End If
                Next
                v = i
                For i = v To p - 1
                    .ch.Add(New extch(md))
                    .ch(i).arrayC = og(i)
                    If .array(.ch(i).arrayC).type = 2 Then
                        .ch(i).name = "io"
                    Else
                        j += 1
                        .ch(i).name = "a" & j
                    End If
                Next
                j = 0
                ' Pads the list with v1, v2 and so on until there is one channel per packet word
                ' up to t.
                For i = i To t
                    .ch.Add(New extch(md))
                    j += 1
                    .ch(i).name = "v" & j
                Next
                .numCh = i
                For i = 0 To .numCh - 1
                    Dim c = .ch(i)
                    Try
                        If i < value.Count Then
                            c.parse(value(i))
                        Else
                            c.parse(c.name)
                        End If
                        If i < p Then
                            If c.arrayC = -1 Then c.arrayC = og(i)
                            ' Array channels sit after the variable block, so their word offset is
                            ' the number of variable words plus the array's own offset.
                            c.boffset = varlen \ 4 + .array(c.arrayC).boffset
                            c.addr = .array(c.arrayC).propPtr
                            c.blength = .array(c.arrayC).len
                            c.type = extch.typeE.data
                            ' set beginning of array to base 16 (for IO)
                            ' if io hasn't been defined.
                            If (.array(c.arrayC).type = 2) Then
                                c.base = 16
                                c.type = extch.typeE.frame
                                c.isframe = True
                            End If

                        Else
                            ' A channel wider than one word uses up blength\4 offsets and lowers
                            ' numCh by the extra words, but never below the number of named
                            ' entries. In the example, if "a" has blength 8, then b moves to
                            ' varptr+8, numCh drops from 3 to max(2,2)=2, and v1 is dropped.
                            If c.blength <> 4 Then
                                c.boffset = ofs
                                c.addr = varptr + ofs * 4
                                ofs = ofs + c.blength \ 4
                                .numCh = Math.Max(v, .numCh - c.blength \ 4 + 1)
                                c.base = -1
                            Else
                                c.boffset = ofs
                                c.addr = varptr + ofs * 4
                                ofs = ofs + 1
                            End If
                        End If
                        If c.base = 0 Then
                            ' When no base is given, a first channel named "io" is shown in base
                            ' 16 and every other channel in base 10.
                            c.base = If(i = 0 And c.name = "io", 16, 10)
                        End If

                        If i > t And c.type = extch.typeE.data Then
                            c.type = extch.typeE.control
                        End If
                    Catch el As vpcfgex
                        Throw
                    Catch eo As Exception
                        Throw New vpcfgex("Problem configuring channel:" & If(i < value.Count, value(i), c.name) & ":" & eo.Message)
                    End Try
                Next

                ' delete any extra channels
                For i = .ch.Count - 1 To .numCh Step -1
                    ' Removes channels beyond numCh, such as the fillers cut off when a wide
                    ' channel took several words.
                    .ch.RemoveAt(i)
                Next

            End With
        End Set
    End Property

    ''' <summary>
    ''' The lines are read in order, with the first one taken by doeeprom in eeprom mode. Lines that
    ''' are blank, or have an empty name or value, are skipped, and a line without ':' aborts. Any
    ''' exception other than vpex is rethrown as vpcfgex with its message.
    ''' </summary>
    Public Sub process(ByVal md As compilerC, ByVal s1() As String)
        clearall(md)
        clear()

        ' return if there is nothing to do.
        If s1 Is Nothing Then Return

        ' *************************
        ' Split Configuration String
        '**************************

        Dim ic, i As Integer

        Dim pl As Integer
        Dim s, vn, vv As String

        Dim fIsDSO, fIsLSA As Boolean

        Try

            ' **********************
            ' Set quick sample array
            ' **********************
            pl = extd.qslen
            ' Only the three known quick-sample lengths and zero are accepted. Any other length
            ' stops processing before the channels are touched.
            If pl = smallFrame Then
                framesamples = 360
            ElseIf pl = largeFrame Then
                framesamples = 1440
            ElseIf pl = 4324 Then
                framesamples = 1072
            ElseIf pl = 0 Then
                framesamples = 0
            Else
                Throw New vpex(String.Format("Did something corrupt the configuration data?  The quicksample array size seems to be {0}", extd.qslen), "packet")
            End If

            If varlen < -1 Or varlen > 20000 Then
                Throw New vpex(String.Format(
                               "Did something corrupt the configuration data?  The number of variables shared seems to be:{0}", varlen \ 4), "packet")
            End If

            ' start at i = 1 if we are not doing ee
            ic = 0
            If extd.mode = globals.Lmodes.eeprom Then
                extd.doeeprom(s1(0))
                ic += 1
            End If

            ' reset the title and the variable list
            title = ""
            ' Recreates an empty "var" section after clearall. Without it, the cfglist("var") read
            ' below would fail on a missing key when the input has no var line.
            md.cfg.clear("var")

            extd.termmode = 0

            ' parse configuration values and set parameters.
            For i = ic To s1.Length - 1
                s = s1(i)
                If s = "" Then Continue For
                ' ic is reused here: the loop bound was fixed when the loop began, so it now holds
                ' the position of the first ':'.
                ic = s.IndexOf(":"c)
                If ic = -1 Then Throw New Exception("Must be separated by ':' :" & s)

                ' split name-value pair
                vn = s.Substring(0, ic).Trim
                ic += 1
                vv = s.Substring(ic, s.Length - ic).Trim

                ' move on to next if everything was empty
                If vn = "" Or vv = "" Then Continue For

                ' handle title and variable specially.
                Select Case vn
                    Case "var-ard"
                        ' do nothing
                    Case "var"
                        ' Splitting the var line at top-level commas keeps "x(bits=8,base=16)" as
                        ' one entry. Each entry becomes a key with an empty value, so a repeated
                        ' name is kept only once.
                        For Each c As String In md.cfg.splitparens(vv)
                            md.cfg.getEntry(vn)(c) = ""
                        Next
                    Case "title"
                        title = vv
                    Case "start"
                        md.cfg.cfgstring(vn) = vv
                    Case "terminal"
                        extd.termmode = vali(vv)

                    Case Else
                        If vn = "dso" Then fIsDSO = True
                        If vn = "lsa" Then fIsLSA = True
                        ' add each to list
                        Try
                            md.cfg.setEntry(vn, vv)
                        Catch ex As Exception
                            Throw New Exception("Could not parse configuration string:" + s + ":" + ex.Message)
                        End Try
                End Select
            Next

            ' Reset title
            If extd.mainform IsNot Nothing Then extd.mainform.settitle(extd.mtitle)

            ' Set cfg title
            If title > "" Then
                md.cfg.cfgstring("title") = title
                ' extd.mtitle is extended, not replaced, after settitle has already been called
                ' with its previous value.
                extd.mtitle = extd.mtitle & ":" & title
            End If
            ' *********************
            ' Set variables
            ' *********************
            channelList(md) = md.cfg.cfglist("var")

            ' ************************
            ' Set default cfg values
            ' ************************
            If Not fIsLSA And md.dat.numCh > 0 Then md.cfg.setEntry("lsa", "view=" & md.dat.ch(0).name)
            If Not fIsDSO Then
                ' A first channel named "io" is skipped for the dso default, so the view goes to
                ' the second channel when there is one.
                If md.dat.numCh > 1 AndAlso md.dat.ch(0).name.ToLower = "io" Then
                    md.cfg.setEntry("dso", "view=" & md.dat.ch(1).name)
                ElseIf md.dat.numCh > 0 Then
                    md.cfg.setEntry("dso", "view=" & md.dat.ch(0).name)
                End If
            End If

        Catch ex As vpex
            Throw ex
        Catch ex As Exception
            Throw New vpcfgex(ex.Message)
        End Try

    End Sub

#Region "Configuration Data Structure"

    ''' <summary>
    ''' Reports only whether the section exists, not whether it has any entries.
    ''' </summary>
    Public Function hasEntry(ByVal item As String) As Boolean
        Return cfg.ContainsKey(item)
    End Function

    Public Sub remove(ByVal item As String)
        If cfg.ContainsKey(item) Then cfg.Remove(item)
    End Sub

    ''' <summary>
    ''' Creates the section empty on first access, so callers can add entries to the returned
    ''' dictionary directly.
    ''' </summary>
    Public Function getEntry(ByVal item As String) As Dictionary(Of String, String)
        If Not cfg.ContainsKey(item) Then
            cfg(item) = New Dictionary(Of String, String)
        End If
        Return cfg.Item(item)
    End Function

    ''' <summary>
    ''' Sections whose joined text is empty are left out of the output.
    ''' </summary>
    Public Sub addFormat(ByVal sb As System.Text.StringBuilder, ByVal fmt As String)
        Dim key As String
        For Each key In cfg.Keys
            If cfgstring(key) > "" Then sb.AppendFormat(fmt, key, cfgstring(key), vbCrLf)
        Next
    End Sub

    ''' <summary>
    ''' Empties an existing section but keeps it, unlike remove. Does nothing if the section is
    ''' missing.
    ''' </summary>
    Public Sub empty(ByVal s As String)
        If cfg.ContainsKey(s) Then
            cfg(s).Clear()
        End If
    End Sub

    ''' <summary>
    ''' With no argument, every section is dropped. With a name, that section is replaced by an
    ''' empty one, creating it if needed.
    ''' </summary>
    Public Sub clear(Optional ByVal item As String = Nothing)
        If item Is Nothing Then
            cfg.Clear()
        Else
            cfg(item) = New Dictionary(Of String, String)
        End If
    End Sub

    Public Sub setEntry(ByVal item As String, ByVal value As String)
        ' The value string is parsed into a dictionary that replaces the whole section, not merged
        ' into it.
        cfg(item) = d.cfg.parsedetail(value)
    End Sub

    Public Sub setEntry(ByVal item As String, ByVal value As Dictionary(Of String, String))
        cfg(item) = value
    End Sub

    Public Sub setEntryItem(ByVal item As String, ByVal name As String, ByVal value As String)
        If Not cfg.ContainsKey(item) Then
            cfg(item) = New Dictionary(Of String, String)
        End If
        cfg(item)(name) = value
    End Sub

    ''' <summary>
    ''' One "name: entries" line per section, in the order of the dictionary's keys.
    ''' </summary>
    Public Overridable ReadOnly Property cfgstr() As String()
        Get
            Dim l As New List(Of String)
            Dim k As String
            For Each k In cfg.Keys
                l.Add(k & ": " & Me.cfgstring(k))
            Next
            Return l.ToArray
        End Get
    End Property

#End Region


    Public Property cfgstring(ByVal item As String) As String
        Get
            ' Example: a section holding {a:"", b:"3"} reads back as "a,b=3".
            Return joinc(cfglist(item), ",")
        End Get
        Set(ByVal value As String)
            ' Replaces the section with a single key equal to the given text; any "=" in the text
            ' is not split.
            cfg(item) = New Dictionary(Of String, String)
            cfg(item)(value) = ""
        End Set
    End Property

    ''' <summary>
    ''' Reading a section that does not exist throws, because the section is looked up without a
    ''' check.
    ''' </summary>
    Public Property cfglist(ByVal item As String) As List(Of String)
        Get
            Dim s, p As String
            Dim l As New List(Of String)
            ' Empty keys are skipped, so they never appear in the text output.
            For Each s In cfg(item).Keys
                If s = "" Then Continue For

                p = cfg(item)(s)
                If p > "" Then
                    l.Add(String.Format("{0}={1}", s, p))
                Else
                    l.Add(s)
                End If
            Next
            Return l
        End Get
        Set(ByVal value As List(Of String))
            Dim s, v, item2 As String
            ' The section is rebuilt from scratch. A later entry that yields the same key
            ' overwrites an earlier one.
            cfg(item) = New Dictionary(Of String, String)
            For Each v In value
                item2 = ""
                s = d.cfg.parsenamewparenvalue(v, item2)
                cfg(item)(s) = item2
            Next
        End Set
    End Property

    ''' <summary>
    ''' Drops the first and last characters when the string opens with "(" or "[", then splits at
    ''' top-level commas. Example: "(a,b(c,d))" gives ["a","b(c,d)"].
    ''' </summary>
    Function unparens(ByVal s As String) As String()
        If s = "" Then Return emptystringarray
        If s(0) = "("c Or s(0) = "["c Then
            s = s.Substring(1, s.Length - 2)
        End If
        Return splitparens(s).ToArray
    End Function

    Function stripBracket(ByVal s As String) As String
        ' Only the opening "[" is checked; the last character is dropped whatever it is. Example:
        ' "[x]" gives "x".
        If s.Length > 1 AndAlso s(0) = "[" Then Return s.Substring(1, s.Length - 2)
        Return s
    End Function

#Region "unescape str"

    ''' <summary>
    ''' Reverse the escaping done by esc.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <remarks></remarks>
    Public Function unesc(ByVal s As String) As String
        Dim q As New System.Text.StringBuilder

        Dim state As Integer
        ' The digit after "\." indexes into this string: 0 is ';', 1 is '}' and 2 is '\'.
        Dim sc As String = ";}\"

        For Each c As Char In s
            ' state 0 is plain text, 1 is after '\', and 2 is after "\.". Example: "a\.0b" gives
            ' "a;b". Sequences that are not recognized, such as "\x" or "\.9", are copied through
            ' unchanged.
            Select Case state
                Case 2
                    If c >= "0"c And c <= "2"c Then
                        q.Append(sc(asc(c) - asc("0"c)))
                        state = 0
                    Else
                        q.Append("\." & CStr(c))
                        state = 0
                    End If

                Case 1
                    If c = "."c Then
                        state = 2
                    Else
                        q.Append("\" & CStr(c))
                        state = 0
                    End If
                Case 0

                    If c = "\" Then
                        state = 1
                    Else
                        q.Append(c)
                    End If

            End Select
        Next

        ' in case nothing after \ or \.
        If state > 0 Then
            q.Append(If(state = 2, "\.", "\"))
        End If
        Return q.ToString
    End Function

    ''' <summary>
    ''' Inverse of unesc. Example: "a;b}" becomes "a\.0b\.1", so these characters can pass through
    ''' text where ';' and '}' act as delimiters.
    ''' </summary>
    Public Function esc(ByVal s As String) As String
        Dim q As New System.Text.StringBuilder
        ' ";}\"
        For Each p As Char In s
            Select Case p
                Case ";"c
                    q.Append("\.0")
                Case "}"c
                    q.Append("\.1")
                Case "\"c
                    q.Append("\.2")
                Case Else
                    q.Append(p)
            End Select
        Next
        Return q.ToString
    End Function

#End Region

#Region "parseparens"
    ''' <summary>
    ''' Split string using commas according to parenthesis conventions
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function splitparens(ByVal s As String) As List(Of String)
        ' The depth counter treats round and square brackets alike. Example: "a,b(1,2),[c,d]"
        ' gives "a", "b(1,2)" and "[c,d]". Empty pieces are kept, so "a,,b" gives three items, and
        ' a trailing comma gives an empty last item.
        If s = "" Then Return New List(Of String)
        Dim l As New List(Of String)
        Dim depth, i, len, start As Integer

        ' Parse variable list into terms
        For i = 0 To s.Length - 1
            Dim c As Char = s(i)
            If c = "("c OrElse c = "["c Then
                depth += 1
            ElseIf c = ")"c OrElse c = "]"c Then
                depth -= 1
            ElseIf c = ","c AndAlso depth = 0 Then
                len = i - start
                l.Add(s.Substring(start, len))
                start = i + 1
            End If
        Next

        l.Add(s.Substring(start, i - start))
        Return l
    End Function

    ''' <summary>
    ''' Splits at the first "=" only. Example: "x=1=2" gives the name "x" and v "1=2". An empty
    ''' input gives empty name and value, while a non-empty one without "=" throws.
    ''' </summary>
    Public Function parsenamevalue(ByVal s As String, ByRef v As String) As String
        If s = "" Then
            v = ""
            Return ""
        End If

        Dim ic As Integer = s.IndexOf("=")
        If ic = -1 Then Throw New Exception("Missing '='")

        v = s.Substring(ic + 1)
        Return s.Substring(0, ic)
    End Function

    ''' <summary>
    ''' An "=" inside round brackets is ignored. Example: "f(a=1)=3" gives "f(a=1)" with v "3". With
    ''' no top-level "=", the whole string is returned and v is empty. Square brackets do not change
    ''' the depth.
    ''' </summary>
    Public Function parsenamewparenvalue(ByVal s As String, ByRef v As String) As String
        Dim depth, i As Integer
        v = ""
        For i = 0 To s.Length - 1
            Dim c As Char = s(i)
            If c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            ElseIf c = "="c AndAlso depth = 0 Then
                v = s.Substring(i + 1)
                Return s.Substring(0, i)
            End If
        Next
        Return s
    End Function

    ''' <summary>
    ''' Split into name=value such as height=3,width=5, and then return those in a dictionary.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function parsedetail(ByVal s As String) As Dictionary(Of String, String)
        ' Example: "height=3,width=5" gives {height:"3", width:"5"}. Empty pieces are skipped, a
        ' repeated name keeps the last value, and a piece without "=" throws with the whole string
        ' in the message.
        Dim l As New Dictionary(Of String, String)
        If s = "" Then Return New Dictionary(Of String, String)
        For Each p As String In splitparens(s)
            If p = "" Then Continue For
            Dim ec As Integer = p.IndexOf("=")
            If ec = -1 Then Throw New Exception("Missing '=' in:" & s)
            l(p.Substring(0, ec)) = p.Substring(ec + 1, p.Length - (ec + 1))
        Next
        Return l
    End Function

    ''' <summary>
    ''' Same as parsedetail for a list that is already split, but empty entries are not skipped, so
    ''' they throw for lacking "=".
    ''' </summary>
    Function parsedetail2(ByVal s As List(Of String)) As Dictionary(Of String, String)
        Dim l As New Dictionary(Of String, String)
        If s.Count = 0 Then Return New Dictionary(Of String, String)
        For Each p As String In s
            Dim ec As Integer = p.IndexOf("=")
            If ec = -1 Then Throw New Exception("Missing '='")
            l(p.Substring(0, ec)) = p.Substring(ec + 1, p.Length - (ec + 1))
        Next
        Return l
    End Function
    ''' <summary>
    ''' Determine type like lamp(height=3), take out type, then take parameters.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="n"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function parsenamedetail(ByVal s As String, ByRef n As String) As Dictionary(Of String, String)
        ' The last character chooses the form. "btn[OK]" gives n "btn" and {label:"OK"}, while
        ' "lamp(height=3)" gives n "lamp" and the parsed pairs. Any other string becomes n with a
        ' Nothing result, so callers must handle Nothing.
        If s = "" Then n = "" : Return New Dictionary(Of String, String)
        Dim sc As Integer = s.Length - 1
        Dim c As Char = s(sc)
        Dim ic As Integer
        Dim q As String
        Dim ll As Dictionary(Of String, String)
        Select Case c
            Case "]"c
                ic = s.IndexOf("[")
                If ic = -1 Then Throw New Exception("Missing '['")
                n = s.Substring(0, ic)
                ic += 1
                q = s.Substring(ic, sc - ic)
                ll = New Dictionary(Of String, String)
                ll.Add("label", q)
                Return ll

            Case ")"c
                ' The first "(" is used, so nested brackets inside the parameters stay inside q.
                ic = s.IndexOf("(")
                If ic = -1 Then Throw New Exception("Missing '('")
                n = s.Substring(0, ic)
                ic += 1
                q = s.Substring(ic, sc - ic)
                Return parsedetail(q)
            Case Else
                n = s
        End Select
        Return Nothing
    End Function
#End Region

End Class

''' <summary>
''' Holds a Cursor, a wc object and an integer, all set together by the constructor.
''' </summary>
Public Class moveres
    Public c As Cursor
    Public o As wc
    Public nn As Integer
    Public Sub New(ByVal cur As Cursor, ByVal obj As wc, ByVal n As Integer)
        c = cur : o = obj : nn = n
    End Sub
End Class
