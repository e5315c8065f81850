Imports vpwidget.globals

Public Class TriggerTests
    ''' <summary>
    ''' Each test gets a fresh host from init with the given cfg lines, then filldata(4000), and a
    ''' graphV with the given view and timescale 0.01.
    ''' </summary>
    Private Shared Function graph(ByVal view As String, ParamArray cfg() As String) As graphV
        init(cfg)
        filldata(4000)
        Dim g As New graphV
        g.viewS = view
        g.timescale = 0.01
        Return g
    End Function

    <Fact>
    Public Sub CfgstrReadsAndWritesEachForm()
        Dim g = graph("[sq,flags]", "var:sq,flags")
        Dim tr = g.tr
        ' Compare, single-shot, bit edge, rs232 and a 32-character bit pattern must all read back
        ' exactly as written.
        For Each s In {"sq>50", "sq<20!", "flags[3]r", "sq(mode=rs232,bit=2,baud=9600)", "flags[" & New String("x"c, 28) & "1rf0]"}
            tr.cfgstr = s
            Assert.Equal(s, tr.cfgstr)
        Next
        ' The last pattern is still set: its final characters "1rf0" cover bits 3..0, giving mask
        ' &HF; bit 3 ('1') is set in both v1 and v2, bit 1 ('r') only in v1, bit 2 ('f') only in
        ' v2, and bit 0 ('0') in neither.
        Assert.Equal(Trigger.opModeE.multibit, CType(tr.opMode, Trigger.opModeE))
        Assert.Equal({&HF, 2 + 8, 4 + 8}, {tr.mask, tr.v1, tr.v2})
        tr.cfgstr = "sq<20!"
        Assert.Equal(Trigger.runModeE.singleshot, CType(tr.runMode, Trigger.runModeE))
        ' The status text shows single-shot with "." where the config has "!".
        Assert.Equal("sq<20.", tr.statstr)
        tr.cfgstr = "sq(mode=rs232,bit=2,baud=9600)"
        Assert.Equal({2, 9600}, {tr.bit, tr.baud})
        Assert.Equal("sq(mode=rs232,bit=2,baud=9600)", tr.statstr)
        tr.cfgstr = ""
        Assert.False(tr.isactive)
        Assert.Equal("", tr.cfgstr)

        extd.mode = ExtData.modeE.dso
        Trigger.extval = 2.5
        ' The EXT level reads back with three decimals, and "+t3000" sets horz to 3000.
        tr.cfgstr = "EXT>-4+t3000"
        Assert.True(tr.ext)
        Assert.Equal(3000, tr.horz)
        Assert.Equal("EXT>-4.000+t3000", tr.cfgstr)
        Assert.Equal(-4.0, CDbl(tr.getExtLevel(0, 2)))
        Assert.Equal(traceD.SourceENUM.clk, CType(tr.getSource(0, 1), traceD.SourceENUM))
    End Sub

    <Theory>
    <InlineData("zz>5", "channel not found")>
    <InlineData("flags[3]q", "must be one of")>
    <InlineData("sq(mode=rs232,speed=3)", "configuration problem")>
    <InlineData("sq(bit)", "name=value")>
    <InlineData("sq?5", "Illegal trigger")>
    <InlineData("flags[40]r", "Bit out of range")>
    Public Sub CfgstrRejectsBadText(ByVal s As String, ByVal msg As String)
        Dim tr = graph("[sq,flags]", "var:sq,flags").tr
        ' Each bad string must throw, and the message must contain the given fragment.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() tr.cfgstr = s)
        Assert.Contains(msg, ex.Message)
    End Sub

    <Fact>
    Public Sub ValueTriggerFindsTheRisingEdge()
        Dim tr = graph("[sq,flags]", "var:sq,flags").tr
        tr.cfgstr = "sq>50"
        Dim x As Long = 3999000
        ' x is passed in as the search start and comes back as the trigger position: 3999000
        ' becomes 3949000 for a rise above 50 and 3899000 for a fall below 50.
        tr.getValTrigger(x, 1000, 200)
        Assert.Equal(3949000L, x)
        tr.cfgstr = "sq<50"
        x = 3999000
        tr.getValTrigger(x, 1000, 200)
        Assert.Equal(3899000L, x)
        ' A level of 500 still sets trigOK to 1, and x comes back as 3899000, the same as for
        ' "sq<50".
        tr.cfgstr = "sq>500"
        x = 3999000
        tr.getValTrigger(x, 1000, 200)
        Assert.Equal(3899000L, x)
        Assert.Equal(1, tr.trigOK)
        ' the auto level averages only the samples that exist near the start
        tr.cfgstr = "sq>auto"
        x = 120000
        tr.getValTrigger(x, 1000, 200)
        ' The expected level 2500/61, about 40.98, is a mean over 61 samples.
        Assert.Equal(2500 / 61, tr.value, 6)
        Assert.Equal(49000L, x)
    End Sub

    <Fact>
    Public Sub FrameTriggerSearchesQuickSampleData()
        Dim g = graph("nib", "var:io,nib(decode=io[0..7])")
        ' qsdata is a square wave switching every 20 samples between 0 and &H164, whose low byte
        ' &H64 = 100 is what nib decodes from io[0..7].
        d.cfg.framesamples = 360
        For i As Integer = 0 To 400
            extd.qsdata(i) = If((i \ 20) Mod 2 = 0, 0, &H164)
        Next
        g.tr.cfgstr = "nib>50"
        ' A rise above 50 is found at sample 20 and a fall below 50 at 40; a level of 200 is never
        ' reached, giving 361, one past framesamples.
        Assert.Equal(20L, g.tr.getFrameTrigger(g.ch(0), 1))
        g.tr.cfgstr = "nib<50"
        Assert.Equal(40L, g.tr.getFrameTrigger(g.ch(0), 1))
        g.tr.cfgstr = "nib>200"
        Assert.Equal(361L, g.tr.getFrameTrigger(g.ch(0), 1))
    End Sub

    <Fact>
    Public Sub ClicksCycleTheTrigger()
        Dim g = graph("[sq,flags]", "var:sq,flags")
        Dim tr = g.tr
        ' Source 1 is flags; clicking a bit starts at r, then f, then clears the trigger, and
        ' clicking another bit restarts at r.
        tr.source = 1
        tr.doLSAClick(3)
        Assert.Equal("flags[3]r", tr.cfgstr)
        tr.doLSAClick(3)
        Assert.Equal("flags[3]f", tr.cfgstr)
        tr.doLSAClick(5)
        Assert.Equal("flags[5]r", tr.cfgstr)
        tr.doLSAClick(5)
        tr.doLSAClick(5)
        Assert.False(tr.isactive)

        ' On a 32-bit all-x pattern, five clicks on bit 0 go from r, to 0 on the fourth click, to
        ' inactive on the fifth.
        tr.cfgstr = "flags[" & New String("x"c, 32) & "]"
        tr.doLSAClick(0)
        Assert.EndsWith("r]", tr.cfgstr)
        tr.doLSAClick(0)
        tr.doLSAClick(0)
        tr.doLSAClick(0)
        Assert.EndsWith("0]", tr.cfgstr)
        tr.doLSAClick(0)
        Assert.False(tr.isactive)

        tr.source = 0
        ' On the analog source, clicks at one level cycle through ">", then "<", then off.
        tr.doDSOClick(60)
        Assert.Equal("sq>60", tr.cfgstr)
        tr.doDSOClick(60)
        Assert.Equal("sq<60", tr.cfgstr)
        tr.doDSOClick(60)
        Assert.False(tr.isactive)
    End Sub

    <Fact>
    Public Sub LegendDrawsBitNamesAndTheTriggerMark()
        ' The bits option names ctl[0..3] and rdy, so the legend draws text even before any
        ' trigger is set.
        Dim g = graph("[sq,flags]", "var:sq,flags(bits=[ctl[0..3],4rdy])")
        Dim bmp As New Bitmap(200, 200)
        Dim gfx = Graphics.FromImage(bmp)
        Dim f As New Font(FontFamily.GenericSansSerif, 8)
        g.tr.legendLSA(gfx, f, New Rectangle(0, 0, 200, 110), g.ch(1))
        Dim named = count(bmp)
        Assert.True(named > 0)
        g.tr.cfgstr = "flags[4]r"
        g.tr.legendLSA(gfx, f, New Rectangle(0, 0, 200, 110), g.ch(1))
        ' Setting a bit trigger must add drawn pixels for the trigger mark; the rs232 call is only
        ' checked not to throw.
        Assert.True(count(bmp) > named)
        g.tr.cfgstr = "flags(mode=rs232,bit=4,baud=9600)"
        g.tr.legendLSA(gfx, f, New Rectangle(0, 0, 200, 110), g.ch(1))
    End Sub

    ''' <summary>
    ''' A new Bitmap starts fully transparent, so pixels with nonzero alpha are those that have been
    ''' drawn.
    ''' </summary>
    Private Shared Function count(ByVal bmp As Bitmap) As Integer
        Dim n As Integer
        For x As Integer = 0 To bmp.Width - 1
            For y As Integer = 0 To bmp.Height - 1
                If bmp.GetPixel(x, y).A > 0 Then n += 1
            Next
        Next
        Return n
    End Function
End Class
