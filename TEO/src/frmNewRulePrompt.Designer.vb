<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmNewRulePrompt
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblLoadingRules = New C1.Win.C1SuperTooltip.C1SuperLabel()
        Me.cmdIncoming = New C1.Win.C1Input.C1Button()
        Me.cmdOutgoing = New C1.Win.C1Input.C1Button()
        Me.SuspendLayout()
        '
        'lblLoadingRules
        '
        Me.lblLoadingRules.Location = New System.Drawing.Point(26, 23)
        Me.lblLoadingRules.Name = "lblLoadingRules"
        Me.lblLoadingRules.Size = New System.Drawing.Size(250, 40)
        Me.lblLoadingRules.TabIndex = 2
        Me.lblLoadingRules.Text = "Apply this rule to incoming or outgoing messages?"
        Me.lblLoadingRules.UseMnemonic = True
        '
        'cmdIncoming
        '
        Me.cmdIncoming.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.cmdIncoming.Location = New System.Drawing.Point(46, 68)
        Me.cmdIncoming.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdIncoming.Name = "cmdIncoming"
        Me.cmdIncoming.Size = New System.Drawing.Size(94, 21)
        Me.cmdIncoming.TabIndex = 25
        Me.cmdIncoming.Text = "&Incoming"
        Me.cmdIncoming.UseVisualStyleBackColor = True
        Me.cmdIncoming.VisualStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        Me.cmdIncoming.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        '
        'cmdOutgoing
        '
        Me.cmdOutgoing.DialogResult = System.Windows.Forms.DialogResult.No
        Me.cmdOutgoing.Location = New System.Drawing.Point(158, 68)
        Me.cmdOutgoing.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdOutgoing.Name = "cmdOutgoing"
        Me.cmdOutgoing.Size = New System.Drawing.Size(94, 21)
        Me.cmdOutgoing.TabIndex = 26
        Me.cmdOutgoing.Text = "&Outgoing"
        Me.cmdOutgoing.UseVisualStyleBackColor = True
        Me.cmdOutgoing.VisualStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        Me.cmdOutgoing.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        '
        'frmNewRulePrompt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(304, 136)
        Me.Controls.Add(Me.cmdOutgoing)
        Me.Controls.Add(Me.cmdIncoming)
        Me.Controls.Add(Me.lblLoadingRules)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmNewRulePrompt"
        Me.Text = "New Rule"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblLoadingRules As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents cmdIncoming As C1.Win.C1Input.C1Button
    Friend WithEvents cmdOutgoing As C1.Win.C1Input.C1Button
End Class
