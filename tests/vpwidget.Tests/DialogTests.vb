Imports System.Net
Imports vpwidget.globals

''' <summary>
''' The example's main form, clicking the controls the test names once a dialog is shown.
''' </summary>
Public Class formT
    Inherits mainForm
    ''' <summary>
    ''' Names of the controls to press, in order, once a dialog is on screen; the entry "Escape"
    ''' sends the Escape key instead of clicking a control.
    ''' </summary>
    Public press As New List(Of String)
    ''' <summary>
    ''' DialogResult of the most recent dialog shown through showdialog2, read by the tests after
    ''' the dialog has closed.
    ''' </summary>
    Public result As DialogResult
    ''' <summary>
    ''' Any hform passed here must be a Form, or the cast fails. Presses run from the Shown event,
    ''' so they happen inside the modal loop after the form is visible, and a button that sets
    ''' DialogResult ends ShowDialog.
    ''' </summary>
    Public Overrides Sub showdialog2(ByVal cc As hform)
        Dim f = DirectCast(cc, Form)
        AddHandler f.Shown, Sub()
                                For Each n In press
                                    click(f, n)
                                Next
                            End Sub
        f.ShowDialog()
        result = f.DialogResult
    End Sub
    ''' <summary>
    ''' Finds the first control with that name anywhere in the form's tree, so a name that isn't
    ''' found throws on index 0. Any control that is neither a LinkLabel nor a Button fails the
    ''' final cast.
    ''' </summary>
    Public Shared Sub click(ByVal f As Form, ByVal name As String)
        If name = "Escape" Then
            ' Escape goes through PreProcessMessage of the focused control, or of the form when
            ' nothing has focus, so the form's own dialog-key handling runs rather than a click on
            ' a named button.
            Dim m = Message.Create(f.Handle, &H100, New IntPtr(Keys.Escape), IntPtr.Zero)
            Dim focused As Control = If(f.ActiveControl, f)
            focused.PreProcessMessage(m)
            Return
        End If
        Dim c = f.Controls.Find(name, True)(0)
        If TypeOf c Is LinkLabel Then
            Dim ll = DirectCast(c, LinkLabel)
            ' LinkLabel has no public way to raise LinkClicked, so its protected OnLinkClicked is
            ' called through reflection with the label's first link.
            GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                Invoke(ll, {New LinkLabelLinkClickedEventArgs(ll.Links(0))})
        Else
            DirectCast(c, Button).PerformClick()
        End If
    End Sub
End Class

''' <summary>
''' The example's ExtData, recording what it is asked to view and which device it switches to.
''' </summary>
Public Class dataT
    Inherits hostData
    ''' <summary>
    ''' Each viewtext call adds "title:text" and each switchdevice call adds the device name, in
    ''' call order.
    ''' </summary>
    Public seen As New List(Of String)
    Public Overrides Sub viewtext(ByVal s As String, ByVal t As String)
        seen.Add(t & ":" & s)
    End Sub
    Public Overrides Sub switchdevice(ByVal f As String, Optional ByRef nick As String = "Default")
        seen.Add(f)
    End Sub
End Class

Public Class DialogTests
    ''' <summary>
    ''' Installs a new dataT as the global extd with mainform set to the new formT. The tests rely
    ''' on dialogs shown by the code under test reaching formT.showdialog2, and so being pressed as
    ''' scripted.
    ''' </summary>
    Private Shared Function host(ParamArray press() As String) As formT
        Dim f As New formT
        f.press.AddRange(press)
        extd = New dataT With {.mainform = f}
        Return f
    End Function

    <Fact>
    Public Sub MessageBoxReportsTheButtonPressed()
        Dim f = host("OK_Button")
        MessageBox2.Show("hello")
        Assert.Equal(DialogResult.OK, f.result)
        Dim got As New List(Of DialogResult)
        ' Collects the result of each later Show in call order, which the final assertion compares
        ' as one array.
        Dim fin As MessageBox2.finishD = Sub(r) got.Add(r)
        ' The press list still holds OK_Button from the first dialog, and on a YesNo box that
        ' yields No, the first value expected in got.
        MessageBox2.Show("sure?", "t", MessageBoxButtons.YesNo, fin)
        f.press(0) = "Yes_Button"
        MessageBox2.Show("sure?", "t", MessageBoxButtons.YesNoCancel, fin)
        ' The presses go CanButton on OKCancel to Cancel, then OK_Button on OKCancel to OK, then
        ' Escape on YesNoCancel to Cancel.
        f.press(0) = "CanButton"
        MessageBox2.Show("sure?", "t", MessageBoxButtons.OKCancel, fin)
        f.press(0) = "OK_Button"
        MessageBox2.Show("sure?", "t", MessageBoxButtons.OKCancel, fin)
        f.press(0) = "Escape"
        MessageBox2.Show("Erase the board?", "Erase", MessageBoxButtons.YesNoCancel, fin)
        Assert.Equal({DialogResult.No, DialogResult.Yes, DialogResult.Cancel, DialogResult.OK, DialogResult.Cancel}, got.ToArray)
    End Sub

    ''' <summary>
    ''' Fills the error form with heading, help link, bug text and trace, then calls load before the
    ''' form is shown, so its controls exist for lookup by name.
    ''' </summary>
    Private Shared Function errform() As ErrMsg
        Dim em As New ErrMsg
        em.upd(New Label With {.Text = "Problem"}, New LinkLabel With {.Text = "help"}, New RichTextBox With {.Text = "bad thing"}, "trace & more")
        em.load()
        Return em
    End Function

    <Theory>
    <InlineData("OK_Button", DialogResult.Ignore)>
    <InlineData("RestartB", DialogResult.OK)>
    <InlineData("ExitB", DialogResult.Abort)>
    Public Sub ErrorReportButtons(ByVal button As String, ByVal res As DialogResult)
        Dim f = host(button)
        f.showdialog2(errform())
        Assert.Equal(res, f.result)
    End Sub

    <Fact>
    Public Sub ErrorReportSendsTheTypedCommentAndCopies()
        ' The link press comes before OK, so the report is sent and the trace copied while the
        ' dialog is still open.
        Dim f = host("LinkLabel1", "OK_Button")
        Dim em = errform()
        DirectCast(em.Controls.Find("commentT", True)(0), TextBox).Text = "it broke & more"
        DirectCast(em.Controls.Find("sendC", True)(0), CheckBox).Checked = True
        Dim lst As New HttpListener
        ' Binding a TcpListener to port 0 lets the system choose a free port, which is then reused
        ' for the HttpListener prefix once the listener is stopped.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        ErrMsg.reporturl = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/report/"
        l.Stop()
        lst.Prefixes.Add(ErrMsg.reporturl)
        lst.Start()
        Dim body As String = Nothing
        ' The background thread accepts one request, keeps its body and closes the response so the
        ' sender is not left waiting.
        Dim th As New Threading.Thread(Sub()
                                           Dim c = lst.GetContext()
                                           body = New IO.StreamReader(c.Request.InputStream).ReadToEnd
                                           c.Response.Close()
                                       End Sub)
        th.Start()
        f.showdialog2(em)
        th.Join()
        lst.Close()
        ' The body is form-encoded, so spaces become + and & becomes %26: "trace & more" is sent
        ' as trace+%26+more.
        Assert.Contains("&bug=bad+thing&trace=trace+%26+more&comment=it+broke+%26+more", body)
        Assert.Equal("trace & more", Clipboard.GetText)
    End Sub

    <Fact>
    Public Sub LoadMessageViewsTheLog()
        ' LinkLabel1 shows the log through viewtext, then Link is expected to start the file named
        ' by its text, then OK closes the dialog.
        Dim f = host("LinkLabel1", "Link", "OK_Button")
        Dim opened = IO.Path.GetTempFileName(), script = IO.Path.GetTempFileName()
        ' The first temp file is deleted so that its reappearance proves the script ran.
        IO.File.Delete(opened)
        ' The shell script recreates the deleted file, and chmod makes it executable, so this test
        ' needs a Unix shell.
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch " & opened & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Dim m As New loadmsg With {.log = "line 1"}
        m.Message.Text = "Loaded"
        m.tip.Text = "Press reset"
        m.detail.Text = "3 files"
        m.Link.Text = script
        f.showdialog2(m)
        Assert.Equal(DialogResult.OK, f.result)
        Assert.Equal({"Connection Log:line 1"}, DirectCast(extd, dataT).seen)
        ' The started process runs on its own, so the test polls every 20 ms for up to five
        ' seconds.
        Dim until = Date.Now.AddSeconds(5)
        While Not IO.File.Exists(opened) AndAlso Date.Now < until
            Threading.Thread.Sleep(20)
        End While
        Assert.True(IO.File.Exists(opened))
        IO.File.Delete(opened)
        IO.File.Delete(script)
    End Sub
End Class
