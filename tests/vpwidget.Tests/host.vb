Imports vpwidget.globals

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Sets up the library as the example program joins it: a fresh ExtData, device and
''' configuration for each test.
''' </summary>
Public Module host
    Public Function init(ParamArray cfg() As String) As hostDevice
        extd = New hostData With {.mono = True, .stresult = 0, .infile = True, .timeSample = 0.0001}
        Dim dv As New hostDevice
        d = dv
        If cfg.Length > 0 Then dv.cfg.process(dv, cfg)
        Return dv
    End Function
End Module
