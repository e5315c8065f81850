' Draws a time graph with a grid, per-channel vertical scaling, axis labels, two pairs of
' measurement cursors, panning and a zoom rectangle. _Paint first runs updatescr, which fills
' vscrscale and vscroffset for each channel slot from the channel ranges. It then runs _doGrid,
' which lays out the grid inside scrR and draws the time axis and up to two Y axes from those
' arrays. The mapping everywhere is screenY = vscroffset(n) - value * vscrscale(n), so larger
' values sit higher on screen. Mouse handling flows from _doMove, which returns a negative mode
' code, to _doclick and _doDrag, which switch on -extd.curmode to place, move or pan the cursors
' or build the zoom rectangle. doZoom then turns that rectangle into channel and time settings.
Imports System.Drawing.Drawing2D
Imports System.Math


Public Class baseGraphV
    Inherits wc
    ''' <summary>
    ''' Set by setLog only for the exact string "1", and by configuration only for the exact string
    ''' "true".
    ''' </summary>
    Public logx As Boolean
    Public realtime As Boolean
    Public Sub New(Optional ByVal _type As String = "graph", _
  Optional ByVal _group As String = "Graph", _
  Optional ByVal _myact As String = "Click, drag and move cursor to manipulate graph", _
  Optional ByVal _fertile As Boolean = True, Optional ByVal newAct As Boolean = True)
        MyBase.New(_type, _group, _myact, _fertile, newAct)
        ' Registers each flag under a name with a getter and a setter. The setters accept "1" as
        ' true, while _tocfg and _frcfg use "true".
        addFunc("realtime", "enable/disable realtime x axis", New doGet(AddressOf getrealtime), New doSet(AddressOf setrealtime))
        addFunc("logx", "enable/disable logarithmic x axis", New doGet(AddressOf getLog), New doSet(AddressOf setLog))
        ' Gives slots 0 to 19 a scale of 1, so scrYToVal and scaleScrToVal do not divide by zero
        ' before updatescr has run.
        For i As Int32 = 0 To 19
            vscrscale(i) = 1
        Next
    End Sub
    'common log graph routine
    Public Function getLog(ByVal varp As Int32, ByVal md As Int32) As Object
        ' Hands the flag to modeRet together with the requested mode md.
        Return modeRet(md, logx)
    End Function
    Public Function setLog(ByVal varp As Int32, ByVal v As String) As Boolean
        ' Any other string, including "true", clears the flag.
        logx = ("1" = v)
    End Function
    Public Function getrealtime(ByVal varp As Int32, ByVal md As Int32) As Object
        Return modeRet(md, realtime)
    End Function
    Public Function setrealtime(ByVal varp As Int32, ByVal v As String) As Boolean
        realtime = ("1" = v)
    End Function
    ''' <summary>
    ''' Writes each flag into the named config entry only when it is set, so a false flag adds
    ''' nothing to the entry. The returned string lists the keys this widget understands, with their
    ''' types.
    ''' </summary>
    Overrides Function _tocfg(ByVal name As String) As String
        Dim c As Dictionary(Of String, String) = d.cfg.getEntry(name)
        If logx Then c("logx") = "true"
        If realtime Then c("realtime") = "true"
        ' The background is saved only when it is non-empty and not "white".
        If bgndfn > "" And bgndfn <> "white" Then c("bgnd") = bgndfn
        Return "logx=bool,realtime=bool,bgnd=color,font=font,timescale"
    End Function
    Overrides Sub _frcfg(ByVal s As System.Collections.Generic.Dictionary(Of String, String))

        ' Base settings are applied first, so the keys below override anything the base class sets
        ' from the same dictionary.
        MyBase._frcfg(s)

        If s Is Nothing Then Exit Sub

        ' Keys not matched below are ignored here. Flags compare against "true" exactly, so "True"
        ' or "1" leaves them false.
        For Each kvp As KeyValuePair(Of String, String) In s
            Select Case kvp.Key
                Case "logx"
                    logx = kvp.Value = "true"
                Case "realtime"
                    realtime = kvp.Value = "true"
                Case "bgnd"
                    bgndfn = kvp.Value
                    ' The background images are rebuilt at once so the new colour shows.
                    Me.dopics()
                Case "font"
                    fontp = str2font(kvp.Value)
                Case "timescale"
                    ' Without a graph the timescale value is dropped.
                    If mygraph Is Nothing Then
                    Else
                        mygraph.timescale = extd.str2val(kvp.Value)
                    End If
            End Select
        Next
    End Sub

    Public pts(1) As Point
    ''' <summary>
    ''' Screen row of value 0 for each channel slot. With its pixels-per-unit partner below, it
    ''' drives every value-to-pixel conversion here. There are 21 slots, and updatescr gives every
    ''' channel one slot, so a 22nd channel would run past the array.
    ''' </summary>
    Public vscroffset(20) As Double
    Public vscrscale(20) As Double
    ''' <summary>
    ''' Selects how drawSeries builds its values: linear adds stepsize each step, exponential
    ''' multiplies by stepsize, and onetwofive follows a 1, 2, 5 pattern spaced logarithmically.
    ''' </summary>
    Public Enum seriesMode
        linear
        exponential
        onetwofive
    End Enum
    Public cursx(2), cursy(2) As Integer
    ''' <summary>
    ''' Plot area in pixels. _updateRect resets it to the whole scrR, and _doGrid then narrows it to
    ''' leave room for the labels.
    ''' </summary>
    Public grid As Rectangle
    ''' <summary>
    ''' Empty hook called from _PaintImgF before the cursors are drawn. An override can draw the
    ''' traces using grid and the scale arrays.
    ''' </summary>
    Public Overridable Sub drawGraph(ByVal gfx As Graphics)
    End Sub
    Overrides Sub _PaintImgF(ByVal g As Graphics)
        drawGraph(g)
        ' Only the first plot registered on the graph draws the cursors, so plots sharing one
        ' graph draw them once. calcCursors makes the same check.
        If Object.ReferenceEquals(mygraph.plots(0), Me) Then
            drawCursors(g)
        End If
    End Sub
    Overrides Sub _Paint(ByVal g As Graphics)
        ' updatescr runs before _doGrid and so works from the grid left by the last _updateRect or
        ' _doGrid. _doGrid then reads the fresh scales to place the axis labels.
        Me.updatescr()
        _doGrid(g)
        MyBase._Paint(g)
    End Sub
    Overrides Function _updateRect(ByVal clip As Rectangle, Optional ByVal recurse As Boolean = True) As Boolean
        ' The full screen rectangle is used here. The label margins are taken off later in
        ' _doGrid.
        grid = scrR
        ' maxp only ever grows, to at least the screen width.
        mygraph.maxp = Max(scrR.Width, mygraph.maxp)
        MyBase._updateRect(clip, recurse)
    End Function
    Public Sub updatescr()
        Dim miny, maxy As Double
        Dim gc, g, c, sg, fg As Integer
        Dim firsty As Double
        Dim lastoff, curyp, ynact As Double
        ' Every scale divides by the grid height, so a zero height is rejected before any slot is
        ' changed.
        If grid.Height = 0 Then Throw New vpex("Height must be non-zero", Nothing)
        With mygraph
            ' Ranged mode fits each channel's ext range into ten divisions. NaN limits fall back to
            ' 0..100, and a zero or inverted range falls back to 10 per division.
            If .grmode = graphV.graphe.ranged Then
                For Each gch As graphCh In mygraph.ch
                    With gch
                        maxy = If(Double.IsNaN(.ext.maxv), 100, .ext.maxv)
                        miny = If(Double.IsNaN(.ext.minv), 0, .ext.minv)
                        .cntPdiv = (maxy - miny) / 10
                        If .cntPdiv <= 0 Then
                            maxy = 100
                            miny = 0
                            .cntPdiv = 10
                        End If
                        ' Example: minv -5, maxv 15, grid height 200, bottom 250. Then cntPdiv is
                        ' 2 and the scale is 10 px per unit. The offset is 250 + (-5 * 10) = 200,
                        ' so -5 lands on row 250 (bottom) and 15 lands on row 50 (top).
                        vscrscale(gc) = grid.Height / .cntPdiv / 10
                        vscroffset(gc) = grid.Bottom + miny * vscrscale(gc)
                    End With
                    ' gc counts every channel, so slot n always belongs to mygraph.ch(n).
                    ' setTraceOffset and the axis code rely on this.
                    gc += 1
                Next
            Else
                'count traces to be displayed, ignoring ctl
                For g = 0 To .numch - 1
                    ' sg counts the traces that get a slot; channels with acdc=off are left out.
                    If .ch(g).ext.acdcMode <> extch.couplinge.off Then sg += 1
                Next
                For Each gch As graphCh In mygraph.ch
                    With gch
                        ' A ranged channel uses its own minv and maxv rather than the ext limits,
                        ' with the same NaN and zero-range fallbacks.
                        If .ranged Then
                            maxy = If(Double.IsNaN(.maxv), 100, .maxv)
                            miny = If(Double.IsNaN(.minv), 0, .minv)
                            .cntPdiv = (maxy - miny) / 10
                            If .cntPdiv <= 0 Then
                                maxy = 100
                                miny = 0
                                .cntPdiv = 10
                            End If
                            vscrscale(gc) = grid.Height / .cntPdiv / 10
                            vscroffset(gc) = grid.Bottom + miny * vscrscale(gc)
                        Else
                            If .ext.acdcMode <> extch.couplinge.off Then
                                ' A zero per-division value would make the scale infinite, so it
                                ' defaults to 10.
                                If .cntPdiv = 0 Then .cntPdiv = 10
                                vscrscale(gc) = grid.Height / .cntPdiv / 10
                                'y value to pin to
                                .midy = grid.Y + CInt(grid.Height * (1 + c) / Max(1, sg + 1))
                                If c > 0 Then
                                    'if acdc=2, pin to pixel 0
                                    If extd.mode = 2 Then
                                        curyp = Floor(.cntmid / .cntPdiv)
                                        ynact = Floor((.midy - firsty) / (grid.Height / 10))
                                        ' In this mode every later trace copies the first visible
                                        ' trace's offset, so all of them share one zero row.
                                        vscroffset(gc) = vscroffset(fg)

                                    Else
                                        curyp = Floor(.cntmid / .cntPdiv)
                                        ynact = Floor((.midy - firsty) / (grid.Height / 10))
                                        'offset to first midy
                                        vscroffset(gc) = firsty + (curyp + lastoff + ynact) * grid.Height / 10
                                    End If
                                Else
                                    ' The first visible trace is the reference: it stores its
                                    ' midy, its slot, and the fractional part of its cntmid in
                                    ' divisions for the later traces.
                                    firsty = .midy
                                    fg = gc
                                    lastoff = .cntmid / .cntPdiv
                                    lastoff -= Truncate(lastoff)
                                    ' Puts the value cntmid exactly on row midy, since offset -
                                    ' cntmid * scale = midy.
                                    vscroffset(gc) = firsty + .cntmid * vscrscale(gc)
                                End If
                                c += 1
                            End If
                        End If
                    End With
                    ' Every channel keeps its own slot, so a channel with acdc=off leaves one
                    ' unused.
                    gc += 1
                Next
            End If
        End With
    End Sub
    ''' <summary>
    ''' Finds the step at or below value-position scr. It returns that step's parity (0 or 1) and
    ''' sets the step's value and screen row through the ByRef arguments. Example: offset 250, scale
    ''' 10, scr 240, stepsize 2 gives pd 1 and index 0, so it returns 0 with value 0 at row 250.
    ''' </summary>
    Function getmin(ByRef cn1 As Integer, ByVal scr As Integer, ByRef curlabelval As Double, ByRef curlabelpos As Double, ByVal stepsize As Double) As Integer
        Dim pd As Double
        Dim res As Integer
        pd = (vscroffset(cn1) - scr) / vscrscale(cn1)
        Dim index As Double = Math.Floor(pd / stepsize)
        res = Math.Abs(index) Mod 2
        curlabelval = index * stepsize
        curlabelpos = vscroffset(cn1) - curlabelval * vscrscale(cn1)
        Return res
    End Function
    Function getAvgY(ByVal n As Integer) As Double
        ' Screen row of the channel's average value, using that channel's slot.
        Return vscroffset(n) - Me.mygraph.ch(n).avg * vscrscale(n)
    End Function
    Function scrYToVal(ByVal n As Integer, ByVal scry As Double) As Double
        ' Inverse of valToScrY: with offset 200 and scale 10, row 150 gives 5 and value 5 gives
        ' row 150.
        Return (vscroffset(n) - scry) / vscrscale(n)
    End Function
    Function valToScrY(ByVal n As Integer, ByVal val As Double) As Double
        Return vscroffset(n) - val * vscrscale(n)
    End Function
    ''' <summary>
    ''' The reverse of scaleScrToVal: multiplies by vscrscale and rounds the result to Integer.
    ''' </summary>
    Function scaleValtoScr(ByVal n As Integer, ByVal val As Integer) As Integer
        Return val * vscrscale(n)
    End Function
    ''' <summary>
    ''' Converts a pixel span to a value span, with no offset. doZoom uses it for the rectangle
    ''' height.
    ''' </summary>
    Function scaleScrToVal(ByVal n As Integer, ByVal scrh As Integer) As Double
        Return scrh / vscrscale(n)
    End Function
    Sub setTraceOffset(ByVal c As Integer, ByVal p As Point)
        Dim t As Double
        With mygraph.ch(c)
            ' Places the channel's value at the pointer column onto the pointer row. cntmid is
            ' then stored through the same midy relation updatescr uses, and manual mode stops range
            ' mode from overwriting it.
            t = .forx(p.X - grid.X)
            ' The channel index c is used directly as the slot, which matches updatescr's
            ' one-slot-per-channel numbering.
            vscroffset(c) = p.Y + t * vscrscale(c)
            .cntmid = (vscroffset(c) - .midy) / vscrscale(c)
            mygraph.grmode = graphV.graphe.manual
        End With
    End Sub
    Sub changeTraceOffset(ByRef c As Integer, ByVal dPix As Double)
        Try
            ' Manual mode keeps ranged mode from recomputing the scale from the range and
            ' discarding the shifted cntmid.
            mygraph.grmode = graphV.graphe.manual
            With mygraph.ch(c)
                ' dPix is converted to value units. At 10 px per unit, 25 px adds 2.5. For the
                ' first visible trace, whose offset is midy + cntmid * scale, this moves the trace
                ' down by dPix pixels.
                .cntmid += dPix / vscrscale(c)
            End With
        Catch ex As Exception
            ' Any failure, such as an index outside the channel list, is rethrown wrapped with
            ' this widget.
            Throw New wdgtex("Change Offset", Me, ex)
        End Try
    End Sub

    Sub drawTimeX(ByVal g As Drawing.Graphics)
        Dim labl As String
        Dim t, ct, ctpix As Double
        Dim y1, sincnt As Integer
        Dim labx As Double
        Dim iscur As Integer
        Dim index As Double
        Dim linepen As New Pen(Color.Gray)

        linepen.DashStyle = Drawing2D.DashStyle.Dot
        y1 = scrR.Height
        Dim curs As String
        Dim stepsz, xpixstep As Double
        Dim labs As SizeF
        Dim w As Integer = grid.Width
        stepsz = mygraph.timeDiv
        ' A zero time per division would make the loop below draw every line at the same time
        ' value, so nothing is drawn.
        If stepsz = 0 Then Exit Sub
        xpixstep = w / 10.0

        'Find current offset
        If mygraph.timefromleft Then
            ct = mygraph.timeoff
            ' The column where time 0 falls, by the same relation xtoSec uses. A marker is drawn
            ' there only when that column is strictly inside the grid.
            ctpix = grid.X - ct / mygraph.timePixel
            If ctpix > grid.X And ctpix < grid.Right Then
                ' The source index is checked against numch before it is used as a channel slot.
                If Not (mygraph.tr Is Nothing) AndAlso
                    mygraph.tr.source < mygraph.numch Then
                    Dim trvpix As Double
                    trvpix = valToScrY(mygraph.tr.source, mygraph.tr.value)
                    ' The trigger level row is used when it lies on the grid; otherwise the marker
                    ' sits at mid-height.
                    If trvpix < grid.Y Or trvpix > grid.Bottom Then iscur = grid.Y + grid.Height \ 2 Else iscur = CInt(trvpix)
                    g.FillEllipse(Brushes.Yellow, CInt(ctpix) - 5, iscur - 5, 10, 10)
                End If

            End If
        Else
            ' With time anchored at the right edge, the left edge starts timeScreen before
            ' timeoff.
            ct = mygraph.timeoff - mygraph.timeScreen
        End If
        ' Starts at the gridline at or before the left edge. Example: ct 0.25, step 0.1 and
        ' timePixel 0.001 give index 2, t 0.2 and labx -50. That first line is skipped because it
        ' lies left of the grid.
        index = Floor(ct / stepsz)
        ' The parity of the absolute step index chooses which lines get labels, so labels stay on
        ' the same time steps while the view scrolls.
        sincnt = Math.Abs(index) Mod 2
        t = index * stepsz
        labx = (t - ct) / mygraph.timePixel

        curs = "{0}{1}"
        If realtime Then
            ' getunits rescales t and stepsz in place to display units. In realtime mode t then
            ' restarts at 0, so ticks count from the left line, and the caption carries the
            ' current clock time.
            labl = getunits(t, stepsz, curs, Date.Now.ToString("M/d/yy H:mm:ss"), "s")
            t = 0
        Else
            labl = getunits(t, stepsz, curs, "Time", "s")
        End If

        Dim texty As Integer = grid.Bottom
        ' Eleven lines cover ten divisions, plus the partial one left by the starting offset.
        For i As Integer = 0 To 10
            If labx >= 0 Then
                Dim labxi As Integer = CInt(labx) + grid.Left
                If i Mod 2 = sincnt Then
                    Dim s As String = Math.Round(t, 3).ToString
                    labs = g.MeasureString(s, fontp, New Size(1000, 1000))
                    g.DrawString(s, fontp, Brushes.Black, labxi - labs.Width / 2, texty)
                ElseIf i = 5 + sincnt Then
                    labs = g.MeasureString(labl, fontp, New Size(1000, 1000))
                    g.DrawString(labl, fontp, Brushes.Black, labxi - labs.Width / 2, texty + labs.Height)
                End If
                g.DrawLine(linepen, labxi, grid.Top, labxi, grid.Bottom)
            End If
            t += stepsz
            labx += xpixstep
        Next
    End Sub
    ''' <summary>
    ''' Builds an axis caption of the form "label (prefix unit)". It also rescales base and stp in
    ''' place to the units that caption names. The prefix is chosen from the largest magnitude over
    ''' twelve steps. When the step is too fine for that prefix, the caption instead holds a
    ''' whole-number part and base keeps only the remainder, so tick labels stay short.
    ''' </summary>
    Function getunits(ByRef base As Double, ByRef stp As Double, ByRef sfmt As String, ByVal label As String, ByVal UnitStr As String) As String
        Dim maxval As Double
        Dim maxabs As Double
        Dim basesciunit As Integer
        Dim whole As Double
        Dim units As Double
        Dim base1 As Double
        Dim st0 As Double = base
        Dim ul As String

        maxval = base + 12 * stp
        maxabs = Math.Max(Math.Abs(base), Math.Abs(maxval))
        basesciunit = extd.getunit(maxabs)
        units = extd.scival(basesciunit)
        base = base / units
        base1 = maxabs / units
        Dim st1 As Double = stp / units

        ' The plain prefix is kept when the step is at least one display unit, or when it is at
        ' least 0.1 or 0.01 while the values stay below 100 or 10.
        If st1 >= 1.0 Then
            stp = stp / units
            ul = String.Format("{0} ({1}{2})", label, extd.sciStr(basesciunit), UnitStr)
        ElseIf (st1 >= 0.1 And base1 < 100) Or (st1 >= 0.01 And base1 < 10) Then
            stp = stp / units
            ul = String.Format("{0} ({1}{2})", label, extd.sciStr(basesciunit), UnitStr)
        Else
            ' Otherwise the prefix comes from ten steps. units grows by 1000 or 10 depending on
            ' the step in that prefix, which sets how large the whole part taken into the caption
            ' is.
            Dim basesciunit2 As Integer = extd.getunit(stp * 10)
            stp = stp / extd.scival(basesciunit2)
            units = extd.scival(basesciunit2)
            Select Case stp
                Case Is >= 1 : units *= 1000
                Case Is >= 0.1 : units *= 10
            End Select
            ' For a positive start the whole part comes from the start. Otherwise it comes from
            ' the far end of the span.
            If st0 > 0 Then
                whole = st0 / units
                whole = Math.Truncate(whole)
                whole *= units
                base = st0 - whole
                whole /= extd.scival(basesciunit2)
                base /= extd.scival(basesciunit2)
                If whole = 0 Then
                    ul = String.Format("{0} ({1}{2})", label, extd.sciStr(basesciunit2), UnitStr)
                Else
                    ul = String.Format("{0} (+{1:0,0}{2}{3})", _
                        label, whole, extd.sciStr(basesciunit2), UnitStr)
                End If
            Else
                whole = maxval / units
                whole = Math.Truncate(whole)
                whole *= units
                base = st0 - whole
                whole /= extd.scival(basesciunit2)
                base /= extd.scival(basesciunit2)
                If whole = 0 Then
                    ul = String.Format("{0} ({1}{2})", label, extd.sciStr(basesciunit2), UnitStr)
                Else
                    ul = String.Format("{0} ({1:0,0}{2}{3})", _
                        label, whole, extd.sciStr(basesciunit2), UnitStr)
                End If
            End If
        End If
        ' When neither a prefix nor a unit was written, the empty parentheses are removed.
        Return ul.Replace("()", "")
    End Function

    ' Draw Y axis
    Sub drawChY(ByVal g As Drawing.Graphics, ByVal cn1 As Integer, Optional ByVal cn2 As Integer = -1)
        ' Draws channel cn1's horizontal gridlines with labels on the left, and optionally channel
        ' cn2's labels on the right at the same lines. A channel with acdc=off gets no labels.
        ' If cn1 is such a channel and cn2 is not, cn2 takes the left axis.
        Dim label, label2 As String
        Dim stepsz, t, stepsz2, t2 As Double
        Dim h1 As Integer
        Dim halfgd As Boolean
        Dim ych, ych2 As graphCh
        Dim labindex, index As Double
        Dim iscur, midc, syb As Integer
        Dim dow As String
        Dim cp, ystep As Double

        Dim sf As New StringFormat
        Dim unitlabel As String
        Try
            ych2 = Nothing
            label2 = ""
            sf.LineAlignment = StringAlignment.Far
            unitlabel = ""

            Dim linepen As New Pen(Color.Gray)
            linepen.DashStyle = Drawing2D.DashStyle.Dot

            h1 = fontp.Height * 2
            Dim b2 As Brush = Nothing
            ych = mygraph.ch(cn1)
            ' Decides whether left-hand labels are drawn. A channel with coupling off gets none.
            halfgd = (ych.ext.acdcMode <> extch.couplinge.off)

            If cn2 > -1 Then
                ych2 = mygraph.ch(cn2)
                If ych2.ext.acdcMode = extch.couplinge.off Then
                    ych2 = Nothing
                Else
                    b2 = mbrush(cn2)
                    syb = grid.Right
                    stepsz2 = ych2.cntPdiv
                    t2 = scrYToVal(cn2, grid.Bottom)
                    label2 = getunits(t2, stepsz2, unitlabel, ych2.ext.name, ych2.ext.unit)

                    labindex = (vscroffset(cn2) - grid.Bottom) / vscrscale(cn2)
                    index = Math.Floor(labindex / stepsz2)
                    iscur = Math.Abs(index) Mod 2
                    stepsz2 /= ych2.cntPdiv
                    ' When cn1 has no labels, cn2 moves to the left axis and the right axis is
                    ' dropped.
                    If Not halfgd Then
                        ych = ych2
                        ych2 = Nothing
                        halfgd = True
                        cn1 = cn2
                    End If
                End If
            End If
            ' The right-hand brush is cleared whenever no right axis remains.
            If ych2 Is Nothing Then b2 = Nothing

            With ych
                Dim b As Brush = mbrush(cn1)
                stepsz = .cntPdiv
                ystep = grid.Height / 10

                ' Value at the grid bottom, floored to a whole step. Example: offset 200, scale
                ' 10, bottom 250, step 2 gives -5, index -3 and t -6 at row 260. That row is
                ' skipped as below the grid, and the next line is at row 240.
                labindex = (vscroffset(cn1) - grid.Bottom) / vscrscale(cn1)
                index = Math.Floor(labindex / stepsz)
                midc = Math.Abs(index) Mod 2
                t = index * stepsz
                cp = vscroffset(cn1) - t * vscrscale(cn1)

                unitlabel = "{0}{1}"
                ' t and stepsz come back from getunits in display units, while cp keeps moving in
                ' pixels.
                label = getunits(t, stepsz, unitlabel, .ext.name, .ext.unit)

                ' Far line alignment puts the caption's bottom on the bottom of the screen
                ' rectangle.
                If halfgd Then g.DrawString(label, fontp, b, CSng(scrR.Left), CSng(scrR.Bottom), sf)
                If Not ych2 Is Nothing Then
                    sf.Alignment = StringAlignment.Far
                    g.DrawString(label2, fontp, b2, CSng(scrR.Right), CSng(scrR.Bottom), sf)
                End If
                Dim maxpix As Integer = grid.Bottom + 1
                Dim minpix As Integer = grid.Top - 1
                Dim curty As Integer
                ' Thirteen candidate lines. Only rows within one pixel of the grid are drawn.
                For i As Integer = 0 To 12
                    If cp < maxpix And cp > minpix Then
                        curty = cp - fontp.Height / 2
                        If halfgd And (i Mod 2 = midc) Then
                            dow = Math.Round(t, 3).ToString
                            g.DrawString(dow, fontp, b, CSng(scrR.Left), curty)
                        End If
                        ' Right-hand labels sit on the same rows, but their values come from cn2's
                        ' own scale at that row.
                        If Not ych2 Is Nothing And (i Mod 2 = iscur) Then
                            t2 = scrYToVal(cn2, cp) * stepsz2
                            dow = Math.Round(t2, 3).ToString
                            g.DrawString(dow, fontp, b2, CSng(grid.Right), curty)
                        End If
                        g.DrawLine(linepen, grid.Left, CInt(cp), grid.Right, CInt(cp))
                    End If
                    t += stepsz
                    cp -= ystep
                Next
            End With
        Catch ex As Exception
        End Try
    End Sub

    'draw X axis units
    Sub drawChX(ByVal g As Drawing.Graphics, ByVal cn1 As Integer)
        Dim label As String
        Dim t, stepsz As Double
        Dim iscur As Integer
        Dim index As Double
        Dim b As Brush
        Dim linepen As Pen
        Dim dow As String
        Dim sf As New StringFormat
        sf.LineAlignment = StringAlignment.Far
        Dim unitlabel As String = ""
        Dim labs As SizeF

        linepen = New Pen(Color.Gray)
        linepen.DashStyle = Drawing2D.DashStyle.Dot

        Dim cch As graphCh = mygraph.ch(cn1)
        Dim xoff, xfact, pix As Double
        getxfactors(xoff, xfact, grid.Width, grid.Left + grid.Width \ 2, mygraph.ch(cn1))
        b = mbrush(cn1)

        stepsz = cch.cntPdiv
        ' A zero step would leave every line on the same value, so nothing is drawn.
        If stepsz = 0 Then Exit Sub
        Dim xpixstep As Double
        xpixstep = grid.Width / 10
        Dim labpos As Double
        labpos = (vscroffset(cn1) - grid.Bottom) / vscrscale(cn1)
        index = Math.Floor(labpos / stepsz)
        iscur = Math.Abs(index) Mod 2
        t = index * stepsz
        pix = t * xfact + xoff

        unitlabel = "{0}{1}"
        label = getunits(t, stepsz, unitlabel, cch.ext.name, cch.ext.unit)

        For i As Integer = 0 To 12
            ' Only columns right of the grid's left edge are drawn.
            If pix > grid.Left Then
                If i Mod 2 = iscur Then
                    dow = String.Format("{0}", Math.Round(t, 1))
                    labs = g.MeasureString(dow, fontp, New Size(1000, 1000))
                    g.DrawString(dow, fontp, b, CInt(pix - labs.Width / 2), grid.Bottom)
                Else
                    Dim sz As SizeF
                    sz = g.MeasureString(label, fontp, New Size(1000, 1000))
                    If i = 5 + iscur Then
                        g.DrawString(label, fontp, b, CInt(pix - sz.Width / 2), scrR.Bottom - sz.Height)
                    End If
                End If
                g.DrawLine(linepen, CInt(pix), grid.Top, CInt(pix), grid.Bottom)
            End If
            t += stepsz
            pix += xpixstep
        Next
    End Sub

    'draw series in semi log or linear mode - return output range
    Function drawSeries(ByVal g As Graphics, ByRef gd As GridS, ByVal start As Double, ByRef steps As Integer, ByVal stepsize As Double, ByVal mode As Integer, ByVal unit As String, ByVal doHorz As Boolean, ByRef range As Double) As Double


        Dim gsize As Integer = If(doHorz, gd.bottom - gd.top, gd.right - gd.left)
        Dim val() As Double
        Dim pix() As Integer
        Dim i, n As Integer
        Dim round, curp As Double
        Dim pen As Pen
        Dim tval As String
        Dim textw, texty As Integer
        'center the series if using nice values
        If steps = -1 Then
            round = extd.niceScale(range + start, n)
            curp = extd.niceScale(start, n)
            For i = 1 To 10
                Select Case (i + n) Mod 3
                    Case 0, 1 : curp *= 2
                    Case 2 : curp *= 2.5
                End Select
                If curp >= round Then Exit For
            Next
            steps = i
        End If
        ReDim val(steps)
        ReDim pix(steps)
        pen = New Drawing.Pen(Color.Gray)
        pen.DashStyle = DashStyle.Dot
        Select Case mode
            Case seriesMode.onetwofive
                val(0) = extd.niceScale(start, n)
                For i = 1 To steps
                    ' The phase (i + n) Mod 3 keeps the 1, 2, 5 pattern: from 1, multiplying by 2,
                    ' then 2.5, then 2 gives 2, 5, 10.
                    Select Case (i + n) Mod 3
                        Case 0, 1 : val(i) = val(i - 1) * 2
                        Case 2 : val(i) = val(i - 1) * 2.5
                    End Select
                Next
                Try
                    range = Math.Log(val(steps)) - Math.Log(start)
                    For i = 0 To steps
                        ' Log positions relative to start. Example: start 1 and values 1, 2, 5, 10
                        ' give range ln 10, and 2 lands at about 0.301 of gsize. A start of zero
                        ' or below, or a zero range, gives NaN or infinity, whose Integer
                        ' conversion throws. That error is rewrapped.
                        pix(i) = (Math.Log(val(i)) - Math.Log(start)) / range * gsize
                    Next
                Catch ex As Exception
                    Throw New vpex("BaseGraph", ex, "int")
                End Try
                ' Through range, the caller gets the ratio from start to the last value rather
                ' than its logarithm.
                range = Math.Exp(range)
            Case seriesMode.linear
                val(0) = start
                For i = 1 To steps
                    val(i) = val(i - 1) + stepsize
                Next
                ' Linear mode returns the value span through range and spaces the lines evenly in
                ' pixels.
                range = val(steps) - start
                For i = 0 To steps
                    pix(i) = i * gsize \ steps
                Next
            Case seriesMode.exponential
                val(0) = start
                For i = 1 To steps
                    val(i) = (val(i - 1)) * stepsize
                Next
                range = val(steps) - start
                ' Exponential values are placed in proportion to their value, not their logarithm.
                ' pix(0) keeps the 0 that ReDim gave it.
                For i = 1 To steps
                    pix(i) = (val(i) - start) / range * gsize

                Next
        End Select
        For i = 0 To steps
            tval = extd.sciString(val(i), unit, 3)
            ' doHorz draws horizontal lines measured from gd.top, with labels at column gd.htext.
            ' Otherwise it draws vertical lines from gd.left, with labels centred on row gd.vtext.
            If doHorz Then
                texty = pix(i) + gd.top
                g.DrawLine(pen, gd.left, texty, gd.right, texty)
                g.DrawString(tval, fontp, Brushes.Black, _
                    CSng(gd.htext), CSng(texty - fontp.Height \ 2))
            Else
                texty = pix(i) + gd.left
                g.DrawLine(pen, texty, gd.top, texty, gd.bottom)
                textw = g.MeasureString(tval, fontp, 1000).Width
                g.DrawString(tval, fontp, Brushes.Black, _
                    CSng(texty - textw \ 2), CSng(gd.vtext))
            End If
        Next

        Return val(steps)

    End Function
    Public Overridable Sub _doGrid(ByVal g As Graphics)
        Dim fy As Integer = fontp.Height
        ' Leaves two font heights on the left for Y labels, plus two more and 3 px on the right
        ' when a second channel has a right axis. Two font heights stay at the bottom for the time
        ' labels and caption.
        grid.X = scrR.X + fy * 2
        grid.Y = scrR.Y
        grid.Width = scrR.Width - fy * If(mygraph.numch > 1, 4, 2) - 3
        grid.Height = scrR.Height - fy * 2
        drawTimeX(g)
        ' Only channels 0 and 1 get axis labels, and further channels get none.
        Select Case mygraph.numch
            Case 0 :
            Case 1
                'draw grid with ch left axis only
                drawChY(g, 0)
            Case Else
                'draw grid with ch left and right axes
                drawChY(g, 0, 1)
        End Select
    End Sub
    Function xtoSec(ByVal x As Integer) As Double
        With mygraph
            If .timefromleft Then
                ' Example: timeoff 2, timePixel 0.01, grid.X 50 and x 150 give 3 s. With right
                ' anchoring, columns left of grid.Right give times before timeoff.
                Return .timeoff + (x - grid.X) * .timePixel
            Else
                Return .timeoff + (x - grid.Right) * .timePixel
            End If
        End With
    End Function
    Public Overrides Sub _fromXML(ByVal elem As vpwidget.xmlelement2)
        ' Registers this plot with its graph before the base load runs. The first plot loaded
        ' becomes plots(0), which draws and computes the cursors.
        myplot = Me
        mygraph.plots.Add(Me)
        mygraph.regraphL.Add(Me)

        MyBase._fromXML(elem)

    End Sub
    Public Sub doZoom()
        Dim r As Rectangle = mygraph.zoom
        Dim t, toff As Double
        ' A drag up or to the left leaves a negative size, so the rectangle is flipped to positive
        ' first.
        If r.Width < 0 Then
            r.X += r.Width
            r.Width = -r.Width
        End If
        If r.Height < 0 Then
            r.Y += r.Height
            r.Height = -r.Height
        End If
        If mygraph.selch IsNot Nothing Then
            With mygraph
                ' An undo step is recorded before the channel and time settings change.
                extd.addUndo()
                ' The selected channel is centred on the value at the rectangle's middle row. Its
                ' per-division value becomes one tenth of the rectangle's value span, so that span
                ' fills the ten grid divisions.
                .selch.cntmid = scrYToVal(.selchn, (r.Top + r.Bottom) \ 2)
                .selch.cntPdiv = scaleScrToVal(.selchn, r.Height) / 10
                ' The time scale shrinks by the fraction of the grid width selected. A 100 px
                ' rectangle on a 400 px grid turns timescale 1 into 0.25.
                t = r.Width / grid.Width * .timescale
                If .tr.isactive Then
                    ' With an active trigger the new offset is taken at the rectangle's left edge.
                    ' Otherwise it is taken at the right edge.
                    toff = xtoSec(r.Left)
                Else
                    toff = xtoSec(r.Right)
                End If
                .timescale = t
                .timeoffset = toff
                ' Ranged mode would recompute cntPdiv from the channel range.
                .grmode = graphV.graphe.manual
            End With
        End If
    End Sub
    Public Overrides Function _doMove(ByVal p As System.Drawing.Point) As moveres
        Dim v As Integer

        ' The base class gets the first chance to handle the move. The graph handles only points
        ' inside the grid.
        Dim r As moveres = MyBase._doMove(p)
        If r IsNot Nothing Then Return r
        If Not grid.Contains(p) Then Return Nothing
        Select Case mygraph.cursorpos
            ' Mode codes are returned negated, and _doclick and _doDrag negate extd.curmode back
            ' before comparing.
            Case curpos.placeA, curpos.placeB : Return New moveres(Cursors.Cross, Me, -mygraph.cursorpos)
            Case curpos.pan : Return New moveres(Cursors.Hand, Me, -curpos.pan)
            Case curpos.zoom
                If mygraph.zoom.X = 0 Then
                    Return New moveres(Cursors.SizeAll, Me, -curpos.zoom)
                Else
                    ' Once a zoom rectangle exists, the next move applies it and resets zoom.X to
                    ' 0, which marks no rectangle, then falls through to cursor hit testing.
                    Me.doZoom()
                    mygraph.zoom.X = 0
                End If
        End Select
        v = 0
        Dim canhv, canhh As Boolean
        For i As Integer = 0 To 1
            ' A cursor line within 5 px is a hit. Cursor lines set bit &H400 or &H800 for x and
            ' &H1000 or &H2000 for y, matching the masks _doDrag tests.
            If mygraph.curshow(0) AndAlso Math.Abs(cxi(mygraph.curx(i)) - p.X) < 5 Then
                v -= (i + 1) * 1024
                canhv = True
            End If
            If mygraph.curshow(1) AndAlso Math.Abs(cyi(mygraph.cury(i)) - p.Y) < 5 Then
                v -= (i + 1) * 4096
                canhh = True
            End If
        Next

        If canhv And canhh Then Return New moveres(Cursors.NoMove2D, Me, v)
        If canhv And Not canhh Then Return New moveres(Cursors.NoMoveHoriz, Me, v)
        If Not canhv And canhh Then Return New moveres(Cursors.NoMoveVert, Me, v)
        Return Nothing
    End Function
    ''' <summary>
    ''' Converts a column to a fraction of the grid width. Cursors are stored as fractions, so they
    ''' keep their relative place when the grid is resized.
    ''' </summary>
    Private Function cx(ByVal x As Integer) As Double
        Return (x - grid.X) / grid.Width
    End Function
    Private Function cy(ByVal y As Integer) As Double
        Return (y - grid.Y) / grid.Height
    End Function
    ''' <summary>
    ''' Inverse of cx, rounded to a whole pixel.
    ''' </summary>
    Private Function cxi(ByVal x As Double) As Integer
        Return (CInt(x * grid.Width + grid.X))
    End Function
    Private Function cyi(ByVal y As Double) As Integer
        Return (CInt(y * grid.Height + grid.Y))
    End Function

    Overrides Sub _doclick(ByVal p As System.Drawing.Point)
        Select Case -extd.curmode
            Case curpos.placeA, curpos.placeB
                ' The cursor index is the placement mode value minus one. Placing sets both its x
                ' and y, shows both cursor kinds and leaves placement mode.
                mygraph.curx(-extd.curmode - 1) = cx(p.X)
                mygraph.cury(-extd.curmode - 1) = cy(p.Y)
                mygraph.curshow(0) = True
                mygraph.curshow(1) = True
                mygraph.cursorpos = curpos.none
            Case curpos.pan
            Case curpos.zoom
        End Select
    End Sub
    Overrides Function _doDrag(ByVal cp As Point, ByVal curP As Point, ByVal difs2 As Size) As System.Windows.Forms.Cursor
        Dim difs As SizeF
        ' Pixel deltas become grid fractions, to match how the cursors are stored.
        difs = New SizeF(difs2.Width / grid.Width, difs2.Height / grid.Height)
        ' A drag that starts outside the grid on one axis does not move the cursors along that
        ' axis.
        If cp.X > grid.Right Or cp.X < grid.Left Then
            difs.Width = 0
        End If
        If cp.Y > grid.Bottom Or cp.Y < grid.Top Then
            difs.Height = 0
        End If
        Select Case -extd.curmode
            Case curpos.placeA, curpos.placeB
                Me._doclick(cp)
                Return Cursors.Cross
            Case curpos.pan
                ' Panning moves both cursors together, then cursinbounds is called.
                mygraph.curx(0) += difs.Width
                mygraph.curx(1) += difs.Width
                mygraph.cury(0) += difs.Height
                mygraph.cury(1) += difs.Height
                mygraph.cursinbounds()
                extd.bigr = True
                Return Cursors.Hand
            Case curpos.zoom
                With mygraph
                    ' The first drag step anchors the rectangle at the drag start with zero size.
                    ' Later steps grow it by the raw pixel delta.
                    If .zoom.X = 0 Then
                        .zoom.Location = cp
                        .zoom.Width = 0 : .zoom.Height = 0
                    End If
                    .zoom.Size += difs2
                End With
                extd.bigr = True
                Return Cursors.SizeAll
            Case Else
                ' If both x bits are set, only cursor A moves; the same holds for y.
                If (-extd.curmode And &H400) > 0 Then
                    mygraph.curx(0) += difs.Width
                ElseIf (-extd.curmode And &H800) > 0 Then
                    mygraph.curx(1) += difs.Width
                End If
                If (-extd.curmode And &H1000) > 0 Then
                    mygraph.cury(0) += difs.Height
                ElseIf (-extd.curmode And &H2000) > 0 Then
                    mygraph.cury(1) += difs.Height
                End If
                extd.bigr = True
                mygraph.cursinbounds()
                Return Cursors.Hand
        End Select
    End Function
    Sub drawCursors(ByVal gfx As Graphics)
        Dim x, y As Integer
        Dim pen As Pen
        With mygraph
            ' Cursor A uses curscol(0) and cursor B uses curscol(1). x cursors are vertical lines
            ' and y cursors horizontal ones.
            pen = New Pen(.curscol(0), 2)
            pen.DashStyle = DashStyle.Dot

            If .curshow(0) Then
                x = cxi(.curx(0))
                gfx.DrawLine(pen, x, grid.Top, x, grid.Bottom)
                pen.Color = .curscol(1)
                x = cxi(.curx(1))
                gfx.DrawLine(pen, x, grid.Top, x, grid.Bottom)
            End If
            'draw y cursors - they're the "horizontal" lines
            If .curshow(1) Then
                pen.Color = .curscol(0)
                y = cyi(.cury(0))
                gfx.DrawLine(pen, grid.Left, y, grid.Right, y)
                pen.Color = .curscol(1)
                y = cyi(.cury(1))
                gfx.DrawLine(pen, grid.Left, y, grid.Right, y)
            End If

            'draw zoom rectangle
            If .cursorpos = curpos.zoom And .zoom.X > 0 Then
                Dim r As Rectangle = .zoom
                If r.Width < 0 Then
                    r.X += r.Width
                    r.Width = -r.Width
                End If
                If r.Height < 0 Then
                    r.Y += r.Height
                    r.Height = -r.Height
                End If
                pen.Color = Color.Silver
                gfx.DrawRectangle(pen, r)
            End If
        End With
    End Sub
    Sub calcCursors()
        With mygraph
            If Not Object.ReferenceEquals(.plots(0), Me) Then Exit Sub
            Dim t0, t1, dif, v1, v2 As Double

            ' The y readouts are values of the selected channel at the two cursor rows, and their
            ' absolute difference. They are formatted by that channel.
            If .curshow(1) And Not .selch Is Nothing Then
                v1 = scrYToVal(.selchn, cyi(.cury(0)))
                v2 = scrYToVal(.selchn, cyi(.cury(1)))
                .curys(0) = .selch.ext.tostrn(v1)
                .curys(1) = .selch.ext.tostrn(v2)
                .curys(2) = .selch.ext.tostrn(Math.Abs(v1 - v2))
            End If
            If .curshow(0) Then
                t0 = xtoSec(cxi(.curx(0)))
                t1 = xtoSec(cxi(.curx(1)))
                dif = Math.Abs(t1 - t0)
                .curxs(0) = extd.sciString(t0, "{0:G3}{1}s", 3)
                .curxs(1) = extd.sciString(t1, "{0:G3}{1}s", 3)
                .curxs(2) = extd.sciString(dif, "{0:G3}{1}s", 3)
                ' The frequency is the inverse of the time gap: 0.002 s and 0.007 s give 0.005 s,
                ' or 200 Hz. A zero gap leaves the previous frequency text.
                If dif <> 0 Then .curxs(3) = extd.sciString(1 / dif, "{0:G3}{1}Hz", 3)
            End If
        End With
    End Sub
End Class
