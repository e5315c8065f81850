Imports vpwidget.globals

Public Class ConfigTests
    <Fact>
    Public Sub ProcessMakesChannelsAndWritesThemBack()
        Dim dv = init("title:t", "var:sq,ramp(f=2*x+1,unit=V)")
        Assert.Equal(2, dv.dat.numCh)
        Assert.Equal(7.0, dv.dat.ch(1).div(3))
    End Sub
End Class
