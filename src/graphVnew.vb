Partial Public Class graphV
    ''' <summary>
    ''' Modes of the time offset getters; vert asks modeRet for a Double.
    ''' </summary>
    Public Enum timeO
        vert = 2
    End Enum

    Public Sub New()
        MyBase.New("graphV", "Graph", "Click to ", True, True)
        plots = New List(Of baseGraphV)
        regraphL = New List(Of wc)
        ch = New List(Of graphCh)
        ' A VB array bound is its upper index, so curx(1) has two slots, matching the two colours
        ' in curscol, and meas(13) has fourteen.
        ReDim curx(1), cury(1), curshow(1), curxs(3), curys(2), meas(13)
        curscol = New Color() {Color.Red, Color.Blue}
        ' tr must exist before the addFunc calls. AddressOf tr.getmode binds to the Trigger
        ' instance present at that moment, so replacing tr later would leave these entries bound
        ' to the old one.
        tr = New Trigger(Me)
        ' The graph keeps whichever device is current in d at construction.
        myd = d
        ' Each entry registers a name, a help text, a getter and a setter. Action entries such as
        ' this one and takestep use get0 as their getter.
        addFunc("reset", "reset the device", New doGet(AddressOf get0), New doSet(AddressOf doreset))
        addFunc("cursormode", "choose the cursor mode", New doGet(AddressOf getcursormode), New doSet(AddressOf setcursormode))
        addFunc("persist", "set the persistence", New doGet(AddressOf getpersist), New doSet(AddressOf setpersist))
        addFunc("coupling", "set the coupling", New doGet(AddressOf getcoupling), New doSet(AddressOf setcoupling))
        addFunc("cursorpos", "place a cursor", New doGet(AddressOf getcursorpos), New doSet(AddressOf setcursorpos))
        addFunc("vert", "set the vertical scale", New doGet(AddressOf getvert), New doSet(AddressOf setvert))
        addFunc("cursor", "show or hide the cursors", New doGet(AddressOf getcursor), New doSet(AddressOf setcursor))
        addFunc("snapplot", "snap to the plot", New doGet(AddressOf getsnapplot), New doSet(AddressOf setsnapplot))
        addFunc("tab", "choose the tab", New doGet(AddressOf gettab), New doSet(AddressOf settab))
        addFunc("autoscale", "enable/disable autoscale", New doGet(AddressOf getautoscale), New doSet(AddressOf setautoscale))
        addFunc("timescale", "set the time per division", New doGet(AddressOf gettimescale), New doSet(AddressOf settimescale))
        addFunc("timeoffsetpix", "set the time offset in pixels", New doGet(AddressOf gettimeoffsetpix), New doSet(AddressOf settimeoffsetpix))
        addFunc("trigtimeoffsetpix", "set the trigger time offset", New doGet(AddressOf gettrigtimeoffsetpix), New doSet(AddressOf settrigtimeoffsetpix))
        addFunc("timeoffset", "set the time offset", New doGet(AddressOf gettimeoffset), New doSet(AddressOf settimeoffset))
        ' From here on, the entries delegate straight to the Trigger's own getters and setters.
        addFunc("mode", "set the trigger mode", New doGet(AddressOf tr.getmode), New doSet(AddressOf tr.setmode))
        addFunc("opmode", "set the trigger operation", New doGet(AddressOf tr.getopmode), New doSet(AddressOf tr.setopmode))
        addFunc("runmode", "set the trigger run mode", New doGet(AddressOf tr.getrunmode), New doSet(AddressOf tr.setrunmode))
        addFunc("takestep", "take a single shot", New doGet(AddressOf get0), New doSet(AddressOf tr.takestep))
        addFunc("edge", "set the trigger edge", New doGet(AddressOf tr.getEdge), New doSet(AddressOf tr.setEdge))
        addFunc("source", "set the trigger source", New doGet(AddressOf tr.getSource), New doSet(AddressOf tr.setSource))
        addFunc("extlevel", "set the external trigger level", New doGet(AddressOf tr.getExtLevel), New doSet(AddressOf tr.setExtLevel))
    End Sub
End Class
