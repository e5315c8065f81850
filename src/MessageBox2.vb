''' <summary>
''' Shows a modal prompt through extd.mainform.showdialog2, reusing one set of three buttons for
''' different choices. The Show overloads set the caption, the text, which buttons are visible and
''' what OK_Button returns. Each button handler sets DialogResult and then calls the class's own
''' close. That close closes the base form, raises hclose and passes the result to the optional
''' finishD callback. A window closed any other way never runs this close, so the callback is not
''' called.
''' </summary>
Public Class MessageBox2
    Implements hform

    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The one-argument form has a blank caption and only OK_Button visible, and it sets no
    ''' callback, so the result is not reported to anyone.
    ''' </summary>
    Shared Sub Show(ByVal s As String)
        Using box As New MessageBox2()
            box.Text = ""
            box.Label1.Text = s
            box.Yes_Button.Visible = False
            box.CanButton.Visible = False
            extd.mainform.showdialog2(box)
        End Using
    End Sub
    ''' <summary>
    ''' This is the result OK_Button reports. The YesNo and YesNoCancel layouts relabel that button
    ''' "No" and switch this value to No.
    ''' </summary>
    Private okno As DialogResult = DialogResult.OK
    Public ff As finishD
    Shared Sub Show(ByVal s As String, ByVal t As String, ByVal m As MessageBoxButtons, ByVal f As finishD)
        
        Using box As New MessageBox2()
            box.ff = f
            box.Text = t
            box.Label1.Text = s
            ' Starting at None means the callback gets None unless a button handler sets a result
            ' first.
            box.DialogResult = System.Windows.Forms.DialogResult.None
            ' YesNo shows Yes and No (the relabelled OK_Button). YesNoCancel keeps all three
            ' buttons. OKCancel hides Yes. Any other value leaves all three buttons visible with
            ' OK_Button still returning OK.
            If m = Windows.Forms.MessageBoxButtons.YesNo Then
                box.okno = DialogResult.No
                box.OK_Button.Text = "No"
                box.CanButton.Visible = False
            ElseIf m = Windows.Forms.MessageBoxButtons.YesNoCancel Then
                box.okno = DialogResult.No
                box.OK_Button.Text = "No"
            ElseIf m = Windows.Forms.MessageBoxButtons.OKCancel Then
                box.Yes_Button.Visible = False
            End If
            
            extd.mainform.showdialog2(box)
        End Using
    End Sub
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = okno
        Me.close()
    End Sub

    Private Sub yes_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Yes_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.close()
    End Sub

    Private Sub CanButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CanButton.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.close()
    End Sub

#Region "hform"

    Public Event hclose() Implements hform.hclose
    Public Sub close() Implements hform.close
        ' The base form closes first, then hclose is raised, and only after that does the callback
        ' receive the result.
        MyBase.Close()
        RaiseEvent hclose()
        If Not ff Is Nothing Then
            ff(Me.DialogResult)
        End If
    End Sub

    Public Sub load() Implements hform.load

    End Sub

    Public Sub focus() Implements hform.focus

    End Sub

    Public Delegate Sub finishD(ByVal res As DialogResult)

#End Region
End Class
