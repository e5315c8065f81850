''' <summary>
''' A dialog with OK, a link whose text is opened through extd.openDos, and a link that shows log
''' under "Connection Log". log stays "No log" until the caller assigns it. Its close only raises
''' hclose and does not call the base form's Close.
''' </summary>
Public Class loadmsg
    Implements hform

    Public log As String = "No log"
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        close()
    End Sub

    Private Sub Link_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles Link.LinkClicked
        extd.openDos(Link.Text)
    End Sub

    Private Sub LinkLabel1_LinkClicked_1(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        extd.viewtext(log, "Connection Log")
    End Sub

#Region "hform"

    Public Event hclose() Implements hform.hclose

    Public Sub close() Implements hform.close
        RaiseEvent hclose()
    End Sub

    Public Sub load() Implements hform.load

    End Sub

    Public Sub focus() Implements hform.focus

    End Sub
#End Region
End Class
