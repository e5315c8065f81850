' Turns compiler output into a structured error using regex rules read from XML. load builds the
' rule list through getxml, one rule per child of the "regex" root. check runs every rule over a
' line of output, and tostr copies the captured groups into the CompileErr passed by reference.
Imports System.Text.RegularExpressions
Imports vpwidget.globals

Public Class compileParseItem

    Public desc As String
    Public reg As String
    ''' <summary>
    ''' Capture-group indexes into a rule's match; -1 means the rule does not supply that part.
    ''' </summary>
    Public msg1, msg2, msg3, file, line, type As Integer
    ''' <summary>
    ''' Rules are tried in list order, and once a rule has set a non-empty Error, later matches
    ''' leave r unchanged, so list order decides precedence.
    ''' </summary>
    Shared Sub check(S As String, cpl As List(Of compileParseItem), ByRef r As compilerC.CompileErr)
        Dim m As Match
        For Each citm As compileParseItem In cpl
            m = Regex.Match(S, citm.reg)
            If m.Success Then
                citm.tostr(m, r)
            End If
        Next
    End Sub
    Shared Sub load(fn As String, cpl As List(Of compileParseItem))
        Dim xdoc As New Xml.XmlDocument
        xdoc.XmlResolver = Nothing
        xdoc.Load(fn)

        Dim x As Xml.XmlElement

        For Each x In xdoc.SelectSingleNode("/regex").ChildNodes
            Dim cp As New compileParseItem
            ' A rule that fails to parse is dropped without stopping the load.
            If cp.getxml(x, xdoc) Then
                cpl.Add(cp)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Returns False when DESCRIPTION/str or REGEX/str is missing or empty, or when an index
    ''' element lacks its "int" attribute, because each of these raises inside the Try.
    ''' </summary>
    Function getxml(x As Xml.XmlElement, xdoc As Xml.XmlDocument) As Boolean
        Try
            desc = x.SelectSingleNode("DESCRIPTION/str").ChildNodes(0).Value
            reg = x.SelectSingleNode("REGEX/str").ChildNodes(0).Value
            Dim xn As Xml.XmlNode
            xn = x.SelectSingleNode("TYPE")
            Me.type = If(xn Is Nothing, -1, vali(xn.Attributes("int").Value))
            xn = x.SelectSingleNode("LINE")
            Me.line = If(xn Is Nothing, -1, vali(xn.Attributes("int").Value))
            xn = x.SelectSingleNode("MSG1")
            msg1 = If(xn Is Nothing, -1, vali(xn.Attributes("int").Value))
            xn = x.SelectSingleNode("MSG2")
            msg2 = If(xn Is Nothing, -1, vali(xn.Attributes("int").Value))
            xn = x.SelectSingleNode("MSG3")
            msg3 = If(xn Is Nothing, -1, vali(xn.Attributes("int").Value))
            xn = x.SelectSingleNode("FILENAME")
            Me.file = If(xn Is Nothing, -1, vali(xn.Attributes("int").Value))
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    Sub tostr(m As Match, ByRef r As compilerC.CompileErr)
        If r.Error > "" Then Return
        Dim s As String = ""
        s += If(msg1 = -1, "", m.Groups(msg1).Value)
        s += If(msg2 = -1, "", m.Groups(msg2).Value)
        s += If(msg3 = -1, "", m.Groups(msg3).Value)
        If Me.file > -1 Then
            r.Filename = m.Groups(Me.file).Value
        End If
        If Me.line > -1 Then
            ' The line group goes through val, so a non-numeric capture gives 0; ByteLength is
            ' reset to 0 on each match.
            r.ByteStart = val(m.Groups(Me.line).Value)
            r.ByteLength = 0
        End If
        r.Error = s
    End Sub

End Class
