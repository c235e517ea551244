<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBackupOptions
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnApply = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.cmbTransferVerfication = New System.Windows.Forms.ComboBox
        Me.cmbPriority = New System.Windows.Forms.ComboBox
        Me.lblProcessingPriority = New System.Windows.Forms.Label
        Me.chkStealthMode = New System.Windows.Forms.CheckBox
        Me.chkQuietMode = New System.Windows.Forms.CheckBox
        Me.chkStoreCatalog = New System.Windows.Forms.CheckBox
        Me.chkRunSchedule = New System.Windows.Forms.CheckBox
        Me.lblTransferVerfication = New System.Windows.Forms.Label
        Me.folderbrowserDlg = New System.Windows.Forms.FolderBrowserDialog
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.txtBitBackupPath = New System.Windows.Forms.TextBox
        Me.btnBitBackup = New System.Windows.Forms.Button
        Me.txtTempPath = New System.Windows.Forms.TextBox
        Me.lblBitBackupPath = New System.Windows.Forms.Label
        Me.btnTempPath = New System.Windows.Forms.Button
        Me.lblTempFilePath = New System.Windows.Forms.Label
        Me.progressbarFileCopy = New System.Windows.Forms.ProgressBar
        Me.lblProgress = New System.Windows.Forms.Label
        Me.timerCopy = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.moveSpinProgress = New rbSpinProgress.SpinProgress
        Me.lblMove = New System.Windows.Forms.Label
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnCancel.ForeColor = System.Drawing.Color.White
        Me.btnCancel.Location = New System.Drawing.Point(274, 363)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(117, 24)
        Me.btnCancel.TabIndex = 62
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'btnApply
        '
        Me.btnApply.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnApply.ForeColor = System.Drawing.Color.White
        Me.btnApply.Location = New System.Drawing.Point(152, 363)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(116, 24)
        Me.btnApply.TabIndex = 61
        Me.btnApply.UseVisualStyleBackColor = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmbTransferVerfication)
        Me.GroupBox1.Controls.Add(Me.cmbPriority)
        Me.GroupBox1.Controls.Add(Me.lblProcessingPriority)
        Me.GroupBox1.Controls.Add(Me.chkStealthMode)
        Me.GroupBox1.Controls.Add(Me.chkQuietMode)
        Me.GroupBox1.Controls.Add(Me.chkStoreCatalog)
        Me.GroupBox1.Controls.Add(Me.chkRunSchedule)
        Me.GroupBox1.Controls.Add(Me.lblTransferVerfication)
        Me.GroupBox1.Location = New System.Drawing.Point(29, 65)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(476, 208)
        Me.GroupBox1.TabIndex = 63
        Me.GroupBox1.TabStop = False
        '
        'cmbTransferVerfication
        '
        Me.cmbTransferVerfication.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTransferVerfication.Location = New System.Drawing.Point(228, 17)
        Me.cmbTransferVerfication.Name = "cmbTransferVerfication"
        Me.cmbTransferVerfication.Size = New System.Drawing.Size(229, 21)
        Me.cmbTransferVerfication.TabIndex = 61
        '
        'cmbPriority
        '
        Me.cmbPriority.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPriority.Location = New System.Drawing.Point(228, 175)
        Me.cmbPriority.Name = "cmbPriority"
        Me.cmbPriority.Size = New System.Drawing.Size(229, 21)
        Me.cmbPriority.TabIndex = 67
        Me.ToolTip1.SetToolTip(Me.cmbPriority, "Select Windows Processing Priority (Default=Normal)")
        '
        'lblProcessingPriority
        '
        Me.lblProcessingPriority.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblProcessingPriority.Location = New System.Drawing.Point(10, 175)
        Me.lblProcessingPriority.Name = "lblProcessingPriority"
        Me.lblProcessingPriority.Size = New System.Drawing.Size(212, 21)
        Me.lblProcessingPriority.TabIndex = 68
        Me.lblProcessingPriority.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblProcessingPriority, "Select Windows Processing Priority (Default=Normal)")
        '
        'chkStealthMode
        '
        Me.chkStealthMode.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkStealthMode.ForeColor = System.Drawing.Color.Black
        Me.chkStealthMode.Location = New System.Drawing.Point(10, 139)
        Me.chkStealthMode.Name = "chkStealthMode"
        Me.chkStealthMode.Size = New System.Drawing.Size(447, 26)
        Me.chkStealthMode.TabIndex = 66
        Me.chkStealthMode.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ToolTip1.SetToolTip(Me.chkStealthMode, "If checked, prevents the Tray Icon and other screens from showing.")
        '
        'chkQuietMode
        '
        Me.chkQuietMode.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkQuietMode.ForeColor = System.Drawing.Color.Black
        Me.chkQuietMode.Location = New System.Drawing.Point(10, 108)
        Me.chkQuietMode.Name = "chkQuietMode"
        Me.chkQuietMode.Size = New System.Drawing.Size(447, 25)
        Me.chkQuietMode.TabIndex = 65
        Me.chkQuietMode.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ToolTip1.SetToolTip(Me.chkQuietMode, "Select this option to hide the progress screen during scheduled backups.")
        '
        'chkStoreCatalog
        '
        Me.chkStoreCatalog.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkStoreCatalog.ForeColor = System.Drawing.Color.Black
        Me.chkStoreCatalog.Location = New System.Drawing.Point(10, 77)
        Me.chkStoreCatalog.Name = "chkStoreCatalog"
        Me.chkStoreCatalog.Size = New System.Drawing.Size(447, 25)
        Me.chkStoreCatalog.TabIndex = 64
        Me.chkStoreCatalog.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ToolTip1.SetToolTip(Me.chkStoreCatalog, "If checked, catalog will always be sent on schedule, even if 0 files are backed u" & _
                "p.")
        '
        'chkRunSchedule
        '
        Me.chkRunSchedule.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkRunSchedule.ForeColor = System.Drawing.Color.Black
        Me.chkRunSchedule.Location = New System.Drawing.Point(10, 45)
        Me.chkRunSchedule.Name = "chkRunSchedule"
        Me.chkRunSchedule.Size = New System.Drawing.Size(447, 26)
        Me.chkRunSchedule.TabIndex = 63
        Me.chkRunSchedule.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.ToolTip1.SetToolTip(Me.chkRunSchedule, "Run backup scheduler when windows starts.")
        '
        'lblTransferVerfication
        '
        Me.lblTransferVerfication.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTransferVerfication.Location = New System.Drawing.Point(10, 17)
        Me.lblTransferVerfication.Name = "lblTransferVerfication"
        Me.lblTransferVerfication.Size = New System.Drawing.Size(212, 21)
        Me.lblTransferVerfication.TabIndex = 62
        Me.lblTransferVerfication.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblTransferVerfication, "Transfer Verification Mode (File-By-File)")
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.txtBitBackupPath)
        Me.GroupBox3.Controls.Add(Me.btnBitBackup)
        Me.GroupBox3.Controls.Add(Me.txtTempPath)
        Me.GroupBox3.Controls.Add(Me.lblBitBackupPath)
        Me.GroupBox3.Controls.Add(Me.btnTempPath)
        Me.GroupBox3.Controls.Add(Me.lblTempFilePath)
        Me.GroupBox3.Location = New System.Drawing.Point(29, 276)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(476, 79)
        Me.GroupBox3.TabIndex = 65
        Me.GroupBox3.TabStop = False
        '
        'txtBitBackupPath
        '
        Me.txtBitBackupPath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBitBackupPath.Location = New System.Drawing.Point(228, 48)
        Me.txtBitBackupPath.Name = "txtBitBackupPath"
        Me.txtBitBackupPath.Size = New System.Drawing.Size(193, 21)
        Me.txtBitBackupPath.TabIndex = 91
        Me.ToolTip1.SetToolTip(Me.txtBitBackupPath, "Designate Where to store patch files" & Global.Microsoft.VisualBasic.vbCrLf)
        '
        'btnBitBackup
        '
        Me.btnBitBackup.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnBitBackup.ForeColor = System.Drawing.Color.White
        Me.btnBitBackup.Location = New System.Drawing.Point(424, 48)
        Me.btnBitBackup.Name = "btnBitBackup"
        Me.btnBitBackup.Size = New System.Drawing.Size(42, 24)
        Me.btnBitBackup.TabIndex = 92
        Me.btnBitBackup.Text = "..."
        Me.ToolTip1.SetToolTip(Me.btnBitBackup, "Click to browse the folder")
        Me.btnBitBackup.UseVisualStyleBackColor = False
        '
        'txtTempPath
        '
        Me.txtTempPath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtTempPath.Location = New System.Drawing.Point(228, 14)
        Me.txtTempPath.Name = "txtTempPath"
        Me.txtTempPath.Size = New System.Drawing.Size(193, 21)
        Me.txtTempPath.TabIndex = 91
        Me.ToolTip1.SetToolTip(Me.txtTempPath, "Designate Where to create work files")
        '
        'lblBitBackupPath
        '
        Me.lblBitBackupPath.Location = New System.Drawing.Point(10, 48)
        Me.lblBitBackupPath.Name = "lblBitBackupPath"
        Me.lblBitBackupPath.Size = New System.Drawing.Size(212, 23)
        Me.lblBitBackupPath.TabIndex = 90
        Me.lblBitBackupPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblBitBackupPath, "Designate Where to store patch files")
        '
        'btnTempPath
        '
        Me.btnTempPath.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnTempPath.ForeColor = System.Drawing.Color.White
        Me.btnTempPath.Location = New System.Drawing.Point(424, 11)
        Me.btnTempPath.Name = "btnTempPath"
        Me.btnTempPath.Size = New System.Drawing.Size(42, 24)
        Me.btnTempPath.TabIndex = 92
        Me.btnTempPath.Text = "..."
        Me.ToolTip1.SetToolTip(Me.btnTempPath, "Click to browse the folder")
        Me.btnTempPath.UseVisualStyleBackColor = False
        '
        'lblTempFilePath
        '
        Me.lblTempFilePath.Location = New System.Drawing.Point(10, 15)
        Me.lblTempFilePath.Name = "lblTempFilePath"
        Me.lblTempFilePath.Size = New System.Drawing.Size(212, 24)
        Me.lblTempFilePath.TabIndex = 90
        Me.lblTempFilePath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblTempFilePath, "Designate Where to create work files")
        '
        'progressbarFileCopy
        '
        Me.progressbarFileCopy.Location = New System.Drawing.Point(29, 464)
        Me.progressbarFileCopy.Name = "progressbarFileCopy"
        Me.progressbarFileCopy.Size = New System.Drawing.Size(461, 21)
        Me.progressbarFileCopy.TabIndex = 66
        Me.progressbarFileCopy.Visible = False
        '
        'lblProgress
        '
        Me.lblProgress.AutoSize = True
        Me.lblProgress.Location = New System.Drawing.Point(31, 446)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(66, 13)
        Me.lblProgress.TabIndex = 67
        Me.lblProgress.Text = "Copying..."
        Me.lblProgress.Visible = False
        '
        'timerCopy
        '
        Me.timerCopy.Interval = 1000
        '
        'moveSpinProgress
        '
        Me.moveSpinProgress.BackColor = System.Drawing.Color.Transparent
        Me.moveSpinProgress.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.moveSpinProgress.BehindTransistionSegmentIsActive = False
        Me.moveSpinProgress.Location = New System.Drawing.Point(213, 455)
        Me.moveSpinProgress.Name = "moveSpinProgress"
        Me.moveSpinProgress.Size = New System.Drawing.Size(85, 80)
        Me.moveSpinProgress.TabIndex = 68
        Me.moveSpinProgress.TransistionSegment = 5
        Me.moveSpinProgress.Visible = False
        '
        'lblMove
        '
        Me.lblMove.AutoSize = True
        Me.lblMove.Location = New System.Drawing.Point(151, 551)
        Me.lblMove.Name = "lblMove"
        Me.lblMove.Size = New System.Drawing.Size(229, 13)
        Me.lblMove.TabIndex = 69
        Me.lblMove.Text = "Moving BitBackup Folder Please Wait..."
        Me.lblMove.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblMove.Visible = False
        '
        'frmBackupOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = My.Resources.Resources.imgbg
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(517, 422)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblMove)
        Me.Controls.Add(Me.moveSpinProgress)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.progressbarFileCopy)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.GroupBox3)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Verdana", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmBackupOptions"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnApply As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblProcessingPriority As System.Windows.Forms.Label
    Friend WithEvents cmbPriority As System.Windows.Forms.ComboBox
    Friend WithEvents chkStealthMode As System.Windows.Forms.CheckBox
    Friend WithEvents chkQuietMode As System.Windows.Forms.CheckBox
    Friend WithEvents chkStoreCatalog As System.Windows.Forms.CheckBox
    Friend WithEvents chkRunSchedule As System.Windows.Forms.CheckBox
    Friend WithEvents lblTransferVerfication As System.Windows.Forms.Label
    Friend WithEvents cmbTransferVerfication As System.Windows.Forms.ComboBox
    Friend WithEvents folderbrowserDlg As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents txtBitBackupPath As System.Windows.Forms.TextBox
    Friend WithEvents btnBitBackup As System.Windows.Forms.Button
    Friend WithEvents txtTempPath As System.Windows.Forms.TextBox
    Friend WithEvents lblBitBackupPath As System.Windows.Forms.Label
    Friend WithEvents btnTempPath As System.Windows.Forms.Button
    Friend WithEvents lblTempFilePath As System.Windows.Forms.Label
    Friend WithEvents progressbarFileCopy As System.Windows.Forms.ProgressBar
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents timerCopy As System.Windows.Forms.Timer
    Friend WithEvents moveSpinProgress As rbSpinProgress.SpinProgress
    Friend WithEvents lblMove As System.Windows.Forms.Label
#End Region
End Class
