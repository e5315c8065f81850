''' <summary>
''' Trace sources a trigger can take. none is channel 0, which an external trigger keeps as its
''' channel; clk selects the external input.
''' </summary>
Public Class traceD
    Public Enum SourceENUM
        none = 0
        clk = 2
    End Enum
End Class
