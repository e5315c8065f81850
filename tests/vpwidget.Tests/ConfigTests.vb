Imports vpwidget.globals

Public Class ConfigTests
    Private ReadOnly lines() As String = {"title:demo", "start:main", "terminal:1",
        "var:sq,ramp(f=2*x+1,unit=V),st(string=8),flags(bits=[ctl[0..3],4rdy]),nib(decode=flags[4..7])",
        "var:lim(min=0,max=10,base=16,acdc=ac)",
        "dso:view=[sq,ramp],timescale=10ms"}

    <Fact>
    Public Sub ProcessBuildsChannelsAndGetcfgtextReadsBack()
        Dim dv = init(lines)
        Dim names = dv.dat.ch.ConvertAll(Function(c) c.name)
        Assert.Equal({"sq", "ramp", "st", "flags", "nib", "lim"}, names)
        With dv.dat.ch(1)
            Assert.Equal("V", .unit)
            ' div applies the formula, so with f = 2*x+1 the raw value 3 gives 2·3+1 = 7.
            Assert.Equal(7.0, .div(3))
        End With
        ' A string channel takes base -1 and its length as blength.
        Assert.Equal(-1, dv.dat.ch(2).base)
        Assert.Equal(8, dv.dat.ch(2).blength)
        ' Bit slot 4 holds bit 4, named rdy; the slots before it hold the group ctl[0..3].
        Assert.Equal(4, dv.dat.ch(3).bits.bitMap(4))
        Assert.Equal("rdy", dv.dat.ch(3).bits.bitName(4))
        ' Bits 4..7 of flags are decoded from 0xAB, giving 0xA.
        Assert.Equal(&HA, dv.dat.ch(4).decode(&HAB))
        Assert.Equal(extch.typeE.decode, CType(dv.dat.ch(4).type, extch.typeE))
        Assert.True(dv.dat.ch(5).ranged)
        Assert.Equal(extch.couplinge.ac, CType(dv.dat.ch(5).acdcMode, extch.couplinge))
        Assert.Equal("demo", dv.cfg.title)
        Assert.Equal(1, extd.termmode)

        ' The configuration is written back as text and processed again; the snapshots from before
        ' and after must be equal.
        Dim before = dv.cfg(dv)
        Dim text As String = dv.cfg.getcfgtext(dv, "main", Nothing, "{0}:{1}{2}")
        Dim again = init(vpwidget.globals.split(text, vpwidget.globals.vbCrLF))
        Assert.Equal(before, again.cfg(again))
        Assert.Equal("demo", again.cfg.title)
        Assert.Equal("main", again.cfg.cfgstring("start"))
        Assert.Equal("view=[sq,ramp],timescale=10ms", again.cfg.cfgstring("dso"))
        ' Replacing a key's list changes what cfgstring returns for that key.
        again.cfg.cfglist("dso") = New List(Of String) From {"view=sq"}
        Assert.Equal("view=sq", again.cfg.cfgstring("dso"))

        Dim dv2 = init("var:pwm(addr=64,sz=2),duty(addr=68,f=x/2,unit=%),txt(addr=72,base=-1)")
        Assert.Equal("5", dv2.dat.ch(0).inbase(5, False))
        text = dv2.cfg.getcfgtext(dv2, "main", Nothing, "{0}:{1}{2}")
        again = init(vpwidget.globals.split(text, vpwidget.globals.vbCrLF))
        Assert.Equal(dv2.cfg(dv2), again.cfg(again))

        ' a second device's channels and keys are its own, not the current device's
        init("var:a")
        Dim b As New hostDevice
        ' b is processed while another device is current. Its {heading} offset and flags decode
        ' must link to b's own channels.
        b.cfg.process(b, {"start:main", "var:heading,motor(f=2*x+{heading}),flags,nib(decode=flags[4..7])"})
        Assert.Same(b.dat.ch(0), b.dat.ch(1).replOffset)
        Assert.Same(b.dat.ch(2), b.dat.ch(3).decCh)
        Assert.Contains("var:heading,motor(f=2*x+{heading})", b.cfg.getcfgtext(b, "main", Nothing, "{0}:{1}{2}"))
    End Sub

    <Fact>
    Public Sub ArrayChannelSitsAfterTheVariables()
        Dim dv = init()
        Dim bo As Integer = 0
        ' Variables are placed after the array: channel a belongs to array 0 at boffset 2 and
        ' address 400, and a packet holds 3 ints.
        dv.dat.array(0).init(400, 2, 5, bo)
        dv.cfg.process(dv, {"var:a,b"})
        Assert.Equal(0, dv.dat.ch(0).arrayC)
        Assert.Equal(2, dv.dat.ch(0).boffset)
        Assert.Equal(400, dv.dat.ch(0).addr)
        Assert.Equal(3, dv.dat.intspacket)

        dv = init()
        dv.dat.array(0).init(&H300, 4, 7, bo)
        dv.dat.array(1).init(&H200, 3, 1, bo)
        dv.dat.array(2).init(&H400, 366, 2, bo)
        ' With three arrays set up, channel pins gets array 2, hex base, type 2 and frame form.
        dv.cfg.process(dv, {"var:buf,pins,t1,t2,t3"})
        With dv.dat.ch(1)
            Assert.Equal(2, .arrayC)
            Assert.Equal({16, 2}, {.base, .type})
            Assert.True(.isframe)
        End With

        ' a two-word variable leaves the words after it to generated channels
        dv = init()
        dv.cfg.varlen = 20
        ' With varlen 20, the string takes boffsets 1 and 2. The generated channels v1 and v2 fill
        ' the words from 3 on.
        dv.cfg.process(dv, {"var:a,s(string=8)"})
        Assert.Equal({"a", "s", "v1", "v2"}, dv.dat.ch.ConvertAll(Function(c) c.name))
        Assert.Equal({0, 1, 3, 4}, dv.dat.ch.ConvertAll(Function(c) c.boffset))
    End Sub

    <Theory>
    <InlineData("var sq", "separated by ':'")>
    <InlineData("var:x(base=7)", "base must be one of")>
    <InlineData("var:x(min=5,max=5)", "Min must be less than max")>
    <InlineData("var:x(f=2*y)", "Can't parse")>
    <InlineData("var:x(color=red)", "bad channel property")>
    <InlineData("dso:view", "Missing '='")>
    Public Sub BadConfigurationRaisesVpcfgex(line As String, msg As String)
        init()
        ' ThrowsAny accepts any vpex subtype, and IsType then requires vpcfgex exactly.
        Dim ex = Assert.ThrowsAny(Of vpex)(Sub() d.cfg.process(d, {line}))
        Assert.IsType(Of vpcfgex)(ex)
        Assert.Contains(msg, ex.Message)
    End Sub

    <Fact>
    Public Sub FormulasInvertForPlainInvertedAndUnsigned()
        Dim dv = init("var:p(f=0.5*x-3),i(f=10/x+1),u(f=u),k(f=-x/4)")
        For Each c As extch In dv.dat.ch
            ' mul must invert div to 9 decimal places for the linear, reciprocal, unsigned and
            ' negated forms.
            Assert.Equal(12.0, c.mul(c.div(12)), 9)
        Next
        ' The unsigned channel maps -5 to 5.
        Assert.Equal(5.0, dv.dat.ch(2).div(-5))
        Assert.Equal("0.5*x-3", dv.dat.ch(0).fstr)
        Assert.Equal("10/x+1", dv.dat.ch(1).fstr)
        Assert.Equal("u", dv.dat.ch(2).fstr)
        ' -x/4 is normalised and stored as "-0.25*x".
        Assert.Equal("-0.25*x", dv.dat.ch(3).fstr)

        dv = init("var:volume,gain(f=3*x+{volume}),loss(f=3*x-{volume})")
        ' replofmode is 0 when {volume} is added and 1 when it is subtracted.
        Assert.Equal({0, 1}, {dv.dat.ch(1).replofmode, dv.dat.ch(2).replofmode})
        Assert.Equal("3*x+{volume}", dv.dat.ch(1).fstr)
        Assert.Equal("3*x-{volume}", dv.dat.ch(2).fstr)
    End Sub

    <Fact>
    Public Sub DataLooksUpSendsAndRemovesDC()
        Dim dv = init("var:a(acdc=ac),b,c")
        Dim link As New linkT(dv, 0)
        dv.cfg.wirePacketLen = dv.dat.intspacket
        For p As Integer = 0 To 199
            ' Every packet gives channel a the value 0x1A = 26. doAC then sets a's offset to -26,
            ' so a's AC value reads 0, while b, being DC, keeps offset 0.
            dv.dat.vals(p * dv.dat.intspacket) = &H1A
        Next
        dv.dat.nowintidx = 199 * dv.dat.intspacket
        dv.dat.doAC()
        Assert.Equal(-26.0, dv.dat.ch(0).offset)
        Assert.Equal(0.0, dv.dat.ch(0).div(dv.dat.ch(0).getdbl))
        Assert.Equal(0.0, dv.dat.ch(1).offset)
        Assert.Equal(2, dv.dat.lookupInt("c"))
        Assert.Null(dv.dat.lookup("zz", False))
        Assert.Throws(Of Exception)(Function() dv.dat.lookup("zz"))
        dv.dat.send("c", 9)
        ' A send to an unknown name records nothing, so only the send to c is recorded.
        dv.dat.send("zz", 9)
        Assert.Equal(1, link.sent.Count)
        Assert.Equal({8, 9}, link.sent(0))
        dv.dat.nowcidx = 5000
        Assert.Equal(3, dv.dat.numSamples)

        ' channel scales and offsets stay as setScale computes them
        dv = init("var:k,z,sc(f={k}*x-{z}),dv(f=x/{k}),ndv(f=-x/{k})")
        dv.dat.vals(dv.dat.nowintidx) = 3
        dv.dat.vals(dv.dat.nowintidx + 1) = 7
        dv.dat.doAC()
        ' With k = 3 and z = 7: sc gives 3·10−7 = 23, dv gives 9/3 = 3, and ndv gives −3.
        Assert.Equal({23.0, 3.0, -3.0}, {dv.dat.ch(2).div(10), dv.dat.ch(3).div(9), dv.dat.ch(4).div(9)})

        ' an AC control channel's value stays out of the next AC channel's mean
        dv = init()
        dv.cfg.varlen = 4
        dv.cfg.process(dv, {"var:a,f(acdc=ac),n(decode=a[0..3],acdc=ac)"})
        Assert.Equal(extch.dtypeC.float, CType(dv.dat.ch(1).type, extch.dtypeC))
        dv.dat.ch(1).editValue = 5
        dv.cfg.wirePacketLen = 1
        For i As Integer = 0 To 400
            dv.dat.vals(i) = &H1A
        Next
        dv.dat.nowintidx = 300
        dv.dat.doAC()
        ' Bits 0..3 of 0x1A give 0xA = 10, so n's mean is 10 and its offset is -10. The value 5
        ' set on the AC channel f does not enter that mean.
        Assert.Equal(-10.0, dv.dat.ch(2).offset)
    End Sub

    <Fact>
    Public Sub InbaseWritesEachBase()
        Dim dv = init("var:a,h(base=16),b(base=2),s(string=8)")
        Dim ch = dv.dat.ch
        Assert.Equal("1.24", ch(0).inbase(1.231, False))
        ' Hex output is prefixed with "$" and binary output with "%", the binary written as all 32
        ' bits.
        Assert.Equal("$FF", ch(1).inbase(255, False))
        Assert.Equal("%" & New String("0"c, 29) & "101", ch(2).inbase(5, False))
        dv.dat.vals(dv.dat.nowintidx + ch(3).boffset) = &H4B4F
        ' The string is read low byte first: 0x4F gives 'O' and 0x4B gives 'K'.
        Assert.Equal("OK", ch(3).inbase(0, False))
    End Sub

    <Fact>
    Public Sub ChannelBitsAndEditChRoundTrip()
        Dim dv = init("var:flags,speed")
        Dim cb As New channelBits
        cb.bitStr = "[ctl[0..3],4rdy,7]"
        ' A lone bit is normalised to a range (7..7). bitMap lists the bit behind each slot, so
        ' slot 5 is bit 7 and its mask is 0x80.
        Assert.Equal("[ctl[0..3],4rdy,7..7]", cb.bitStr)
        Assert.Equal({0, 1, 2, 3, 4, 7}, cb.bitMap)
        Assert.Equal(3, cb.numbitgroups)
        Assert.Equal(CInt(&H80), cb.bitmask(5))
        cb.bitStr = "[ctl[0,2,5]]"
        Assert.Equal("[ctl[0,2,5]]", cb.bitStr)

        Dim e As New editCh
        ' parse finds speed among the current device's channels, and ToString writes the text back
        ' unchanged. An unknown property such as size throws vpcfgex.
        e.parse("speed(mode=[textbox,scroller],view=flags,default=2.5,label=[Speed])")
        Assert.Same(dv.dat.ch(1), e.ext)
        Assert.Equal("speed(mode=[textbox,scroller],view=flags,default=2.5,label=[Speed])", e.ToString)
        Assert.Throws(Of vpcfgex)(Sub() e.parse("speed(size=3)"))
    End Sub

    <Fact>
    Public Sub CustomisationsRoundTripAndUpdate()
        Dim c As New customC
        Dim n = c.getnode("prop.board")
        n.setdict("port", "COM3")
        n.str = "baud=115200 cog=8"
        n.str = "clk=80"
        Dim c2 As New customC
        ' The whole tree is rebuilt from c's text. The lookup with True throws for a node the tree
        ' does not have.
        c2.str = c.str
        Dim n2 = c2.getnode("prop.board", True)
        Assert.Equal("COM3", n2.getdict("port"))
        Assert.Equal("115200", n2.getd("baud"))
        Assert.Equal("", n2.getd("cog"))
        Assert.Equal("80", n2.getd("clk"))
        Assert.Equal("", n2.getdict("speed", False))
        Assert.Throws(Of Exception)(Function() n2.getdict("speed"))
        Assert.Throws(Of Exception)(Function() c2.getnode("prop.other", True))

        ' upd applies the settings only when the list holds the node's last name or is "*".
        ' "fresh2" is not in "x", so clk stays empty, and the existing board does not take speed.
        c.upd("prop.fresh", "x,fresh", "clk=80")
        Assert.Equal("80", c.getnode("prop.fresh").getd("clk"))
        c.upd("prop.fresh2", "x", "clk=80")
        Assert.Equal("", c.getnode("prop.fresh2").getd("clk"))
        c.upd("prop.board", "*", "speed=9")
        Assert.Equal("", c.getnode("prop.board").getd("speed"))
        ' reset("prop") clears the settings of the nodes below prop but keeps board's dictionary
        ' entry port.
        c.reset("prop")
        Assert.Equal("", c.getnode("prop.fresh").getd("clk"))
        Assert.Equal("COM3", c.getnode("prop.board").getdict("port"))
    End Sub

    <Fact>
    Public Sub CompilerMessagesFollowTheRules()
        Dim fn = IO.Path.GetTempFileName()
        IO.File.WriteAllText(fn, "<regex><item><DESCRIPTION><str>gcc</str></DESCRIPTION>" &
            "<REGEX><str>^(.+):(\d+): error: (.+)$</str></REGEX><FILENAME int=""1""/><LINE int=""2""/><MSG1 int=""3""/></item>" &
            "<item><DESCRIPTION><str>broken</str></DESCRIPTION></item>" &
            "<item><DESCRIPTION><str>any</str></DESCRIPTION><REGEX><str>(.+)</str></REGEX><MSG1 int=""1""/></item></regex>")
        Dim rules As New List(Of compileParseItem)
        compileParseItem.load(fn, rules)
        ' The item without a REGEX is dropped, so two rules remain.
        Assert.Equal(2, rules.Count)
        Dim r As New compilerC.CompileErr
        ' The int attributes name capture groups: group 1 gives the file, group 2 the line (stored
        ' as ByteStart) and group 3 the message. The gcc rule's groups are the ones stored, not
        ' the catch-all's whole line.
        compileParseItem.check("main.c:42: error: missing ;", rules, r)
        Assert.Equal("main.c", r.Filename)
        Assert.Equal(42, r.ByteStart)
        Assert.Equal("missing ;", r.Error)
        IO.File.Delete(fn)
    End Sub
End Class
