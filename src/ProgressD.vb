''' <summary>
''' Progress of a long operation such as connecting. Each step is logged, so it neither blocks
''' nor needs a window on the calling thread.
''' </summary>
Public Class ProgressD
    Public Shared Sub upd(ByVal s As String, ByVal stp As Integer)
        extd.dbg(String.Format("{0} ({1})", s, stp))
    End Sub
End Class
