' Keeps device customizations in nodes keyed by a platform.device name. Each node holds plain
' template lines and $key=value settings. getnode creates an empty node on demand, while reset and
' upd refresh only nodes not marked customized. setc and the str setters mark a node customized,
' so later upd calls leave it alone. The outer str writes and reads every customized node as a
' device: header followed by that node's lines.
Imports System.Text
Imports System.Text.RegularExpressions

Public Class customC
    Public nodes As New Dictionary(Of String, nodeC)
    Public Function getnode(s$, Optional ByVal exc As Boolean = False) As nodeC
        Dim v As nodeC = Nothing
        If nodes.TryGetValue(s, v) Then Return v
        If exc Then Throw New Exception("Couldn't find customizations for:" & s)
        v = New nodeC(s)
        nodes(s) = v
        Return v
    End Function
    Public Sub reset(d$)
        Dim n = getnode(d)
        If Not n.customized Then n.clear()
        For Each k In nodes
            If k.Key.StartsWith(d & ".") AndAlso Not k.Value.customized Then k.Value.clear()
        Next
    End Sub
    ''' <summary>
    ''' d must contain a dot, since p(1) is the device part. An entry of f that is empty, * or that
    ''' device applies v, so f of *,x for device x applies it twice and duplicates its template
    ''' lines.
    ''' </summary>
    Public Sub upd(d$, f$, v$)
        Dim p = d.Split("."), s As String
        For Each s In f.Split(",")
            If s = "" Or s = "*" Or s = p(1) Then getnode(d).upd(v)
        Next
    End Sub
    Public Class nodeC
        Public Sub New(ByVal s As String)
            Me.name = s
            ' The first group is greedy, so the split falls at the last dot: a.b.c gives platform
            ' a.b and device c.
            Dim m = Regex.Match(s, "(.+)\.(.+)")
            If m.Success Then
                platform = m.Groups(1).Value
                device = m.Groups(2).Value
            Else
                platform = s
                device = ""
            End If
        End Sub
        Private dict As New Dictionary(Of String, String)
        Public templ As New List(Of String)
        Public customized As Boolean
        Public name$
        Public device$
        Public platform$
        Public maxBaud As Int32
        Public Sub setdict(ByVal k$, ByVal v$)
            customized = True
            dict(k) = v
        End Sub
        Public Function contains(ByVal s As String) As Boolean
            Return dict.ContainsKey(s)
        End Function
        ''' <summary>
        ''' Returns the digits of the first template line matching k=digits, so a line baud=115200
        ''' gives 115200 for k baud. Returns an empty string when nothing matches.
        ''' </summary>
        Function getd$(ByVal k$, Optional ByVal exc As Boolean = True)
            For Each s In templ
                Dim m = Regex.Match(s, "([\w_]+)=(\d+)")
                If m.Success AndAlso k = m.Groups(1).Value Then Return m.Groups(2).Value
            Next
            Return ""
        End Function
        Public Function getdict$(ByVal k$, Optional ByVal exc As Boolean = True)
            Dim v As String = Nothing
            If dict.TryGetValue(k, v) Then Return v
            If exc Then Throw New Exception("Couldn't find customization:" & k)
            Return ""
        End Function
        Public Sub clear()
            dict.Clear()
            templ.Clear()
            customized = False
        End Sub
        Public Sub upd(ByVal i$)
            If customized Then Return
            For Each s In split(i, vbCrLf)
                str = s
            Next
        End Sub
        Public Sub setc(ByVal s$)
            clear()
            customized = True
            For Each l In split(s, vbCrLf)
                str = l
            Next
        End Sub
        Public Property str As String
            Get
                Dim s As New List(Of String)
                s.AddRange(templ)
                For Each k In dict
                    s.Add(String.Format("${0}={1}", k.Key, k.Value))
                Next
                Return joinc(s, vbCrLf)
            End Get
            Set(ByVal value As String)
                ' The lazy key stops at the first =, so $a=b=c stores key a with value b=c. Other
                ' non-empty lines become template lines.
                If value.StartsWith("$") Then
                    Dim m = Regex.Match(value, "\$(.+?)=(.+)")
                    If m.Success Then dict(m.Groups(1).Value) = m.Groups(2).Value
                ElseIf value > "" Then
                    templ.Add(value)
                End If
            End Set
        End Property
    End Class
    Public Property str As String
        Get
            Dim s As New StringBuilder
            For Each k In nodes
                If Not k.Value.customized Then Continue For
                s.AppendFormat("device:{0}", k.Key & vbCrLf)
                s.Append(k.Value.str & vbCrLf)
            Next
            Return s.ToString
        End Get
        Set(ByVal value As String)
            Dim c As nodeC = Nothing
            For Each s In split(value, vbCrLf)
                Dim m = Regex.Match(s, "device:(.+)")
                If m.Success Then
                    c = New nodeC(m.Groups(1).Value)
                    c.customized = True
                    nodes(c.name) = c
                ElseIf Not c Is Nothing Then
                    c.str = s
                End If
            Next
        End Set
    End Property
End Class
