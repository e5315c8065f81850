Imports vpwidget.globals

''' <summary>
''' The device: it creates the data the channels read.
''' </summary>
Public Class hostDevice
    Inherits compilerC
    ''' <summary>
    ''' The device's data object is built here because Main later runs cfg.process and then
    ''' filldata, and filldata writes through d.dat.
    ''' </summary>
    Public Sub New()
        name = "host"
        dat = New datac(Me)
        cfg.varlen = -1
    End Sub
End Class

''' <summary>
''' The plot widget: draws each channel's forx trace on the graph's grid.
''' </summary>
Public Class plotV
    Inherits baseGraphV
    Public Sub New()
        MyBase.New("plot")
    End Sub
    ''' <summary>
    ''' Each channel is drawn as one polyline with one point per x from leftx to rightx. The
    ''' polyline uses that channel's colour from mcolors(k).
    ''' </summary>
    Public Overrides Sub drawGraph(ByVal gfx As Graphics)
        For k As Integer = 0 To mygraph.numch - 1
            ' When rightx <= leftx the method returns and nothing is drawn. When they are equal,
            ' the list would hold a single point, and Graphics.DrawLines throws when it gets fewer
            ' than two points.
            If mygraph.rightx <= mygraph.leftx Then Return
            Dim pts As New List(Of Point)
            For x As Integer = mygraph.leftx To mygraph.rightx
                ' The screen y is clamped to ±30000 before CInt. A trace scaled far off the grid,
                ' such as 1e12, would otherwise make CInt throw OverflowException.
                pts.Add(New Point(grid.X + x, CInt(Math.Max(-30000, Math.Min(30000, valToScrY(k, mygraph.ch(k).forx(x)))))))
            Next
            gfx.DrawLines(New Pen(mcolors(k)), pts.ToArray)
        Next
    End Sub
End Class

''' <summary>
''' The main window: lays the widget tree out in its client area and hands it paint and mouse.
''' </summary>
Public Class mainForm
    Inherits Form
    Implements mform
    Public root As wc
    Private held As wc, last As Point

    Public Sub New()
        ' DoubleBuffered stops the twice-a-second repaint from flickering. The timer invalidates
        ' the whole form, so new samples show without any event from the data side.
        DoubleBuffered = True
        ClientSize = New Size(640, 400)
        Dim t As New Timer With {.Interval = 500, .Enabled = True}
        AddHandler t.Tick, Sub() Invalidate()
    End Sub
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' Relayout passes regen False. Per _ToScreen, pictures are then rebuilt only for widgets
        ' whose screen size changed.
        If root IsNot Nothing Then root._ToScreen(ClientRectangle, False) : Invalidate()
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If root Is Nothing Then Return
        ' The image layer is painted first so that the foreground pass draws over it.
        root._Paintimg(e.Graphics)
        root._PaintF(e.Graphics)
    End Sub
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If root Is Nothing Then Return
        ' The widget hit test at the press point decides what gets dragged. When nothing is hit,
        ' held is Nothing and curmode falls back to 0.
        Dim r As moveres = root._doMove(e.Location)
        held = If(r Is Nothing, Nothing, r.o)
        extd.curmode = If(r Is Nothing, 0, r.nn)
        If held IsNot Nothing Then held._doclick(e.Location)
        last = e.Location
        Invalidate()
    End Sub
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        If root Is Nothing Then Return
        If held IsNot Nothing AndAlso e.Button = MouseButtons.Left Then
            ' The drag gets the new point, the previous point and their difference. For example, a
            ' move from (10,10) to (13,8) passes Size(3,-2). The widget returns the cursor to
            ' show.
            Cursor = held._doDrag(e.Location, last, New Size(e.X - last.X, e.Y - last.Y))
            last = e.Location
            Invalidate()
        Else
            ' With no left-button drag in progress, moving only hit-tests so that the cursor
            ' matches whatever is under the pointer.
            Dim r As moveres = root._doMove(e.Location)
            Cursor = If(r Is Nothing, Cursors.Default, r.c)
        End If
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        held = Nothing
    End Sub

    Public Sub poke(ByVal item As String, ByVal valu As String) Implements mform.poke
    End Sub
    Public Function setv(ByVal varp As Integer, ByVal v As Double) As Boolean Implements mform.setv
        Return True
    End Function
    Public Function request(ByVal item As String) As String Implements mform.request
        Return ""
    End Function
    Public Function dothis(ByVal x As Integer) As Integer Implements mform.dothis
        Return 0
    End Function
    Public Sub settitle(ByVal t As String) Implements mform.settitle
        Text = t
    End Sub
    ''' <summary>
    ''' The dialog must be a Form, or DirectCast throws InvalidCastException. hostData.errmsg shows
    ''' its error report through this method.
    ''' </summary>
    Public Overridable Sub showdialog2(ByVal cc As hform) Implements mform.showdialog2
        DirectCast(cc, Form).ShowDialog()
    End Sub
End Class

Public Module Program
    ''' <summary>
    ''' Writes a square wave and a ramp into the first two channels, one packet per sample.
    ''' </summary>
    Public Sub filldata(ByVal n As Integer)
        With d.dat
            For p As Integer = 0 To n - 1
                ' Channel 0 sits at the first int of each packet. The square wave is 0 for p =
                ' 0..49, 100 for p = 50..99, and so on, with a period of 100 samples.
                .vals(p * .intspacket) = If((p \ 50) Mod 2 = 0, 0, 100)
                ' The ramp is written only when a packet holds a second int. It counts 0..199 and
                ' then repeats.
                If .intspacket > 1 Then .vals(p * .intspacket + 1) = p Mod 200
            Next
            ' nowintidx is left at the first int of the last packet written. For example, n = 4000
            ' with 3 ints per packet gives 11997.
            .nowintidx = (n - 1) * .intspacket
        End With
    End Sub

    <STAThread>
    Public Sub Main()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim f As New mainForm
        ' extd is set up before the device is created and before anything can report an error
        ' through extd.msg.
        extd = New hostData With {.mainform = f, .mono = Type.GetType("Mono.Runtime") IsNot Nothing, .stresult = 0,
            .infile = True, .timeSample = 0.0001, .visdir = dir, .mtitle = "vpwidget example"}
        d = New hostDevice
        ' plotV is registered under the name "plot" before the layout is read.
        widgetl("plot") = GetType(plotV)
        Try
            ' The configuration must be processed before filldata, because it sets intspacket, the
            ' number of ints per packet that filldata uses.
            d.cfg.process(d, IO.File.ReadAllLines(IO.Path.Combine(dir, "scope.cfg")))
            filldata(4000)
            Dim doc As New xmldocument2
            extd.curxml = IO.Path.Combine(dir, "layout.xml")
            doc.Loadfile(extd.curxml)
            Dim root As wc = newvisc(Nothing, doc.DocumentElement.Name)
            root.fromXML(doc.DocumentElement, Nothing, Nothing)
            root.layoutwithcfg()
            f.root = root
            ' The first layout passes regen True, so every widget builds its pictures once.
            root._ToScreen(f.ClientRectangle, True)
        Catch ex As vpex
            extd.msg(ex.Message)
        End Try
        Application.Run(f)
    End Sub
End Module
