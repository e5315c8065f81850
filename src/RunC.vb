''' <summary>
''' Defines a robot interface whose overridable members do nothing here, so a subclass supplies the
''' real motor, sensor and connection behaviour, and functions with empty bodies return False or 0.
''' Only a few members have bodies. paint lists the sensors and isconnected reports True. sound
''' beeps through the console, and logm and setProblem let subclasses append to log and raise the
''' problem event.
''' </summary>
Public Class runC
    Public batlevel As Int32
    Public motorcruise As Int32
    Public movec As Int32
    Public turnc As Int32
    Public brake As Boolean
    Public sensors As New List(Of sensorc)
    Public head, [type] As Int32, x, y, dir As Single
    Public log As String
    Public Sub New()
    End Sub
    Public Overridable Sub sendInts(s1() As Int32)
    End Sub
    Public Overridable Sub setmotor2(a As Int32, b As Int32, c As Int32)
    End Sub
    Public Overridable Sub resetsensors()
    End Sub
    Public Overridable Sub updatesensors()
    End Sub
    ''' <summary>
    ''' Calls updatesensors first so the drawn values are refreshed. Each sensor takes one 12-pixel
    ''' row, with its label in black at x 6 and its value in blue at x 150.
    ''' </summary>
    Public Overridable Sub paint(ByVal g As System.Drawing.Graphics, ByVal f As System.Drawing.Font)
        updatesensors()
        Dim y As Int32 = 0, x As Int32 = 6, x2 As Int32 = 150
        For Each s In sensors
            g.DrawString(s.label, f, Brushes.Black, x, y)
            g.DrawString(s.val, f, Brushes.Blue, x2, y)
            y += 12
        Next
    End Sub
    Public Overridable Sub updcruise()
    End Sub
    Public Overridable Sub setcolor(ByVal r As Int32, ByVal g As Int32, ByVal b As Int32)
    End Sub
    Public Overridable Function getmsturn(ByVal deg As Int32, ByVal sp As Int32) As Int32
    End Function
    Public Overridable Sub servo(ByVal id As Int32, ByVal ang As Int32)
    End Sub
    Public Overridable Function isconnected() As Boolean
        Return True
    End Function
    Public Overridable Function turn(ByVal deg As Int32) As Boolean
    End Function
    Public Overridable Function moveturn(ByVal mm As Int32, ByVal turn As Int32) As Boolean
    End Function
    Public Overridable Sub setmotor(ByVal ml As Int32, ByVal mr As Int32)
    End Sub
    Public Overridable Function getval(ByVal pt As Int32, ByVal tp As Int32, ByVal op As Int32) As Int32
    End Function
    Public Overridable Sub sound(ByVal freq As Int32, ByVal dur As Int32)
        Console.Beep(freq, dur)
    End Sub
    Public Overridable Sub init()
    End Sub
    Public Overridable Sub connect(ByVal c As String, ByVal cvar As Dictionary(Of String, String))
    End Sub
    Public Overridable Sub close()
    End Sub
    Public Event problem(ByVal b As Object, ByVal e As String)
    ''' <summary>
    ''' Appends with no separator, so callers must add their own line breaks.
    ''' </summary>
    Protected Sub logm(ByVal s As String)
        log += s
    End Sub
    Protected Sub setProblem(ByVal b As Object, ByVal e As String)
        RaiseEvent problem(b, e)
    End Sub
End Class
