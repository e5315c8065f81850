Imports System.Threading

''' <summary>
''' Serial link under Mono, which raises no DataReceived: a thread of its own polls the port and
''' delivers what arrives.
''' </summary>
Public Class linuxport
    Inherits winport
    Private streaming As Boolean
    Private th As Thread

    Public Overrides Sub OpenStream(ByVal _dodata As iod, ByVal _doerr As iod, ByVal baud As Integer, ByVal _b() As Byte)
        StopStream()
        keep(_dodata, _doerr, baud, _b)
        streaming = True
        th = New Thread(AddressOf readloop)
        th.IsBackground = True
        th.Start()
    End Sub
    Public Overrides Sub StopStream()
        streaming = False
        If th IsNot Nothing AndAlso th IsNot Thread.CurrentThread Then th.Join()
        th = Nothing
    End Sub
    Private Sub readloop()
        While streaming
            Try
                If sp.BytesToRead > 0 Then deliver() Else Thread.Sleep(5)
            Catch ex As Exception
                ' A failed read counts as an I/O error.
                doerror(0)
                Thread.Sleep(50)
            End Try
        End While
    End Sub
End Class
