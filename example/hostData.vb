''' <summary>
''' The using program's ExtData: the members the library calls do their plain work over ExtData's
''' sciStr/scival tables and the device's link; the others are empty.
''' </summary>
Public Class hostData
    Inherits ExtData

    ''' <summary>
    ''' The table is scanned from its top index down, and the first scival(i) with |v| &gt;=
    ''' scival(i) wins, so scival must be in ascending order. Values below scival(1) fall back to
    ''' index 0, and zero gets the fixed index 3.
    ''' </summary>
    Public Overrides Function getunit(ByVal v As Double) As Integer
        If v = 0 Then Return 3
        For i As Integer = scival.Length - 1 To 1 Step -1
            If Math.Abs(v) >= scival(i) Then Return i
        Next
        Return 0
    End Function
    Public Overrides Function sciString(ByVal v As Double, ByVal fmt As String, Optional ByVal n As Integer = 3) As String
        Dim u As Integer = getunit(v)
        ' The value is rounded to n significant digits by formatting it with "G" & n and parsing
        ' the text back. For example, 1.23456 with n = 3 gives 1.23.
        Dim x As Double = Double.Parse((v / scival(u)).ToString("G" & n))
        ' fmt receives the scaled number as {0} and the prefix from sciStr as {1}.
        Return String.Format(fmt, x, sciStr(u))
    End Function
    ''' <summary>
    ''' A number with an optional prefix and unit, such as "10ms" or "2.5 kV"; "u" stands for the
    ''' micro sign. Text without a number gives 0.
    ''' </summary>
    Public Overrides Function unsci(ByVal v As String) As Double
        ' Group 1 is the signed number with an optional exponent, and group 4 is a single prefix
        ' letter, matched case-sensitively. For example, "2.5 kV" gives "2.5" and "k"; the unit
        ' after the prefix is not matched and is ignored.
        Dim m = Text.RegularExpressions.Regex.Match(v, "^\s*([-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?)\s*([nuµmkMG]?)")
        If Not m.Success Then Return 0
        Dim p As String = m.Groups(4).Value.Replace("u", "µ")
        ' The prefix is found in sciStr, and its scale is read from scival at the same index, so
        ' the two arrays must stay parallel.
        Return Double.Parse(m.Groups(1).Value) * If(p = "", 1, scival(Array.IndexOf(sciStr, p)))
    End Function
    ''' <summary>
    ''' The parsed text goes through the channel's mul, so the result is in the channel's raw form.
    ''' </summary>
    Public Overrides Function unsciU(ByVal v As String, ByVal ch As extch) As Double
        Return ch.mul(unsci(v))
    End Function
    Public Overrides Function str2val(ByVal str As String) As Double
        Return unsci(str)
    End Function
    ''' <summary>
    ''' The 1-2-5 value at or above r; off gives its place in that sequence (0, 1 or 2).
    ''' </summary>
    Public Overrides Function niceScale(ByVal r As Double, ByRef off As Integer) As Double
        ' off is cleared first so that every return path leaves it defined.
        off = 0
        ' Non-positive input returns 0 before Log10, which has no finite value there.
        If r <= 0 Then Return 0
        Dim p As Double = Math.Pow(10, Math.Floor(Math.Log10(r)))
        Dim m As Double = r / p
        ' Worked examples: r = 7 gives p = 1 and m = 7 > 5, so the result is 10 with off 0. r =
        ' 0.03 gives p = 0.01 and m = 3, so the result is 0.05 with off 2. A mantissa of exactly 5
        ' stays at 5·p.
        If m > 5 Then Return 10 * p
        off = If(m > 2, 2, If(m > 1, 1, 0))
        Return New Double() {1, 2, 5}(off) * p
    End Function
    Public Overrides Function fromfloat(ByVal i As Integer) As Double
        ' The integer's bits are reinterpreted as a Single, not converted, so the integer 1 does
        ' not give 1.0.
        Return BitConverter.ToSingle(BitConverter.GetBytes(i), 0)
    End Function
    Public Overrides Sub sendStrToCh(ByVal c As extch, ByVal str As String)
        ' The text is parsed and mapped through the channel's mul. CInt then rounds half to even,
        ' so 2.5 is sent as 2. The value goes to the channel's own device link at its address.
        c.myd.com.Send(c.addr, CInt(c.mul(str2val(str))), True)
    End Sub
    Public Overrides Function send(ByVal cfg As Integer, ByVal val As Double, Optional ByVal flush As Boolean = True) As UInteger
        ' The value is rounded with CInt and sent through the Integer overload.
        Return send(cfg, CInt(val), flush)
    End Function
    Public Overrides Function send(ByVal cfg As Integer, ByVal val As Integer, Optional ByVal flush As Boolean = True) As UInteger
        ' This always goes through the global current device d and always returns 0.
        vpwidget.globals.d.com.Send(cfg, val, flush)
        Return 0
    End Function
    Public Overrides Sub msg(ByVal m As String, Optional ByVal r As String = "Error")
        MessageBox2.Show(m)
    End Sub
    ''' <summary>
    ''' Shows the error report; True when the user chose to continue.
    ''' </summary>
    Public Overrides Function errmsg(ByVal ex As Exception, ByVal exp As String, Optional ByVal l As String = "") As Boolean
        Using em As New ErrMsg
            ' The link label is shown only when l is non-empty. The report gets the message and
            ' the full exception text.
            em.upd(New Label With {.Text = exp}, New LinkLabel With {.Text = l, .Visible = l > ""}, New RichTextBox With {.Text = ex.Message}, ex.ToString)
            em.load()
            mainform.showdialog2(em)
            ' DialogResult is read before Using disposes the dialog. Ignore counts as the user
            ' choosing to continue.
            Return em.DialogResult = DialogResult.Ignore
        End Using
    End Function
    Public Overrides Sub viewtext(ByVal s As String, ByVal t As String)
        ' Show is modeless, so the method returns while the window is still open.
        Dim f As New Form With {.Text = t}
        f.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = s})
        f.Show()
    End Sub
    Public Overrides Function getcom(ByVal d As compilerC) As ComlinkC
        Return d.com
    End Function

    Public Overrides Sub addrecent(ByVal fn As String)
    End Sub
    ''' <summary>
    ''' A Function with no Return gives its type's default, so pause gives False, getmy Nothing and
    ''' fbyte 0.
    ''' </summary>
    Public Overrides Function pause() As Boolean
    End Function
    Public Overrides Sub doeeprom(ByVal s As String)
    End Sub
    Public Overrides Sub switchdevice(ByVal f As String, Optional ByRef nick As String = "Default")
    End Sub
    Public Overrides Sub enddevices()
    End Sub
    Public Overrides Function getmy(ByVal s As String) As Object
    End Function
    Public Overrides Sub finishcfg(ByVal md As compilerC)
    End Sub
    Public Overrides Function ReadHub(ByVal addr As Integer, ByRef res As Integer) As Boolean
    End Function
    Public Overrides Function allow(ByVal b As Integer) As Boolean
    End Function
    Public Overrides Sub sendDefaults()
    End Sub
    Public Overrides Function getcfgtext(Optional ByVal fmt As String = "{0}:{1}{2}") As String
    End Function
    Public Overrides Function initfirm(ByVal sdir As String, ByVal ext As String) As Boolean
    End Function
    Public Overrides Function makeFileShort(ByVal bd As String, ByVal f As String) As String
    End Function
    Public Overrides Function makeFileLong(ByVal bd As String, ByVal inp As String) As String
    End Function
    Public Overrides Sub addUndo()
    End Sub
    Public Overrides Function GetShortPath(ByVal longPath As String) As String
    End Function
    Public Overrides Sub updateFrame()
    End Sub
    Public Overrides Sub reset()
    End Sub
    Public Overrides Sub msgl(ByVal m As String, ByVal link As String, Optional ByVal t As String = "Error")
    End Sub
    Public Overrides Function callDos(ByVal setd As Dictionary(Of String, String), ByVal app As String, ByVal workingdir As String, ByVal arg As String, ByVal err As DataReceivedEventHandler) As Process
    End Function
    Public Overrides Function connectProp(Optional ByVal wait As Boolean = False) As Boolean
    End Function
    Public Overrides Function disconnectProp() As Boolean
    End Function
    Public Overrides Sub sendterm(ByVal val As Byte, Optional ByVal flush As Boolean = True)
    End Sub
    Public Overrides Sub sendcmd(ByVal val As Byte, Optional ByVal flush As Boolean = True)
    End Sub
    Public Overrides Function send(ByVal cfg As Integer, ByVal val() As Byte, ByVal num As Integer, ByVal terminate As Boolean, Optional ByVal flush As Boolean = True) As UInteger
    End Function
    Public Overrides Function send(ByVal cfg As Integer, ByVal val As String, Optional ByVal flush As Boolean = True) As String
    End Function
    Public Overrides Function fbyte(ByVal n As Integer) As Integer
    End Function
    Public Overrides Sub setfbyte(ByVal n As Integer, ByVal v As Integer)
    End Sub
    Public Overrides Sub firstview2()
    End Sub
End Class
