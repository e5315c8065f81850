''' <summary>
''' Holds one sensor row for paint: its label, its shown value text and extra data.
''' </summary>
Public Class sensorc
    Sub New(ByVal t As String, ByVal o As Object)
        label = t
        obj = o
    End Sub
    Public label As String
    Public val As String
    Public pt, tp, op As Int32
    Public obj As Object
End Class
