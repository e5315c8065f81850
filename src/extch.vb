' Models one data channel of a compiled configuration. It converts between raw values held in its
' compilerC's shared value array and scaled engineering values, formats them in several bases, and
' round-trips the channel's configuration text. parse reads a name(key=value,...) string, and its
' f key goes through the fstr setter, which turns a linear or reciprocal formula into scal,
' offset, inv and optional references to other channels; ToString writes the same keys back. Raw
' values become engineering values through div and go back through mul, and setScale refreshes
' scal and offset from any referenced channels. channelBits parses and prints bit-group lists, and
' graphCh holds per-graph display settings that point at an extch.
Imports System.Text.RegularExpressions
Public Class extch
    ''' <summary>
    ''' ToString writes the member name at index acdcMode, and parse reads it back with Enum.Parse.
    ''' Only values above zero are written, so dc is never emitted.
    ''' </summary>
    Enum couplinge
        dc
        ac
        off
        first

    End Enum
    ''' <summary>
    ''' Stored as an Integer in the type field, it picks where getdbl reads a value and where setint
    ''' writes one.
    ''' </summary>
    Enum typeE
        data
        control
        frame
        decode
    End Enum
    ''' <summary>
    ''' How doAC reads a channel of each typeE: int averages raw data, float takes the edit value,
    ''' nonnum is quick-sample frame data and scaledint decodes bits.
    ''' </summary>
    Enum dtypeC
        int = typeE.data
        float = typeE.control
        nonnum = typeE.frame
        scaledint = typeE.decode
    End Enum
    Private vals As String
    Public name As String
    Public addr As Integer
    Public unit As String = ""
    ''' <summary>
    ''' Setting the text also refreshes copyV with its numeric value through globals.val, so the two
    ''' stay paired.
    ''' </summary>
    Property strval As String
        Get
            Return vals
        End Get
        Set(value As String)
            vals = value
            copyV = globals.val(value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the raw value. Control channels take editValue back through mul and round it to an
    ''' integer, data and frame channels read the value array at nowintidx + boffset, and decode
    ''' channels extract bits from decCh. Any exception, or a type outside typeE, gives 0.0.
    ''' </summary>
    Public Function getdbl() As Double
        Try
            ' With base -2, the stored slot is passed through extd.fromfloat before it is
            ' returned; every other base returns the slot as it stands.
            If base = -2 Then

                Select Case type
                    Case typeE.control
                        Return CInt(mul(editValue))
                    Case typeE.data, typeE.frame
                        Return extd.fromfloat(myd.dat.vals(myd.dat.nowintidx + boffset))
                    Case typeE.decode
                        Return decode(decCh.getint())
                End Select
            Else
                Select Case type
                    Case typeE.control
                        Return CInt(mul(editValue))
                    Case typeE.data, typeE.frame
                        Return myd.dat.vals(myd.dat.nowintidx + boffset)
                    Case typeE.decode
                        Return decode(decCh.getint())
                End Select
            End If

        Catch ex As Exception

        End Try
        Return 0.0
    End Function
    Public Function getint() As Integer
        Return CInt(getdbl())
    End Function
    ''' <summary>
    ''' Reverses getdbl's storage: a control channel keeps the engineering value div(i) in
    ''' editValue, and a data or frame channel overwrites its slot. A decode channel ignores the
    ''' write.
    ''' </summary>
    Public Sub setint(i As Integer)
        Select Case type
            Case typeE.control
                editValue = div(i)
            Case typeE.data, typeE.frame
                myd.dat.vals(myd.dat.nowintidx + boffset) = i
            Case typeE.decode
        End Select
    End Sub
    Public pgain As Double = 1.0
    Public pgainLabel As Double = 1.0

    Public map As Double()
    Public newmap As Double()
    Public vmax As Double
    Public vmin As Double
    ''' <summary>
    ''' Mode 0 puts back the offset parsed from the formula, undoing any offset that setScale left
    ''' in place; other modes keep the current offset.
    ''' </summary>
    Public Sub setDC(b As Integer)

        Select Case b
            Case 0
                offset = origOffset
        End Select
        acdcMode = b

    End Sub
    ''' <summary>
    ''' tostr scales a raw value to engineering units first, while tostrn formats its argument as
    ''' given.
    ''' </summary>
    Public Function tostr(v As Double) As String
        Return extd.sciString(div(v), units, 3)
    End Function
    Public Function tostrn(v As Double) As String
        Return extd.sciString(v, units, 3)
    End Function
    Public myd As compilerC
    Public Sub New(_myd As compilerC)
        ' Field initializers run before this line, so bits already exists. ToString treats this
        ' default group string as "no bits setting" and leaves it out.
        bits.bitStr = "[all[0..31]]"
        myd = _myd
    End Sub

    Public gcfgs As String
    Public ecfgs As String
    ''' <summary>
    ''' Format passed to extd.sciString. parse replaces it with a G3 pattern that has the unit
    ''' appended.
    ''' </summary>
    Public units As String = "{0:G5}{1}"

    ''' <summary>
    ''' Chooses the output format in inbase. parse accepts only -3, -2, -1, 2, 8, 10 and 16.
    ''' </summary>
    Public base As Integer
    Public acdcMode As Integer
    Public replscmode As Integer
    Public replofmode As Integer
    Public offset As Double
    Public minv As Double = Double.NaN
    Public maxv As Double = Double.NaN
    Public scal As Double = 1.0


    Public decV1 As Integer
    Public decV2 As Integer
    Public decMode As Integer
    Public decShift As Integer
    Public decAnd As Integer
    Public decCh As extch
    ''' <summary>
    ''' Index offset added to myd.dat.nowintidx to find this channel's slot in the shared value
    ''' array.
    ''' </summary>
    Public boffset As Integer
    Public type As Integer
    Public arrayC As Integer = -1
    ''' <summary>
    ''' Byte count read for base -1 string channels; ToString writes it out when it differs from 4.
    ''' </summary>
    Public blength As Integer = 4
    Public ranged As Boolean
    Public isuns As Boolean
    Public inv As Boolean
    Public islog As Boolean
    Public isframe As Boolean
    Public defaultValue As Double
    Public copyV As Double
    Public newval As Boolean
    Public editValue As Double
    Public replOffset As extch
    Public replScale As extch
    ''' <summary>
    ''' Offset as parsed from the formula. fstr prints this value and setDC(0) restores it, while
    ''' offset itself may be overwritten by setScale.
    ''' </summary>
    Public origOffset As Double
    ''' <summary>
    ''' Set by parse: 1 when a default key was given, 2 when a sync key was given.
    ''' </summary>
    Public setVal As Integer
    Public bits As New channelBits()

    ''' <summary>
    ''' Inverse of div: maps an engineering value back to raw. With a map it returns the index found
    ''' by lookup. Otherwise it undoes v*scal+offset, or scal/v+offset when inv is set.
    ''' </summary>
    Public Function mul(v As Double) As Double
        If map IsNot Nothing Then Return lookup(map, v)
        If inv = True Then
            Return scal / (v - offset)
        End If
        Return (v - offset) / scal
    End Function
    ''' <summary>
    ''' Binary search that returns the first index whose entry is at least v, or the last index when
    ''' v exceeds every entry. This assumes the array is ascending. Example: for {0,10,20} and v=15,
    ''' mid=1 gives 15&gt;10, so bottom becomes 2 and 2 is returned. An empty array returns -1.
    ''' </summary>
    Public Shared Function lookup(m As Double(), v As Double) As Integer
        Dim top, bottom, mid As Integer

        bottom = 0
        top = m.Length - 1
        While top > bottom
            mid = (top + bottom) \ 2
            If v > m(mid) Then
                bottom = mid + 1
            Else
                top = mid
            End If

        End While

        Return top
    End Function
    ''' <summary>
    ''' Raw to engineering. Example: scal 2 and offset -3 turn 5 into 7, and with inv set and scal
    ''' 10, raw 4 gives 2.5 plus the offset. A map replaces the formula and is indexed by the
    ''' rounded raw value.
    ''' </summary>
    Public Function div(v As Double) As Double
        If map IsNot Nothing Then Return map(CInt(v))
        ' For unsigned channels a negative raw value is flipped to its magnitude. mul has no
        ' matching step, so div and mul are not exact inverses for negative input.
        If isuns = True AndAlso v < 0 Then
            v = -v
        End If
        If inv = True Then
            Return scal / v + offset
        End If
        Return (v * scal) + offset

    End Function
    ''' <summary>
    ''' Shifts the source value right by decShift and masks it with decAnd, both set by calcdecode.
    ''' </summary>
    Public Function decode(ByVal v As Integer) As Integer
        Return (v >> decShift) And decAnd

    End Function
    Public Function inbase(dofull As Boolean) As String

        ' Formats the channel's current value after scaling it through div.
        Return inbase(div(getdbl), dofull)
    End Function
    Public Function inbase(v As Double, dofull As Boolean) As String
        Select Case base
            Case 10
                ' Rounds up to two decimals: 1.234 becomes 1.24, and -1.234 becomes -1.23.
                Return String.Format("{0}{1}", Math.Ceiling(v * 100) / 100, unit)
            Case 16
                Return String.Format("${0:X}", CInt(v))
            Case 2
                Dim s As String = Convert.ToString(CInt(v), 2)


                Return "%" + s.PadLeft(32, "0"c)
            ' For bases -2 and -3, dofull asks for the 4-digit sciString form; otherwise the value
            ' is cast to Decimal and shown with 3 significant digits plus the unit.
            Case -2, -3

                If dofull Then Return extd.sciString(v, units, 4)
                Return String.Format("{0:G3}{1}", CDec(v), unit)
            Case -1
                ' The array holds blength+1 bytes while only blength are copied, so the last byte
                ' stays zero and the scan below always finds a terminator.
                Dim bytes(blength) As Byte

                ' The slot index is multiplied by 4 to get a byte offset, because BlockCopy counts
                ' bytes and not elements.
                Buffer.BlockCopy(myd.dat.vals, (myd.dat.nowintidx + boffset) * 4, bytes, 0, blength)
                Dim ascii As New System.Text.ASCIIEncoding
                Dim i As Integer
                For i = 0 To blength
                    If bytes(i) = 0 Then Exit For
                Next
                Return ascii.GetString(bytes, 0, i)

        End Select
        ' Any other base, such as 8, is written with a "b" and the base as a prefix, for example
        ' b8:17 for 15.
        Return "b" & CStr(base) & ":" & Convert.ToString(CInt(v), base)


    End Function
    ''' <summary>
    ''' Pulls scale and offset from referenced channels, each read in engineering units through its
    ''' own div. scal then has the same meaning as a literal from the formula. Example: with mode 2
    ''' and a reference value of 4, scal is 0.25, so div(8) gives 2 plus the offset. Without
    ''' references, nothing changes.
    ''' </summary>
    Public Sub setScale()
        Dim v As Double
        If replScale IsNot Nothing Then
            v = replScale.div(replScale.getdbl())
            Select Case replscmode
                Case 0
                    Me.scal = v
                Case 1
                    Me.scal = -v
                Case 2
                    Me.scal = 1 / v
                Case 3
                    Me.scal = -1 / v
            End Select
        End If
        If replOffset IsNot Nothing Then
            v = replOffset.div(replOffset.getdbl())
            If replofmode = 1 Then
                Me.offset = -v
            Else
                Me.offset = v
            End If


        End If
    End Sub
    ''' <summary>
    ''' The formula text is rebuilt from the fields, not kept as written. For example, x/4 is stored
    ''' as scal 0.25 and comes back as 0.25*x.
    ''' </summary>
    Public Property fstr As String

        Get
            Dim s, pro As String
            ' The formula is written with the parsed origOffset, and the offset that setScale or
            ' doAC set stays in use. ToString reads it too.
            s = ""
            pro = ""
            If replScale IsNot Nothing Then
                Select Case replscmode
                    Case 0, 2, 3
                        pro = "{" + replScale.name + "}"
                    Case 1
                        pro = "-{" + replScale.name + "}"
                End Select
            Else
                If scal <> 1.0 Then pro = scal.ToString() Else pro = "1"

            End If


            If replOffset IsNot Nothing Then
                Select Case replofmode
                    Case 0
                        s = "+{" + replOffset.name + "}"
                    Case 1
                        s = "-{" + replOffset.name + "}"
                End Select
            Else
                If origOffset > 0.0 Then
                    s = "+" + origOffset.ToString()
                ElseIf origOffset < 0.0 Then
                    s = origOffset.ToString()
                Else
                    s = ""
                End If
            End If
            Dim uns = If(Me.isuns, "u", "x")
            If inv Then
                Return String.Format("{0}/{1}{2}", pro, uns, s)
            End If
            ' The identity formula is written as an empty string, so ToString leaves out the f
            ' key; an unsigned identity is written as u.
            If pro = "1" And s = "" Then
                If Me.isuns = False Then Return ""
                Return "u"

            ElseIf pro = "1" Then
                Return String.Format("{0}{1}", uns, s)
            ElseIf replscmode = 2 Then
                Return String.Format("{0}/{1}{2}", uns, pro, s)
            ElseIf replscmode = 3 Then
                Return String.Format("-{0}/{1}{2}", uns, pro, s)
            Else
                Return String.Format("{0}*{1}{2}", pro, uns, s)
            End If
        End Get
        Set(value As String)
            ' Parses by rewriting: each regex matches one recognised term and replaces it with x,
            ' so the terms fold into the bare variable one at a time. Whatever is left other than
            ' x raises vpcfgex, and this includes an empty formula. All scaling fields are reset
            ' first, so a new formula never inherits old terms.
            Dim fp, str, unsignedNum As String
            Dim m As Match
            Dim f As String = value
            inv = False
            scal = 1.0
            offset = 0.0
            replscmode = 0
            replofmode = 0
            replOffset = Nothing
            replScale = Nothing
            value = value.Replace(" ", "")
            ' fp requires an exponent and fp2 does not; groups(1) of each holds the whole signed
            ' number.
            fp = "([+-]?([0-9]*\.)?[0-9]+E[+-][0-9]+)"
            Dim fp2 As String = "([+-]?([0-9]*\.)?[0-9]+)"
            str = "{([^}]+)}"
            unsignedNum = "(([0-9]*\.)?[0-9]+)"
            replscmode = 0
            replofmode = 0

            ' Any u outside {..} marks the channel unsigned and is then handled as x.
            m = Regex.Match(value, "u(?![^{]*})")
            isuns = False
            If m.Success Then
                isuns = True
                value = Regex.Replace(value, "u(?![^{]*})", "x")
            End If
            ' A number divided by x sets a reciprocal: "5/x" gives inv with scal 5.
            m = Regex.Match(value, fp2 & "\/x")
            If m.Success Then
                scal = val(m.Groups(1).Value)
                Me.inv = True
                value = value.Replace(m.Captures(0).Value, "x")

            End If
            m = Regex.Match(value, "(-?)" & str & "\/x")
            If m.Success Then
                replScale = myd.dat.lookup(m.Groups(2).Value, True)
                Me.inv = True
                value = value.Replace(m.Captures(0).Value, "x")
                If m.Groups(1).Value = "-" Then
                    replscmode = 1
                End If
            End If
            ' Group 2 holds the divisor because group 1 holds the optional sign: "-x/4" gives scal
            ' -0.25.
            m = Regex.Match(value, "(-?)x\/" & unsignedNum)
            If m.Success Then
                scal = 1.0 / val(m.Groups(2).Value)
                value = value.Replace(m.Captures(0).Value, "x")
                If m.Groups(1).Value = "-" Then
                    scal = -scal
                End If
            End If
            m = Regex.Match(value, "(-?)x\/" & str)
            If m.Success Then
                replScale = myd.dat.lookup(m.Groups(2).Value, True)
                replscmode = 2
                value = value.Replace(m.Captures(0).Value, "x")
                If m.Groups(1).Value = "-" Then
                    replscmode = 3
                End If
            End If
            ' The exponent form is tried before fp2. Otherwise fp2 would take only "-3*x" out of
            ' "1.5E-3*x" and leave "1.5Ex", which cannot be parsed.
            m = Regex.Match(value, fp & "\*x")
            If m.Success Then
                scal = val(m.Groups(1).Value)
                value = value.Replace(m.Captures(0).Value, "x")

            End If

            m = Regex.Match(value, fp2 & "\*x")
            If m.Success Then
                scal = val(m.Groups(1).Value)
                value = value.Replace(m.Captures(0).Value, "x")

            End If
            m = Regex.Match(value, "(-?)" & str & "\*x")
            If m.Success Then
                replScale = myd.dat.lookup(m.Groups(2).Value, True)
                value = value.Replace(m.Captures(0).Value, "x")
                If m.Groups(1).Value = "-" Then
                    replscmode = 1
                End If
            End If
            ' A channel-reference offset is tried before a numeric one. Replacing a match folds
            ' "x-{name}" into x and sets replofmode 1.
            m = Regex.Match(value, "x([+-]?)" & str)
            If m.Success Then
                replOffset = myd.dat.lookup(m.Groups(2).Value, True)
                value = value.Replace(m.Captures(0).Value, "x")
                If m.Groups(1).Value = "-" Then
                    replofmode = 1
                End If
            End If
            ' Example trace for "2*x-3": fp2*x has already taken "2*x", leaving "x-3". This
            ' pattern then sets offset to -3 and leaves "x".
            m = Regex.Match(value, "x" & fp2)
            If m.Success Then
                offset = val(m.Groups(1).Value)
                value = value.Replace(m.Captures(0).Value, "x")

            End If
            If value.Trim() <> "x" Then
                Throw New vpcfgex("Can't parse " + value + " in formula:" + f)
            End If

            ' Only the parsed value is kept here; setScale and setDC change offset later, not this
            ' field.
            Me.origOffset = Me.offset


        End Set
    End Property
    ''' <summary>
    ''' Writes the name(key=value,...) form that parse reads, leaving out every key that still holds
    ''' its default. A name with no options comes back bare.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim l As New List(Of String)

        If bits.bitStr <> "[all[0..31]]" Then l.Add("bits=" + bits.bitStr)
        If Me.type = typeE.decode Then l.Add("decode=" + Me.decodeS)

        If unit <> "" Then l.Add("unit=" + unit)
        If Me.fstr <> "" Then l.Add("f=" + fstr)
        If blength <> 4 Or Me.base = -1 Then
            l.Add("string=" & blength)
        End If
        If type = typeE.frame And base <> 16 Then
            l.Add("base=" & base)
        End If
        If Not Me.isframe And base <> 10 Then l.Add("base=" & base)
        If Not Double.IsNaN(minv) Then l.Add("min=" & minv)
        If Not Double.IsNaN(maxv) Then l.Add("max=" & maxv)
        If islog Then l.Add("mode=log")
        If acdcMode > 0 Then l.Add("acdc=" + [Enum].GetName(GetType(extch.couplinge), acdcMode))
        If maddr > 0 Then l.Add("addr=" & maddr)
        If sz > 0 Then l.Add("sz=" & sz)
        If l.Count > 0 Then
            Return String.Format("{0}({1})", name, joinc(l, ","))
        End If
        Return name
    End Function
    ''' <summary>
    ''' Applies each key from the parsed detail in order. Unknown keys and disallowed bases raise
    ''' vpcfgex, and any error is rethrown with the whole input and, for non-vpcfgex errors, the key
    ''' being processed. gcfgs and ecfgs are set to the name, and ranged is cleared, before any key
    ''' is applied.
    ''' </summary>
    Public Sub parse(value As String)
        Dim dic As Dictionary(Of String, String)
        Dim curSt As String = "sytax"

        Try
            dic = d.cfg.parsenamedetail(value, name)
            gcfgs = name
            ecfgs = name
            ranged = False
            If dic Is Nothing Then Exit Sub

            For Each kvp As KeyValuePair(Of String, String) In dic
                curSt = kvp.Key
                Select Case kvp.Key
                    Case "addr"
                        maddr = vali(kvp.Value)
                    Case "sz"
                        sz = vali(kvp.Value)
                    Case "acdc"
                        ' Enum.Parse accepts a couplinge member name such as ac and keeps its
                        ' position as acdcMode.
                        acdcMode = CInt([Enum].Parse(GetType(extch.couplinge), kvp.Value))
                    Case "f"
                        Me.fstr = kvp.Value
                    Case "string"
                        blength = vali(kvp.Value)
                    Case "unit"
                        unit = kvp.Value
                        units = "{0:G3}{1}" + unit
                    Case "decode"
                        Me.decodeS = kvp.Value
                    Case "default"
                        setVal = 1
                        defaultValue = val(kvp.Value)
                    Case "sync"
                        setVal = 2
                        editValue = val(kvp.Value)
                    Case "bits"
                        Me.bits.bitStr = kvp.Value
                    Case "base"
                        base = vali(kvp.Value)
                        Select Case base
                            Case -2, -1, -3, 2, 8, 10, 16

                            Case Else
                                Throw New vpcfgex("base must be one of:16, 10, -3, -2, 2, -1, 8")
                        End Select
                    Case "mode"
                        islog = (kvp.Value = "log")
                    Case "min"
                        minv = val(kvp.Value)
                        ranged = True
                    Case "max"
                        maxv = val(kvp.Value)
                        ranged = True
                    Case Else
                        Throw New vpcfgex("bad channel property:" + kvp.Key)

                End Select
            Next
        Catch ex As vpcfgex
            Throw New vpcfgex("Problem with " + value + ". " + ex.Message)
        Catch ex As Exception
            Throw New vpcfgex("Problem with:" + value + " parsing " + curSt + ":" + ex.Message)
        End Try
        ' Runs only after the loop has finished, so min and max may be given in either order;
        ' equal limits are rejected as well.
        If Not Double.IsNaN(minv) AndAlso Not Double.IsNaN(maxv) Then
            If minv >= maxv Then Throw New vpcfgex("Problem with:" + value + "Min must be less than max")
        End If

    End Sub
    ''' <summary>
    ''' Text form is source[start..end]. The getter reads decCh.name, so decCh must be set first.
    ''' </summary>
    Public Property decodeS As String
        Get
            Return String.Format("{0}[{1}..{2}]", decCh.name, decV1, decV2)
        End Get
        Set(value As String)
            Dim m As Match = Regex.Match(value, "(.+)\[(\d+)..(\d+)\]")

            If Not m.Success Then Throw New Exception("Invalid syntax")
            decCh = myd.dat.lookup(m.Groups(1).Value, True)

            ' A decode channel counts as a frame channel whenever its source is one.
            If decCh.isframe = True Then isframe = True
            decMode = 1
            type = typeE.decode
            decV1 = vali(m.Groups(2).Value)
            decV2 = vali(m.Groups(3).Value)
            calcdecode()
        End Set
    End Property
    ''' <summary>
    ''' Builds the mask from the inclusive bit range. v collects the bits from size up to 31, and
    ''' its complement keeps the low size bits. Example: bits 4..7 give size 4, decShift 4 and
    ''' decAnd 15, so decode(171) = 171 &gt;&gt; 4 = 10, masked to 10. A 32-bit range skips the loop
    ''' and the mask becomes -1. Ranges where end &lt; start, or wider than 32 bits, throw.
    ''' </summary>
    Public Sub calcdecode()
        Dim size As Integer
        size = decV2 - decV1 + 1
        If size < 1 Or size > 32 Then
            Throw New Exception("Illegal start/end")
        End If
        Dim v As Integer = 0
        decShift = decV1
        While size < 32
            v += 1 << size
            size += 1
        End While
        decAnd = Not v


    End Sub
    Public sz As Integer
    Public maddr As Integer

End Class
''' <summary>
''' Holds a flattened list of bit positions with names, split into optional named groups.
''' bitgroupsep(i) gives the running bit count at the end of group i.
''' </summary>
Public Class channelBits
    Public bitgroupsep As Integer()
    Public bitmask As Integer()
    Public bitMap As Integer()
    Public bitName As String()
    Public bitgroup As String()
    Public numbitgroups As Integer
    Public numbits As Integer
    ''' <summary>
    ''' Formats bitMap entries from st to e-1, then moves st to e through ByRef so the next group
    ''' carries on from there. Contiguous, numerically named bits collapse to a range: 4,5,6 gives
    ''' "4..6". A gap or a text name gives a list instead, such as "4,6" or "7ready".
    ''' </summary>
    Private Function getbitnames(ByRef st As Integer, e As Integer) As String
        Dim useg As Boolean
        Dim i As Integer
        Dim res As String
        Dim l As New List(Of String)

        For i = st To e - 1
            ' Bits that do not run on one by one are listed, not written as a range.
            If bitMap(i) <> bitMap(st) + i - st Then useg = True
            If bitName(i) > "" AndAlso Not Char.IsDigit(bitName(i), 0) Then
                l.Add(String.Format("{0}{1}", bitMap(i), bitName(i)))
                useg = True

            Else
                l.Add(String.Format("{0}", bitMap(i)))
            End If
        Next
        If useg Then
            st = i
            Return joinc(l, ",")
        End If
        res = String.Format("{0}..{1}", bitMap(st), bitMap(e - 1))
        st = i
        Return res
    End Function
    ''' <summary>
    ''' The getter walks the groups in order and relies on getbitnames to advance st. The setter
    ''' rebuilds every array from the text, so no earlier state survives.
    ''' </summary>
    Public Property bitStr As String
        Get
            Dim i, st As Integer
            Dim l As New List(Of String)
            For i = 0 To numbitgroups - 1
                If bitgroup(i) > "" Then
                    l.Add(String.Format("{0}[{1}]", bitgroup(i), getbitnames(st, bitgroupsep(i))))
                Else
                    l.Add(getbitnames(st, bitgroupsep(i)))

                End If
            Next
            If l.Count = 0 Then Return ""
            Return String.Format("[{0}]", joinc(l, ","))


        End Get
        Set(value As String)
            Dim m As Match
            Dim nm As New List(Of String)
            Dim gr As New List(Of String)
            Dim map As New List(Of Integer)
            Dim bits As New List(Of Integer)
            Dim cb As Integer = 0
            Dim i As Integer
            For Each a As String In d.cfg.unparens(value)
                ' An item that starts with a digit forms its own unnamed group; any other item
                ' must look like name[specs] or the parse throws.
                If Char.IsDigit(a(0)) Then
                    cb += addBit(a, map, nm)
                    bits.Add(cb)
                    gr.Add("")
                Else
                    m = Regex.Match(a, "(.+)\[(.+)\]")
                    If m.Success Then
                        For Each b As String In split(m.Groups(2).Value, ",")
                            cb += addBit(b, map, nm)
                        Next
                        bits.Add(cb)
                        gr.Add(m.Groups(1).Value)

                    Else
                        Throw New Exception("Bad bit group configuration at: " + a)
                    End If
                End If
            Next
            ' The running total is appended once more, so bitgroupsep has one entry beyond
            ' numbitgroups.
            bits.Add(cb)
            Me.numbits = map.Count
            bitName = nm.ToArray()
            bitMap = map.ToArray()
            ReDim bitmask(numbits - 1)
            For i = 0 To numbits - 1
                ' Each bitmask entry is the single-bit mask for the matching bitMap position, so
                ' bit 5 gives 32.
                bitmask(i) = 1 << bitMap(i)
            Next


            numbitgroups = gr.Count
            bitgroupsep = bits.ToArray()
            bitgroup = gr.ToArray()

        End Set
    End Property
    ''' <summary>
    ''' Adds the bit positions in one spec and returns how many it added. "3..5" adds 3, 4 and 5,
    ''' named by their numbers. "7ready" adds 7 named "ready". A plain "7" adds 7 named "7".
    ''' </summary>
    Private Function addBit(value As String, ByRef map As List(Of Integer), ByRef nam As List(Of String)) As Integer
        Dim m As Match = Regex.Match(value, "(\d+)\.\.(\d+)")
        Dim st, en, i As Integer
        If m.Success Then
            st = vali(m.Groups(1).Value)
            en = vali(m.Groups(2).Value)

            For i = st To en
                map.Add(i)
                nam.Add(i.ToString)
            Next
            Return en - st + 1
        Else
            m = Regex.Match(value, "(\d+)(\D.*)")
            If m.Success Then
                map.Add(vali(m.Groups(1).Value))
                nam.Add(m.Groups(2).Value)

                Return 1
            End If
            map.Add(vali(value))
            nam.Add(value)
            Return 1
        End If

    End Function

End Class
''' <summary>
''' Display settings for drawing one channel on a graph: optional limits, an offset, a scale and an
''' optional bit layout. The extch it points at supplies the name and default bits.
''' </summary>
Public Class graphCh
    Public mybits As channelBits
    ''' <summary>
    ''' When no graph-specific bits are configured, the channel's own bit layout is used.
    ''' </summary>
    Public Function bits() As channelBits
        If mybits Is Nothing Then Return ext.bits
        Return mybits
    End Function
    Public ranged As Boolean
    Public min As Double
    Public lrng As Double
    Public lavg As Double
    Public minv As Double
    Public maxv As Double
    Public max As Double
    Public cntPdiv As Double = 1.0
    Public cntmid As Double
    Public midy As Integer
    Public avg As Double
    Public forx(2000) As Double
    Public ext As extch
    Public ReadOnly Property autocfgs As String
        Get
            Return String.Format("{0}", ext.name)
        End Get
    End Property
    ''' <summary>
    ''' offset and scale are always written, and min and max only when a limit was parsed; parse
    ''' reads the same keys.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sl As New List(Of String)
        If ranged = True Then
            sl.Add(String.Format("min={0:G3}", minv))
            sl.Add(String.Format("max={0:G3}", maxv))
        End If
        sl.Add(String.Format("offset={0:G3}", cntmid))

        If mybits IsNot Nothing Then
            sl.Add(String.Format("bits={0}", bits().bitStr))
        End If
        sl.Add(String.Format("scale={0:G3}", cntPdiv))
        Return String.Format("{0}({1})", ext.name, joinc(sl, ","))

    End Function

    Public Sub parse(value As String)
        Dim dic As Dictionary(Of String, String)
        Dim name As String = ""
        Dim curSt As String = "syntax"
        dic = d.cfg.parsenamedetail(value, name)
        ' The channel lookup runs before the Try block, so a failure here is not wrapped in
        ' vpcfgex.
        ext = d.dat.lookup(name, True)
        Try
            If dic Is Nothing Then Exit Sub
            For Each kvp As KeyValuePair(Of String, String) In dic
                curSt = kvp.Key
                Select Case kvp.Key
                    Case "min"
                        ranged = True
                        minv = val(kvp.Value)
                    Case "max"
                        ranged = True
                        maxv = val(kvp.Value)
                    Case "bits"
                        If mybits Is Nothing Then mybits = New channelBits
                        mybits.bitStr = kvp.Value
                    Case "offset"
                        cntmid = val(kvp.Value)
                    Case "scale"
                        cntPdiv = val(kvp.Value)
                        ' A zero scale is rejected here, while the configuration is being parsed.
                        If cntPdiv = 0.0 Then Throw New System.Exception("Resolution must be non zero")
                    Case Else
                        Throw New System.Exception("Bad property:" + kvp.Key)

                End Select

            Next
        Catch ex As Exception
            Throw New vpcfgex(ex.Message)
        End Try

    End Sub


End Class
