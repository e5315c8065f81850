Imports vpwidget.globals

''' <summary>
''' A settings widget the way a program writes one: it reaches the graph through var=.
''' </summary>
Public Class knob
    Inherits wc
    ''' <summary>
    ''' The "knob" tag passed to wc matches the key under which load registers this type in widgetl.
    ''' </summary>
    Public Sub New()
        MyBase.New("knob")
    End Sub
End Class

Public Class GraphTests
    ''' <summary>
    ''' The layout is a 640 by 400 graph holding a plot at 20,10 of size 600 by 360, and a knob
    ''' bound to timescale through var.
    ''' </summary>
    Private Shared ReadOnly layout As String = "<graphV name=""dso"" size=""640,400"" bgnd=""cyan"">" & vbCrLf &
        "  <plot name=""p"" location=""20,10"" size=""600,360"" />" & vbCrLf &
        "  <knob name=""k"" var=""timescale"" location=""0,380"" size=""20,20"" />" & vbCrLf & "</graphV>"

    ''' <summary>
    ''' The XML is written to a temp file recorded in extd.curxml before parsing, which
    ''' LayoutErrorsCarryTheXmlLine relies on to quote lines back. The root widget is made by
    ''' newvisc from the element name, then fromXML builds its children.
    ''' </summary>
    Private Shared Function load(ByVal xml As String) As graphV
        widgetl("plot") = GetType(plotV)
        widgetl("knob") = GetType(knob)
        extd.curxml = IO.Path.GetTempFileName()
        IO.File.WriteAllText(extd.curxml, xml)
        Dim doc As New xmldocument2
        Assert.True(doc.Loadfile(extd.curxml))
        Dim g = DirectCast(newvisc(Nothing, doc.DocumentElement.Name), graphV)
        g.fromXML(DirectCast(doc.DocumentElement, xmlelement2), Nothing, Nothing)
        Return g
    End Function

    ''' <summary>
    ''' The bitmap is 660 by 420, larger than the layout so offset placements still fit. Each pass
    ''' draws the image layer and then the foreground, and several tests paint twice before checking
    ''' results.
    ''' </summary>
    Private Shared Function paint(ByVal g As graphV, ByVal times As Integer) As Bitmap
        Dim bmp As New Bitmap(660, 420)
        Using gfx = Graphics.FromImage(bmp)
            For i As Integer = 1 To times
                g._Paintimg(gfx)
                g._PaintF(gfx)
            Next
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Defines variables sq and ramp, where ramp is f=2*x+1 in volts, and a dso view of both at 10
    ''' ms per division with two cursor groups. It then fills 4000 samples, loads the layout,
    ''' applies the config and places the graph at the origin at its layout size.
    ''' </summary>
    Private Shared Function scope(ParamArray more() As String) As graphV
        Dim cfg As New List(Of String) From {"var:sq,ramp(f=2*x+1,unit=V)", "dso:view=[sq,ramp],timescale=10ms,cursors=[on,0.2,0.8,off,0.2,0.8]"}
        cfg.AddRange(more)
        init(cfg.ToArray)
        filldata(4000)
        Dim g = load(layout)
        g.layoutwithcfg()
        g._ToScreen(New Rectangle(0, 0, 640, 400), True)
        Return g
    End Function

    <Fact>
    Public Sub LayoutLoadsLaysOutPaintsAndWritesBack()
        init("var:sq")
        Dim g = load(layout)
        ' With the window at 5,5 and the same 640 by 400 size, the plot moves by the offset only:
        ' 20,10 becomes 25,15 and 600 by 360 stays.
        g._ToScreen(New Rectangle(5, 5, 640, 400), True)
        Dim p = g.plots(0)
        Assert.Equal(New Rectangle(25, 15, 600, 360), p.scrR)
        Assert.Equal(p.scrR, p.grid)
        Dim bmp = paint(g, 1)
        ' Pixel 630,390 lies inside the graph but outside the plot, so it shows the cyan
        ' background. Pixel 2,2 lies left of the 5,5 offset and is never painted, so it stays at
        ' ARGB 0.
        Assert.Equal(Color.Cyan.ToArgb, bmp.GetPixel(630, 390).ToArgb)
        Assert.Equal(0, bmp.GetPixel(2, 2).ToArgb)
        ' toXML writes layout coordinates, not the offset screen ones.
        Dim x = g.toXML(New xmldocument2)
        Dim px = DirectCast(x.ChildNodes(0), xmlelement2)
        Assert.Equal("20,10", px.GetAttribute("location"))
        Assert.Equal("600,360", px.GetAttribute("size"))
        Assert.Equal("640,400", x.GetAttribute("size"))
        x.OwnerDocument.AppendChild(x)
        x.OwnerDocument.Save(extd.curxml)

        ' Doubling the window scales the layout: 20,10 becomes 40,20 and 600 by 360 becomes 1200
        ' by 720, and the plot font grows to nearly twice its reference size.
        g._ToScreen(New Rectangle(0, 0, 1280, 800), False)
        Assert.Equal(New Rectangle(40, 20, 1200, 720), p.scrR)
        Assert.True(p.fontP.Size > p.fontr.Size * 1.9)

    End Sub

    <Fact>
    Public Sub LayoutErrorsCarryTheXmlLine()
        init()
        For Each nl In {vbCrLf, vbLf}
            Dim ex = Assert.Throws(Of xmlEx)(Function() load("<graphV name=""dso"">" & nl & "  <plot />" & nl & "  <dial />" & nl & "</graphV>"))
            Assert.Equal(3, ex.line)
            Assert.Contains("dial", ex.Message)
            Dim st, ln As Integer
            ' The quoted text ends with the failing line, and ln is that line's length: "  <dial
            ' />" is 10 characters.
            Dim quote = getxmlfromline(ex.line, st, ln)
            Assert.EndsWith("  <dial />", quote)
            Assert.Equal(10, ln)
        Next
        ' An unclosed root makes Loadfile throw XmlException, and the next write leaves a
        ' well-formed file at curxml again.
        IO.File.WriteAllText(extd.curxml, "<graphV name=""dso"">")
        Assert.ThrowsAny(Of Xml.XmlException)(Function() New xmldocument2().Loadfile(extd.curxml))
        IO.File.WriteAllText(extd.curxml, "<graphV />")
    End Sub

    <Fact>
    Public Sub ScopeDrawsMeasuresAndAutoscales()
        Dim g = scope()
        Dim bmp = paint(g, 2)
        Dim p = g.plots(0)
        ' Measurements come back as formatted strings and are read through unsci. The ramp's top
        ' 399V matches 2*199+1.
        Assert.Equal({"100", "0", "100", "50"}, {g.meas(0), g.meas(1), g.meas(2), g.meas(3)})
        Assert.InRange(extd.unsci(g.meas(4)), 0.0099, 0.0101)
        Assert.InRange(extd.unsci(g.meas(5)), 99, 101)
        Assert.InRange(extd.unsci(g.meas(6)), 70, 71.5)
        Assert.Equal("399V", g.meas(7))
        ' Autoscaling gives sq 50 counts per division centred on 50, and the ramp is centred on
        ' half its top, 399/2 = 199.5.
        Assert.Equal(50.0, g.ch(0).cntPdiv)
        Assert.Equal(50.0, g.ch(0).cntmid)
        ' the ramp (1 to 399) is centred halfway between zero and its top
        Assert.Equal(199.5, g.ch(1).cntmid)
        ' the first cursor is a dotted line in its colour down the grid
        Dim cx As Integer = CInt(0.2 * p.grid.Width + p.grid.X)
        ' With the grid at 20,10 and 600 wide, cursor 0.2 falls at column 0.2*600+20 = 140.
        ' Because the line is dotted, only a quarter of the rows need to be red.
        Dim n As Integer = 0
        For y As Integer = p.grid.Top To p.grid.Bottom - 1
            If bmp.GetPixel(cx, y).ToArgb = Color.Red.ToArgb Then n += 1
        Next
        Assert.InRange(n, p.grid.Height \ 4, p.grid.Height)
        Assert.InRange(extd.unsci(g.curxs(2)), 0.059, 0.061)

        ' a plot wider than 2000 px
        g._ToScreen(New Rectangle(0, 0, 2600, 1625), False)
        ' The window is scaled up so that the plot is wider than 2000 pixels, about 600*2600/640 =
        ' 2437. The trace buffer forx then has more entries than the grid is wide, and rightx
        ' reaches the full grid width.
        paint(g, 2)
        Assert.Equal(p.grid.Width, g.rightx)
        Assert.True(g.ch(1).forx.Length > p.grid.Width)
        Assert.InRange(g.ch(1).forx(g.rightx), 1.0, 399.0)
    End Sub

    <Fact>
    Public Sub TriggerMarkGroundedTraceAndSeriesSitOnTheGrid()
        Dim g = scope()
        Dim p = g.plots(0)
        ' Reassigning timescale to itself after setting the trigger is part of the sequence. An
        ' offset of -2.5 divisions out of 10 puts the trigger mark a quarter across the grid, at
        ' the height of sq's value 50.
        g.tr.cfgstr = "sq>50"
        g.timescale = g.timescale
        g.timeoffset = -g.timescale * 2.5
        Dim bmp = paint(g, 2)
        Dim minx = 9999, maxx = 0, miny = 9999, maxy = 0
        For x As Integer = 0 To bmp.Width - 1
            For y As Integer = 0 To bmp.Height - 1
                If bmp.GetPixel(x, y).ToArgb = Color.Yellow.ToArgb Then
                    minx = Math.Min(minx, x) : maxx = Math.Max(maxx, x) : miny = Math.Min(miny, y) : maxy = Math.Max(maxy, y)
                End If
            Next
        Next
        Assert.InRange((minx + maxx) / 2, p.grid.X + p.grid.Width / 4 - 2, p.grid.X + p.grid.Width / 4 + 2)
        Assert.InRange((miny + maxy) / 2, p.valToScrY(0, 50) - 2, p.valToScrY(0, 50) + 2)

        ' a grounded first trace leaves the later traces their own scale and offset
        init("var:gnd(acdc=off),sq,ramp(f=2*x+1)", "dso:view=[gnd,sq,ramp],timescale=10ms")
        ' gnd has acdc=off and comes first in the view. Manual mode keeps the scales that
        ' layoutwithcfg set.
        g = load(layout)
        g.layoutwithcfg()
        g._ToScreen(New Rectangle(0, 0, 640, 400), True)
        g.grmode = graphV.graphe.manual
        paint(g, 2)
        p = g.plots(0)
        Assert.Equal(p.grid.Y + CInt(p.grid.Height / 3), p.valToScrY(1, g.ch(1).cntmid), 6)
        ' The vertical pixel scale is grid height divided by ten divisions of cntPdiv counts, e.g.
        ' 360/(50*10) = 0.72 pixels per count.
        Assert.Equal(p.grid.Height / g.ch(2).cntPdiv / 10, p.vscrscale(2))
        Assert.InRange(p.valToScrY(2, g.ch(2).cntmid), p.grid.Y + p.grid.Height * 0.55, p.grid.Y + p.grid.Height * 0.78)

        ' an exponential series runs from the start line to the far edge
        Dim gd As New GridS With {.left = 0, .right = 100, .top = 10, .bottom = 80}
        ' The exponential series doubles from the start line at 10 until it reaches the bottom at
        ' 80, so gray rows appear at 10, 20, 40 and 80.
        bmp = New Bitmap(120, 120)
        Using gfx = Graphics.FromImage(bmp)
            p.drawSeries(gfx, gd, 1, 3, 2, baseGraphV.seriesMode.exponential, "{0:G3}{1}", True, 0)
        End Using
        Dim rows = Enumerable.Range(0, 120).Where(Function(y) Enumerable.Range(0, 100).Any(Function(x) bmp.GetPixel(x, y).ToArgb = Color.Gray.ToArgb)).ToArray
        Assert.Equal({10, 20, 40, 80}, rows)
    End Sub

    <Fact>
    Public Sub TimestampedDataIsPlacedByTime()
        init()
        ' With timestamps each sample takes two ints, a value then a time, which is why intspacket
        ' is 2.
        extd.ts = True
        d.cfg.process(d, {"var:sq", "dso:view=sq,timescale=10ms"})
        Assert.Equal(2, d.dat.intspacket)
        For p As Integer = 0 To 999
            ' Values flip between 0 and 100 every 50 samples, and times run 0 to 999. nowintidx
            ' 2000 marks the end of the 1000 pairs.
            d.dat.vals(p * 2) = If((p \ 50) Mod 2 = 0, 0, 100)
            d.dat.vals(p * 2 + 1) = p
        Next
        d.dat.nowintidx = 2000
        extd.endms = 1000
        Dim g = load(layout)
        g.layoutwithcfg()
        g._ToScreen(New Rectangle(0, 0, 640, 400), True)
        paint(g, 2)
        ' With timestamped data rightx stops one pixel short of the grid width.
        Assert.Equal(g.plots(0).grid.Width - 1, g.rightx)
        Assert.Equal(0.0, g.ch(0).forx(g.rightx \ 4))
        Assert.Equal(100.0, g.ch(0).forx(3 * g.rightx \ 4))
    End Sub

    <Fact>
    Public Sub CursorsAndZoomFollowTheMouse()
        Dim g = scope()
        paint(g, 2)
        Dim p = g.plots(0)
        ' Moving to mid-width and a quarter of the height returns the plot as the hit object and a
        ' mode that is copied into extd.curmode. The click then places cursor 1 at 0.5, 0.25 and
        ' resets cursorpos to 0.
        g.setcursorpos(1, "1")
        Dim at As New Point(p.grid.X + p.grid.Width \ 2, p.grid.Y + p.grid.Height \ 4)
        Dim r = g._doMove(at)
        Assert.Same(p, r.o)
        extd.curmode = r.nn
        r.o._doclick(at)
        Assert.Equal(0.5, g.curx(1), 2)
        Assert.Equal(0.25, g.cury(1), 2)
        Assert.Equal(0, g.cursorpos)

        r = g._doMove(at)
        ' Over the placed cursor the mode is -2048-8192 = -10240, and dragging a tenth of the grid
        ' width moves the cursor from 0.5 to 0.6.
        Assert.Equal(-2048 - 8192, r.nn)
        extd.curmode = r.nn
        p._doDrag(at, at, New Size(p.grid.Width \ 10, 0))
        Assert.Equal(0.6, g.curx(1), 2)

        ' In cursorpos 4, a drag a fifth of the width and 40 pixels down zooms timescale to a
        ' fifth and switches y mode to manual.
        g.cursorpos = 4
        Dim ts = g.timescale
        r = g._doMove(at)
        extd.curmode = r.nn
        p._doDrag(at, at, New Size(p.grid.Width \ 5, 40))
        g._doMove(at)
        Assert.Equal(ts / 5, g.timescale, 4)
        Assert.Equal(graphV.graphe.manual, CType(g.grmode, graphV.graphe))
    End Sub

    <Fact>
    Public Sub ViewIsSavedAndReadBack()
        ' getcfgtext writes the current state: offsets and scales from autoscaling, cursors to
        ' three decimals, the y mode and the trigger. The text is split into lines and fed back
        ' through init, and the reloaded graph must match.
        Dim g = scope("lsa:view=sq")
        paint(g, 2)
        g.grmode = graphV.graphe.manual
        g.tr.cfgstr = "ramp(mode=rs232,bit=3,baud=9600)"
        Dim text = d.cfg.getcfgtext(d, "", g, "{0}:{1}{2}")
        Assert.Contains("dso:view=[sq(offset=50,scale=50),ramp(", text)
        Assert.Contains("cursors=[on,0.200,0.800,off,0.200,0.800]", text)
        Assert.Contains("ymode=manual", text)
        init(vpwidget.globals.split(text, vpwidget.globals.vbCrLF))
        filldata(4000)
        Dim g2 = load(layout)
        g2.layoutwithcfg()
        Assert.Equal(g.viewS, g2.viewS)
        Assert.Equal(g.cursS, g2.cursS)
        Assert.Equal("ramp(mode=rs232,bit=3,baud=9600)", g2.tr.cfgstr)
        Assert.Equal(graphV.graphe.manual, CType(g2.grmode, graphV.graphe))
        ' Removing the ramp leaves one channel, whose own text becomes the whole view string.
        g2.rmView(g2.ch(1).ext)
        Assert.Equal(1, g2.numch)
        Assert.Equal(g2.ch(0).ToString, g2.viewS)
    End Sub

    <Fact>
    Public Sub SettingsWidgetReachesTheGraphByVar()
        Dim g = scope()
        ' gChild(1) is the knob, the second child in the layout. Writing its var sets timescale,
        ' reads back the same value and queues the plot in extd.updatel.
        Dim k = g.gChild(1)
        k.setFunc(k.varp, "0.005")
        Assert.Equal(0.005, g.timescale)
        Assert.Equal(0.005, CDbl(k.getFunc(k.varp, 2)))
        Assert.Contains(g.plots(0), extd.updatel)
        paint(g, 1)
        g.settimeoffsetpix(0, "40")
        Assert.Equal(40.0, CDbl(g.gettimeoffsetpix(0, 2)), 6)

        ' scale labels of a widget bound to a graph channel keep their values
        g = load(layout.Replace("var=""timescale""", "var=""vert.0"" labels=""0,5,10"" labelmode=""scale"""))
        g.layoutwithcfg()
        Assert.Equal({0.0, 5.0, 10.0}, g.gChild(1).labv)
    End Sub
End Class
