''' <summary>
''' Holds a variable name, a tt string and getter and setter delegates, all set by the constructor.
''' </summary>
Public Class var2action
    Public varn As String
    Public tt As String
    Public getF As doGet
    Public setF As doSet
    Public Sub New(ByVal v As String, ByVal _tt As String, ByVal g As doGet, ByVal s As doSet)
        varn = v
        getF = g
        setF = s
        tt = _tt
    End Sub
End Class
