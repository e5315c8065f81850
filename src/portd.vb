' Describes one serial port entry and converts it to and from two string forms. text is a
' comma-separated key=value record that is validated when parsed. cfg is a port id prefixed by the
' port list's auto-mode flag. findcfg matches a stored cfg string against each listed port and
' falls back to extd.autobot, with auto mode switched on, when nothing matches.
Imports System.Text.RegularExpressions


Public Class portd
    Public bluetooth As String = ""
    Public name As String
    Public Function list() As String
        Return String.Format("{0}:{1}", name, description)
    End Function
    Public Shared Function findcfg(ByVal s As String) As portd
        extd.dbg("findcfg:" & s)
        ' The flag is set from the prefix before comparing, because cfg() builds its prefix from
        ' that flag. So "-2_COM3" matches only while auto mode is on.
        extd.portlist.isautomode = s.StartsWith("-2")
        For Each p As portd In extd.portlist.d.Values
            If p.cfg() = s Then
                Return p
            End If
        Next

        extd.dbg("findcfg<")
        extd.portlist.isautomode = True
        Return extd.autobot
    End Function
    Public Function cfg() As String
        Return String.Format("{0}_{1}", If(extd.portlist.isautomode, "-2", "-1"), port)
    End Function

    Public Sub New()
    End Sub
    ''' <summary>
    ''' The speed starts from the saved "baud" setting, but a description containing "bluetooth" (in
    ''' any case) or a set extd.mono forces 115200. Bluetooth ports also get "0,1" and are therefore
    ''' excluded from auto selection.
    ''' </summary>
    Public Sub New(ByVal p As String, ByVal d As String)
        port = p
        name = p
        description = d
        portbaud = CInt(extd.getmy("baud"))
        If d.ToLower.Contains("bluetooth") Then
            bluetooth = "0,1"
            portbaud = 115200
        End If
        If extd.mono Then
            portbaud = 115200
        End If
        includeInAuto = bluetooth = ""
        present = True
    End Sub

    Public Property text() As String
        Get
            ' Commas in bluetooth become underscores so the record still splits on commas; the
            ' setter reverses this.
            Return String.Format("n={0},p={1},s={2},b={3},a={4}", name, port, portbaud, bluetooth.Replace(",", "_"), If(includeInAuto, 1, 0))
        End Get
        Set(ByVal value As String)
            Dim s As Match
            For Each pr As String In value.Split(","c)
                ' The key is the single character just before the first '=', e.g. "s=9600" sets
                ' portbaud to 9600. Unknown keys are ignored, and fields not named keep their
                ' current values.
                s = Regex.Match(pr, "(.)\=(.*)")
                If Not s.Success Then
                    Throw New Exception("Problem with port string, invalid: " & pr & " in " & value)
                End If
                Select Case s.Groups(1).ToString
                    Case "n" : name = s.Groups(2).ToString
                    Case "p" : port = s.Groups(2).ToString
                    Case "s" : portbaud = vali(s.Groups(2).ToString)
                    ' A value that still contains no comma after conversion clears bluetooth.
                    Case "b" : bluetooth = s.Groups(2).ToString.Replace("_", ",") : If bluetooth.IndexOf(",") = -1 Then bluetooth = ""
                    Case "a" : includeInAuto = s.Groups(2).ToString = "1"
                End Select
            Next
            ' These checks run after all items are applied, so they test the resulting fields
            ' rather than the string alone.
            If port = "" Then
                Throw New Exception("Problem with port string, port: " & port & " in " & value)
            End If
            If name = "" Then
                Throw New Exception("Problem with port string, name: " & name & " in " & value)
            End If
            If portbaud = 0 Then
                Throw New Exception("Problem with port string, speed: " & CStr(portbaud) & " in " & value)
            End If
        End Set
    End Property

    Public port As String
    Public description As String
    Public cfgstr() As String
    Public portbaud As Integer
    Public type As Integer
    Public isxbee As Boolean
    Public issim As Boolean
    Public includeInAuto As Boolean

    Public present As Boolean

End Class
