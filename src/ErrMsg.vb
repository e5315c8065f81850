' Shows a captured error and, if the user ticks the send box, posts it as an encoded form to
' reporturl before closing and raising hclose. Callers fill the dialog through upd, which copies
' the text of a label, a link and a title and keeps the trace in other. load sets the captions
' from the product name and clears comment. Each button sets its own DialogResult before calling
' close, so callers can tell ignore, restart and exit apart. DebuggerVars looks up named values.
Imports System.Web.HttpUtility
Imports System.Net

Public Class ErrMsg
    Implements hform
    Public Sub close() Implements hform.close
        ' UploadData blocks until the post returns, and if it throws, MyBase.Close and hclose
        ' never run.
        If sendC.Checked Then

            Dim data() As Byte

            Dim client As New WebClient
            client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            Dim v As String = title.Text
            comment = commentT.Text
            Dim fields As String = "env_report=REMOTE_ADDR&recipient=" & "bugreports" & "@" & "widgetteam.example"
            ' Each value is URL-encoded before the ASCII conversion, so the body holds only ASCII
            ' characters.
            data = System.Text.ASCIIEncoding.ASCII.GetBytes(fields & "&bug=" & UrlEncode(v) & "&trace=" & UrlEncode(other) & "&comment=" & UrlEncode(comment))
            client.UploadData(reporturl, "POST", data)
        End If

        MyBase.Close()
        RaiseEvent hclose()
    End Sub
    Public Event hclose() Implements hform.hclose
    ''' <summary>
    ''' Where a sent report is posted.
    ''' </summary>
    Public Shared reporturl As String = "http://formmail.dreamhost.com/cgi-bin/formmail.cgi"
    Public other As String
    Public comment As String
    Public Sub load() Implements hform.load
        Dim product As String = My.Application.Info.ProductName

        labelDescription.Text = "We have created an error report that you can send us. We will treat this report as confidential and anonymous."

        labelTitle.Text = product & " encountered a problem"
        labelCaption.Text = "Help Improve " & product
        comment = ""
    End Sub

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Ignore
        close()
    End Sub

    Private Sub RestartB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RestartB.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        close()
    End Sub

    Private Sub ExitB_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitB.Click
        Me.DialogResult = Windows.Forms.DialogResult.Abort
        close()
    End Sub

    Private Sub linkLabelData_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)

        MessageBox2.Show(title.Text & other)

    End Sub


    ''' <summary>
    ''' Copies visibility as well as text for the label and the link, so parts hidden in the source
    ''' stay hidden here.
    ''' </summary>
    Public Sub upd(ByVal l As Label, ByVal ll As LinkLabel, ByVal tt As RichTextBox, ByVal ot As String)
        other = ot
        Me.Label.Text = l.Text
        Me.Label.Visible = l.Visible

        Me.link.Text = ll.Text

        Me.link.Visible = ll.Visible
        Me.title.Text = tt.Text
    End Sub

    Private Sub link_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles link.LinkClicked
        extd.openDos(link.Text)
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' When no trace was set, a "." is copied instead.
        extd.setclipboardtxt(If(Me.other = "", ".", Me.other))
    End Sub



    Public Sub focus() Implements hform.focus

    End Sub
End Class
Public Class DebuggerVars
    Public ll As New List(Of DebuggerVar)
    ''' <summary>
    ''' Scans in list order and returns the first match; if no name matches, val is left unchanged
    ''' and the result is False.
    ''' </summary>
    Public Function getval(ByVal nm As String, ByRef val As Double) As Boolean
        For Each var As DebuggerVar In ll
            If var.name = nm Then
                val = var.val
                Return True
            End If
        Next
        Return False
    End Function
End Class
