''' <summary>
''' Parses an edit specification into the channel it edits, an optional view channel, a list of
''' modes and a label, and ToString writes mode, view, default or sync and label back as
''' name(key=value,...). setVal on the edited channel records which value was given: 1 for default,
''' 2 for sync.
''' </summary>
Public Class editCh
    Public wcl As New List(Of wc)
    Public mode$() = emptystringarray
    Public labelstr$
    Public hastext As Boolean
    Public vch As extch
    Public ext As extch
    Public Enum modee
        textbox
        scroller
        checkbox
        picker
    End Enum
    Public Overrides Function ToString() As String
        Dim ls As New List(Of String)
        If mode.Length > 1 Then
            ls.Add(String.Format("mode=[{0}]", joind(mode, ",")))
        ElseIf mode.Length = 1 Then
            ls.Add(String.Format("mode={0}", mode(0)))
        End If
        If Not vch Is Nothing Then
            ls.Add(String.Format("view={0}", vch.name))
        End If
        If ext.setVal = 1 Then
            ls.Add(String.Format("default={0:f1}", ext.defaultValue))
        End If
        If ext.setVal = 2 Then
            ls.Add(String.Format("sync={0:f1}", ext.editValue))
        End If
        If Not (labelstr Is Nothing) AndAlso labelstr > "" Then
            ls.Add(String.Format("label=[{0}]", labelstr))
        End If
        Return String.Format("{0}({1})", ext.name, joinc(ls, ","))
    End Function
    ''' <summary>
    ''' Any exception, including one for an unknown key, is rethrown as vpcfgex prefixed with the
    ''' key being handled, or with syntax if the name itself failed. default sets both editValue and
    ''' defaultValue, while sync sets only editValue. A label starting with [ loses its first and
    ''' last characters, so [Speed] becomes Speed, and an empty label fails on labelstr(0).
    ''' </summary>
    Public Sub parse(ByVal value As String)
        Dim state = "syntax"
        Try
            Dim nmp As String = ""
            Dim m As Dictionary(Of String, String) = d.cfg.parsenamedetail(value, nmp)
            ext = d.dat.lookup(nmp, True)
            If m Is Nothing Then Return
            For Each kv In m
                state = kv.Key
                Select Case kv.Key
                    Case "view"
                        vch = d.dat.lookup(kv.Value, True)
                    Case "mode"
                        mode = d.cfg.unparens(kv.Value)
                    Case "min"
                        ext.minv = val(kv.Value)
                    Case "max"
                        ext.maxv = val(kv.Value)
                    Case "default"
                        ext.setVal = 1
                        ext.editValue = val(kv.Value)
                        ext.defaultValue = ext.editValue
                    Case "sync"
                        ext.setVal = 2
                        ext.editValue = val(kv.Value)
                    Case "label"
                        labelstr = kv.Value
                        If labelstr(0) = "[" Then labelstr = labelstr.Substring(1, labelstr.Length - 2)
                    Case Else
                        Throw New Exception("Bad property")
                End Select
            Next
        Catch ex As Exception
            Throw New vpcfgex(state & " in edit string:" & value & ". " & ex.Message)
        End Try
    End Sub

End Class
