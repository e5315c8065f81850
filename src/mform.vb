''' <summary>
''' Declares what a host form offers: posting and requesting named string items, setting numbered
''' variables, setting its title, and showing hform dialogs.
''' </summary>
Public Interface mform
    Sub poke(ByVal item As String, ByVal valu As String)
    Function setv(ByVal varp As Integer, ByVal v As Double) As Boolean
    Function request(ByVal item As String) As String
    Function dothis(ByVal x As Integer) As Integer
    Sub settitle(ByVal t As String)
    Sub showdialog2(ByVal cc As hform)
End Interface
Public Delegate Function doGet(ByVal varp As Integer, ByVal md As Integer) As Object
Public Delegate Function doSet(ByVal varp As Integer, ByVal v As String) As Boolean
