' Shared state and helpers for the widget program: the shared extd and d objects, a colour palette
' with matching brushes, and string conversions for colours and fonts. It also defines exceptions
' that carry a link string, a tracer that keeps the last 100 messages in a ring buffer, and
' lenient number parsers that return 0 instead of throwing. newvisc creates widgets by name from
' widgetl. Several helpers read extd, so it must be set before they run.
Imports System.Text
Imports CookComputing.XmlRpc
Imports System.Text.RegularExpressions
Imports System.Reflection

Public Module globals

    Public extd As ExtData
    Public d As compilerC
    Public mapthread As System.Threading.Thread
    Public clicksz As System.Drawing.Size = New Size(8, 8)
    Public emptystringarray() As String = New String() {}
    ''' <summary>
    ''' 21 colours; mbrush is converted from this array once at initialisation, so brush i paints
    ''' colour i, and replacing an element of mcolors later does not change mbrush.
    ''' </summary>
    Public mcolors As Color() = New Color() {Color.Red, Color.Blue, Color.Green, Color.DarkOrange, Color.Purple,
        Color.Teal, Color.Brown, Color.Magenta, Color.Olive, Color.Navy, Color.Maroon, Color.DarkCyan, Color.Crimson,
        Color.DarkGreen, Color.SteelBlue, Color.Chocolate, Color.Indigo, Color.SeaGreen, Color.DarkGoldenrod,
        Color.SlateGray, Color.Black}
    Public mbrush As Brush() = Array.ConvertAll(Of Color, Brush)(mcolors, Function(c) New SolidBrush(c))
    Public dosync As Boolean
    Public widgetl As New Dictionary(Of String, Type) From {{"graphV", GetType(graphV)}}

    ''' <summary>
    ''' Values of extd.mode beside the 0, 1 and 2 the graphs use. In eeprom mode the first
    ''' configuration line is eeprom data.
    ''' </summary>
    Enum Lmodes
        eeprom = 3
    End Enum

    Class conv
        Enum colore
            black = &HFF000000I
            red = &HFFFF0000I
            green = &HFF00FF00I
            blue = &HFF0000FFI
            white = &HFFFFFFFFI
            gray = &HFF777777I
            yellow = &HFFFFFF00I
            cyan = &HFF00FFFFI
            purple = &HFFFF00FFI
            taupe = &HFFF7F7F7I
        End Enum

        ''' <summary>
        ''' ToArgb gives a signed Int32 whose two's-complement bits print in base 16, so opaque red
        ''' becomes "ffff0000", which str2color parses back.
        ''' </summary>
        Public Shared Function color2str(c As Color) As String
            Return Convert.ToString(c.ToArgb, 16).ToLower
        End Function
        ''' <summary>
        ''' Tries, in order: a known opaque colour name (FromName gives alpha 0 for unknown names),
        ''' the empty string as black, a colore member name, then a hex ARGB number. For example,
        ''' "ff00ff00" parses to -16711936, which is opaque green. Anything else throws "Bad color".
        ''' </summary>
        Public Shared Function str2color(value As String) As Color
            Dim c As Color = Color.FromName(value)
            If c.A = 255 Then Return c

            If value = "" Then Return Color.Black
            Try
                If System.Enum.IsDefined(GetType(colore), value) Then
                    Return Color.FromArgb(CInt(System.Enum.Parse(GetType(colore), value)))
                Else
                    Return Color.FromArgb(Int32.Parse(value, Globalization.NumberStyles.HexNumber))
                End If
            Catch
                Throw New Exception("Bad color: " & value)
            End Try
        End Function
    End Class


    Class vpex : Inherits Exception
        Sub New(s As String, l As String)
            MyBase.New(s, Nothing)
            link = l
        End Sub
        Sub New(s As String, ex As Exception, l As String)
            MyBase.New(s, ex)
            link = l
        End Sub
        Public link As String
    End Class
    Class vpcfgex : Inherits vpex
        Sub New(s As String)
            MyBase.New(s, "")
        End Sub

    End Class
    Class wdgtex : Inherits vpex
        Public wdgt As wc
        Sub New(s As String, w As wc, Optional ex As Exception = Nothing)
            MyBase.New(s, ex, "widget")
            wdgt = w
        End Sub
    End Class
    Class xmlEx : Inherits vpex
        Sub New(s As String, _line As Integer, _pos As Integer, Optional ex As Exception = Nothing)
            MyBase.New(s, ex, "xml")
            ' The file is read from extd.curxml when the exception is built, so it names the XML
            ' being processed at that moment.
            Me.file = extd.curxml
            Me.line = _line
            Me.pos = _pos
        End Sub
        Public file As String, line As Integer, pos As Integer

    End Class
    Public traceit As Integer
    Public tlevel As Integer
    ''' <summary>
    ''' Ring buffer for Tracer. traceIdx is the next slot to write, and traceWrap turns true after
    ''' the first wrap, from which point the oldest line sits at traceIdx.
    ''' </summary>
    Public traceStr() As String = New String(99) {}
    Public traceIdx As Integer
    Public traceWrap As Boolean

    ''' <summary>
    ''' Clamps x into [min, max], e.g. inrange(15, 0, 10) = 10; when min exceeds max the result is
    ''' min.
    ''' </summary>
    Function inrange(x As Integer, min As Integer, max As Integer) As Integer
        Return Math.Max(Math.Min(x, max), min)
    End Function


    ''' <summary>
    ''' Returns a header naming the file and the 1-based line, followed by that line's text. cst
    ''' grows by the header length and clen gets the line length, so a caller can highlight the line
    ''' within the result. A line outside the file raises an index exception.
    ''' </summary>
    Function getxmlfromline(line As Integer, ByRef cst As Integer, ByRef clen As Integer) As String
        If extd.curxml Is Nothing Then
            Return ""
        End If
        Dim sr As New IO.StreamReader(extd.curxml)

        Dim s As String = String.Format("XML from ({0}:{1}):{2}", extd.curxml, line, vbCrLF)
        cst += s.Length
        Dim ss() As String = split(sr.ReadToEnd.Replace(vbCrLF, vblf), vblf)
        sr.Dispose()
        Dim s2 As String = ss(line - 1)
        clen = s2.Length
        s += s2
        Return s

    End Function

    Public vblf As Char = Chr(10)
    Public vbCr As Char = Chr(13)
    Public vbtab As Char = Chr(9)
    Public vbCrLF As String = Chr(13) & Chr(10)

    Function pcmb(s As String, s2 As String) As String
        Return IO.Path.Combine(s, s2)
    End Function
    Function pcmb2(s As String, s2 As String, s3 As String) As String
        Return IO.Path.Combine(IO.Path.Combine(s, s2), s3)
    End Function
    Function isnumeric(s As String) As Boolean
        Dim i As Integer
        Return Integer.TryParse(s, i)
    End Function
    Function joinc(s As List(Of String), Optional d As String = ",") As String
        Return String.Join(d, s.ToArray)
    End Function
    Function joind(s() As String, Optional d As String = " ") As String
        Return String.Join(d, s)
    End Function
    Function split(s As String, d As String) As String()
        Return s.Split(New String() {d}, StringSplitOptions.None)
    End Function
    ''' <summary>
    ''' Byte of c in the system default encoding; chr reverses it, and Convert.ToByte throws for
    ''' values outside 0–255.
    ''' </summary>
    Function asc(c As Char) As Integer
        Return System.Text.Encoding.Default.GetBytes(c)(0)
    End Function
    Function chr(c As Integer) As Char
        Dim b() As Byte = New Byte() {Convert.ToByte(c)}
        Return System.Text.Encoding.Default.GetString(b)(0)
    End Function
    Function chrw(c As Integer) As Char
        Return Char.ConvertFromUtf32(c)
    End Function
    ''' <summary>
    ''' Rounds pval's Double to even, so "2.5cm" gives 2 and "3.5" gives 4.
    ''' </summary>
    Function pvali(s As String) As Integer
        Return pval(s)
    End Function
    ''' <summary>
    ''' Parses the first run of digits, signs and dots, ignoring any text around it: "width: 12.5px"
    ''' gives 12.5, and "x.25" gives 0.25 because a leading dot becomes "0.". Returns 0 when no
    ''' number is found.
    ''' </summary>
    Function pval(s As String) As Double
        ' pick out the value from left

        Dim sb As New StringBuilder("")

        For i As Integer = 0 To s.Length - 1

            Select Case s(i)
                Case "."
                    sb.Append("0.")
                    For j As Integer = i + 1 To s.Length - 1
                        Select Case s(j)
                            Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "-", "+", "."
                                sb.Append(s(j))
                            Case Else
                                Exit For
                        End Select
                    Next
                    If sb.Length = 0 Then Return 0
                    Try
                        Return Double.Parse(sb.ToString)
                    Catch
                        trace("bad pval:" & s & ", " & sb.ToString)
                    End Try
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "-", "+"
                    sb.Append(s(i))
                    For j As Integer = i + 1 To s.Length - 1
                        Select Case s(j)
                            Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", ".", "-", "+"
                                sb.Append(s(j))
                            Case Else
                                Exit For
                        End Select
                    Next
                    If sb.Length = 0 Then Return 0
                    ' If the run does not parse, e.g. "1-2", the failure is logged and the outer
                    ' scan continues.
                    Try
                        Return Double.Parse(sb.ToString)
                    Catch
                        Tracer("bad pval:" & s & ", " & sb.ToString)
                    End Try

            End Select

        Next
        Return 0
    End Function
    ''' <summary>
    ''' Empty or Nothing gives 0, since VB's = treats Nothing as "". Unparsable text also gives 0,
    ''' because the function then ends without Return.
    ''' </summary>
    Function val(s As String) As Double
        If s = "" Then Return 0
        Try
            Return Double.Parse(s)
        Catch ex As Exception
            trace("bad double:" & s)
        End Try
    End Function
    Function valci(s As String) As Integer
        Try
            Return val(s)
        Catch ex As Exception
            trace("bad number:" & s)
        End Try
    End Function
    ''' <summary>
    ''' Strict integer parse: "12" gives 12, while "1.5" or "" give 0.
    ''' </summary>
    Function vali(s As String) As Integer
        If s = "" Then Return 0
        Try
            Return Integer.Parse(s)
        Catch ex As Exception
            trace("bad number:" & s)
        End Try
    End Function

    ''' <summary>
    ''' Only active when traceit &gt; 0. Each entry is a timestamp, "****" when serious is 1, then
    ''' the message indented by tlevel spaces. A leading "&gt;" indents the following lines, and a
    ''' leading "&lt;" outdents its own line, so paired lines align. astr is returned (or "No
    ''' comment" if it was empty), so calls can wrap expressions.
    ''' </summary>
    Function Tracer(astr As String, Optional serious As Integer = 0) As String
        If traceit > 0 Then
            Dim sa() As String

            Dim sb As Text.StringBuilder = New Text.StringBuilder
            Dim st As Diagnostics.StackTrace = New Diagnostics.StackTrace(True)

            Try
                sb.Append(Date.Now.ToString("m:ss:fff"))
                If serious = 1 Then
                    sb.Append("****")
                End If
                If astr = "" Then
                    astr = "No comment"
                End If
                If astr.Chars(0) = "<" Then
                    tlevel = System.Math.Max(tlevel - 1, 0)
                End If
                sb.Append(" "c, tlevel)
                If astr.Chars(0) = ">" Then
                    tlevel = System.Math.Min(tlevel + 1, 30)
                End If
                sb.Append(astr)
                If traceit = 1 And astr.Chars(0) <> "<" Then
                    ' With traceit = 1, up to three calling frames are appended, each cut to its
                    ' last backslash-separated segment.
                    For it As Integer = 1 To System.Math.Min(3, st.FrameCount - 1)
                        sa = st.GetFrame(it).ToString.Split("\"c)
                        Dim ts As String = sa(sa.GetUpperBound(0)).Trim
                        If ts.IndexOf("filename") > -1 Then
                            ts = ts.Substring(0, ts.IndexOf("at o"))
                        End If
                        sb.Append(" " & ts)
                    Next

                End If
            Catch ex As Exception
                sb.Append("problem with trace:" & ex.Message)
            End Try

            traceStr(traceIdx) = sb.ToString
            extd.dbg(sb.ToString)
            traceIdx += 1
            If traceIdx >= 100 Then
                traceIdx = 0
                traceWrap = True
            End If
        End If
        Return astr
    End Function


    Sub trace(s As String)
        Console.Out.WriteLine(s)
    End Sub

    ''' <summary>
    ''' Field idx (0-based) of a comma list, e.g. vali2("3,7,9", 1) = 7; an idx past the last field
    ''' throws.
    ''' </summary>
    Function vali2(s As String, idx As Integer) As Integer

        Return vali(s.Split(","c)(idx))
    End Function

    ''' <summary>
    ''' s = 0 counts as 1; a 10 pt font with s = 1.5 becomes 15 pt, with family and style kept.
    ''' </summary>
    Function scalefont(fr As Font, s As Double) As Font
        If s = 0 Then s = 1
        Return New Font(fr.FontFamily, CSng(s * fr.Size), fr.Style)

    End Function
    ''' <summary>
    ''' Format is "Family_size+flags", where the i, b and u flags sum into FontStyle bits 2, 1 and
    ''' 4. The greedy regex splits at the last underscore, so "Times_New_12+b" gives family
    ''' Times_New at 12 pt bold. Text without an underscore is a family at 11 pt, and "" means Arial
    ''' 10.
    ''' </summary>
    Function str2font(value As String) As Font

        If value = "" Then
            value = "Arial_10"
        End If

        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(value, "(.+)_(.+)")
        Dim fs As Integer
        Dim sa() As String, s As String
        Try
            If Not m.Success Then
                Return New Font(value, 11, FontStyle.Regular)
            End If
            sa = m.Groups(2).Value.Split("+"c)
            For Each s In sa
                If s = "i" Then
                    fs += 2
                End If
                If s = "b" Then
                    fs += 1
                End If
                If s = "u" Then
                    fs += 4
                End If
            Next
            Return New Font(m.Groups(1).Value, CSng(val(sa(0))), CType(fs, FontStyle))
        Catch ex As Exception
            Throw New Exception("Required font not found, please install the font:" & value & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Bold 12 pt Arial gives "Arial_12+b"; plain Arial 10 becomes "" because str2font maps "" back
    ''' to it.
    ''' </summary>
    Function font2str(f As Font) As String
        If f Is Nothing Then
            Return ""
        End If
        Dim s As String = String.Format("{0}_{1}", f.Name, f.Size)

        If f.Italic Then
            s += "+i"
        End If
        If f.Bold Then
            s += "+b"
        End If
        If f.Underline Then
            s += "+u"
        End If
        If s = "Arial_10" Then s = ""
        Return s
    End Function


    ''' <summary>
    ''' Instantiates the type registered under astr in widgetl, sets its parent and adds it to par
    ''' when par is given. Any failure, including an unregistered name, surfaces as "Could not find
    ''' type for".
    ''' </summary>
    Function newvisc(par As wc, astr As String) As wc
        Try
            Dim t As Type = widgetl(astr)
            Dim vis As wc = Activator.CreateInstance(t)
            vis.parent = par
            If par IsNot Nothing Then
                par.addchild(vis)
            End If
            Return vis
        Catch ex As Exception
            Throw New Exception("Could not find type for: " & astr)
        End Try

    End Function



End Module
