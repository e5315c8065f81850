Imports System.Collections.Generic

Public MustInherit Class test
    Public run As Boolean
    Public log As New List(Of String)      'subclasses are expected to send me log info for bfeesession to suck out

    Public Event newStat(ByVal s As String)

    ''' <summary>
    ''' Events can only be raised from the declaring class, so subclasses report status through
    ''' this.
    ''' </summary>
    Protected Sub newStatus(ByVal s As String)
        RaiseEvent newStat(s)
    End Sub


    ''' <summary>
    ''' The base returns False, so subclasses must override to report success.
    ''' </summary>
    Public Overridable Function dotest(ByVal fn As String) As Boolean
        Return False
    End Function


    Public Overridable Function save(ByVal fn As String) As Boolean
        Return False
    End Function

    Public Overridable Function del(ByVal fn As String) As Boolean
        Return False
    End Function

End Class
