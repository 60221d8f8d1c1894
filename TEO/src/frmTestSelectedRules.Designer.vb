<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTestSelectedRules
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTestSelectedRules))
        Me.grpResults = New System.Windows.Forms.GroupBox
        Me.grdEmails = New C1.Win.C1FlexGrid.C1FlexGrid
        Me.cmdExit = New C1.Win.C1Input.C1Button
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker
        Me.grpTest = New System.Windows.Forms.GroupBox
        Me.chkOperateOnDates = New System.Windows.Forms.CheckBox
        Me.dtpTo = New System.Windows.Forms.DateTimePicker
        Me.lblOperateTo = New C1.Win.C1SuperTooltip.C1SuperLabel
        Me.dtpFrom = New System.Windows.Forms.DateTimePicker
        Me.lblStatus = New C1.Win.C1SuperTooltip.C1SuperLabel
        Me.lblFolderName = New C1.Win.C1SuperTooltip.C1SuperLabel
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.cmdCancel = New C1.Win.C1Input.C1Button
        Me.cmdRun = New C1.Win.C1Input.C1Button
        Me.cmdExecuteActions = New C1.Win.C1Input.C1Button
        Me.lblRowCount = New C1.Win.C1SuperTooltip.C1SuperLabel
        Me.cmdMeetsConditions = New C1.Win.C1Input.C1Button
        Me.grpResults.SuspendLayout()
        CType(Me.grdEmails, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpTest.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpResults
        '
        Me.grpResults.Controls.Add(Me.grdEmails)
        Me.grpResults.Location = New System.Drawing.Point(8, 138)
        Me.grpResults.Margin = New System.Windows.Forms.Padding(2)
        Me.grpResults.Name = "grpResults"
        Me.grpResults.Padding = New System.Windows.Forms.Padding(2)
        Me.grpResults.Size = New System.Drawing.Size(794, 332)
        Me.grpResults.TabIndex = 0
        Me.grpResults.TabStop = False
        Me.grpResults.Text = "Results"
        '
        'grdEmails
        '
        Me.grdEmails.AllowEditing = False
        Me.grdEmails.AutoSearch = C1.Win.C1FlexGrid.AutoSearchEnum.FromCursor
        Me.grdEmails.ColumnInfo = resources.GetString("grdEmails.ColumnInfo")
        Me.grdEmails.ExtendLastCol = True
        Me.grdEmails.Location = New System.Drawing.Point(4, 17)
        Me.grdEmails.Margin = New System.Windows.Forms.Padding(2)
        Me.grdEmails.Name = "grdEmails"
        Me.grdEmails.Rows.DefaultSize = 21
        Me.grdEmails.ScrollOptions = C1.Win.C1FlexGrid.ScrollFlags.AlwaysVisible
        Me.grdEmails.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox
        Me.grdEmails.ShowCellLabels = True
        Me.grdEmails.Size = New System.Drawing.Size(786, 305)
        Me.grdEmails.TabIndex = 3
        Me.grdEmails.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(682, 474)
        Me.cmdExit.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(119, 27)
        Me.cmdExit.TabIndex = 3
        Me.cmdExit.Text = "E&xit"
        Me.cmdExit.UseVisualStyleBackColor = True
        Me.cmdExit.VisualStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        Me.cmdExit.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        '
        'BackgroundWorker1
        '
        '
        'grpTest
        '
        Me.grpTest.Controls.Add(Me.chkOperateOnDates)
        Me.grpTest.Controls.Add(Me.dtpTo)
        Me.grpTest.Controls.Add(Me.lblOperateTo)
        Me.grpTest.Controls.Add(Me.dtpFrom)
        Me.grpTest.Controls.Add(Me.lblStatus)
        Me.grpTest.Controls.Add(Me.lblFolderName)
        Me.grpTest.Controls.Add(Me.ProgressBar1)
        Me.grpTest.Controls.Add(Me.cmdCancel)
        Me.grpTest.Controls.Add(Me.cmdRun)
        Me.grpTest.Location = New System.Drawing.Point(8, 4)
        Me.grpTest.Margin = New System.Windows.Forms.Padding(2)
        Me.grpTest.Name = "grpTest"
        Me.grpTest.Padding = New System.Windows.Forms.Padding(2)
        Me.grpTest.Size = New System.Drawing.Size(794, 129)
        Me.grpTest.TabIndex = 26
        Me.grpTest.TabStop = False
        Me.grpTest.Text = "Test"
        '
        'chkOperateOnDates
        '
        Me.chkOperateOnDates.AutoSize = True
        Me.chkOperateOnDates.Location = New System.Drawing.Point(5, 24)
        Me.chkOperateOnDates.Margin = New System.Windows.Forms.Padding(2)
        Me.chkOperateOnDates.Name = "chkOperateOnDates"
        Me.chkOperateOnDates.Size = New System.Drawing.Size(137, 17)
        Me.chkOperateOnDates.TabIndex = 35
        Me.chkOperateOnDates.Text = "Operate on emails from:"
        Me.chkOperateOnDates.UseVisualStyleBackColor = True
        '
        'dtpTo
        '
        Me.dtpTo.CustomFormat = "yyyy-MM-dd hh:mm tt"
        Me.dtpTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpTo.Location = New System.Drawing.Point(146, 46)
        Me.dtpTo.Margin = New System.Windows.Forms.Padding(2)
        Me.dtpTo.Name = "dtpTo"
        Me.dtpTo.Size = New System.Drawing.Size(158, 20)
        Me.dtpTo.TabIndex = 34
        '
        'lblOperateTo
        '
        Me.lblOperateTo.Location = New System.Drawing.Point(115, 46)
        Me.lblOperateTo.Name = "lblOperateTo"
        Me.lblOperateTo.Size = New System.Drawing.Size(26, 18)
        Me.lblOperateTo.TabIndex = 33
        Me.lblOperateTo.Text = "to:"
        Me.lblOperateTo.UseMnemonic = True
        '
        'dtpFrom
        '
        Me.dtpFrom.CustomFormat = "yyyy-MM-dd hh:mm tt"
        Me.dtpFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpFrom.Location = New System.Drawing.Point(146, 24)
        Me.dtpFrom.Margin = New System.Windows.Forms.Padding(2)
        Me.dtpFrom.Name = "dtpFrom"
        Me.dtpFrom.Size = New System.Drawing.Size(158, 20)
        Me.dtpFrom.TabIndex = 31
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(420, 24)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(358, 18)
        Me.lblStatus.TabIndex = 30
        Me.lblStatus.Text = "Status: Ready"
        Me.lblStatus.UseMnemonic = True
        '
        'lblFolderName
        '
        Me.lblFolderName.Location = New System.Drawing.Point(420, 72)
        Me.lblFolderName.Name = "lblFolderName"
        Me.lblFolderName.Size = New System.Drawing.Size(358, 18)
        Me.lblFolderName.TabIndex = 29
        Me.lblFolderName.Text = "Folder Name"
        Me.lblFolderName.UseMnemonic = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(420, 90)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(362, 16)
        Me.ProgressBar1.TabIndex = 28
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(184, 79)
        Me.cmdCancel.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(119, 27)
        Me.cmdCancel.TabIndex = 27
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        Me.cmdCancel.VisualStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        Me.cmdCancel.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        '
        'cmdRun
        '
        Me.cmdRun.Location = New System.Drawing.Point(46, 79)
        Me.cmdRun.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdRun.Name = "cmdRun"
        Me.cmdRun.Size = New System.Drawing.Size(119, 27)
        Me.cmdRun.TabIndex = 26
        Me.cmdRun.Text = "&Run"
        Me.cmdRun.UseVisualStyleBackColor = True
        Me.cmdRun.VisualStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        Me.cmdRun.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        '
        'cmdExecuteActions
        '
        Me.cmdExecuteActions.Location = New System.Drawing.Point(331, 474)
        Me.cmdExecuteActions.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdExecuteActions.Name = "cmdExecuteActions"
        Me.cmdExecuteActions.Size = New System.Drawing.Size(119, 27)
        Me.cmdExecuteActions.TabIndex = 27
        Me.cmdExecuteActions.Text = "&Execute Actions"
        Me.cmdExecuteActions.UseVisualStyleBackColor = True
        Me.cmdExecuteActions.VisualStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        Me.cmdExecuteActions.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        '
        'lblRowCount
        '
        Me.lblRowCount.Location = New System.Drawing.Point(12, 475)
        Me.lblRowCount.Name = "lblRowCount"
        Me.lblRowCount.Size = New System.Drawing.Size(160, 18)
        Me.lblRowCount.TabIndex = 31
        Me.lblRowCount.Text = "Row Count: 0"
        Me.lblRowCount.UseMnemonic = True
        '
        'cmdMeetsConditions
        '
        Me.cmdMeetsConditions.Location = New System.Drawing.Point(191, 474)
        Me.cmdMeetsConditions.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdMeetsConditions.Name = "cmdMeetsConditions"
        Me.cmdMeetsConditions.Size = New System.Drawing.Size(119, 27)
        Me.cmdMeetsConditions.TabIndex = 32
        Me.cmdMeetsConditions.Text = "Meets Conditions"
        Me.cmdMeetsConditions.UseVisualStyleBackColor = True
        Me.cmdMeetsConditions.VisualStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        Me.cmdMeetsConditions.VisualStyleBaseStyle = C1.Win.C1Input.VisualStyle.Office2010Blue
        '
        'frmTestSelectedRules
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(813, 513)
        Me.Controls.Add(Me.cmdMeetsConditions)
        Me.Controls.Add(Me.lblRowCount)
        Me.Controls.Add(Me.cmdExecuteActions)
        Me.Controls.Add(Me.grpTest)
        Me.Controls.Add(Me.cmdExit)
        Me.Controls.Add(Me.grpResults)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.Name = "frmTestSelectedRules"
        Me.Text = "Test Selected Rules"
        Me.grpResults.ResumeLayout(False)
        CType(Me.grdEmails, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpTest.ResumeLayout(False)
        Me.grpTest.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpResults As System.Windows.Forms.GroupBox
    Friend WithEvents cmdExit As C1.Win.C1Input.C1Button
    Friend WithEvents grdEmails As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents grpTest As System.Windows.Forms.GroupBox
    Friend WithEvents lblStatus As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents lblFolderName As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents cmdCancel As C1.Win.C1Input.C1Button
    Friend WithEvents cmdRun As C1.Win.C1Input.C1Button
    Friend WithEvents dtpTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblOperateTo As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents dtpFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkOperateOnDates As System.Windows.Forms.CheckBox
    Friend WithEvents cmdExecuteActions As C1.Win.C1Input.C1Button
    Friend WithEvents lblRowCount As C1.Win.C1SuperTooltip.C1SuperLabel
    Friend WithEvents cmdMeetsConditions As C1.Win.C1Input.C1Button
End Class
