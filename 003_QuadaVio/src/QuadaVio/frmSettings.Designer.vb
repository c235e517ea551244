Namespace QuadaVio
Partial Class frmSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lblLanguage As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents ddlLogLevel As System.Windows.Forms.ComboBox
    Friend WithEvents ddlLanguage As System.Windows.Forms.ComboBox
    Friend WithEvents btnSaveSettings As System.Windows.Forms.Button
    Friend WithEvents lblLogLevel As System.Windows.Forms.Label
    Friend WithEvents lblConfirmPassword As System.Windows.Forms.Label
    Friend WithEvents txtConfirmPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblBackupURL As System.Windows.Forms.Label
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents gbLoginInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblAccountGroup As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtServerURL As System.Windows.Forms.TextBox
    Friend WithEvents txtAuthentication As System.Windows.Forms.TextBox
    Friend WithEvents txtOverridePW As System.Windows.Forms.TextBox
    Friend WithEvents lblOverridePW As System.Windows.Forms.Label
    Friend WithEvents lblLang As System.Windows.Forms.Label
    Friend WithEvents btnSwitchAdvanced As System.Windows.Forms.Button
    Friend WithEvents folderbrowserDlg As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents pbUnLock As System.Windows.Forms.PictureBox
    Friend WithEvents mnuSettings As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuEncryption As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEncryptionKey As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdmin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAdvanced As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBackupOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBackupExclusions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClientLocks As System.Windows.Forms.ToolStripMenuItem
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.lblLanguage = New System.Windows.Forms.Label
        Me.ddlLogLevel = New System.Windows.Forms.ComboBox
        Me.lblLogLevel = New System.Windows.Forms.Label
        Me.ddlLanguage = New System.Windows.Forms.ComboBox
        Me.gbLoginInfo = New System.Windows.Forms.GroupBox
        Me.lblOverridePW = New System.Windows.Forms.Label
        Me.txtOverridePW = New System.Windows.Forms.TextBox
        Me.lblConfirmPassword = New System.Windows.Forms.Label
        Me.txtConfirmPassword = New System.Windows.Forms.TextBox
        Me.txtServerURL = New System.Windows.Forms.TextBox
        Me.lblBackupURL = New System.Windows.Forms.Label
        Me.lblPort = New System.Windows.Forms.Label
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.lblAccountGroup = New System.Windows.Forms.Label
        Me.txtAuthentication = New System.Windows.Forms.TextBox
        Me.lblPassword = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.lblUserName = New System.Windows.Forms.Label
        Me.txtUserName = New System.Windows.Forms.TextBox
        Me.pbUnLock = New System.Windows.Forms.PictureBox
        Me.btnSaveSettings = New System.Windows.Forms.Button
        Me.lblLang = New System.Windows.Forms.Label
        Me.btnSwitchAdvanced = New System.Windows.Forms.Button
        Me.folderbrowserDlg = New System.Windows.Forms.FolderBrowserDialog
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuSettings = New System.Windows.Forms.MenuStrip
        Me.mnuEncryption = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEncryptionKey = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAdmin = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuAdvanced = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuBackupOptions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuBackupExclusions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuClientLocks = New System.Windows.Forms.ToolStripMenuItem
        Me.gbLoginInfo.SuspendLayout()
        CType(Me.pbUnLock, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblLanguage
        '
        Me.lblLanguage.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLanguage.Location = New System.Drawing.Point(38, 54)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(129, 21)
        Me.lblLanguage.TabIndex = 36
        Me.lblLanguage.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ddlLogLevel
        '
        Me.ddlLogLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlLogLevel.Location = New System.Drawing.Point(177, 91)
        Me.ddlLogLevel.Name = "ddlLogLevel"
        Me.ddlLogLevel.Size = New System.Drawing.Size(220, 21)
        Me.ddlLogLevel.TabIndex = 4
        '
        'lblLogLevel
        '
        Me.lblLogLevel.Location = New System.Drawing.Point(37, 90)
        Me.lblLogLevel.Name = "lblLogLevel"
        Me.lblLogLevel.Size = New System.Drawing.Size(129, 21)
        Me.lblLogLevel.TabIndex = 41
        Me.lblLogLevel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.lblLogLevel, "Sets the log level mode on the client. (Default:Standard)")
        '
        'ddlLanguage
        '
        Me.ddlLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlLanguage.Location = New System.Drawing.Point(177, 54)
        Me.ddlLanguage.Name = "ddlLanguage"
        Me.ddlLanguage.Size = New System.Drawing.Size(220, 21)
        Me.ddlLanguage.TabIndex = 3
        '
        'gbLoginInfo
        '
        Me.gbLoginInfo.Controls.Add(Me.lblOverridePW)
        Me.gbLoginInfo.Controls.Add(Me.txtOverridePW)
        Me.gbLoginInfo.Controls.Add(Me.lblConfirmPassword)
        Me.gbLoginInfo.Controls.Add(Me.txtConfirmPassword)
        Me.gbLoginInfo.Controls.Add(Me.txtServerURL)
        Me.gbLoginInfo.Controls.Add(Me.lblBackupURL)
        Me.gbLoginInfo.Controls.Add(Me.lblPort)
        Me.gbLoginInfo.Controls.Add(Me.txtPort)
        Me.gbLoginInfo.Controls.Add(Me.lblAccountGroup)
        Me.gbLoginInfo.Controls.Add(Me.txtAuthentication)
        Me.gbLoginInfo.Controls.Add(Me.lblPassword)
        Me.gbLoginInfo.Controls.Add(Me.txtPassword)
        Me.gbLoginInfo.Controls.Add(Me.lblUserName)
        Me.gbLoginInfo.Controls.Add(Me.txtUserName)
        Me.gbLoginInfo.Location = New System.Drawing.Point(21, 118)
        Me.gbLoginInfo.Name = "gbLoginInfo"
        Me.gbLoginInfo.Size = New System.Drawing.Size(426, 201)
        Me.gbLoginInfo.TabIndex = 43
        Me.gbLoginInfo.TabStop = False
        '
        'lblOverridePW
        '
        Me.lblOverridePW.Location = New System.Drawing.Point(16, 166)
        Me.lblOverridePW.Name = "lblOverridePW"
        Me.lblOverridePW.Size = New System.Drawing.Size(162, 18)
        Me.lblOverridePW.TabIndex = 48
        Me.lblOverridePW.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.lblOverridePW, "Administrator Override Password (Default: Admin). Used for modifications through " & _
                "the Client's Override Password.")
        '
        'txtOverridePW
        '
        Me.txtOverridePW.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtOverridePW.Location = New System.Drawing.Point(187, 165)
        Me.txtOverridePW.Name = "txtOverridePW"
        Me.txtOverridePW.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtOverridePW.Size = New System.Drawing.Size(161, 21)
        Me.txtOverridePW.TabIndex = 11
        '
        'lblConfirmPassword
        '
        Me.lblConfirmPassword.Location = New System.Drawing.Point(16, 70)
        Me.lblConfirmPassword.Name = "lblConfirmPassword"
        Me.lblConfirmPassword.Size = New System.Drawing.Size(162, 18)
        Me.lblConfirmPassword.TabIndex = 2
        Me.lblConfirmPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtConfirmPassword
        '
        Me.txtConfirmPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtConfirmPassword.Location = New System.Drawing.Point(187, 69)
        Me.txtConfirmPassword.Name = "txtConfirmPassword"
        Me.txtConfirmPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtConfirmPassword.Size = New System.Drawing.Size(161, 21)
        Me.txtConfirmPassword.TabIndex = 7
        '
        'txtServerURL
        '
        Me.txtServerURL.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtServerURL.Location = New System.Drawing.Point(187, 93)
        Me.txtServerURL.Name = "txtServerURL"
        Me.txtServerURL.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtServerURL.Size = New System.Drawing.Size(161, 21)
        Me.txtServerURL.TabIndex = 8
        '
        'lblBackupURL
        '
        Me.lblBackupURL.Location = New System.Drawing.Point(16, 94)
        Me.lblBackupURL.Name = "lblBackupURL"
        Me.lblBackupURL.Size = New System.Drawing.Size(162, 18)
        Me.lblBackupURL.TabIndex = 3
        Me.lblBackupURL.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.lblBackupURL, "Server Host Address (DNS, IP, Domain)")
        '
        'lblPort
        '
        Me.lblPort.Location = New System.Drawing.Point(97, 120)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(83, 15)
        Me.lblPort.TabIndex = 3
        Me.lblPort.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.lblPort, "Command Port of Server")
        '
        'txtPort
        '
        Me.txtPort.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPort.Location = New System.Drawing.Point(187, 117)
        Me.txtPort.MaxLength = 5
        Me.txtPort.Name = "txtPort"
        Me.txtPort.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPort.Size = New System.Drawing.Size(161, 21)
        Me.txtPort.TabIndex = 10
        '
        'lblAccountGroup
        '
        Me.lblAccountGroup.Location = New System.Drawing.Point(16, 142)
        Me.lblAccountGroup.Name = "lblAccountGroup"
        Me.lblAccountGroup.Size = New System.Drawing.Size(162, 18)
        Me.lblAccountGroup.TabIndex = 3
        Me.lblAccountGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.lblAccountGroup, "Account Group")
        '
        'txtAuthentication
        '
        Me.txtAuthentication.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtAuthentication.Location = New System.Drawing.Point(187, 141)
        Me.txtAuthentication.Name = "txtAuthentication"
        Me.txtAuthentication.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtAuthentication.Size = New System.Drawing.Size(161, 21)
        Me.txtAuthentication.TabIndex = 9
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(16, 46)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(162, 18)
        Me.lblPassword.TabIndex = 2
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtPassword
        '
        Me.txtPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPassword.Location = New System.Drawing.Point(187, 45)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(161, 21)
        Me.txtPassword.TabIndex = 6
        '
        'lblUserName
        '
        Me.lblUserName.Location = New System.Drawing.Point(16, 22)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(162, 18)
        Me.lblUserName.TabIndex = 2
        Me.lblUserName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtUserName
        '
        Me.txtUserName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtUserName.Location = New System.Drawing.Point(187, 21)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtUserName.Size = New System.Drawing.Size(161, 21)
        Me.txtUserName.TabIndex = 5
        '
        'pbUnLock
        '
        Me.pbUnLock.Location = New System.Drawing.Point(421, 84)
        Me.pbUnLock.Name = "pbUnLock"
        Me.pbUnLock.Size = New System.Drawing.Size(26, 27)
        Me.pbUnLock.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbUnLock.TabIndex = 50
        Me.pbUnLock.TabStop = False
        '
        'btnSaveSettings
        '
        Me.btnSaveSettings.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnSaveSettings.ForeColor = System.Drawing.Color.White
        Me.btnSaveSettings.Location = New System.Drawing.Point(66, 325)
        Me.btnSaveSettings.Name = "btnSaveSettings"
        Me.btnSaveSettings.Size = New System.Drawing.Size(128, 24)
        Me.btnSaveSettings.TabIndex = 1
        Me.btnSaveSettings.UseVisualStyleBackColor = False
        '
        'lblLang
        '
        Me.lblLang.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLang.ForeColor = System.Drawing.Color.ForestGreen
        Me.lblLang.Location = New System.Drawing.Point(174, 52)
        Me.lblLang.Name = "lblLang"
        Me.lblLang.Size = New System.Drawing.Size(216, 21)
        Me.lblLang.TabIndex = 48
        Me.lblLang.Text = "English US"
        Me.lblLang.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLang.Visible = False
        '
        'btnSwitchAdvanced
        '
        Me.btnSwitchAdvanced.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnSwitchAdvanced.ForeColor = System.Drawing.Color.White
        Me.btnSwitchAdvanced.Location = New System.Drawing.Point(200, 325)
        Me.btnSwitchAdvanced.Name = "btnSwitchAdvanced"
        Me.btnSwitchAdvanced.Size = New System.Drawing.Size(220, 24)
        Me.btnSwitchAdvanced.TabIndex = 49
        Me.ToolTip1.SetToolTip(Me.btnSwitchAdvanced, "To view the client interface in Advanced mode")
        Me.btnSwitchAdvanced.UseVisualStyleBackColor = False
        '
        'mnuSettings
        '
        Me.mnuSettings.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEncryption, Me.mnuAdmin})
        Me.mnuSettings.Location = New System.Drawing.Point(0, 0)
        Me.mnuSettings.Name = "mnuSettings"
        Me.mnuSettings.Size = New System.Drawing.Size(459, 24)
        Me.mnuSettings.TabIndex = 51
        Me.mnuSettings.Text = "MenuStrip1"
        '
        'mnuEncryption
        '
        Me.mnuEncryption.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEncryptionKey})
        Me.mnuEncryption.Font = New System.Drawing.Font("Verdana", 8.25!)
        Me.mnuEncryption.Name = "mnuEncryption"
        Me.mnuEncryption.Size = New System.Drawing.Size(79, 20)
        Me.mnuEncryption.Text = "Encryption"
        '
        'mnuEncryptionKey
        '
        Me.mnuEncryptionKey.Name = "mnuEncryptionKey"
        Me.mnuEncryptionKey.Size = New System.Drawing.Size(219, 22)
        Me.mnuEncryptionKey.Text = "Change Encryption Key"
        '
        'mnuAdmin
        '
        Me.mnuAdmin.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAdvanced, Me.mnuBackupOptions, Me.mnuBackupExclusions, Me.mnuClientLocks})
        Me.mnuAdmin.Name = "mnuAdmin"
        Me.mnuAdmin.Size = New System.Drawing.Size(48, 20)
        Me.mnuAdmin.Text = "Admin"
        Me.mnuAdmin.Visible = False
        '
        'mnuAdvanced
        '
        Me.mnuAdvanced.Name = "mnuAdvanced"
        Me.mnuAdvanced.Size = New System.Drawing.Size(173, 22)
        Me.mnuAdvanced.Text = "Advanced Options"
        '
        'mnuBackupOptions
        '
        Me.mnuBackupOptions.Name = "mnuBackupOptions"
        Me.mnuBackupOptions.Size = New System.Drawing.Size(173, 22)
        Me.mnuBackupOptions.Text = "Backup Options"
        '
        'mnuBackupExclusions
        '
        Me.mnuBackupExclusions.Name = "mnuBackupExclusions"
        Me.mnuBackupExclusions.Size = New System.Drawing.Size(173, 22)
        Me.mnuBackupExclusions.Text = "Backup Exclusions"
        '
        'mnuClientLocks
        '
        Me.mnuClientLocks.Name = "mnuClientLocks"
        Me.mnuClientLocks.Size = New System.Drawing.Size(173, 22)
        Me.mnuClientLocks.Text = "Client Locks"
        '
        'frmSettings
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 14)
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = My.Resources.Resources.imgbg
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(459, 383)
        Me.Controls.Add(Me.pbUnLock)
        Me.Controls.Add(Me.btnSwitchAdvanced)
        Me.Controls.Add(Me.btnSaveSettings)
        Me.Controls.Add(Me.ddlLogLevel)
        Me.Controls.Add(Me.lblLogLevel)
        Me.Controls.Add(Me.lblLanguage)
        Me.Controls.Add(Me.ddlLanguage)
        Me.Controls.Add(Me.lblLang)
        Me.Controls.Add(Me.gbLoginInfo)
        Me.Controls.Add(Me.mnuSettings)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MainMenuStrip = Me.mnuSettings
        Me.MaximizeBox = False
        Me.Name = "frmSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.gbLoginInfo.ResumeLayout(False)
        Me.gbLoginInfo.PerformLayout()
        CType(Me.pbUnLock, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuSettings.ResumeLayout(False)
        Me.mnuSettings.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
End Namespace
