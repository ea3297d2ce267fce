<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmMain
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
	Public WithEvents lblProgressValue As System.Windows.Forms.Label
	Public WithEvents lblProgress As System.Windows.Forms.Label
	Public WithEvents lblCampaignValue As System.Windows.Forms.Label
	Public WithEvents lblCampaign As System.Windows.Forms.Label
	Public WithEvents lblEmailing As System.Windows.Forms.Label
	Public WithEvents lblEmailingValue As System.Windows.Forms.Label
	Public WithEvents frameSendIndividuallyProgress As System.Windows.Forms.GroupBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
        Me.frameSendIndividuallyProgress = New System.Windows.Forms.GroupBox
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.lblProgressValue = New System.Windows.Forms.Label
        Me.lblProgress = New System.Windows.Forms.Label
        Me.lblCampaignValue = New System.Windows.Forms.Label
        Me.lblCampaign = New System.Windows.Forms.Label
        Me.lblEmailing = New System.Windows.Forms.Label
        Me.lblEmailingValue = New System.Windows.Forms.Label
        Me.cmdCancel = New C1.Win.C1Input.C1Button
        Me.cmdPause = New C1.Win.C1Input.C1Button
        Me.cmdResume = New C1.Win.C1Input.C1Button
        Me.cmdOk = New C1.Win.C1Input.C1Button
        Me.frameSendIndividuallyProgress.SuspendLayout()
        Me.SuspendLayout()
        '
        'frameSendIndividuallyProgress
        '
        Me.frameSendIndividuallyProgress.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.frameSendIndividuallyProgress.Controls.Add(Me.cmdOk)
        Me.frameSendIndividuallyProgress.Controls.Add(Me.cmdResume)
        Me.frameSendIndividuallyProgress.Controls.Add(Me.cmdPause)
        Me.frameSendIndividuallyProgress.Controls.Add(Me.cmdCancel)
        Me.frameSendIndividuallyProgress.Controls.Add(Me.ProgressBar1)
        Me.frameSendIndividuallyProgress.Controls.Add(Me.lblProgressValue)
        Me.frameSendIndividuallyProgress.Controls.Add(Me.lblProgress)
        Me.frameSendIndividuallyProgress.Controls.Add(Me.lblCampaignValue)
        Me.frameSendIndividuallyProgress.Controls.Add(Me.lblCampaign)
        Me.frameSendIndividuallyProgress.Controls.Add(Me.lblEmailing)
        Me.frameSendIndividuallyProgress.Controls.Add(Me.lblEmailingValue)
        Me.frameSendIndividuallyProgress.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.frameSendIndividuallyProgress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frameSendIndividuallyProgress.Location = New System.Drawing.Point(12, 13)
        Me.frameSendIndividuallyProgress.Name = "frameSendIndividuallyProgress"
        Me.frameSendIndividuallyProgress.Padding = New System.Windows.Forms.Padding(0)
        Me.frameSendIndividuallyProgress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frameSendIndividuallyProgress.Size = New System.Drawing.Size(708, 154)
        Me.frameSendIndividuallyProgress.TabIndex = 0
        Me.frameSendIndividuallyProgress.TabStop = False
        Me.frameSendIndividuallyProgress.Text = "Send Individually Progress"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(10, 82)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(689, 17)
        Me.ProgressBar1.TabIndex = 1
        '
        'lblProgressValue
        '
        Me.lblProgressValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblProgressValue.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblProgressValue.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgressValue.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblProgressValue.Location = New System.Drawing.Point(72, 41)
        Me.lblProgressValue.Name = "lblProgressValue"
        Me.lblProgressValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblProgressValue.Size = New System.Drawing.Size(273, 17)
        Me.lblProgressValue.TabIndex = 11
        '
        'lblProgress
        '
        Me.lblProgress.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblProgress.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblProgress.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblProgress.Location = New System.Drawing.Point(10, 41)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblProgress.Size = New System.Drawing.Size(63, 17)
        Me.lblProgress.TabIndex = 10
        Me.lblProgress.Text = "Progress:"
        '
        'lblCampaignValue
        '
        Me.lblCampaignValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblCampaignValue.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCampaignValue.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCampaignValue.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCampaignValue.Location = New System.Drawing.Point(74, 22)
        Me.lblCampaignValue.Name = "lblCampaignValue"
        Me.lblCampaignValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCampaignValue.Size = New System.Drawing.Size(563, 16)
        Me.lblCampaignValue.TabIndex = 9
        '
        'lblCampaign
        '
        Me.lblCampaign.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblCampaign.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCampaign.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCampaign.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCampaign.Location = New System.Drawing.Point(10, 22)
        Me.lblCampaign.Name = "lblCampaign"
        Me.lblCampaign.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCampaign.Size = New System.Drawing.Size(62, 15)
        Me.lblCampaign.TabIndex = 8
        Me.lblCampaign.Text = "Campaign:"
        '
        'lblEmailing
        '
        Me.lblEmailing.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblEmailing.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblEmailing.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEmailing.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblEmailing.Location = New System.Drawing.Point(10, 60)
        Me.lblEmailing.Name = "lblEmailing"
        Me.lblEmailing.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEmailing.Size = New System.Drawing.Size(49, 17)
        Me.lblEmailing.TabIndex = 7
        Me.lblEmailing.Text = "Emailing:"
        '
        'lblEmailingValue
        '
        Me.lblEmailingValue.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.lblEmailingValue.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblEmailingValue.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEmailingValue.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblEmailingValue.Location = New System.Drawing.Point(66, 60)
        Me.lblEmailingValue.Name = "lblEmailingValue"
        Me.lblEmailingValue.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblEmailingValue.Size = New System.Drawing.Size(609, 17)
        Me.lblEmailingValue.TabIndex = 6
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(64, 112)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(104, 22)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Text = "&Cancel Sending"
        Me.cmdCancel.UseVisualStyleBackColor = True
        Me.cmdCancel.VisualStyleBaseStyle = CType(2, C1.Win.C1Input.VisualStyle)
        '
        'cmdPause
        '
        Me.cmdPause.Location = New System.Drawing.Point(182, 112)
        Me.cmdPause.Name = "cmdPause"
        Me.cmdPause.Size = New System.Drawing.Size(104, 22)
        Me.cmdPause.TabIndex = 13
        Me.cmdPause.Text = "&Pause Sending"
        Me.cmdPause.UseVisualStyleBackColor = True
        Me.cmdPause.VisualStyleBaseStyle = CType(2, C1.Win.C1Input.VisualStyle)
        '
        'cmdResume
        '
        Me.cmdResume.Location = New System.Drawing.Point(300, 112)
        Me.cmdResume.Name = "cmdResume"
        Me.cmdResume.Size = New System.Drawing.Size(104, 22)
        Me.cmdResume.TabIndex = 14
        Me.cmdResume.Text = "&Resume Sending"
        Me.cmdResume.UseVisualStyleBackColor = True
        Me.cmdResume.VisualStyleBaseStyle = CType(2, C1.Win.C1Input.VisualStyle)
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(578, 114)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(104, 22)
        Me.cmdOk.TabIndex = 15
        Me.cmdOk.Text = "&Ok"
        Me.cmdOk.UseVisualStyleBackColor = True
        Me.cmdOk.VisualStyleBaseStyle = CType(2, C1.Win.C1Input.VisualStyle)
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(241, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(731, 179)
        Me.Controls.Add(Me.frameSendIndividuallyProgress)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 29)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Sending Individually"
        Me.frameSendIndividuallyProgress.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdCancel As C1.Win.C1Input.C1Button
    Friend WithEvents cmdOk As C1.Win.C1Input.C1Button
    Friend WithEvents cmdResume As C1.Win.C1Input.C1Button
    Friend WithEvents cmdPause As C1.Win.C1Input.C1Button
#End Region
End Class
