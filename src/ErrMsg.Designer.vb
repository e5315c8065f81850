<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ErrMsg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.labelDescription = New System.Windows.Forms.Label
        Me.panelTop = New System.Windows.Forms.Panel
        Me.labelTitle = New System.Windows.Forms.Label
        Me.labelCaption = New System.Windows.Forms.Label
        Me.panelDevider = New System.Windows.Forms.Panel
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel
        Me.commentT = New System.Windows.Forms.TextBox
        Me.sendC = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.title = New System.Windows.Forms.RichTextBox
        Me.OK_Button = New System.Windows.Forms.Button
        Me.RestartB = New System.Windows.Forms.Button
        Me.ExitB = New System.Windows.Forms.Button
        Me.link = New System.Windows.Forms.LinkLabel
        Me.Label = New System.Windows.Forms.Label
        Me.panelTop.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'labelDescription
        '
        Me.labelDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!)
        Me.labelDescription.Location = New System.Drawing.Point(3, 24)
        Me.labelDescription.Name = "labelDescription"
        Me.labelDescription.Size = New System.Drawing.Size(280, 29)
        Me.labelDescription.TabIndex = 13
        '
        'panelTop
        '
        Me.panelTop.BackColor = System.Drawing.SystemColors.Window
        Me.panelTop.Controls.Add(Me.labelTitle)
        Me.panelTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.panelTop.Location = New System.Drawing.Point(0, 2)
        Me.panelTop.Name = "panelTop"
        Me.panelTop.Size = New System.Drawing.Size(457, 63)
        Me.panelTop.TabIndex = 9
        '
        'labelTitle
        '
        Me.labelTitle.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labelTitle.Location = New System.Drawing.Point(13, 13)
        Me.labelTitle.Name = "labelTitle"
        Me.labelTitle.Size = New System.Drawing.Size(387, 44)
        Me.labelTitle.TabIndex = 0
        '
        'labelCaption
        '
        Me.labelCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.labelCaption.Location = New System.Drawing.Point(3, 2)
        Me.labelCaption.Name = "labelCaption"
        Me.labelCaption.Size = New System.Drawing.Size(216, 23)
        Me.labelCaption.TabIndex = 12
        '
        'panelDevider
        '
        Me.panelDevider.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panelDevider.Dock = System.Windows.Forms.DockStyle.Top
        Me.panelDevider.Location = New System.Drawing.Point(0, 0)
        Me.panelDevider.Name = "panelDevider"
        Me.panelDevider.Size = New System.Drawing.Size(457, 2)
        Me.panelDevider.TabIndex = 10
        '
        'Panel1
        '
        Me.Panel1.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.LinkLabel1)
        Me.Panel1.Controls.Add(Me.commentT)
        Me.Panel1.Controls.Add(Me.sendC)
        Me.Panel1.Controls.Add(Me.labelCaption)
        Me.Panel1.Controls.Add(Me.labelDescription)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Location = New System.Drawing.Point(6, 212)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(331, 173)
        Me.Panel1.TabIndex = 19
        '
        'LinkLabel1
        '
        Me.LinkLabel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(6, 4)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(150, 13)
        Me.LinkLabel1.TabIndex = 25
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "Copy Error Report to Clipboard"
        '
        'commentT
        '
        Me.commentT.AcceptsReturn = True
        Me.commentT.AcceptsTab = True
        Me.commentT.Location = New System.Drawing.Point(6, 80)
        Me.commentT.Multiline = True
        Me.commentT.Name = "commentT"
        Me.commentT.Size = New System.Drawing.Size(320, 86)
        Me.commentT.TabIndex = 20
        '
        'sendC
        '
        Me.sendC.AutoSize = True
        Me.sendC.Location = New System.Drawing.Point(215, 3)
        Me.sendC.Name = "sendC"
        Me.sendC.Size = New System.Drawing.Size(111, 17)
        Me.sendC.TabIndex = 19
        Me.sendC.Text = "Send Error Report"
        Me.sendC.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 64)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(176, 23)
        Me.Label1.TabIndex = 21
        Me.Label1.Text = "Additional Comments"
        '
        'title
        '
        Me.title.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.title.HideSelection = False
        Me.title.Location = New System.Drawing.Point(6, 71)
        Me.title.Name = "title"
        Me.title.ReadOnly = True
        Me.title.Size = New System.Drawing.Size(447, 101)
        Me.title.TabIndex = 20
        Me.title.Text = ""
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.OK_Button.Location = New System.Drawing.Point(343, 244)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(110, 26)
        Me.OK_Button.TabIndex = 2
        Me.OK_Button.Text = "Try to Continue"
        '
        'RestartB
        '
        Me.RestartB.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.RestartB.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.RestartB.Location = New System.Drawing.Point(343, 215)
        Me.RestartB.Name = "RestartB"
        Me.RestartB.Size = New System.Drawing.Size(110, 23)
        Me.RestartB.TabIndex = 0
        Me.RestartB.Text = "Restart"
        '
        'ExitB
        '
        Me.ExitB.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.ExitB.Location = New System.Drawing.Point(343, 276)
        Me.ExitB.Name = "ExitB"
        Me.ExitB.Size = New System.Drawing.Size(110, 23)
        Me.ExitB.TabIndex = 1
        Me.ExitB.Text = "Exit"
        '
        'link
        '
        Me.link.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.link.AutoSize = True
        Me.link.Location = New System.Drawing.Point(34, 193)
        Me.link.Name = "link"
        Me.link.Size = New System.Drawing.Size(59, 13)
        Me.link.TabIndex = 24
        Me.link.TabStop = True
        Me.link.Text = "LinkLabel1"
        '
        'Label
        '
        Me.Label.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label.AutoSize = True
        Me.Label.Location = New System.Drawing.Point(3, 175)
        Me.Label.Name = "Label"
        Me.Label.Size = New System.Drawing.Size(273, 13)
        Me.Label.TabIndex = 23
        Me.Label.Text = "More information on resolving this issue is available here:"
        '
        'ErrMsg
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.RestartB
        Me.ClientSize = New System.Drawing.Size(457, 396)
        Me.Controls.Add(Me.link)
        Me.Controls.Add(Me.Label)
        Me.Controls.Add(Me.RestartB)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.title)
        Me.Controls.Add(Me.ExitB)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.panelTop)
        Me.Controls.Add(Me.panelDevider)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ErrMsg"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Sorry!"
        Me.panelTop.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents labelDescription As System.Windows.Forms.Label
    Private WithEvents panelTop As System.Windows.Forms.Panel
    Friend WithEvents labelTitle As System.Windows.Forms.Label
    Private WithEvents labelCaption As System.Windows.Forms.Label
    Private WithEvents panelDevider As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents title As System.Windows.Forms.RichTextBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents RestartB As System.Windows.Forms.Button
    Friend WithEvents ExitB As System.Windows.Forms.Button
    Friend WithEvents sendC As System.Windows.Forms.CheckBox
    Friend WithEvents commentT As System.Windows.Forms.TextBox
    Private WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents link As System.Windows.Forms.LinkLabel
    Friend WithEvents Label As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel

End Class
