' Defines the base widget for a drawn control surface: a tree of wc nodes that keeps its geometry
' both relative to its parent and in screen pixels, stores itself as XML, binds a displayed value
' to get/set delegates, and paints and hit-tests its children recursively. fromXML reads the
' common attributes, binds the variable, then calls _fromXML, which builds each child element and
' recurses into it. layoutwithcfg runs after loading, since parselabel needs labelstr, graphVar
' and mygraph already set; it applies any config entry, lays out, and recurses. Painting runs
' _Paintimg to _Paint to each child's _Paintimg, with a second foreground pass through _PaintF.
' The empty Overridable hooks are meant to be overridden by widget subclasses.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Xml


'widget control

Partial Public Class wc
    Public name As String
    Public group As String
    Public type As String 'eg dial, text etc
    Public hide As Boolean
    ''' <summary>
    ''' Only widgets created with this flag True are collected by findcontainer.
    ''' </summary>
    Private fertile As Boolean

    ''' <summary>
    ''' Set by fromXML when a non-null graph is passed; assignVarFunc searches its act list and
    ''' parselabel reads its channels.
    ''' </summary>
    Public mygraph As graphV
    Public myplot As baseGraphV

    Public labels() As String
    Public varp As Integer
    Public req As String
    ''' <summary>
    ''' Starts at -1 from the constructor and is set from a ".n" suffix in assignVarFunc; parselabel
    ''' uses it only while it is below mygraph.numch.
    ''' </summary>
    Public graphVar As Integer 'variable if part of a plot
    Public vvarp As Integer

    ''' <summary>
    ''' Until assignVarFunc rebinds them, reads and writes go to this widget's own value field
    ''' through getV and setV.
    ''' </summary>
    Public getFunc As doGet = New doGet(AddressOf getV)
    Public setFunc As doSet = New doSet(AddressOf setV)

    'properties
    Public labelstr As String
    ''' <summary>
    ''' Numeric values kept parallel to labels, index for index, by parselabel.
    ''' </summary>
    Public labv() As Double
    ''' <summary>
    ''' Image names split from the "images" attribute; their count becomes nparts.
    ''' </summary>
    Public partsfn() As String
    Public bgndf As String
    Public color2 As Color
    Public colorP As Color
    Public bgndcol As Color
    Public templatexml As String
    Public varname As String
    Private var As Integer
    ''' <summary>
    ''' Recorded from the source element in fromXML so getxml can find the text this widget was read
    ''' from.
    ''' </summary>
    Private xline, xpos As Integer 'line, position, for starting xml
    ''' <summary>
    ''' labelmode holds these as an Integer; toXML writes the name only when it is above 0, so
    ''' direct is the default.
    ''' </summary>
    Enum lmode
        direct
        scale
        unitscale
    End Enum
    Private labelmode As Integer
    Private myact As String
    Private tttext As String
    Public align As StringFormat
    Public br As SolidBrush
    Public npts As Integer
    Public nparts As Integer
    Public nlabels As Integer

    Public parts() As Image
    Private bgnd As Image
    Private imgFront As Boolean
    Private boundvar As Boolean
    Private ishorz As Boolean
    ''' <summary>
    ''' Stays Nothing until addchild runs, so every recursive method checks it first.
    ''' </summary>
    Public WithEvents gChild As List(Of wc) 'allows new greaters to be passed
    Public cfg() As String
    ''' <summary>
    ''' The constructor sets maxV to 100 and minV keeps its default 0; toXML omits "range" for
    ''' exactly that pair.
    ''' </summary>
    Public minV, maxV As Double

    ''' <summary>
    ''' scrP and relP hold npts points each; relP is the stored form and scrP is derived from it by
    ''' dopoints, or the reverse by PtFromScreen.
    ''' </summary>
    Public scrP() As Point
    Public relP() As PointF
    Public scrR As Rectangle
    Public relR As RectangleF
    Public parent As wc

    Private scaler As Double
    Public fontP, fontr As Font, value As Integer

    Private varhasch As Boolean
    ''' <summary>
    ''' Created only when the constructor gets newAct True, and addFunc needs it to exist.
    ''' </summary>
    Private act As List(Of var2action)
    Public aspect As Boolean 'fixed aspect ratio
    Public scrScale As PointF
    Public relScale As PointF

    ''' <summary>
    ''' Negative codes passed in moveres; point handles use pts - i, so point 0 gives -16390 and
    ''' point 2 gives -16392.
    ''' </summary>
    Enum hm
        none = -16386
        arrow = -16384
        resize = -16385
        pts = -16390
        move = -16389
    End Enum
    ''' <summary>
    ''' Depth-first. A fertile widget that contains loc is put at the front of the list and one that
    ''' does not goes to the back. A nested container therefore ends up ahead of its parent: if root
    ''' and child both contain loc, the list becomes [child, root].
    ''' </summary>
    Public Sub findcontainer(ByRef stp As List(Of wc), ByVal loc As Point)
        If fertile Then
            If scrR.Contains(loc) Then
                stp.Insert(0, Me)
            Else
                stp.Add(Me)
            End If
        End If
        If Not gChild Is Nothing Then
            For Each f As wc In gChild
                f.findcontainer(stp, loc)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Mode 0 gives a Boolean, 1 an Integer, 2 a Double, and any other mode a String; the overloads
    ''' below follow the same scheme for each input type.
    ''' </summary>
    Public Function modeRet(ByVal md As Integer, ByVal v As Integer) As Object
        'returns value based on mode
        Select Case md
            Case 0
                Return (v = 1)
            Case 1
                Return v
            Case 2
                Return CDbl(v)
            Case Else
                Return v.ToString
        End Select
    End Function
    Public Function modeRet(ByVal md As Integer, ByVal v As Double) As Object
        'returns value based on mode
        Select Case md
            Case 0
                Return (v = 1)
            Case 1 'if was getting unscaled...
                ' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4.
                Return CInt(v)
            Case 2
                Return v
            Case Else 'to string
                ' Rounded to three decimals first, so 1.23456 becomes "1.235".
                Return Math.Round(v, 3).ToString
        End Select
    End Function
    Public Function modeRet(ByVal md As Integer, ByVal v As String) As Object
        'returns value based on mode
        Select Case md
            Case 0
                ' Only the exact string "1" counts as true.
                Return (v = "1")
            Case 1
                Return vali(v)
            Case 2
                Return val(v)
            Case Else 'to string
                Return v
        End Select
    End Function
    Public Function modeRet(ByVal md As Integer, ByVal v As Boolean) As Object
        'returns value based on mode
        Select Case md
            Case 0
                Return v
            Case 1
                ' A VB True converts to -1, so negating it gives 1; False gives 0.
                Return -CInt(v)
            Case 2
                Return -CInt(v)
            Case Else
                Return (-CInt(v)).ToString
        End Select
    End Function
    Public Overrides Function ToString() As String
        Return String.Format("{0}, a {1} @({2},{3})", name, type, scrR.X, scrR.Y)
    End Function
    ''' <summary>
    ''' xscale is pixels per unit, with cntPdiv*10 units spanning w pixels, and xoffset puts cntmid
    ''' at mid. Example: w 500, cntPdiv 5 gives xscale 10; with cntmid 20 and mid 250, xoffset is
    ''' 250 - 200 = 50.
    ''' </summary>
    Public Sub getxfactors(ByRef xoffset As Double, ByRef xscale As Double, ByVal w As Integer, ByVal mid As Integer, ByVal ch As graphCh)
        xscale = w / ch.cntPdiv / 10
        xoffset = mid - ch.cntmid * xscale
    End Sub
    ''' <summary>
    ''' Fills a box the measured size of the text with mbrush(mn). The text is drawn in white when
    ''' mcolors(mn) has brightness under 0.7 and in br otherwise, so it stays readable on dark
    ''' fills.
    ''' </summary>
    Public Function drawst(ByVal tgfx As Graphics, ByVal s As String, ByVal p As Point, ByVal mn As Integer) As Integer
        'like drawst below but also draws a label
        'returns width for use in positioning other labels
        If s Is Nothing Then
            Return 0
        End If
        Dim sz As SizeF = tgfx.MeasureString(s, fontP) 'calc position of next label
        tgfx.FillRectangle(mbrush(mn), p.X, p.Y, CInt(sz.Width), CInt(sz.Height))
        If Not s Is Nothing Then
            If mcolors(mn).GetBrightness < 0.7 Then
                tgfx.DrawString(s, fontP, Brushes.White, p)
            Else
                tgfx.DrawString(s, fontP, br, p)
            End If
        End If
        Return CInt(sz.Width)
    End Function
    Public Sub drawst(ByVal tgfx As Graphics, ByVal s As String, ByVal p As Point)
        If s Is Nothing Then
            Exit Sub
        End If
        tgfx.DrawString(s, fontP, br, p)
    End Sub
    ''' <summary>
    ''' act is created only when newAct is True; maxV and graphVar get their non-zero defaults here.
    ''' </summary>
    Public Sub New(Optional ByVal _type As String = "widget", Optional ByVal _group As String = "other", Optional ByVal _myact As String = "Click to ", Optional ByVal _fertile As Boolean = False, Optional ByVal newAct As Boolean = False)
        If newAct Then
            act = New List(Of var2action)
        End If
        group = _group
        type = _type
        myact = _myact
        fertile = _fertile
        tttext = ""
        maxV = 100
        graphVar = -1
    End Sub
    ''' <summary>
    ''' Disposes the part images, ignoring any error, then tears down each child recursively and
    ''' drops the child list.
    ''' </summary>
    Public Overridable Sub _del()
        Try
            If nparts > 0 Then
                For i = 0 To nparts - 1
                    If Not parts(i) Is Nothing Then
                        parts(i).Dispose()
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        If gChild Is Nothing Then
            Exit Sub
        End If
        For Each c As wc In gChild
            c._del()
        Next
        gChild = Nothing
    End Sub
    ''' <summary>
    ''' Creates the child list on first use and links the child back through parent.
    ''' </summary>
    Public Sub addchild(ByVal c As wc)
        If gChild Is Nothing Then
            gChild = New List(Of wc)
        End If
        gChild.Add(c)
        c.parent = Me
    End Sub

    ''' <summary>
    ''' Inverse of rel2scr: (scr - offset) / scale. Example: scr (150,80), offset (100,50), scale
    ''' (2,3) gives (25,10); rel2scr maps it back with CInt rounding.
    ''' </summary>
    Public Function scr2rel(ByVal scr As Point, ByVal offset As Point, ByVal scale As PointF) As PointF
        Return New PointF((scr.X - offset.X) / scale.X, (scr.Y - offset.Y) / scale.Y)
    End Function
    Public Function rel2scr(ByVal rel As PointF, ByVal offset As Point, ByVal scale As PointF) As Point
        Return New Point(offset.X + CInt(scale.X * rel.X), offset.Y + CInt(scale.Y * rel.Y))
    End Function
    ''' <summary>
    ''' Used after point handles move on screen: relP is recomputed from scrP against scrR and
    ''' scrScale before the widget is regenerated and extd.bigr is set.
    ''' </summary>
    Public Sub PtFromScreen()
        For i = 0 To npts - 1
            relP(i) = scr2rel(scrP(i), scrR.Location, scrScale)
        Next
        _ToScreen(extd.scrr, True) 'to regen
        extd.bigr = True
    End Sub
    ''' <summary>
    ''' The base only recurses into the children and always returns False; recurse False stops the
    ''' descent at this level.
    ''' </summary>
    Public Overridable Function _updateRect(ByVal clip As System.Drawing.Rectangle, Optional ByVal recurse As Boolean = True) As Boolean
        If gChild Is Nothing Or Not recurse Then
            Return False
        End If
        For Each c As wc In gChild
            c._updateRect(clip, True)
        Next
        Return False
    End Function
    Public Overridable Function getSizes() As Size()
        Return Nothing
    End Function
    Public Function pcmb(ByVal s As String, ByVal s1 As String) As String
        Return Path.Combine(s, s1)
    End Function
    ''' <summary>
    ''' A leading "\" names an image under extd.visdir: the rest is split on backslashes and
    ''' rejoined with the platform separator. The loaded image is cached in extd.picCache under the
    ''' original string, and a clone is returned so the caller owns and can dispose it. Otherwise
    ''' the method only sets r True when the string starts with "(" and returns Nothing. An empty
    ''' string returns Nothing and leaves r untouched.
    ''' </summary>
    Public Function getimg(ByVal s As String, ByRef r As Boolean) As Image
        If s = "" Then
            Return Nothing
        End If
        If s(0) = "\" Then 'image directory
            If Not extd.picCache.ContainsKey(s) Then
                Dim t As String = joind(split(s.Substring(1), "\"), CStr(System.IO.Path.DirectorySeparatorChar))
                t = pcmb(extd.visdir, t)
                Dim ntile As Image = Image.FromFile(t)
                extd.picCache(s) = ntile
                Return CType(ntile.Clone, Image)
            Else
                Return CType(extd.picCache(s).Clone, Image)
            End If
        End If
        If s(0) = "(" Then
            r = True
        Else
            r = False
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Regenerates screen points from relative ones, the reverse of PtFromScreen.
    ''' </summary>
    Public Sub dopoints()
        For i = 0 To npts - 1
            scrP(i) = rel2scr(relP(i), scrR.Location, scrScale)
        Next
    End Sub
    Public Function getxml(ByRef st As Integer, ByRef ln As Integer) As String
        Return getxmlfromline(xline, st, ln)
    End Function
    ''' <summary>
    ''' The new bitmap is made before the old image is disposed. A null imgf paints bgndcol, either
    ''' as a rounded box whose radius is a quarter of the height or as a full clear. A given imgf is
    ''' stretched to newsz and then disposed, so callers must pass an image they own, such as
    ''' getimg's clone.
    ''' </summary>
    Public Sub doscaledimg(ByVal imgf As Image, ByVal r As Boolean, ByVal n As Integer, ByVal newsz As Size)
        'n<0: bgnd, else part
        Try
            Dim dimg As Image 'resized
            Dim xg As Graphics
            If n = -1 Then
                dimg = bgnd
                bgnd = New Bitmap(newsz.Width, newsz.Height)
                xg = Graphics.FromImage(bgnd)
            Else
                dimg = parts(n)
                parts(n) = New Bitmap(newsz.Width, newsz.Height)
                xg = Graphics.FromImage(parts(n))
            End If
            If Not dimg Is Nothing Then
                dimg.Dispose()
            End If
            If imgf Is Nothing Then
                If r Then
                    drawrr(xg, 0, 0, newsz.Width - 1, newsz.Height - 1, newsz.Height \ 4, bgndcol)
                Else
                    xg.Clear(bgndcol)
                End If
            Else
                xg.DrawImage(imgf, 0, 0, newsz.Width, newsz.Height)
                imgf.Dispose()
            End If
            xg.Dispose()
        Catch ex As Exception
            Throw New wdgtex("Problem resizing image", Me, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a closed path of four straight edges joined by corner arcs of diameter 2*radius,
    ''' fills it with c and outlines it in black. Example: doscaledimg with height 40 gives radius
    ''' 10 and 20-pixel corner arcs.
    ''' </summary>
    Private Sub drawrr(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal radius As Integer, ByVal c As Color)
        Dim gp As New GraphicsPath

        gp.StartFigure()
        gp.AddLine(x + radius, y, x + w - (radius * 2), y)
        gp.AddArc(x + w - (radius * 2), y, radius * 2, radius * 2, 270, 90)
        gp.AddLine(x + w, y + radius, x + w, y + h - (radius * 2))
        gp.AddArc(x + w - (radius * 2), y + h - (radius * 2), radius * 2, radius * 2, 0, 90)
        gp.AddLine(x + w - (radius * 2), y + h, x + radius, y + h)
        gp.AddArc(x, y + h - (radius * 2), radius * 2, radius * 2, 90, 90)
        gp.AddLine(x, y + h - (radius * 2), x, y + radius)
        gp.AddArc(x, y, radius * 2, radius * 2, 180, 90)
        gp.CloseFigure()
        Using b As New SolidBrush(c)
            g.FillPath(b, gp)
        End Using
        g.DrawPath(Pens.Black, gp)
        gp.Dispose()
    End Sub
    ''' <summary>
    ''' Outlines r with quarter arcs of diameter d at the corners; the straight edges are inset by
    ''' d\2 from each end.
    ''' </summary>
    Private Sub drawrr2(ByVal g As Graphics, ByVal r As Rectangle, ByVal d As Integer, ByVal p As Pen)
        g.DrawArc(p, r.X, r.Y, d, d, 180, 90)
        g.DrawLine(p, r.X + d \ 2, r.Y, r.X + r.Width - d \ 2, r.Y)
        g.DrawArc(p, r.X + r.Width - d, r.Y, d, d, 270, 90)
        g.DrawLine(p, r.X, r.Y + d \ 2, r.X, r.Y + r.Height - d \ 2)
        g.DrawLine(p, r.X + r.Width, r.Y + d \ 2, r.X + r.Width, r.Y + r.Height - d \ 2)
        g.DrawLine(p, r.X + d \ 2, r.Y + r.Height, r.X + r.Width - d \ 2, r.Y + r.Height)
        g.DrawArc(p, r.X, r.Y + r.Height - d, d, d, 90, 90)
        g.DrawArc(p, r.X + r.Width - d, r.Y + r.Height - d, d, d, 0, 90)
    End Sub
    ''' <summary>
    ''' Labels are parsed before the config entry for name is applied, the widget is laid out after
    ''' both, and then every child repeats the sequence. vpex errors pass through unchanged; any
    ''' other error is rewrapped with the config text for name.
    ''' </summary>
    Public Sub layoutwithcfg()
        Try
            parselabel()
            If d.cfg.hasEntry(name) Then
                _frcfg(d.cfg.getEntry(name))
            End If
        Catch ex As vpex
            Throw
        Catch ex As Exception
            Throw New vpcfgex("Configuration Problem with:" & d.cfg.cfgstring(name) & ":" & ex.Message)
        End Try
        _layout()
        If Not gChild Is Nothing Then
            For Each c As wc In gChild
                c.layoutwithcfg()
            Next
        End If
    End Sub
    ''' <summary>
    ''' Empty hook; subclasses override it to read their config entries.
    ''' </summary>
    Public Overridable Sub _frcfg(ByVal s As Dictionary(Of String, String))
    End Sub
    Public Overridable Sub _layout()
    End Sub
    ''' <summary>
    ''' The base passes name to each child and discards their results, returning Nothing.
    ''' </summary>
    Public Overridable Function _tocfg(name As String) As String
        If Not gChild Is Nothing Then
            For Each c As wc In gChild
                c._tocfg(name)
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Empty or Nothing values write no attribute, which keeps defaults out of the XML.
    ''' </summary>
    Public Sub value2XML(ByVal obj As xmlelement2, ByVal n As String, ByVal v As String)
        If v = "" Then
            Exit Sub
        End If
        obj.SetAttribute(n, v)
    End Sub
    Public Overridable Sub _toXML(ByVal obj As xmlelement2)
    End Sub
    ''' <summary>
    ''' Each child element is turned into a widget by newvisc from its element name. A creation
    ''' failure becomes an xmlEx carrying that element's line and position. The child is then loaded
    ''' with this widget's mygraph and myplot.
    ''' </summary>
    Public Overridable Sub _fromXML(elem As xmlelement2)
        If Not elem.HasChildNodes Then
            Exit Sub
        End If
        Dim nnode As xmlelement2
        Dim child As wc
        For Each nnode In elem.ChildNodes
            Try
                child = newvisc(Me, nnode.Name)
            Catch ex As Exception
                Throw New xmlEx(ex.Message, nnode.LineNumber, nnode.LinePosition, Nothing)
            End Try
            child.fromXML(nnode, mygraph, myplot, dosync)
        Next
    End Sub
    ''' <summary>
    ''' Copies every attribute of attr onto obj, replacing any attribute of the same name.
    ''' </summary>
    Public Sub setAttr(ByVal doc As xmldocument2, ByVal obj As xmlelement2, ByVal attr As xmlelement2)
        toXML(doc)
        For Each at As XmlAttribute In attr.Attributes
            obj.SetAttribute(at.Name, at.Value)
        Next
    End Sub
    ''' <summary>
    ''' Subclass attributes are written first by _toXML, then the common ones; most defaults are
    ''' skipped. A child whose rectangle differs from its parent's writes location scaled by the
    ''' parent's scrScale and size scaled by its own. A root writes its screen size directly. An
    ''' "edit" widget stores templatexml verbatim instead of its children.
    ''' </summary>
    Public Function toXML(ByVal dom As xmldocument2) As xmlelement2 'convert to xml
        Dim obj As xmlelement2 = dom.CreateElement(type)
        _toXML(obj)
        value2XML(obj, "name", name)
        value2XML(obj, "var", varname)
        value2XML(obj, "align", alignstr)
        value2XML(obj, "color", conv.color2str(colorP))
        value2XML(obj, "color2", conv.color2str(color2))
        value2XML(obj, "font", font2str(fontr))
        If aspect Then
            value2XML(obj, "aspect", "fixed")
        End If
        value2XML(obj, "bgnd", bgndfn)
        If ishorz Then
            value2XML(obj, "horz", "true")
        End If
        If hide Then
            value2XML(obj, "hide", "true")
        End If
        If req > "" Then
            value2XML(obj, "req", req)
        End If
        If value <> 0 Then
            value2XML(obj, "value", String.Format("{0}", value))
        End If
        If imgFront Then
            value2XML(obj, "imgfront", "True")
        End If
        If nparts > 0 Then
            value2XML(obj, "images", joind(partsfn, ","))
        End If
        If labelmode > 0 Then
            value2XML(obj, "labelmode", [Enum].GetName(GetType(lmode), labelmode))
        End If
        If Not cfg Is Nothing Then
            value2XML(obj, "cfg", joind(cfg, ","))
        End If
        If Not parent Is Nothing Then
            If parent.scrR <> scrR Then
                ' Example: relR.X 0.5 with parent scrScale.X 200 writes an x of 100.
                value2XML(obj, "location", String.Format("{0},{1}", CInt(relR.X * parent.scrScale.X), CInt(relR.Y * parent.scrScale.Y)))
                value2XML(obj, "size", String.Format("{0},{1}", CInt(relR.Width * scrScale.X), CInt(relR.Height * scrScale.Y)))
            End If
        Else
            value2XML(obj, "size", String.Format("{0},{1}", scrR.Width, scrR.Height))
        End If
        value2XML(obj, "points", ptsStr)
        If Not (minV = 0 And maxV = 100) Then
            value2XML(obj, "range", String.Format("{0},{1}", minV, maxV))
        End If
        value2XML(obj, "labels", labelstr)
        If type = "edit" Then
            obj.InnerXml = templatexml 'don't want to edit inside here (used in scope)
        Else
            If Not gChild Is Nothing Then
                For Each c As wc In gChild
                    obj.AppendChild(c.toXML(dom))
                Next
            End If
        End If
        Return obj
    End Function
    ''' <summary>
    ''' Order matters here. mygraph and myplot are set before assignVarFunc because it searches
    ''' their act lists, and var defaults to the first channel's boffset. _fromXML runs last, so
    ''' children receive this widget's graph and plot.
    ''' </summary>
    Public Sub fromXML(ByVal elem As xmlelement2, ByVal mld As vpwidget.graphV, ByVal mpl As vpwidget.baseGraphV, Optional ByVal doSync As Boolean = True)
        'create from xml given by elem
        Try
            xline = elem.LineNumber
            xpos = elem.LinePosition
            'set frame and set mygraph
            If Not mld Is Nothing Then
                mygraph = mld
                If mygraph.numch > 0 Then
                    var = mygraph.ch(0).ext.boffset
                End If
            End If
            If Not mpl Is Nothing Then
                myplot = mpl
            End If

            Dim t As String
            name = elem.GetAttribute("name")
            varname = elem.GetAttribute("var")
            If varname > "" Then
                assignVarFunc(varname)
            End If
            colorP = conv.str2color(elem.GetAttribute("color"))
            color2 = conv.str2color(elem.GetAttribute("color2"))
            br = New SolidBrush(colorP)
            fontr = str2font(elem.GetAttribute("font"))
            Dim pts As New List(Of Point)
            alignstr = elem.GetAttribute("align")
            value = pvali(elem.GetAttribute("value"))
            ishorz = (elem.GetAttribute("horz") = "true")
            aspect = (elem.GetAttribute("aspect") = "fixed")
            labelstr = elem.GetAttribute("labels")
            t = elem.GetAttribute("range")
            Dim resr As PointF
            If t > "" Then
                resr = getPointf(t)
                minV = resr.X
                maxV = resr.Y
            End If
            t = elem.GetAttribute("labelmode")
            If t > "" Then
                ' Enum.Parse matches the lmode names, so "unitscale" gives 2; any other text
                ' throws and is rewrapped below.
                labelmode = CInt([Enum].Parse(GetType(lmode), t))
            End If
            Dim loc As Point = getPoint(elem.GetAttribute("location"))
            ' Size is parsed as a Point and converted, so both attributes use the same "x,y" form.
            Dim sz As Size = CType(getPoint(elem.GetAttribute("size")), Size)
            relR = New Rectangle(loc, sz)
            t = elem.GetAttribute("scale")
            If t > "" Then
                relScale = getPointf(t)
            Else
                ' Without a "scale" attribute relScale is (1,1).
                relScale = New Point(1, 1)
            End If
            bgndfn = elem.GetAttribute("bgnd")
            t = elem.GetAttribute("hide")
            hide = (t = "true")
            req = elem.GetAttribute("req")
            t = elem.GetAttribute("images")
            If t > "" Then
                partsfn = t.Split(","c)
                nparts = partsfn.Length
                ' Only the array is sized here; the images themselves are loaded into parts
                ' elsewhere, by index.
                ReDim parts(0 To nparts - 1)
            End If
            t = elem.GetAttribute("cfg")
            If t > "" Then
                cfg = t.Split(","c)
            End If
            imgFront = False
            If elem.GetAttribute("imgfront") = "True" Then
                imgFront = True
            End If
            ptsStr = elem.GetAttribute("points")
            _fromXML(elem)
        Catch ex As vpex
            Throw
        Catch ex As Exception
            Throw New wdgtex("Problem reading xml", Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Setting the name also sets bgndcol. A "(" prefix parses the rest as a color, a "\" prefix
    ''' means an image and gives white, empty gives white, and anything else is parsed whole as a
    ''' color.
    ''' </summary>
    Public Property bgndfn() As String
        'strings with a ( are color
        'strings starting with \ are image files
        Get
            Return bgndf
        End Get
        Set(ByVal value As String)
            bgndf = value
            If bgndf > "" AndAlso bgndf(0) <> "\" Then
                If bgndf(0) = "(" Then
                    bgndcol = conv.str2color(bgndf.Substring(1))
                Else
                    bgndcol = conv.str2color(bgndf)
                End If
            Else
                bgndcol = Color.White
            End If
        End Set
    End Property
    ''' <summary>
    ''' Registers a named getter and setter with a tooltip suffix for assignVarFunc lookups.
    ''' </summary>
    Public Sub addFunc(ByVal varn As String, ByVal tt As String, ByVal gf As doGet, ByVal sf As doSet)
        act.Add(New var2action(varn, tt, gf, sf))
    End Sub
    ''' <summary>
    ''' A ".n" suffix sets graphVar, varp and vvarp to n and is removed, so "speed.2" searches for
    ''' "speed" with graphVar 2. The search checks myplot.act, then mygraph.act, then extd.act, and
    ''' the first name match binds the delegates and tooltip and returns. Otherwise a channel from
    ''' lookupInt binds readV/send, "$n" binds channel n directly, and anything else falls back to
    ''' this widget's own value.
    ''' </summary>
    Public Sub assignVarFunc(ByVal varn As String)
        'varn could be a triplet
        'var name, variable base, variable element
        'notused, var name, variable element
        Dim loc As Integer = varn.IndexOf(".")
        If loc <> -1 Then
            graphVar = vali(varn.Substring(loc + 1))
            varp = graphVar
            vvarp = varp
            varn = varn.Substring(0, loc)
        End If
        boundvar = True
        If Not myplot Is Nothing Then
            For Each act As var2action In myplot.act
                If act.varn = varn Then
                    getFunc = act.getF
                    setFunc = act.setF
                    tttext = myact & act.tt
                    Exit Sub
                End If
            Next
        End If
        If Not mygraph Is Nothing Then
            For Each act As var2action In mygraph.act
                If act.varn = varn Then
                    getFunc = act.getF
                    setFunc = act.setF
                    tttext = myact & act.tt
                    Exit Sub
                End If
            Next
        End If
        For Each act As var2action In extd.act
            If act.varn = varn Then
                getFunc = act.getF
                setFunc = act.setF
                tttext = myact & act.tt
                Exit Sub
            End If
        Next
        var = d.dat.lookupInt(varn)
        If var > -1 Then
            tttext = myact & "change Propeller variable: " & varn
            getFunc = New doGet(AddressOf readV)
            setFunc = New doSet(AddressOf send)
            varp = var
        ElseIf varn.StartsWith("$") And varn.Length > 1 Then
            var = vali(varn.Substring(1))
            getFunc = New doGet(AddressOf readV)
            setFunc = New doSet(AddressOf send)
            varp = var
        Else
            var = 0
            tttext = myact & "change variable: "
            getFunc = New doGet(AddressOf getV)
            setFunc = New doSet(AddressOf setV)
            varp = var
        End If
        ' Reached only on the fallback paths, and overwrites any vvarp taken from the suffix.
        vvarp = var
    End Sub

    ''' <summary>
    ''' Ignores varp and returns this widget's value converted by mode m.
    ''' </summary>
    Public Function getV(ByVal varp As Integer, ByVal m As Integer) As Object
        Return modeRet(m, value)
    End Function
    Public Function setV(ByVal varp As Integer, ByVal s As String) As Boolean
        value = vali(s)
    End Function
    ''' <summary>
    ''' Always returns zero in the requested form.
    ''' </summary>
    Public Function get0(ByVal varp As Integer, ByVal m As Integer) As Object
        Return modeRet(m, 0)
    End Function
    Public Function send(ByVal varp As Integer, ByVal s As String) As Boolean
        'send value to propeller
        'x = this+var
        If varp = -1 Then
            Return True
        End If
        ' In dso mode the main form must accept the value first. If it refuses, nothing goes to the
        ' channel.
        If extd.mode = ExtData.modeE.dso Then
            If Not extd.mainform.setv(varp, extd.str2val(s)) Then
                Return False
            End If
        End If
        ' The raw string goes to the channel that varp indexes.
        extd.sendStrToCh(d.dat.ch(varp), s)
        Return True
    End Function
    Public Function readV(ByVal varp As Integer, ByVal m As Integer) As Object
        Try

            ' Mode 3 on a channel whose base is -1 returns inbase(False). Every other case
            ' converts the channel's divided double through modeRet.
            If d.dat.ch(varp).base = -1 And m = 3 Then
                Return d.dat.ch(varp).inbase(False)
            End If
            Return modeRet(m, d.dat.ch(varp).div(d.dat.ch(varp).getdbl)) 'most others to string 
        Catch
            ' Any failure, such as a varp outside the channels, reads as an empty string.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Edit-mode overlay: blue bounds, the green extd.imgresize box, a red 10-pixel top strip
    ''' matching the move handle in _doMoveCtrl, and a numbered box for each point handle.
    ''' </summary>
    Public Sub drawActive(ByRef tgfx As Graphics)
        If Not extd.editing Then
            Exit Sub
        End If
        tgfx.DrawRectangle(Pens.Blue, scrR)
        tgfx.DrawRectangle(Pens.Green, extd.imgresize)
        Dim i As Integer
        tgfx.DrawRectangle(Pens.Red, New Rectangle(scrR.X, scrR.Y, scrR.Width, 10))
        For i = 0 To npts - 1
            tgfx.DrawRectangle(Pens.Blue, New Rectangle(scrP(i), clicksz))
            tgfx.DrawString(i.ToString, fontP, br, scrP(i))
        Next
    End Sub

    ''' <summary>
    ''' The base background pass paints each child through _Paintimg; _PaintF does the same for the
    ''' foreground pass through _PaintImgF.
    ''' </summary>
    Public Overridable Sub _Paint(ByVal tgfx As Graphics)
        If Not Me.gChild Is Nothing Then
            For Each c As wc In Me.gChild
                c._Paintimg(tgfx)
            Next
        End If
    End Sub
    Public Overridable Sub _PaintF(ByVal tgfx As Graphics)
        If Not Me.gChild Is Nothing Then
            For Each c As wc In Me.gChild
                c._PaintImgF(tgfx)
            Next
        End If
    End Sub
    ''' <summary>
    ''' During a big redraw in edit mode, widgets listed in extd.ctrll are skipped. bgnd is drawn
    ''' unscaled at scrR's corner, so it must already have been sized by doscaledimg. With imgFront
    ''' it is drawn after the children, on top of them.
    ''' </summary>
    Public Overridable Sub _Paintimg(ByVal tgfx As Graphics)
        Try
            If extd.bigr And extd.editing Then
                If extd.ctrll.Contains(Me) Then
                    Exit Sub
                End If
            End If

            If Not bgnd Is Nothing Then
                If imgFront Then
                    _Paint(tgfx)
                    tgfx.DrawImageUnscaled(bgnd, scrR.Location) 'draw background after child = front
                Else
                    tgfx.DrawImageUnscaled(bgnd, scrR.Location)
                    _Paint(tgfx)
                End If
            Else
                _Paint(tgfx)
            End If
        Catch vex As vpex
            Throw
        Catch ex As Exception
            Throw New wdgtex("PaintImg", Me, ex)
        End Try
    End Sub

    Public Overridable Sub _PaintImgF(ByVal tgfx As Graphics)
        _PaintF(tgfx)
    End Sub
    ''' <summary>
    ''' The anchor point and string format put the text just outside scrR on the side named by
    ''' align. With Near the text ends at the left edge, with Far it starts at the right edge.
    ''' Vertically, top puts the text above and bottom below, both centered; otherwise the text is
    ''' centered in the box.
    ''' </summary>
    Public Sub labelpos(ByVal tgfx As Graphics, ByVal s As String, Optional ByVal dobgnd As Boolean = False)
        Dim p As Point
        Dim sf As New StringFormat
        Select Case align.Alignment
            Case StringAlignment.Near 'left
                p = New Point(scrR.Left, scrR.Top + scrR.Height \ 2)
                sf.Alignment = StringAlignment.Far
                sf.LineAlignment = StringAlignment.Center
            Case StringAlignment.Far
                p = New Point(scrR.Right, scrR.Top + scrR.Height \ 2)
                sf.LineAlignment = StringAlignment.Center
            Case Else
                Select Case align.LineAlignment
                    Case StringAlignment.Near 'top
                        p = New Point(scrR.Left + scrR.Width \ 2, scrR.Top)
                        sf.LineAlignment = StringAlignment.Far
                        sf.Alignment = StringAlignment.Center
                    Case StringAlignment.Far
                        p = New Point(scrR.Left + scrR.Width \ 2, scrR.Bottom)
                        sf.Alignment = StringAlignment.Center
                    Case Else
                        p = New Point(scrR.Left + scrR.Width \ 2, scrR.Top + scrR.Height \ 2)
                        sf.LineAlignment = StringAlignment.Center
                End Select
        End Select
        If dobgnd Then
            Dim sz = tgfx.MeasureString(s, fontP, New Size(1000, 1000))
            ' The backing box is centered on p.X and starts at p.Y, using the color for varp, and
            ' is drawn only when mygraph has more than varp channels.
            If Not mygraph Is Nothing AndAlso mygraph.numch > varp Then
                tgfx.FillRectangle(mbrush(varp), p.X - sz.Width / 2, p.Y, sz.Width, sz.Height)
            End If
            tgfx.DrawString(s, fontP, br, p, sf)
        Else
            tgfx.DrawString(s, fontP, br, p, sf)
        End If
    End Sub

    ''' <summary>
    ''' Checked in priority order: point handles, returning hm.pts - i, then extd.imgresize for
    ''' resize, then the 10-pixel top strip for move. Nothing is returned when no handle is hit.
    ''' </summary>
    Public Overridable Function _doMoveCtrl(ByVal p As Point) As moveres
        'check if we are on a control region (polygon, etc)
        Dim rr As Rectangle
        For i = 0 To npts - 1 'let current index be a shape reference?
            rr = New Rectangle(scrP(i), clicksz)
            With rr
                If .Contains(p) Then
                    Return New moveres(Cursors.Hand, Me, hm.pts - i)
                End If
            End With
        Next
        If extd.imgresize.Contains(p) Then
            Return New moveres(Cursors.SizeNWSE, Me, hm.resize)
        End If
        With New Rectangle(scrR.X, scrR.Y, scrR.Width, 10)
            If .Contains(p) Then
                Return New moveres(Cursors.Hand, Me, hm.move)
            End If
        End With
        Return Nothing
    End Function
    ''' <summary>
    ''' This widget's own handles are checked only while editing and before any child's, so a parent
    ''' wins over children it overlaps. Among children the first hit in list order wins.
    ''' </summary>
    Public Overridable Function _doMove(ByVal p As Point) As moveres
        Dim res As moveres
        If extd.editing Then
            res = _doMoveCtrl(p)
            If Not res Is Nothing Then
                Return res
            End If
        End If
        If Not gChild Is Nothing Then
            For Each c As wc In gChild
                res = c._doMove(p)
                If Not res Is Nothing Then
                    Return res
                End If
            Next
        End If
        Return Nothing
    End Function
    Public Overridable Sub _doclick(ByVal p As Point)
    End Sub
    Public Overridable Sub _dopostclick(ByVal p As Point)
    End Sub
    Public Overridable Function _doDrag(ByVal cp As Point, ByVal curp As Point, ByVal difd As Size) As System.Windows.Forms.Cursor
        Return Cursors.Default
    End Function
    Public Overridable Sub _Keyboard(ByVal e As System.Windows.Forms.KeyEventArgs, ByVal click As Integer)
    End Sub
    Public Overridable Sub _KeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
    End Sub

    ''' <summary>
    ''' The getter writes relP scaled by scrScale as space-separated "x,y" pairs. The setter parses
    ''' such a string into relP and sizes scrP to match, leaving scrP for dopoints to fill. Example:
    ''' "10,20 30,40" gives npts 2. An empty string leaves the points unchanged.
    ''' </summary>
    Public Property ptsStr() As String
        Get
            Dim sb As New List(Of String)
            For i = 0 To npts - 1
                sb.Add(String.Format("{0},{1}", relP(i).X * scrScale.X, relP(i).Y * scrScale.Y))
            Next
            Return String.Join(" ", sb.ToArray)
        End Get
        Set(ByVal value As String)
            If value = "" Then
                Exit Property
            End If
            Dim str() As String = value.Split(" "c)
            npts = str.Length
            ReDim scrP(0 To npts - 1)
            ReDim relP(0 To npts - 1)
            For i = 0 To npts - 1
                relP(i) = getPoint(str(i))
            Next
        End Set
    End Property

    ''' <summary>
    ''' The getter returns "down" for vertical text, "" for Near/Near, and otherwise
    ''' "LineAlignment,Alignment" names. Setting "right" gives Near/Far, which reads back as
    ''' "Near,Far" and parses to the same values. Both "" and "left" keep the Near/Near defaults of
    ''' a new StringFormat.
    ''' </summary>
    Public Property alignstr As String
        Get
            If align.FormatFlags = Drawing.StringFormatFlags.DirectionVertical Then
                Return "down"
            End If
            If align.Alignment = StringAlignment.Near And align.LineAlignment = StringAlignment.Near Then
                Return ""
            End If
            Return [Enum].GetName(GetType(StringAlignment), align.LineAlignment) & "," & [Enum].GetName(GetType(StringAlignment), align.Alignment)
        End Get
        Set(value As String)
            align = New StringFormat
            Select Case value
                Case ""
                Case "left"
                Case "down"
                    align.FormatFlags = Drawing.StringFormatFlags.DirectionVertical
                    align.Alignment = StringAlignment.Center
                    align.LineAlignment = StringAlignment.Center
                Case "top"
                    align.Alignment = StringAlignment.Center
                Case "right"
                    align.Alignment = StringAlignment.Far
                Case "center"
                    align.Alignment = StringAlignment.Center
                    align.LineAlignment = StringAlignment.Center
                Case "bottom"
                    align.LineAlignment = StringAlignment.Far
                    align.Alignment = StringAlignment.Center
                Case Else 'maybe horz, vert
                    Dim parts() As String = value.Split(","c)
                    align.LineAlignment = CType([Enum].Parse(GetType(StringAlignment), parts(0)), StringAlignment)
                    align.Alignment = CType([Enum].Parse(GetType(StringAlignment), parts(1)), StringAlignment)
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Returns the tooltip text built by assignVarFunc; the coordinates are not used in the base.
    ''' </summary>
    Public Overridable Function gettooltip(ByVal x As Integer, ByVal y As Integer) As String
        Return tttext
    End Function
    ''' <summary>
    ''' nlabels is the highest index, one less than the count. Without a bound graph channel and a
    ''' non-direct mode, labv takes each entry's numeric value and the text stays as written. Bound
    ''' unitscale labels are formatted by the channel. Other modes multiply by sc and format to
    ''' three significant figures. An sc of 0 means 1, so "0,1,2" in scale mode gives labv 0, 1, 2.
    ''' </summary>
    Public Sub parselabel(Optional ByVal sc As Double = 0)
        If labelstr = "" Then
            Exit Sub
        End If
        Dim t() As String = labelstr.Split(","c)
        nlabels = t.Length - 1
        For i = 0 To nlabels
            t(i) = t(i).Trim
        Next
        ReDim labels(0 To nlabels)
        ReDim labv(0 To nlabels)
        Dim val As Double
        If graphVar > -1 AndAlso Not mygraph Is Nothing AndAlso graphVar < mygraph.numch AndAlso labelmode > 0 Then
            If boundvar AndAlso labelmode = lmode.unitscale Then
                Dim ch As extch = mygraph.ch(graphVar).ext
                ' With sc 0 the labels keep their values. Otherwise, outside dso mode, sc is divided
                ' by the middle label's value so that label shows sc. Example: labels "0,5,10"
                ' with sc 20 give sc 4 and labv 0, 20, 40.
                If sc = 0 Then
                    sc = 1
                ElseIf extd.mode <> ExtData.modeE.dso Then
                    sc = sc / extd.unsci(t(nlabels \ 2))
                End If
                For i = 0 To nlabels
                    val = extd.unsci(t(i)) * sc
                    labv(i) = val
                    labels(i) = ch.tostrn(labv(i))
                Next
            Else
                If sc = 0 Then sc = 1
                For i = 0 To nlabels
                    val = extd.unsci(t(i)) * sc
                    labv(i) = val
                    labels(i) = extd.sciString(val, "{0:G3}{1}", 3)
                Next
            End If
        Else
            For i = 0 To nlabels
                labv(i) = extd.unsci(t(i))
                labels(i) = t(i)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Example with the default 0 to 100 range: 150 gives 100 and -5 gives 0.
    ''' </summary>
    Protected Function limitval(ByVal vi As Double) As Double
        'limit value to min-max
        Return Math.Min(Math.Max(vi, minV), maxV)
    End Function
    ''' <summary>
    ''' Empty text gives the origin; otherwise at least two comma-separated fields are expected.
    ''' </summary>
    Public Function getPoint(ByVal s As String) As Point
        If s = "" Then
            Return New Point(0, 0)
        End If
        Dim t() As String = s.Split(","c)
        Return New Point(valci(t(0)), valci(t(1)))
    End Function
    Public Function getPointf(ByVal s As String) As PointF
        If s = "" Then
            Return New PointF(0, 0)
        End If
        Dim t() As String = s.Split(","c)
        Return New PointF(CSng(val(t(0))), CSng(val(t(1))))
    End Function
End Class
