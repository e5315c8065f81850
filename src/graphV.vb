' Holds one graph view: the list of graphed channels in ch, its time base and offset, two cursors
' and the measurements shown per trace, and it saves and loads these through XML and config
' dictionaries. Each paint runs initLoop, which refreshes the derived time values, picks the pixel
' window leftx..rightx and fills every channel's forx array from frame samples, streamed packets
' or timestamped packets. doStats then derives min, max, mean, period, frequency and RMS into
' mygraph.meas, and in autoscale mode doPrettify may rescale the traces. Remote get/set pairs read
' or change single settings; several route through extd.data and the main form when extd.vpmode is
' 1. Setting timescale recomputes timePixel, cpacketsperpixel and Coffset, and changes that need a
' redraw push regraphL into extd.updatel through regraph.
Partial Public Class graphV
    Inherits wc
    ''' <summary>
    ''' doPrettify sets this to now plus extd.autoscaledelay, and _Paint autoscales again only after
    ''' that moment has passed.
    ''' </summary>
    Public nextAutoScale As Date
    ''' <summary>
    ''' plots(0) sets the pixel width through grid.Width, and it also supplies the cursor
    ''' calculation; _frcfg hands the whole config to every plot.
    ''' </summary>
    Public plots As List(Of baseGraphV)
    Public regraphL As List(Of wc)  ' Who to regraph after we change scales or whatever
    ''' <summary>
    ''' Index in ch of selch, kept in step with it by the viewS setter and by toggle when they
    ''' choose a channel.
    ''' </summary>
    Public selchn As Integer
    ''' <summary>
    ''' Stored in grmode. Because autoscale is 0, _tocfg writes a ymode key only for manual or
    ''' ranged, and _frcfg parses the key back by member name.
    ''' </summary>
    Public Enum graphe
        autoscale
        manual
        ranged
    End Enum
    ''' <summary>
    ''' Time offset used in dso mode, as a fraction of the screen where 32768 means ten divisions;
    ''' timeoff converts it to and from time.
    ''' </summary>
    Public timeoffper As Integer
    Public curx() As Double, cury() As Double  'Positions relative to window, 0-1
    Public snap As Boolean
    ''' <summary>
    ''' doStats fills mygraph.meas in groups of seven per channel: max, min, peak to peak, mean,
    ''' period, frequency and RMS. Only the first two channels get a group, at indices 0 to 13.
    ''' </summary>
    Public curys() As String, curxs() As String, meas() As String
    Public defview As String, deftime As String
    Public curshow() As Boolean, curscol() As Color
    ''' <summary>
    ''' Written and read only by the remote setpersist, getpersist, setcompare and getcompare
    ''' functions in this class.
    ''' </summary>
    Public persist As Double, compare As Double
    Public cursorX As Integer  'Cursor variables (mouse only)
    ''' <summary>
    ''' numpts is the plot width in pixels, taken from plots(0).grid.Width, or half that width in
    ''' timestamp mode. numbits defaults to 32 when loaded from XML and is saved only when it
    ''' differs.
    ''' </summary>
    Public numpts As Integer, to1 As Integer, numbits As Integer
    Public grmode As Integer
    Public tabv As Integer
    ''' <summary>
    ''' In initLoop a channel's forx array is replaced by one with maxp + 1 entries whenever maxp is
    ''' not below its current length.
    ''' </summary>
    Public maxp As Integer
    Public screenStartPixel As Integer
    Public zoom As Rectangle
    Public cursorpos As Integer
    ''' <summary>
    ''' Set by the timescale setter: timeScreen is ten divisions, and timePixel is timeScreen /
    ''' numpts, so timeDiv 1ms across 500 pixels gives 20µs per pixel.
    ''' </summary>
    Public timePixel As Double, numScreens As Double, timeScreen As Double
    ''' <summary>
    ''' timeOff2 holds the offset outside dso mode. timefromleft is true while the trigger is active
    ''' or a frame channel is graphed.
    ''' </summary>
    Public timeOff2 As Double, timefromleft As Boolean
    Public timeDiv As Double  'Interface with user
    Public atNow As Boolean
    ''' <summary>
    ''' Packet-index form of the offset, timeoff / extd.timeSample * d.dat.cconv, recomputed
    ''' whenever timeoffset is assigned and added to the left edge in initLoop.
    ''' </summary>
    Public Coffset As Long    'Timebase variables
    Public timeDivStr As String
    ''' <summary>
    ''' Packet-index step between neighbouring pixels. The timescale setter keeps it at 1 or more,
    ''' and initLoop returns False when it is 0.
    ''' </summary>
    Public cpacketsperpixel As Long
    Public valueForCursor As Boolean
    Public updateINARate As Boolean
    Public getData As Boolean
    Public EnableGraphButton As Boolean                   'disable or enable graph button of main form
    Public AutoCheckActiveTrace As Boolean                'check active trace when graph button is enabled
    Public BinaryMode As Boolean
    Public hasframe As Boolean
    Public ch As List(Of graphCh)
    Public selch As graphCh
    ''' <summary>
    ''' The window filled on the current pass: pixels leftx to rightx, with xl = rightx - leftx
    ''' counting the pixels that doStats scans.
    ''' </summary>
    Public numch As Integer, leftx As Integer, rightx As Integer, xl As Integer
    ''' <summary>
    ''' leftcidx is the packet index of the leftmost drawn pixel. When gettime is above 0, _Paint
    ''' copies the timescale of extd.allgraphs(gettime).
    ''' </summary>
    Public leftcidx As Long, gettime As Integer
    Public tr As Trigger  'Trigger object
    Public myd As compilerC
    ''' <summary>
    ''' Clamps both cursors to the window's 0 to 1 range, so curx(0) = 1.3 becomes 1 and cury(1) =
    ''' -0.2 becomes 0.
    ''' </summary>
    Public Sub cursinbounds()
        For c As Integer = 0 To 1
            If curx(c) < 0 Then curx(c) = 0
            If curx(c) > 1 Then curx(c) = 1
            If cury(c) < 0 Then cury(c) = 0
            If cury(c) > 1 Then cury(c) = 1
        Next
    End Sub
    ''' <summary>
    ''' Get joins each channel's config, using autocfgs in autoscale mode and ToString otherwise;
    ''' one channel is returned bare, and two or more are joined as "[a,b]". Set rebuilds ch from
    ''' the pieces and selects the first.
    ''' </summary>
    Public Property viewS() As String
        Get
            If numch = 0 Then
                Return ""
            End If

            Dim slist As New List(Of String)
            If grmode = graphe.autoscale Then
                For Each g As graphCh In ch
                    slist.Add(g.autocfgs)
                Next
            Else
                For Each g As graphCh In ch
                    slist.Add(g.ToString)
                Next
            End If
            If numch = 1 Then Return slist(0)
            Return String.Format("[{0}]", String.Join(",", slist.ToArray))
        End Get
        Set(ByVal v As String)
            ' Everything is cleared before the empty check, so assigning "" leaves no channels and
            ' no selection; _frcfg relies on this to reset the view before it applies keys.
            numch = 0
            selch = Nothing
            ch.Clear()
            If v = "" Then Exit Property
            Dim s As String
            For Each s In d.cfg.unparens(v)
                Dim tc As New graphCh
                tc.parse(s)
                ch.Add(tc)
                numch += 1
            Next
            If numch > 0 Then
                selch = ch(0)
                selchn = 0
            End If
        End Set
    End Property


    ''' <summary>
    ''' hasframe becomes true when any graphed channel is a frame channel. settimescale and the
    ''' timescale setter read it.
    ''' </summary>
    Public Sub checkhasframe()
        hasframe = False
        For Each g As graphCh In ch
            If g.ext.isframe Then hasframe = True
        Next
    End Sub

    ''' <summary>
    ''' Adds channel c of myd.dat to the graph, or removes it when it is already graphed. Removal
    ''' first stores the channel's current settings in gcfgs, so adding it again later restores
    ''' them. nsel = 1 makes the added channel the only one.
    ''' </summary>
    Public Sub toggle(ByVal c As Integer, ByVal nsel As Integer)
        Dim i As Integer
        Try
            For i = 0 To numch - 1    'sees if already graphed
                If ch(i).ext Is myd.dat.ch(c) Then
                    ' When the removed channel was selected, the selection moves to the first
                    ' channel that remains, if there is one.
                    If selch Is ch(i) Then selch = Nothing
                    myd.dat.ch(c).gcfgs = ch(i).ToString
                    ch.RemoveAt(i)
                    numch -= 1
                    If selch Is Nothing And numch > 0 Then
                        selch = ch(0)
                        selchn = 0
                    End If
                    checkhasframe()
                    _updateRect(extd.scrr)
                    Exit Sub
                End If
            Next
            If nsel = 1 Then
                ch.Clear()
                numch = 0
                selch = Nothing
            End If
            Dim gc As New graphCh
            gc.parse(myd.dat.ch(c).gcfgs)
            ch.Add(gc)
            numch += 1
            ' Only the first channel decides whether this graph becomes extd.framegraph.
            If ch(0).ext.isframe Then extd.framegraph = Me
            If selch Is Nothing Then
                selch = gc
                selchn = numch - 1
            End If
            checkhasframe()
            _updateRect(extd.scrr)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Asks every plot to refresh its screen state through updatescr.
    ''' </summary>
    Public Sub recenter1()
        For Each pl As baseGraphV In plots
            pl.updatescr()
        Next
    End Sub

    ''' <summary>
    ''' Appends every widget in regraphL to extd.updatel; nothing is redrawn here.
    ''' </summary>
    Public Sub regraph()
        extd.updatel.AddRange(regraphL)
    End Sub

    ''' <summary>
    ''' Returns the index of the first channel whose ext.name equals s, or -1 when no channel
    ''' matches.
    ''' </summary>
    Public Function lookupint(ByVal s As String) As Integer
        Dim i As Integer
        For i = 0 To ch.Count - 1
            If ch(i).ext.name = s Then Return i
        Next
        Return -1
    End Function

    '///////////////////// Cursor stuff 
    Public Property cursS() As String  'Takes or returns state of cursors
        Get
            ' Gives "" when both cursors are hidden or no channel is selected. Otherwise it gives
            ' "[on,0.200,0.800,off,0.100,0.900]": each flag followed by that axis's two positions,
            ' to three decimals.
            Try
                Dim tv() As String = {"off", "on"}
                If Not (curshow(0) Or curshow(1)) Then
                    Return ""
                End If
                If Not selch Is Nothing Then
                    ' In VB True converts to -1, so -curshow(0) picks index 1 ("on") for True and
                    ' index 0 ("off") for False.
                    Return String.Format("[{0},{1:f3},{2:f3},{3},{4:f3},{5:f3}]", tv(-curshow(0)), curx(0), curx(1), tv(-curshow(1)), cury(0), cury(1))
                End If
            Catch ex As Exception
                Throw New wdgtex("Cursor", Me, ex)
            End Try
            Return ""
        End Get
        Set(ByVal v As String)
            ' With no selected channel both cursors are hidden and the positions keep their
            ' values.
            If selch Is Nothing Then
                curshow(0) = False
                curshow(1) = False
                Exit Property
            End If

            Try
                If v = "" Then v = "[off,200,800,off,200,800]"  'Set default cursors kind of far away
                ' The first and last characters, the brackets, are cut off. Fields 0 and 3 are the
                ' on/off flags, 1 and 2 the x positions, and 4 and 5 the y positions. Fewer than
                ' six fields throw and are rethrown as "Bad cursor".
                v = v.Substring(1, v.Length - 2)
                Dim s() As String = v.Split(",")
                curshow(0) = (s(0) = "on")
                curshow(1) = (s(3) = "on")
                curx(0) = val(s(1))
                curx(1) = val(s(2))
                cury(0) = val(s(4))
                cury(1) = val(s(5))
            Catch ex As Exception
                Throw New wdgtex("Bad cursor", Me, ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Passes the clip rectangle to every child only when recurse is set. The result is False in
    ''' both cases.
    ''' </summary>
    Public Overrides Function _updateRect(ByVal clip As Rectangle, Optional ByVal recurse As Boolean = True) As Boolean
        If Not recurse Then Return False
        For Each c As wc In gChild
            c._updateRect(clip, recurse)
        Next
    End Function


    ''' <summary>
    ''' Removes the first graphed channel that uses c. Then every remaining channel is rescaled by a
    ''' factor of 1, which snaps cntPdiv to a niceScale value and recentres it on the current
    ''' average.
    ''' </summary>
    Public Sub rmView(ByVal c As extch)
        For Each gc As graphCh In ch
            If gc.ext Is c Then
                ch.Remove(gc)
                numch -= 1
                Exit For
            End If
        Next
        For i As Integer = 0 To ch.Count - 1
            changeTraceScale(i, 1)
        Next
    End Sub

    Public Overrides Sub _toXML(ByVal obj As xmlelement2)
        ' Only a non-default width is written; _fromXML restores 32 when the attribute is absent.
        If numbits <> 32 Then value2XML(obj, "numbits", numbits.ToString)
    End Sub

    ''' <summary>
    ''' Applies defview, a comma-separated list of channel names, but only when no view is already
    ''' set. Each data channel whose name is in the list is toggled in once, with nsel 0 so the
    ''' channels build up, and the mode becomes autoscale.
    ''' </summary>
    Public Sub autoinit()
        extd.timeFrame = 0
        If defview = "" Or viewS > "" Then Return
        Dim dv() As String = defview.Split(",")
        For i As Integer = 0 To myd.dat.numCh - 1
            If Array.IndexOf(dv, myd.dat.ch(i).name) > -1 Then
                toggle(i, 0)
            End If
        Next
        grmode = graphe.autoscale
    End Sub

    Public Overrides Sub _fromXML(ByVal elem As xmlelement2)
        ' Registers this graph as its own mygraph and in extd.allgraphs before reading attributes.
        ' The view attribute is only kept in defview, and autoinit applies it later.
        mygraph = Me
        extd.allgraphs.Add(Me)

        numch = 0
        atNow = True
        gettime = pvali(elem.GetAttribute("gettime"))
        defview = elem.GetAttribute("view")
        Dim ts As String = elem.GetAttribute("timescale")
        ' Goes through timeStr, which parses the text and rejects a zero scale; "10ms" is used
        ' when the attribute is absent.
        If ts > "" Then timeStr = ts Else timeStr = "10ms"
        Dim nb As String = elem.GetAttribute("numbits")
        If nb > "" Then numbits = vali(nb) Else numbits = 32
        MyBase._fromXML(elem)
    End Sub

    Public Overrides Function _tocfg(ByVal name As String) As String
        ' The name passed in is ignored in favour of this widget's own name, and the result is
        ' always Nothing.
        name = Me.name
        If name Is Nothing Then Return Nothing
        d.cfg.empty(name)
        Dim ent As Dictionary(Of String, String) = d.cfg.getEntry(name)
        MyBase._tocfg(name)
        If viewS > "" Then ent("view") = viewS
        Dim s As String = tr.cfgstr
        If s > "" Then ent("trigger") = s
        If tabv > 0 Then ent("tab") = tabv.ToString
        ' A stored scale of "0" is written as "0.1".
        ent("timescale") = If(timeStr = "0", "0.1", timeStr)
        If Not extd.ignoreoffset And timeoffS > "0" Then ent("timeoffset") = timeoffS
        If cursS > "" Then ent("cursors") = cursS
        ' Written only for manual or ranged; autoscale is 0 and is the default when the key is
        ' absent.
        If grmode > 0 Then ent("ymode") = [Enum].GetName(GetType(graphV.graphe), grmode)
        Return Nothing
    End Function

    Public Overrides Sub _frcfg(ByVal s As Dictionary(Of String, String))
        If s Is Nothing Then Exit Sub
        Dim hasym As Boolean
        Dim lastprop As String = "init"
        Try

            ' Resetting these first means that any key missing from s ends up cleared instead of
            ' keeping its old value. lastprop records the key being applied for the error message.
            viewS = "" : tr.cfgstr = "" : timeoffS = "" : cursS = ""
            For Each c As KeyValuePair(Of String, String) In s
                lastprop = c.Key
                Select Case c.Key
                    Case "tab" : tabv = vali(c.Value)
                    Case "view" : viewS = c.Value
                    Case "trigger" : tr.cfgstr = c.Value
                    Case "timescale" : timeStr = c.Value
                    Case "timeoffset" : timeoffS = c.Value
                    Case "cursors" : cursS = c.Value
                    Case "ymode" : grmode = [Enum].Parse(GetType(graphV.graphe), c.Value)
                        hasym = True
                End Select
            Next
            If ch.Count > 0 Then  'Check for frame graph to set up active trigger since it's trashed when taking the config for frames
                checkhasframe()
                ' A first channel that is a frame channel makes this the frame graph. Its trigger
                ' becomes extd.frametrigger when none exists, or replaces the current one, which
                ' is cleared, when this trigger is active.
                If ch(0).ext.isframe Then
                    extd.framegraph = Me
                    If extd.frametrigger Is Nothing Then  'If pf has cleaned up this is the only real trigger object
                        extd.frametrigger = tr
                    Else
                        If tr.isactive Then
                            extd.frametrigger.clear()
                            extd.frametrigger = tr
                        End If
                    End If
                End If
            End If

            For Each p As baseGraphV In plots  'Let controls get their own
                p._frcfg(s)
            Next
            ' Without a ymode key the mode is derived: ranged when every channel's ext.ranged is
            ' set, and autoscale when there are no channels or any channel is not ranged.
            If Not hasym Then
                grmode = graphe.ranged
                If numch = 0 Then grmode = graphe.autoscale
                For Each c As graphCh In ch
                    If Not c.ext.ranged Then grmode = graphe.autoscale
                Next
            End If
            ' Runs after all keys are applied, and any failure is rethrown as vpcfgex naming the
            ' last key tried.
            tr.fromVar(False)
        Catch ex As Exception
            Throw New vpcfgex("Problem configuring graph with:" & lastprop & "." & ex.Message)
        End Try
    End Sub

    ' Main function that makes sure all pieces of the graph are fresh on the main screen
    Public Overrides Sub _PaintF(ByVal tgfx As Graphics)
        ' initLoop fills the traces before each child paints its image; its result is not checked
        ' here.
        initLoop()
        For Each c As wc In gChild
            c._PaintImgF(tgfx)
        Next
    End Sub

    Public Overrides Sub _Paint(ByVal tgfx As Graphics)
        ' Index 0 of extd.allgraphs is never used as a source, because 0 means this graph keeps
        ' its own scale.
        If gettime > 0 Then timescale = extd.allgraphs(gettime).timescale
        ' Statistics and autoscaling run only when initLoop reports a usable window.
        If initLoop() Then
            doStats()
            If grmode = graphe.autoscale Then
                ' Autoscale is only retried after its delay, and never in dso mode.
                If Date.Compare(nextAutoScale, Date.Now) < 0 AndAlso extd.mode <> ExtData.modeE.dso Then doPrettify()
            End If
        End If
        If plots.Count > 0 Then
            plots(0).calcCursors()
        End If
        For Each c As wc In gChild
            c._Paintimg(tgfx)
        Next
    End Sub

    '///////////
    'function callable remotely
    Public Function doreset(ByVal varp As Integer, ByVal v As String) As Boolean
        ' Calls extd.reset and returns the default False.
        extd.reset()
    End Function

    Public Function setcursormode(ByVal varp As Integer, ByVal v As String) As Boolean
        ' A positive mode v is stored as v + 2, so mode 1 becomes cursorpos 3; zero or a negative
        ' value clears it. Non-numeric text makes CInt throw.
        Dim vv As Integer = CInt(v)
        If vv > 0 Then
            cursorpos = vv + 2
            Return True
        End If
        cursorpos = 0
    End Function

    Public Function getcursormode(ByVal varp As Integer, ByVal md As Integer)
        ' Undoes setcursormode's shift. Values 0 to 2, including the positions set by
        ' setcursorpos, report mode 0; cursorpos 3 reports mode 1.
        Select Case cursorpos
            Case Is <= 2
                Return modeRet(md, 0)
            Case Else
                Return modeRet(md, cursorpos - 2)
        End Select
    End Function

    Public Function setpersist(ByVal varp As Integer, ByVal v As String) As Boolean
        persist = val(v)
    End Function
    Public Function getpersist(ByVal varp As Integer, ByVal md As Integer)
        Return modeRet(md, persist)
    End Function

    Public Sub setcompare(ByVal varp As Integer, ByVal v As String)
        compare = val(v)
    End Sub
    Public Function getcompare(ByVal varp As Integer, ByVal md As Integer)
        Return modeRet(md, compare)
    End Function

    ''' <summary>
    ''' With vpmode 1 the value goes to main-form variable 100 + varp, and only while connected.
    ''' Otherwise it sets DC coupling on graphed channel varp, and an index past numch is ignored.
    ''' </summary>
    Public Function setcoupling(ByVal varp As Integer, ByVal v As String) As Boolean
        Select Case extd.vpmode
            Case 1
                If d.connected Then extd.mainform.setv(100 + varp, val(v))
            Case Else
                If varp < numch Then ch(varp).ext.setDC(CInt(v))
        End Select
    End Function
    Public Function getcoupling(ByVal varp As Integer, ByVal md As Integer)
        Select Case extd.vpmode
            Case 1
                ' Reads the key "coupling" plus the index, with varp 2 reading the same key as
                ' varp 1; varp 0 reads "coupling0".
                Return modeRet(md, CDbl(extd.data("coupling" & If(varp = 2, 1, varp).ToString)))
            Case Else
                If varp < numch Then Return modeRet(md, ch(varp).ext.acdcMode)
                Return modeRet(md, 0)
        End Select
    End Function

    ''' <summary>
    ''' "0" clears cursorpos; any other value stores varp + 1, so varp 0 gives 1 and varp 1 gives 2.
    ''' getcursorpos checks the same mapping.
    ''' </summary>
    Public Function setcursorpos(ByVal varp As Integer, ByVal v As String) As Boolean
        If v = "0" Then
            cursorpos = 0
            Return True
        End If
        cursorpos = varp + 1
    End Function

    ''' <summary>
    ''' With vpmode 1 the value comes from extd.data("vert" &amp; varp); otherwise from channel
    ''' varp's cntPdiv, or 0 past the last channel.
    ''' </summary>
    Public Function getvert(ByVal varp As Integer, ByVal md As Integer)
        Select Case extd.vpmode
            Case 1
                Return modeRet(md, CDbl(extd.data("vert" & varp.ToString)))
            Case Else
                If numch > varp Then Return modeRet(md, ch(varp).cntPdiv)
                Return modeRet(md, 0)
        End Select
    End Function

    ''' <summary>
    ''' With vpmode 1 it stores extd.data("vert" &amp; varp) and calls mainform.dothis(varp + 11),
    ''' so varp 1 uses "vert1" and action 12. Otherwise the mode switches to manual and the graph is
    ''' regraphed even when varp has no channel.
    ''' </summary>
    Public Function setvert(ByVal varp As Integer, ByVal vPerDiv As String) As Boolean
        Select Case extd.vpmode
            Case 1
                extd.data("vert" & varp.ToString) = val(vPerDiv)
                extd.mainform.dothis(varp + 11)
            Case Else
                If numch > varp Then ch(varp).cntPdiv = val(vPerDiv)
                grmode = graphe.manual
                regraph()
        End Select
    End Function

    Public Function getcursorpos(ByVal varp As Integer, ByVal md As Integer)
        Return modeRet(md, cursorpos = 1 + varp)
    End Function

    Public Function getcursor(ByVal varp As Integer, ByVal md As Integer)
        Return modeRet(md, curshow(varp))
    End Function

    ''' <summary>
    ''' Only the text "1" shows the cursor; anything else hides it.
    ''' </summary>
    Public Function setcursor(ByVal varp As Integer, ByVal v As String) As Boolean
        curshow(varp) = (v = "1")
    End Function

    Public Function getsnapplot(ByVal varp As Integer, ByVal md As Integer)
        Return modeRet(md, snap)
    End Function

    Public Function setsnapplot(ByVal varp As Integer, ByVal v As String) As Boolean
        snap = ("1" = v)
    End Function

    Public Function gettab(ByVal varp As Integer, ByVal md As Integer)
        Return modeRet(md, tabv)
    End Function
    Public Function settab(ByVal varp As Integer, ByVal v As String) As Boolean
        tabv = vali(v)
    End Function

    Public Function getautoscale(ByVal varp As Integer, ByVal md As Integer)
        Return modeRet(md, grmode = graphe.autoscale)
    End Function

    ''' <summary>
    ''' "1" turns autoscale on. Any other value changes autoscale to manual but leaves ranged mode
    ''' unchanged.
    ''' </summary>
    Public Function setautoscale(ByVal varp As Integer, ByVal v As String) As Boolean
        If v = "1" Then
            grmode = graphe.autoscale
            Return True
        End If
        If grmode = graphe.autoscale Then grmode = graphe.manual
        Return True
    End Function

    Public Function gettimescale(ByVal varp As Integer, ByVal md As Integer)
        Return modeRet(md, timescale)
    End Function
    Public Function settimescale(ByVal varp As Integer, ByVal v As String) As Boolean
        ' While a frame graph exists the new scale goes to that graph instead of this one.
        If Not extd.framegraph Is Nothing Then
            extd.framegraph.timescale = val(v)
        Else
            timescale = val(v)
        End If
        ' Frames are updated only when this graph shows frame channels, and a regraph is queued in
        ' every case.
        If hasframe Then extd.updateFrame()
        regraph()
    End Function

    Public Function gettimeoffsetpix(ByVal varp As Integer, ByVal md As Integer)
        ' Gives the offset in pixels: an offset of 0.5ms at 10µs per pixel gives 50.
        Return modeRet(md, CDbl(gettimeoffset(varp, 2)) / timePixel)
    End Function
    Public Function settimeoffsetpix(ByVal varp As Integer, ByVal v As String) As Boolean
        ' The inverse of gettimeoffsetpix: pixels times timePixel become the new time offset.
        settimeoffset(varp, (val(v) * timePixel).ToString)
    End Function
    Public Function gettrigtimeoffsetpix(ByVal varp As Integer, ByVal md As Integer)
        Dim ret As Integer
        Try
            ' The offset is packed in fixed point where 32768 is one full screen of 10 divisions;
            ' an offset of 5 divisions gives 16384. In dso mode the trigger's horizontal value goes
            ' in the upper 16 bits.
            Dim t As Integer = CInt(CDbl(gettimeoffset(varp, 2)) / timeDiv * 32768 / 10)
            Dim x As Integer = If(extd.mode = ExtData.modeE.dso, tr.horz, 0)
            ret = (x << 16) + t
        Catch
            ' With timeDiv 0 the division gives infinity and CInt throws, so 0 is reported.
            ret = 0
        End Try
        Return modeRet(md, ret)
    End Function

    ''' <summary>
    ''' Unpacks the layout built by gettrigtimeoffsetpix: the upper 16 bits become tr.horz and the
    ''' lower 16 bits the offset. With timeDiv 1ms, a lower part of 16384 gives 16384 * 1ms / 32768
    ''' * 10 = 5ms.
    ''' </summary>
    Public Function settrigtimeoffsetpix(ByVal varp As Integer, ByVal v As String) As Boolean
        Dim vi As Integer = vali(v)
        Dim t As Integer = vi >> 16
        Dim x As Integer = vi And 65535
        tr.horz = t
        Dim toff As Double = x * timeDiv / 32768 * 10
        settimeoffset(varp, toff.ToString)
    End Function

    Public Function gettimeoffset(ByVal varp As Integer, ByVal md As Integer)
        Return modeRet(md, timeoffset)
    End Function

    ''' <summary>
    ''' Parses v with val, assigns through timeoffset so Coffset follows, and queues a regraph.
    ''' </summary>
    Public Function settimeoffset(ByVal varp As Integer, ByVal v As String) As Boolean
        timeoffset = val(v)
        regraph()
    End Function

    ''' <summary>
    ''' Text form of timeoffset: written with extd.sciString to three significant digits and unit s,
    ''' and read back through extd.unsci.
    ''' </summary>
    Public Property timeoffS() As String
        Get
            Return extd.sciString(timeoffset, "{0:G3}{1}s", 3)
        End Get
        Set(ByVal v As String)
            timeoffset = extd.unsci(v)
        End Set
    End Property

    Public Property timeoff() As Double
        Get
            ' In dso mode the offset is stored relative to the time base, so it scales when timeDiv
            ' changes. With timeDiv = 1ms, 2.5ms is stored as 8192.
            Return If(extd.mode = ExtData.modeE.dso, timeoffper * timeDiv / 32768 * 10, timeOff2)
        End Get
        Set(ByVal v As Double)
            If extd.mode = ExtData.modeE.dso Then
                ' CInt rounds, so a value read back in dso mode can differ slightly from what was
                ' set.
                timeoffper = CInt(v / timeDiv * 32768 / 10)
            Else
                timeOff2 = v
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter reads timeoff back after storing it, so in dso mode Coffset is computed from the
    ''' rounded fraction.
    ''' </summary>
    Public Property timeoffset() As Double
        Get
            Return timeoff
        End Get
        Set(ByVal v As Double)
            timeoff = v
            Coffset = CLng(timeoff / extd.timeSample * d.dat.cconv)
        End Set
    End Property

    ''' <summary>
    ''' The zero check runs after timescale has been assigned, so a rejected value has already
    ''' updated every derived field.
    ''' </summary>
    Public Property timeStr() As String
        Get
            Return extd.sciString(timescale, "{0:G3}{1}s", 3)
        End Get
        Set(ByVal v As String)
            timescale = extd.unsci(v)
            If timescale = 0 Then Throw New Exception("Bad timescale: " & v)
        End Set
    End Property

    Public Property timescale() As Double
        Get
            Return timeDiv
        End Get
        Set(ByVal v As Double)
            ' A negative scale is replaced by 1.
            If v < 0 Then v = 1
            timeDiv = v
            timeScreen = v * 10
            timePixel = timeScreen / numpts
            If Not mygraph Is Nothing AndAlso mygraph.timeScreen <> 0 Then numScreens = extd.timeFrame / mygraph.timeScreen
            Try
                ' Math.Max keeps the step at 1 packet or more when a pixel spans less than one
                ' packet; any exception leaves the previous value.
                cpacketsperpixel = Math.Max(timePixel * d.dat.cconv / extd.timeSample, 1)
            Catch ex As Exception
            End Try
            timeDivStr = extd.sciString(v, "{0:G3}{1}s", 3)
            ' Assigning the offset again recomputes Coffset with the new sample timing. In dso mode
            ' the stored fraction already follows timeDiv.
            If extd.mode <> ExtData.modeE.dso Then timeoffset = timeoff
            timefromleft = (tr.isactive() Or hasframe)
        End Set
    End Property

    ''' <summary>
    ''' doStats runs first so the channel's avg is current. cntPdiv is multiplied by scale, snapped
    ''' by extd.niceScale, kept at 1 or more, and the trace is recentred on avg; scale 2 roughly
    ''' doubles the counts per division.
    ''' </summary>
    Public Sub changeTraceScale(ByVal c As Integer, ByVal scale As Double)
        Dim b As Integer
        Try
            doStats()
            With ch(c)
                .cntPdiv = Math.Max(1, extd.niceScale(.cntPdiv * scale, b))
                .cntmid = .avg
            End With
        Catch ex As Exception
            Throw New wdgtex("Change scale", Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Swaps two rows, wrapping newRow at both ends: moving row 0 to -1 swaps it with the last row,
    ''' and moving the last row to Count swaps it with row 0.
    ''' </summary>
    Public Sub move(ByVal row As Integer, ByVal newRow As Integer)
        If newRow < 0 Then
            newRow = ch.Count - 1
        ElseIf newRow >= ch.Count Then
            newRow = 0
        End If
        Dim tmpgc As graphCh = ch(row)
        ch(row) = ch(newRow)
        ch(newRow) = tmpgc
    End Sub


    ''' <summary>
    ''' Sets each trace's scale from its measured range. Returns True when any channel's cntPdiv or
    ''' cntmid changed, and always pushes nextAutoScale forward, even after a failure.
    ''' </summary>
    Public Function doPrettify() As Boolean
        Dim b As Integer, numr As Integer, min As Double, max As Double, avg As Double
        Try
            For Each g As graphCh In ch
                ' numr is 2 for every channel whose coupling is not off, so each trace's range is
                ' multiplied by the number of visible traces times two.
                If g.ext.acdcMode <> extch.couplinge.off Then numr += 2
            Next
            For Each gc As graphCh In ch
                With gc
                    min = .min : max = .max
                    avg = .avg
                    ' Both statements after Then are conditional, so the range is forced to
                    ' include zero: min -4 and max -2 become max 0 with centre -2.
                    If max < 0 Then max = 0 : avg = min / 2
                    If min > 0 Then min = 0 : avg = max / 2
                    .lavg = avg
                    ' Two active channels spanning -1 to 3 give numr 4 and lrng 16, so cntPdiv
                    ' becomes niceScale(16) / 10.
                    .lrng = (max - min) * numr
                    Try
                        Dim mmid As Double = .cntmid, mdiv As Double = .cntPdiv
                        .cntPdiv = extd.niceScale(.lrng, b) / 10
                        .cntmid = .lavg
                        If .cntPdiv <> mdiv Or .cntmid <> mmid Then doPrettify = True
                    Catch ex As Exception
                        Throw New wdgtex("Prettify", Me, ex)
                    End Try
                End With
            Next
        Catch
        End Try
        nextAutoScale = Date.Now.AddSeconds(extd.autoscaledelay)
    End Function

    ' Compute cycle information for a particular trace
    Public Function getcycles(ByVal startbot As Boolean, ByRef xd As Integer, ByVal top As Double, ByVal bot As Double, ByVal chn As graphCh, ByRef sum As Double, ByRef sum2 As Double, ByRef cnt As Integer, ByRef cyc As Integer) As Boolean

        ' Scans forx from xd to xl - 1 with hysteresis between bot and top. With startbot set, a
        ' cycle is counted each time the trace falls below bot after having risen above top;
        ' otherwise each time it rises above top after falling below bot.
        Dim asum As Double
        Dim sqsum As Double
        Dim setnext As Boolean
        Dim startx As Integer
        Dim curv As Double

        ' xd is ByRef and ends at xl, so the caller's scan loop ends after this call. sum and cyc
        ' start from zero, but sum2 keeps what the caller passed.
        startx = xd
        setnext = Not startbot
        sum = 0
        asum = 0
        cyc = 0
        For xd = xd To xl - 1
            curv = chn.forx(xd + leftx)
            asum += curv
            sqsum += curv ^ 2
            If setnext Then
                If curv < bot Then
                    setnext = False
                    If startbot Then
                        ' cnt is the number of samples from the start to the latest counted
                        ' crossing, so it always spans whole cycles; sum and sum2 gather the
                        ' values and squares over those cycles.
                        cnt = xd - startx
                        sum += asum
                        sum2 += sqsum
                        cyc += 1
                        asum = 0
                        sqsum = 0
                    End If
                End If
            Else
                If curv > top Then
                    setnext = True
                    If Not startbot Then
                        cnt = xd - startx
                        sum += asum
                        sum2 += sqsum
                        cyc += 1
                        asum = 0
                        sqsum = 0
                    End If
                End If
            End If
        Next


    End Function

    ''' <summary>
    ''' Computes per-channel min, max and midpoint over the current window, then scans for whole
    ''' cycles to get the mean, period, frequency and RMS, and writes them as text into
    ''' mygraph.meas.
    ''' </summary>
    Public Sub doStats()
        Dim s2, s1, s0 As Double, cl, f, i As Integer, cyc As Integer, clipped As Integer, gb As Integer
        Dim t1, t2 As Double
        Try
            For f = 0 To ch.Count - 1
                With ch(f)
                    s0 = 0 : s2 = 0 : i = 0 : cl = 0
                    If xl < 2 Then  'No points to compute rms.
                        .min = 0
                        .max = 0
                        .avg = 0
                    ElseIf .ext.arrayC = -1 Then  'not an array display, has forx points
                        t1 = .forx(0 + leftx)
                        s1 = t1
                        For i = 0 To xl - 1
                            t2 = .forx(i + leftx)
                            t1 = Math.Max(t1, t2)
                            s1 = Math.Min(s1, t2)
                        Next
                        .min = s1  ' min is the minimum
                        .max = t1  ' max is the maximum
                        ' avg here is the midpoint of min and max, not the mean of the samples;
                        ' the mean comes from the cycle sums.
                        .avg = (t1 + s1) / 2  ' av is the average
                        t1 = s1 + (t1 - s1) * 0.9  ' make the top at 90%
                        s1 = .min + (.max - .min) * 0.1   ' make the bot at 10%
                        ' The scan first skips samples below the 10% level and then samples above
                        ' the 90% level, so it starts inside the band and the next exit picks the
                        ' direction of the cycle search.
                        i = 0   ' find the first crossing
                        Do While .forx(i + leftx) < s1
                            If i < xl - 1 Then i += 1 Else Exit Do
                        Loop
                        Do While .forx(i + leftx) > t1
                            If i < xl - 1 Then i += 1 Else Exit Do
                        Loop

                        Do While i < xl - 1  ' after we're above the top
                            t2 = .forx(i + leftx)
                            If t2 < s1 Then
                                ' getcycles leaves i at xl, so at most one cycle search runs for
                                ' each channel.
                                getcycles(True, i, t1, s1, ch(f), s0, s2, cl, cyc)   ' this should start it
                            ElseIf t2 > t1 Then
                                getcycles(False, i, t1, s1, ch(f), s0, s2, cl, cyc)
                            End If
                            i += 1
                        Loop
                    Else					' there's an array for display
                        s1 = Double.MaxValue : t1 = Double.MinValue
                        ' Array channels use len \ 4 entries of the array's data; no cycle search
                        ' runs for them, so their cycle fields show "-".
                        For i = 0 To myd.dat.array(.ext.arrayC).len \ 4 - 1
                            t2 = myd.dat.array(.ext.arrayC).data(i)
                            t1 = Math.Max(t1, t2)
                            s1 = Math.Min(s1, t2)
                        Next
                        .min = s1
                        .max = t1
                        .avg = (t1 + s1) / 2
                    End If
                    If Not mygraph Is Nothing Then
                        Dim ext As extch = .ext
                        ' gb advances by seven per channel and only while it is 7 or less, so the
                        ' third and later channels write no measurements.
                        If gb <= 7 Then
                            If .ext.acdcMode = extch.couplinge.off Then  'hide stats if grounded
                                mygraph.meas(gb + 0) = ""
                                mygraph.meas(gb + 1) = ""
                                mygraph.meas(gb + 2) = ""
                                mygraph.meas(gb + 3) = ""
                                mygraph.meas(gb + 4) = ""
                                mygraph.meas(gb + 5) = ""
                                mygraph.meas(gb + 6) = ""
                            Else
                                ' In dso mode a trace at its channel's vmin or vmax is flagged as
                                ' clipped. The channel named DAC is exempt, as are channels with
                                ' no range.
                                If extd.mode = ExtData.modeE.dso AndAlso .ext.name <> "DAC" AndAlso _
                                        ((.max = .ext.vmax Or .min = .ext.vmin) AndAlso (.ext.vmin <> .ext.vmax)) Then clipped = 100
                                mygraph.meas(gb + 0) = ext.tostrn(.max)
                                mygraph.meas(gb + 1) = ext.tostrn(.min)
                                mygraph.meas(gb + 2) = ext.tostrn(.max - .min)
                                ' A nonzero cl means at least one whole cycle was found. For
                                ' example, 300 samples over 3 cycles at 20µs per pixel give a
                                ' period of 2ms and 500Hz.
                                If cl Then
                                    Dim fper As Double = timePixel * cl / cyc
                                    mygraph.meas(gb + 3) = ext.tostrn(s0 / cl)
                                    mygraph.meas(gb + 4) = extd.sciString(fper, "{0:G3}{1}s", 3)
                                    mygraph.meas(gb + 5) = extd.sciString(1 / fper, "{0:G3}{1}Hz", 3)
                                    mygraph.meas(gb + 6) = ext.tostrn(Math.Sqrt(s2 / cl))
                                Else
                                    mygraph.meas(gb + 3) = "-"
                                    mygraph.meas(gb + 4) = "-"
                                    mygraph.meas(gb + 5) = "-"
                                    mygraph.meas(gb + 6) = "-"
                                End If
                            End If
                            gb += 7
                        End If
                    End If
                End With
            Next

            ' Once any channel is clipped the flag stays at 100 for the rest of the pass;
            ' otherwise it is 0.
            extd.clipped = clipped
        Catch ex As Exception
            Throw New wdgtex("Do Stats", Me, ex)
        End Try
    End Sub


    '/////////////////////////////// Time domain functions


    Public Sub findlefts(ByRef leftp As Integer, ByVal lefttick As Long)  'step back until timestamp is less than lefttick
        ' Steps leftp back one packet stride at a time until the packet's value is below lefttick.
        ' When the start of the buffer is passed and the data has wrapped, it jumps forward by
        ' cpacketmax \ cconv and keeps searching; without wrapping, it steps forward one stride to
        ' the oldest packet.
        Dim dd As Integer = d.dat.intspacket
        With myd.dat
            If dd <= 0 Then Exit Sub
            Do While leftp >= 0
                If .vals(leftp) < lefttick Then Exit Sub
                leftp -= dd
            Loop
            If myd.dat.wrapped Then
                leftp += CInt(d.dat.cpacketmax \ d.dat.cconv)
                Do While leftp >= 0
                    If .vals(leftp) < lefttick Then Exit Sub
                    leftp -= dd
                Loop
            Else
                ' For example, with stride 4 and leftp 2, the loop stops at -2 and this step
                ' brings it back to 2.
                leftp += dd
            End If
        End With
    End Sub


    ''' <summary>
    ''' Fills forx from timestamped packets, holding each channel's value until a newer packet's
    ''' time passes the pixel's time. Returns False when the packet stride is 0 or anything throws.
    ''' </summary>
    Public Function timestamp() As Boolean
        Dim i As Integer, j As Integer, r As Integer, bo(), vo() As Integer
        Dim tleft As Integer, pleft As Integer

        Try
            If d.dat.intspacket = 0 Then Return False
            If plots(0).grid.Width \ 2 <> numpts Then numpts = plots(0).grid.Width \ 2
            ' The window length in ticks: timescale 0.1 gives tt 1000, and the left edge is
            ' extd.endms minus that.
            Dim tt As Long = CInt(timescale * 10 * 1000)
            Dim lefttick As Long = extd.endms - tt
            pleft = myd.dat.nowintidx - 1
            i = pleft
            findlefts(i, lefttick)
            ReDim vo(ch.Count), bo(ch.Count)
            j = 0
            For Each g As graphCh In ch
                ' i indexes the word compared with ticks in each packet, and each channel's value
                ' sits at i + bo(j) in the same packet.
                bo(j) = g.ext.boffset - (d.dat.intspacket - 1)
                vo(j) = myd.dat.vals(i + bo(j))
                j += 1
            Next
            j -= 1
            rightx = plots(0).grid.Width - 1
            ' The first packet's place in the window sets leftx, so data that starts late leaves
            ' the left pixels unfilled.
            r = CInt((myd.dat.vals(i) - lefttick) / tt * rightx)
            leftx = Math.Max(0, r)
            xl = rightx - leftx
            i += d.dat.intspacket
            For x As Integer = leftx To rightx
                tleft = lefttick + x / rightx * tt   'time at pixel x
                For k As Integer = 0 To j
                    ch(k).forx(x) = vo(k)
                Next
                ' Packets are consumed up to the pixel's time but never past pleft, the newest
                ' packet.
                Do While myd.dat.vals(i) < tleft And i <> pleft
                    i += d.dat.intspacket
                    For k As Integer = 0 To j
                        vo(k) = myd.dat.vals(i + bo(k))
                    Next
                Loop
            Next
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ' Sets nowcidx from intervals, works with wrapping
    ' Determines rightx and leftcidx;
    Public Function initLoop() As Boolean
        Dim n As Integer
        Dim cpackdiff As Long
        Dim g As graphCh

        If numch = 0 Then Return False
        If plots.Count = 0 Then Return False

        ' Assigning the scale to itself reruns the setter, refreshing timePixel, cpacketsperpixel
        ' and Coffset; numpts is refreshed only after this, further down.
        timescale = timescale

        ' Outside dso mode a single-shot capture keeps the traces already filled.
        If extd.mode <> ExtData.modeE.dso AndAlso extd.singleshot Then Return True ' singleshot mode. 

        If extd.ts Then
            Return timestamp()
        End If

        Try
            If plots(0).grid.Width <> numpts Then numpts = plots(0).grid.Width

            For Each g In ch
                If maxp >= g.forx.Length Then
                    g.forx = New Double(maxp) {}
                End If

            Next

            If ch.Count > 0 AndAlso ch(0).ext.isframe Then
                Dim samplesperpacket As Double, fidx As Double
                ' Input samples per pixel: 1000 frame samples over 500 pixels, with the screen
                ' spanning the whole frame, gives 2; a screen half the frame gives 1.
                samplesperpacket = d.cfg.framesamples / (numpts + 1)
                samplesperpacket *= (timeScreen / extd.timeFrame)
                fidx = tr.getFrameTrigger(ch(tr.source), samplesperpacket)


                If extd.timeFrame = 0 Then   'nothing being plotted.
                    leftx = 0 : rightx = 0 : xl = 0
                    Return True
                End If

                Try
                    ' A negative offset moves the trace right: -2.5ms on a 10ms screen of 500
                    ' pixels gives leftx 125. A positive offset gives a negative leftx, which
                    ' becomes a later start sample fidx.
                    leftx = CInt(-timeoffset / (timeScreen) * numpts) 'being timeDiv * divCount
                    If leftx < 0 Then
                        fidx = fidx - leftx * samplesperpacket
                        leftx = 0
                    End If
                    If leftx >= numpts Then
                        leftx = 0 : rightx = 0 : xl = 0
                        Return True
                    End If
                    ' The right edge stops where the frame's samples run out.
                    rightx = Math.Min(numpts, CInt((d.cfg.framesamples - fidx) / samplesperpacket))
                    ' When the trigger index is before the frame start, the trace is shifted right
                    ' by that many pixels and sampling starts at sample 0.
                    If fidx < 0 Then  ' sets the zero point as normal, even though offset can be in the future
                        leftx -= CInt(fidx / samplesperpacket)
                        fidx = 0
                    End If
                    If rightx <= leftx Then rightx = leftx : xl = 0 : Return True
                    xl = rightx - leftx
                Catch
                    leftx = 0
                    rightx = 0
                    xl = 0
                    Return True
                End Try

                For Each g In ch
                    fillArrayFrame(g, samplesperpacket, fidx)
                Next
                Return True
            End If
            ' Milliseconds since the last graph pass; a screen span shorter than this, or reading
            ' from a file, takes nowcidx directly from nowintidx.
            n = System.DateTime.Now.Subtract(extd.grlastgraphed).TotalMilliseconds
            If myd.dat.intspacket = 0 Or cpacketsperpixel = 0 Then Return False
            cpackdiff = 0
            extd.grlastgraphed = System.DateTime.Now

            If (timeScreen * 1000) < n OrElse extd.infile Then
                'We have a big window or haven't been running for very long
                myd.dat.nowcidx = CLng(myd.dat.nowintidx / myd.dat.intspacket * myd.dat.cconv)
            Else
                ' Correctly adjust where 'now' is relative to the phase delay between the devices
                cpackdiff = CLng(myd.dat.nowintidx / d.dat.intspacket - d.dat.nowcidx / d.dat.cconv)
                If Math.Abs(cpackdiff) > myd.dat.maxalignedbidx / d.dat.intspacket / 2 Then
                    cpackdiff = CLng((myd.dat.nowintidx + myd.dat.maxalignedbidx) / d.dat.intspacket - d.dat.nowcidx / d.dat.cconv)
                End If
                If cpackdiff <> 0 Then
                    ' The difference is turned into whole pixels minus one, and d.dat.nowcidx only
                    ' moves forward, wrapping past cpacketmax.
                    cpackdiff = cpackdiff * d.dat.cconv / cpacketsperpixel - 1
                End If
                If cpackdiff > 0 Then
                    d.dat.nowcidx += cpackdiff * cpacketsperpixel
                End If
                If d.dat.nowcidx > d.dat.cpacketmax Then d.dat.nowcidx -= d.dat.cpacketmax

            End If

            ' at this point, myd.dat.nowcidx points to where the 'now' packet is, but the phase in
            ' between the intervals.

            leftx = 0
            ' The left edge is numpts pixels of packets before now, moved by Coffset; with an
            ' active trigger the search starts from d.dat.nowcidx.
            If tr.isactive Then
                leftcidx = d.dat.nowcidx + Coffset - numpts * cpacketsperpixel
                tr.getValTrigger(leftcidx, cpacketsperpixel, numpts)
                leftcidx = leftcidx + Coffset
            Else
                leftcidx = myd.dat.nowcidx + Coffset - numpts * cpacketsperpixel
            End If
            If leftcidx < 0 Then
                ' not big enough graph
                If myd.dat.wrapped Then
                    leftcidx += CLng(d.dat.cpacketmax)
                    If leftcidx < 0 Then
                        ' Even after the wrap the start is still negative, so the buffer is
                        ' shorter than the screen and only its last cpacketmax \ cpacketsperpixel
                        ' pixels are drawn.
                        leftx = CInt(numpts - d.dat.cpacketmax \ cpacketsperpixel)
                        leftcidx += (leftx + 1) * cpacketsperpixel
                    End If
                Else
                    ' not wrapped to start on the left screen
                    leftx = CInt(Math.Min((-leftcidx) \ cpacketsperpixel, CLng(numpts)))
                    leftcidx += (leftx + 1) * cpacketsperpixel
                    If leftcidx < 0 Then leftcidx = 0
                End If
            End If
            If myd.dat.wrapped Then
                rightx = numpts
            Else
                ' Without wrapping the trace ends at the newest packet instead of the screen edge.
                rightx = Math.Min(leftx + CInt((myd.dat.nowcidx - leftcidx) \ cpacketsperpixel), numpts)
            End If

            For Each g In ch
                fillArrayStream(g, leftcidx)
            Next

            xl = rightx - leftx
            ' xl is kept at 1 or more, so doStats and the cycle search always see a window.
            If xl <= 0 Then xl = 1
        Catch ex As Exception
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Shifts the time offset by a drag of px pixels; px 10 at 20µs per pixel moves it 200µs
    ''' earlier.
    ''' </summary>
    Public Sub moveScroll(ByVal px As Integer)
        If px = 0 Then Exit Sub

        ' Dragging right moves the offset earlier. In dso mode it is kept between zero and one
        ' screen.
        timeoffset -= (px * timePixel)
        If extd.mode = ExtData.modeE.dso Then
            If timeoffset < 0 Then timeoffset = 0
            ' In dso mode the offset is clamped to between 0 and ten divisions.
            If timeoffset > (timeDiv * 10) Then timeoffset = timeDiv * 10
        End If
    End Sub



    '//////////////////  Functions for drawing traces as opposed to numbers

    ' Cycles through the sample array -- assumes a fixed sample for each bulk pixel
    ' Fills the vs array with the samples, returns the delta in microseconds between each of the samples
    Public Function getSamples(ByVal ch As extch, ByVal vs() As Double, ByVal nn As Integer) As Double
        ' Writes nn + 1 samples into vs(0) to vs(nn). Frame channels step through the frame buffer
        ' by framesamples / nn and return twice extd.timeFrame. Data and decode channels step back
        ' from now by cpacketsperpixel per sample and return nn * timePixel * 2.
        Dim ti As Double = 1, tf As Double = 0
        Dim zi As Long, dt As Double
        Dim li As Integer, i As Integer
        dt = d.cfg.framesamples / nn
        With ch
            If .type = extch.typeE.frame Then  'Frame DAC capture
                For i = 0 To nn
                    vs(i) = .div(extd.qsdata(Math.Floor(tf)))
                    tf += dt
                Next
                Return extd.timeFrame * 2
            ElseIf .isframe Then
                For i = 0 To nn
                    li = extd.qsdata(Math.Floor(tf))
                    vs(i) = .div(.decode(li))
                    tf += dt
                Next
                Return extd.timeFrame * 2
            ElseIf .type = extch.typeE.decode Then
                ' The start is nn pixels of packets before now, floored at 0, and wraps past
                ' cpacketmax as it advances.
                zi = Math.Max(0, d.dat.nowcidx - nn * cpacketsperpixel)
                For i = 0 To nn
                    li = myd.dat.vals(CInt(zi \ d.dat.cconv) * d.dat.intspacket + .decCh.boffset)
                    vs(i) = .div(.decode(li))
                    zi += cpacketsperpixel
                    If zi > d.dat.cpacketmax Then zi -= d.dat.cpacketmax
                Next
                Return nn * timePixel * 2
            ElseIf .type = extch.typeE.data Then
                zi = Math.Max(0, d.dat.nowcidx - nn * cpacketsperpixel)
                For i = 0 To nn
                    vs(i) = .div(myd.dat.vals(CInt(zi \ d.dat.cconv) * d.dat.intspacket + .boffset))
                    zi += cpacketsperpixel
                    If zi > d.dat.cpacketmax Then zi -= d.dat.cpacketmax
                Next
                Return nn * timePixel * 2
            Else
                ' Other channel types fill vs with li, which is still 0 here, and return ti, which
                ' is 1.
                tf = 0
                dt = 0
                For i = 0 To nn
                    vs(i) = li
                Next
            End If
        End With
        Return ti
    End Function


    ''' <summary>
    ''' Fills forx from the captured frame, starting at sample fidx and advancing skip samples per
    ''' pixel; filling stops once the frame's samples run out, leaving later pixels untouched.
    ''' </summary>
    Public Sub fillArrayFrame(ByVal ch As graphCh, ByVal skip As Double, ByVal fidx As Double)
        Dim tval As Double = fidx, xval As Double
        Dim j As Integer, t As Integer
        Dim p1, p2 As Double
        Try
            With ch
                If .ext.type = extch.typeE.frame Then  'Dac quick sample
                    For j = leftx To rightx
                        If fidx > d.cfg.framesamples Then Exit For
                        .forx(j) = .ext.div(extd.qsdata(Math.Floor(fidx)))
                        fidx += skip
                    Next
                ElseIf .ext.isframe Then
                    For j = leftx To rightx
                        If fidx + 1 > d.cfg.framesamples Then Exit For
                        ' Linear interpolation between neighbouring samples: fidx 10.25 gives 0.75
                        ' of sample 10 plus 0.25 of sample 11.
                        t = Math.Floor(fidx)
                        p2 = fidx - t
                        p1 = .ext.decode(extd.qsdata(t)) * (1 - p2) + p2 * .ext.decode(extd.qsdata(t + 1))
                        .forx(j) = .ext.div(p1)
                        fidx += skip
                    Next
                    ' With acdc=first the value at the middle pixel is subtracted from the whole
                    ' trace.
                    If .ext.acdcMode = extch.couplinge.first Then
                        ' tval kept the starting index, so this second pass covers the same pixels
                        ' as the fill.
                        xval = .forx((leftx + rightx) \ 2)
                        fidx = tval
                        For j = leftx To rightx
                            If fidx > d.cfg.framesamples Then Exit For
                            .forx(j) -= xval
                            fidx += skip
                        Next
                    End If
                Else
                    ' Non-frame channels are drawn as a flat line at their current value.
                    xval = .ext.getdbl
                    For j = leftx To rightx
                        .forx(j) = xval
                    Next
                End If
            End With
        Catch ex As Exception
            Throw New wdgtex("Problem filling array", Me, ex)
        End Try
    End Sub

    ' Fill the forx array with data from the uart
    Public Sub fillArrayStream(ByVal ch As graphCh, ByVal lidx As Long)
        ' lidx is ByVal, so each channel starts from the same leftcidx. Each pixel reads the word
        ' at lidx \ cconv times intspacket plus the channel's offset, then advances by
        ' cpacketsperpixel and wraps past cpacketmax.
        Dim val As Double, ll As Double, x As Integer
        Try
            With ch
                Select Case .ext.type
                    Case extch.typeE.data, extch.typeE.frame  ' uart
                        ' Channels with base -2 convert their stored words with extd.fromfloat
                        ' before scaling.
                        If .ext.base = -2 Then
                            For x = leftx To rightx
                                val = extd.fromfloat(myd.dat.vals(CInt(lidx \ d.dat.cconv) * d.dat.intspacket + .ext.boffset))
                                .forx(x) = .ext.div(val)
                                lidx += cpacketsperpixel
                                If lidx > d.dat.cpacketmax Then lidx -= d.dat.cpacketmax
                            Next
                        Else
                            For x = leftx To rightx
                                val = myd.dat.vals(CInt(lidx \ myd.dat.cconv) * myd.dat.intspacket + .ext.boffset)
                                .forx(x) = .ext.div(val)
                                lidx += cpacketsperpixel
                                If lidx > myd.dat.cpacketmax Then lidx -= myd.dat.cpacketmax
                            Next
                        End If

                    Case extch.typeE.control	' display only.
                        val = .ext.getdbl
                        For x = leftx To rightx
                            .forx(x) = val
                        Next

                    Case extch.typeE.decode  ' bits.
                        For x = leftx To rightx
                            ' Decode channels read the word of their decCh source and take their
                            ' value from it through decode.
                            ll = myd.dat.vals(CInt(lidx \ d.dat.cconv) * d.dat.intspacket + .ext.decCh.boffset)
                            .forx(x) = .ext.div(.ext.decode(CInt(ll)))
                            lidx += cpacketsperpixel
                            If lidx > d.dat.cpacketmax Then lidx -= d.dat.cpacketmax
                        Next
                End Select

            End With
        Catch ex As Exception
            Throw New wdgtex("Problem filling array2", Me, ex)
        End Try
    End Sub

End Class
