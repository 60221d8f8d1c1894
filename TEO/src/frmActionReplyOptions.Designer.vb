<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmActionReplyOptions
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpEmailReplyOptions = New System.Windows.Forms.GroupBox()
        Me.lblSubject = New System.Windows.Forms.Label()
        Me.txtSubject = New C1.Win.C1Input.C1TextBox()
        Me.lblBody = New System.Windows.Forms.Label()
        Me.txtBody = New C1.Win.C1Input.C1TextBox()
        Me.cmdOk = New C1.Win.C1Input.C1Button()
        Me.cmdCancel = New C1.Win.C1Input.C1Button()
        Me.grpEmailReplyOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpEmailReplyOptions
        '
        Me.grpEmailReplyOptions.Controls.Add(Me.lblSubject)
        Me.grpEmailReplyOptions.Controls.Add(Me.txtSubject)
        Me.grpEmailReplyOptions.Controls.Add(Me.lblBody)
        Me.grpEmailReplyOptions.Controls.Add(Me.txtBody)
        Me.grpEmailReplyOptions.Location = New System.Drawing.Point(8, 11)
        Me.grpEmailReplyOptions.Name = "grpEmailReplyOptions"
        Me.grpEmailReplyOptions.Size = New System.Drawing.Size(557, 210)
        Me.grpEmailReplyOptions.TabIndex = 0
        Me.grpEmailReplyOptions.TabStop = False
        Me.grpEmailReplyOptions.Text = "Email Reply Options"
        '
        'lblSubject
        '
        Me.lblSubject.AutoSize = True
        Me.lblSubject.Location = New System.Drawing.Point(13, 22)
        Me.lblSubject.Name = "lblSubject"
        Me.lblSubject.Text = "Subject:"
        '
        'txtSubject
        '
        Me.txtSubject.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSubject.Location = New System.Drawing.Point(13, 40)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(531, 18)
        Me.txtSubject.TabIndex = 1
        '
        'lblBody
        '
        Me.lblBody.AutoSize = True
        Me.lblBody.Location = New System.Drawing.Point(13, 66)
        Me.lblBody.Name = "lblBody"
        Me.lblBody.Text = "Body:"
        '
        'txtBody
        '
        Me.txtBody.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBody.Location = New System.Drawing.Point(13, 84)
        Me.txtBody.Multiline = True
        Me.txtBody.Name = "txtBody"
        Me.txtBody.Size = New System.Drawing.Size(531, 112)
        Me.txtBody.TabIndex = 2
        '
        'cmdOk
        '
        Me.cmdOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOk.Location = New System.Drawing.Point(411, 232)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(72, 24)
        Me.cmdOk.TabIndex = 3
        Me.cmdOk.Text = "&OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(494, 232)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(72, 24)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = "&Cancel"
        '
        'frmActionReplyOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(575, 266)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.grpEmailReplyOptions)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmActionReplyOptions"
        Me.Text = "Reply Email Options"
        Me.grpEmailReplyOptions.ResumeLayout(False)
        Me.grpEmailReplyOptions.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grpEmailReplyOptions As System.Windows.Forms.GroupBox
    Friend WithEvents lblSubject As System.Windows.Forms.Label
    Friend WithEvents txtSubject As C1.Win.C1Input.C1TextBox
    Friend WithEvents lblBody As System.Windows.Forms.Label
    Friend WithEvents txtBody As C1.Win.C1Input.C1TextBox
    Friend WithEvents cmdOk As C1.Win.C1Input.C1Button
    Friend WithEvents cmdCancel As C1.Win.C1Input.C1Button
End Class
