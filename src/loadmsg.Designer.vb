<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class loadmsg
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
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Message = New System.Windows.Forms.Label
        Me.tip = New System.Windows.Forms.TextBox
        Me.detail = New System.Windows.Forms.TextBox
        Me.Link = New System.Windows.Forms.LinkLabel
        Me.Label1 = New System.Windows.Forms.Label
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OK_Button.Location = New System.Drawing.Point(58, 296)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(310, 33)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Message
        '
        Me.Message.AutoSize = True
        Me.Message.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Message.Location = New System.Drawing.Point(9, 9)
        Me.Message.Name = "Message"
        Me.Message.Size = New System.Drawing.Size(50, 13)
        Me.Message.TabIndex = 1
        Me.Message.Text = "Message"
        '
        'tip
        '
        Me.tip.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tip.Location = New System.Drawing.Point(12, 126)
        Me.tip.Multiline = True
        Me.tip.Name = "tip"
        Me.tip.ReadOnly = True
        Me.tip.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tip.Size = New System.Drawing.Size(392, 108)
        Me.tip.TabIndex = 5
        '
        'detail
        '
        Me.detail.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.detail.Location = New System.Drawing.Point(12, 45)
        Me.detail.Multiline = True
        Me.detail.Name = "detail"
        Me.detail.ReadOnly = True
        Me.detail.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.detail.Size = New System.Drawing.Size(392, 75)
        Me.detail.TabIndex = 6
        '
        'Link
        '
        Me.Link.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Link.AutoSize = True
        Me.Link.Location = New System.Drawing.Point(40, 253)
        Me.Link.Name = "Link"
        Me.Link.Size = New System.Drawing.Size(27, 13)
        Me.Link.TabIndex = 24
        Me.Link.TabStop = True
        Me.Link.Text = "Link"
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 235)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(273, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "More information on resolving this issue is available here:"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(353, 253)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(51, 13)
        Me.LinkLabel1.TabIndex = 25
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "View Log"
        '
        'loadmsg
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.OK_Button
        Me.ClientSize = New System.Drawing.Size(416, 340)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.Link)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.detail)
        Me.Controls.Add(Me.tip)
        Me.Controls.Add(Me.Message)
        Me.Controls.Add(Me.OK_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "loadmsg"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Public WithEvents Message As System.Windows.Forms.Label
    Public WithEvents tip As System.Windows.Forms.TextBox
    Public WithEvents detail As System.Windows.Forms.TextBox
    Public WithEvents Link As System.Windows.Forms.LinkLabel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel

End Class
