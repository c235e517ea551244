<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmClientLocks
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.tabClientLocks = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.chkLockActiveDirectory = New System.Windows.Forms.CheckBox()
        Me.chkLockExchangeServer = New System.Windows.Forms.CheckBox()
        Me.chkLockSQLServer = New System.Windows.Forms.CheckBox()
        Me.chkLockSystemState = New System.Windows.Forms.CheckBox()
        Me.chkLockDeleteFiles = New System.Windows.Forms.CheckBox()
        Me.chkLockScheduler = New System.Windows.Forms.CheckBox()
        Me.chkLockCopyToDisk = New System.Windows.Forms.CheckBox()
        Me.chkLockFileSelection = New System.Windows.Forms.CheckBox()
        Me.chkLockRunNow = New System.Windows.Forms.CheckBox()
        Me.chkLockNewBackupSet = New System.Windows.Forms.CheckBox()
        Me.chkLockAutoSelect = New System.Windows.Forms.CheckBox()
        Me.chkLockEntireFileMenu = New System.Windows.Forms.CheckBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lbl365 = New System.Windows.Forms.Label()
        Me.lbl55 = New System.Windows.Forms.Label()
        Me.lbl6000 = New System.Windows.Forms.Label()
        Me.lbl10001 = New System.Windows.Forms.Label()
        Me.lbl10000 = New System.Windows.Forms.Label()
        Me.cmbExcludeTempFiles = New System.Windows.Forms.ComboBox()
        Me.lblExcludeTempFiles = New System.Windows.Forms.Label()
        Me.lblRetainLogs = New System.Windows.Forms.Label()
        Me.txtRetainLogs = New System.Windows.Forms.TextBox()
        Me.cmbShowSchedule = New System.Windows.Forms.ComboBox()
        Me.lblShowSchedule = New System.Windows.Forms.Label()
        Me.lblStoreNameChars = New System.Windows.Forms.Label()
        Me.txtStoreNameChars = New System.Windows.Forms.TextBox()
        Me.lblTimeOut = New System.Windows.Forms.Label()
        Me.txtTimeOut = New System.Windows.Forms.TextBox()
        Me.lblSubFolderLimit = New System.Windows.Forms.Label()
        Me.txtSubFolderLimit = New System.Windows.Forms.TextBox()
        Me.lblQueueLimit = New System.Windows.Forms.Label()
        Me.txtQueueLimit = New System.Windows.Forms.TextBox()
        Me.txtLogFolder = New System.Windows.Forms.TextBox()
        Me.gbBitBackupPerfOptions = New System.Windows.Forms.GroupBox()
        Me.lbl100 = New System.Windows.Forms.Label()
        Me.cmbSpeedLevel = New System.Windows.Forms.ComboBox()
        Me.lblSpeedLevel = New System.Windows.Forms.Label()
        Me.cmbMaxMemory = New System.Windows.Forms.ComboBox()
        Me.lblMaxMemory = New System.Windows.Forms.Label()
        Me.lblBitBackupFolder = New System.Windows.Forms.Label()
        Me.txtBitBackupFolder = New System.Windows.Forms.TextBox()
        Me.btnLogFolder = New System.Windows.Forms.Button()
        Me.lblLogFolder = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.grpVirtualExclusions = New System.Windows.Forms.GroupBox()
        Me.chklistVirtualExclusions = New System.Windows.Forms.CheckedListBox()
        Me.btnUpdateVirtualExclusions = New System.Windows.Forms.Button()
        Me.grpFolderExclusions = New System.Windows.Forms.GroupBox()
        Me.btnUpdateWildCardExclusions = New System.Windows.Forms.Button()
        Me.txtFolderExclusions = New System.Windows.Forms.TextBox()
        Me.cmbBackupSetName = New System.Windows.Forms.ComboBox()
        Me.lblBackupSetName = New System.Windows.Forms.Label()
        Me.grpFileExclusions = New System.Windows.Forms.GroupBox()
        Me.btnUpdateFileExclusions = New System.Windows.Forms.Button()
        Me.txtFileExclusions = New System.Windows.Forms.TextBox()
        Me.folderbrowserDlg = New System.Windows.Forms.FolderBrowserDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.tabClientLocks.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.gbBitBackupPerfOptions.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.grpVirtualExclusions.SuspendLayout()
        Me.grpFolderExclusions.SuspendLayout()
        Me.grpFileExclusions.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnOK.ForeColor = System.Drawing.Color.White
        Me.btnOK.Location = New System.Drawing.Point(127, 479)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(127, 24)
        Me.btnOK.TabIndex = 50
        Me.btnOK.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnCancel.ForeColor = System.Drawing.Color.White
        Me.btnCancel.Location = New System.Drawing.Point(261, 479)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(127, 24)
        Me.btnCancel.TabIndex = 50
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'tabClientLocks
        '
        Me.tabClientLocks.Controls.Add(Me.TabPage1)
        Me.tabClientLocks.Controls.Add(Me.TabPage2)
        Me.tabClientLocks.Controls.Add(Me.TabPage3)
        Me.tabClientLocks.Location = New System.Drawing.Point(17, 78)
        Me.tabClientLocks.Name = "tabClientLocks"
        Me.tabClientLocks.SelectedIndex = 0
        Me.tabClientLocks.Size = New System.Drawing.Size(465, 395)
        Me.tabClientLocks.TabIndex = 52
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.White
        Me.TabPage1.Controls.Add(Me.chkLockActiveDirectory)
        Me.TabPage1.Controls.Add(Me.chkLockExchangeServer)
        Me.TabPage1.Controls.Add(Me.chkLockSQLServer)
        Me.TabPage1.Controls.Add(Me.chkLockSystemState)
        Me.TabPage1.Controls.Add(Me.chkLockDeleteFiles)
        Me.TabPage1.Controls.Add(Me.chkLockScheduler)
        Me.TabPage1.Controls.Add(Me.chkLockCopyToDisk)
        Me.TabPage1.Controls.Add(Me.chkLockFileSelection)
        Me.TabPage1.Controls.Add(Me.chkLockRunNow)
        Me.TabPage1.Controls.Add(Me.chkLockNewBackupSet)
        Me.TabPage1.Controls.Add(Me.chkLockAutoSelect)
        Me.TabPage1.Controls.Add(Me.chkLockEntireFileMenu)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(457, 369)
        Me.TabPage1.TabIndex = 0
        '
        'chkLockActiveDirectory
        '
        Me.chkLockActiveDirectory.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockActiveDirectory.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockActiveDirectory.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockActiveDirectory.Location = New System.Drawing.Point(10, 279)
        Me.chkLockActiveDirectory.Name = "chkLockActiveDirectory"
        Me.chkLockActiveDirectory.Size = New System.Drawing.Size(436, 23)
        Me.chkLockActiveDirectory.TabIndex = 12
        Me.chkLockActiveDirectory.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'chkLockExchangeServer
        '
        Me.chkLockExchangeServer.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockExchangeServer.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockExchangeServer.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockExchangeServer.Location = New System.Drawing.Point(10, 339)
        Me.chkLockExchangeServer.Name = "chkLockExchangeServer"
        Me.chkLockExchangeServer.Size = New System.Drawing.Size(436, 23)
        Me.chkLockExchangeServer.TabIndex = 12
        Me.chkLockExchangeServer.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'chkLockSQLServer
        '
        Me.chkLockSQLServer.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockSQLServer.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockSQLServer.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockSQLServer.Location = New System.Drawing.Point(10, 309)
        Me.chkLockSQLServer.Name = "chkLockSQLServer"
        Me.chkLockSQLServer.Size = New System.Drawing.Size(436, 23)
        Me.chkLockSQLServer.TabIndex = 12
        Me.chkLockSQLServer.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'chkLockSystemState
        '
        Me.chkLockSystemState.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockSystemState.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockSystemState.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockSystemState.Location = New System.Drawing.Point(10, 249)
        Me.chkLockSystemState.Name = "chkLockSystemState"
        Me.chkLockSystemState.Size = New System.Drawing.Size(436, 23)
        Me.chkLockSystemState.TabIndex = 12
        Me.chkLockSystemState.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'chkLockDeleteFiles
        '
        Me.chkLockDeleteFiles.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockDeleteFiles.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockDeleteFiles.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockDeleteFiles.Location = New System.Drawing.Point(10, 219)
        Me.chkLockDeleteFiles.Name = "chkLockDeleteFiles"
        Me.chkLockDeleteFiles.Size = New System.Drawing.Size(436, 23)
        Me.chkLockDeleteFiles.TabIndex = 12
        Me.chkLockDeleteFiles.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'chkLockScheduler
        '
        Me.chkLockScheduler.BackColor = System.Drawing.Color.White
        Me.chkLockScheduler.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockScheduler.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockScheduler.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockScheduler.Location = New System.Drawing.Point(10, 9)
        Me.chkLockScheduler.Name = "chkLockScheduler"
        Me.chkLockScheduler.Size = New System.Drawing.Size(436, 23)
        Me.chkLockScheduler.TabIndex = 11
        Me.chkLockScheduler.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.chkLockScheduler.UseVisualStyleBackColor = False
        '
        'chkLockCopyToDisk
        '
        Me.chkLockCopyToDisk.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockCopyToDisk.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockCopyToDisk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockCopyToDisk.Location = New System.Drawing.Point(10, 189)
        Me.chkLockCopyToDisk.Name = "chkLockCopyToDisk"
        Me.chkLockCopyToDisk.Size = New System.Drawing.Size(436, 23)
        Me.chkLockCopyToDisk.TabIndex = 14
        Me.chkLockCopyToDisk.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'chkLockFileSelection
        '
        Me.chkLockFileSelection.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockFileSelection.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockFileSelection.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockFileSelection.Location = New System.Drawing.Point(10, 39)
        Me.chkLockFileSelection.Name = "chkLockFileSelection"
        Me.chkLockFileSelection.Size = New System.Drawing.Size(436, 23)
        Me.chkLockFileSelection.TabIndex = 13
        Me.chkLockFileSelection.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'chkLockRunNow
        '
        Me.chkLockRunNow.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockRunNow.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockRunNow.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockRunNow.Location = New System.Drawing.Point(10, 159)
        Me.chkLockRunNow.Name = "chkLockRunNow"
        Me.chkLockRunNow.Size = New System.Drawing.Size(436, 23)
        Me.chkLockRunNow.TabIndex = 8
        Me.chkLockRunNow.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'chkLockNewBackupSet
        '
        Me.chkLockNewBackupSet.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockNewBackupSet.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockNewBackupSet.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockNewBackupSet.Location = New System.Drawing.Point(10, 69)
        Me.chkLockNewBackupSet.Name = "chkLockNewBackupSet"
        Me.chkLockNewBackupSet.Size = New System.Drawing.Size(436, 23)
        Me.chkLockNewBackupSet.TabIndex = 7
        Me.chkLockNewBackupSet.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'chkLockAutoSelect
        '
        Me.chkLockAutoSelect.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockAutoSelect.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockAutoSelect.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockAutoSelect.Location = New System.Drawing.Point(10, 129)
        Me.chkLockAutoSelect.Name = "chkLockAutoSelect"
        Me.chkLockAutoSelect.Size = New System.Drawing.Size(436, 23)
        Me.chkLockAutoSelect.TabIndex = 10
        Me.chkLockAutoSelect.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'chkLockEntireFileMenu
        '
        Me.chkLockEntireFileMenu.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkLockEntireFileMenu.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLockEntireFileMenu.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLockEntireFileMenu.Location = New System.Drawing.Point(10, 99)
        Me.chkLockEntireFileMenu.Name = "chkLockEntireFileMenu"
        Me.chkLockEntireFileMenu.Size = New System.Drawing.Size(436, 23)
        Me.chkLockEntireFileMenu.TabIndex = 9
        Me.chkLockEntireFileMenu.TextAlign = System.Drawing.ContentAlignment.TopLeft
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.White
        Me.TabPage2.Controls.Add(Me.GroupBox2)
        Me.TabPage2.Controls.Add(Me.txtLogFolder)
        Me.TabPage2.Controls.Add(Me.gbBitBackupPerfOptions)
        Me.TabPage2.Controls.Add(Me.btnLogFolder)
        Me.TabPage2.Controls.Add(Me.lblLogFolder)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(457, 369)
        Me.TabPage2.TabIndex = 1
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lbl365)
        Me.GroupBox2.Controls.Add(Me.lbl55)
        Me.GroupBox2.Controls.Add(Me.lbl6000)
        Me.GroupBox2.Controls.Add(Me.lbl10001)
        Me.GroupBox2.Controls.Add(Me.lbl10000)
        Me.GroupBox2.Controls.Add(Me.cmbExcludeTempFiles)
        Me.GroupBox2.Controls.Add(Me.lblExcludeTempFiles)
        Me.GroupBox2.Controls.Add(Me.lblRetainLogs)
        Me.GroupBox2.Controls.Add(Me.txtRetainLogs)
        Me.GroupBox2.Controls.Add(Me.cmbShowSchedule)
        Me.GroupBox2.Controls.Add(Me.lblShowSchedule)
        Me.GroupBox2.Controls.Add(Me.lblStoreNameChars)
        Me.GroupBox2.Controls.Add(Me.txtStoreNameChars)
        Me.GroupBox2.Controls.Add(Me.lblTimeOut)
        Me.GroupBox2.Controls.Add(Me.txtTimeOut)
        Me.GroupBox2.Controls.Add(Me.lblSubFolderLimit)
        Me.GroupBox2.Controls.Add(Me.txtSubFolderLimit)
        Me.GroupBox2.Controls.Add(Me.lblQueueLimit)
        Me.GroupBox2.Controls.Add(Me.txtQueueLimit)
        Me.GroupBox2.Location = New System.Drawing.Point(6, 4)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(445, 204)
        Me.GroupBox2.TabIndex = 66
        Me.GroupBox2.TabStop = False
        '
        'lbl365
        '
        Me.lbl365.ForeColor = System.Drawing.Color.Maroon
        Me.lbl365.Location = New System.Drawing.Point(362, 147)
        Me.lbl365.Name = "lbl365"
        Me.lbl365.Size = New System.Drawing.Size(75, 18)
        Me.lbl365.TabIndex = 75
        Me.lbl365.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl55
        '
        Me.lbl55.ForeColor = System.Drawing.Color.Maroon
        Me.lbl55.Location = New System.Drawing.Point(362, 95)
        Me.lbl55.Name = "lbl55"
        Me.lbl55.Size = New System.Drawing.Size(75, 18)
        Me.lbl55.TabIndex = 76
        Me.lbl55.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl6000
        '
        Me.lbl6000.ForeColor = System.Drawing.Color.Maroon
        Me.lbl6000.Location = New System.Drawing.Point(362, 68)
        Me.lbl6000.Name = "lbl6000"
        Me.lbl6000.Size = New System.Drawing.Size(75, 18)
        Me.lbl6000.TabIndex = 77
        Me.lbl6000.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl10001
        '
        Me.lbl10001.ForeColor = System.Drawing.Color.Maroon
        Me.lbl10001.Location = New System.Drawing.Point(362, 41)
        Me.lbl10001.Name = "lbl10001"
        Me.lbl10001.Size = New System.Drawing.Size(75, 18)
        Me.lbl10001.TabIndex = 74
        Me.lbl10001.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl10000
        '
        Me.lbl10000.ForeColor = System.Drawing.Color.Maroon
        Me.lbl10000.Location = New System.Drawing.Point(362, 14)
        Me.lbl10000.Name = "lbl10000"
        Me.lbl10000.Size = New System.Drawing.Size(75, 18)
        Me.lbl10000.TabIndex = 73
        Me.lbl10000.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmbExcludeTempFiles
        '
        Me.cmbExcludeTempFiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbExcludeTempFiles.Items.AddRange(New Object() {"True", "False"})
        Me.cmbExcludeTempFiles.Location = New System.Drawing.Point(188, 175)
        Me.cmbExcludeTempFiles.Name = "cmbExcludeTempFiles"
        Me.cmbExcludeTempFiles.Size = New System.Drawing.Size(142, 21)
        Me.cmbExcludeTempFiles.TabIndex = 71
        '
        'lblExcludeTempFiles
        '
        Me.lblExcludeTempFiles.Location = New System.Drawing.Point(12, 175)
        Me.lblExcludeTempFiles.Name = "lblExcludeTempFiles"
        Me.lblExcludeTempFiles.Size = New System.Drawing.Size(168, 21)
        Me.lblExcludeTempFiles.TabIndex = 72
        Me.lblExcludeTempFiles.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblExcludeTempFiles, "Exclude Temp Files (*.tmp) during backup.")
        '
        'lblRetainLogs
        '
        Me.lblRetainLogs.Location = New System.Drawing.Point(12, 149)
        Me.lblRetainLogs.Name = "lblRetainLogs"
        Me.lblRetainLogs.Size = New System.Drawing.Size(168, 18)
        Me.lblRetainLogs.TabIndex = 69
        Me.lblRetainLogs.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblRetainLogs, "Number of days to retain logs on the client. (Default:3)")
        '
        'txtRetainLogs
        '
        Me.txtRetainLogs.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRetainLogs.Location = New System.Drawing.Point(188, 148)
        Me.txtRetainLogs.Name = "txtRetainLogs"
        Me.txtRetainLogs.Size = New System.Drawing.Size(142, 21)
        Me.txtRetainLogs.TabIndex = 70
        '
        'cmbShowSchedule
        '
        Me.cmbShowSchedule.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbShowSchedule.Items.AddRange(New Object() {"True", "False"})
        Me.cmbShowSchedule.Location = New System.Drawing.Point(188, 121)
        Me.cmbShowSchedule.Name = "cmbShowSchedule"
        Me.cmbShowSchedule.Size = New System.Drawing.Size(142, 21)
        Me.cmbShowSchedule.TabIndex = 67
        '
        'lblShowSchedule
        '
        Me.lblShowSchedule.Location = New System.Drawing.Point(12, 120)
        Me.lblShowSchedule.Name = "lblShowSchedule"
        Me.lblShowSchedule.Size = New System.Drawing.Size(168, 21)
        Me.lblShowSchedule.TabIndex = 68
        Me.lblShowSchedule.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblShowSchedule, "Shows the Tray Scheduler Window.")
        '
        'lblStoreNameChars
        '
        Me.lblStoreNameChars.Location = New System.Drawing.Point(12, 95)
        Me.lblStoreNameChars.Name = "lblStoreNameChars"
        Me.lblStoreNameChars.Size = New System.Drawing.Size(168, 18)
        Me.lblStoreNameChars.TabIndex = 65
        Me.lblStoreNameChars.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblStoreNameChars, "Number of characters to retain from the Original Filename. (Default:0)")
        '
        'txtStoreNameChars
        '
        Me.txtStoreNameChars.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtStoreNameChars.Location = New System.Drawing.Point(188, 94)
        Me.txtStoreNameChars.Name = "txtStoreNameChars"
        Me.txtStoreNameChars.Size = New System.Drawing.Size(142, 21)
        Me.txtStoreNameChars.TabIndex = 66
        '
        'lblTimeOut
        '
        Me.lblTimeOut.Location = New System.Drawing.Point(12, 68)
        Me.lblTimeOut.Name = "lblTimeOut"
        Me.lblTimeOut.Size = New System.Drawing.Size(168, 18)
        Me.lblTimeOut.TabIndex = 63
        Me.lblTimeOut.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblTimeOut, "Timeout value on client. (Default:60)")
        '
        'txtTimeOut
        '
        Me.txtTimeOut.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtTimeOut.Location = New System.Drawing.Point(188, 67)
        Me.txtTimeOut.Name = "txtTimeOut"
        Me.txtTimeOut.Size = New System.Drawing.Size(142, 21)
        Me.txtTimeOut.TabIndex = 64
        '
        'lblSubFolderLimit
        '
        Me.lblSubFolderLimit.Location = New System.Drawing.Point(12, 41)
        Me.lblSubFolderLimit.Name = "lblSubFolderLimit"
        Me.lblSubFolderLimit.Size = New System.Drawing.Size(168, 18)
        Me.lblSubFolderLimit.TabIndex = 61
        Me.lblSubFolderLimit.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblSubFolderLimit, "No. of files stored in each Backup folder on Server. (Default:10000)")
        '
        'txtSubFolderLimit
        '
        Me.txtSubFolderLimit.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSubFolderLimit.Location = New System.Drawing.Point(188, 40)
        Me.txtSubFolderLimit.Name = "txtSubFolderLimit"
        Me.txtSubFolderLimit.Size = New System.Drawing.Size(142, 21)
        Me.txtSubFolderLimit.TabIndex = 62
        '
        'lblQueueLimit
        '
        Me.lblQueueLimit.Location = New System.Drawing.Point(12, 14)
        Me.lblQueueLimit.Name = "lblQueueLimit"
        Me.lblQueueLimit.Size = New System.Drawing.Size(168, 18)
        Me.lblQueueLimit.TabIndex = 59
        Me.lblQueueLimit.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblQueueLimit, "Number of files transferred at a time. (Default:250)")
        '
        'txtQueueLimit
        '
        Me.txtQueueLimit.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtQueueLimit.Location = New System.Drawing.Point(188, 13)
        Me.txtQueueLimit.Name = "txtQueueLimit"
        Me.txtQueueLimit.Size = New System.Drawing.Size(142, 21)
        Me.txtQueueLimit.TabIndex = 60
        '
        'txtLogFolder
        '
        Me.txtLogFolder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLogFolder.Location = New System.Drawing.Point(217, 340)
        Me.txtLogFolder.Name = "txtLogFolder"
        Me.txtLogFolder.Size = New System.Drawing.Size(183, 21)
        Me.txtLogFolder.TabIndex = 55
        '
        'gbBitBackupPerfOptions
        '
        Me.gbBitBackupPerfOptions.Controls.Add(Me.lbl100)
        Me.gbBitBackupPerfOptions.Controls.Add(Me.cmbSpeedLevel)
        Me.gbBitBackupPerfOptions.Controls.Add(Me.lblSpeedLevel)
        Me.gbBitBackupPerfOptions.Controls.Add(Me.cmbMaxMemory)
        Me.gbBitBackupPerfOptions.Controls.Add(Me.lblMaxMemory)
        Me.gbBitBackupPerfOptions.Controls.Add(Me.lblBitBackupFolder)
        Me.gbBitBackupPerfOptions.Controls.Add(Me.txtBitBackupFolder)
        Me.gbBitBackupPerfOptions.Location = New System.Drawing.Point(6, 214)
        Me.gbBitBackupPerfOptions.Name = "gbBitBackupPerfOptions"
        Me.gbBitBackupPerfOptions.Size = New System.Drawing.Size(445, 114)
        Me.gbBitBackupPerfOptions.TabIndex = 60
        Me.gbBitBackupPerfOptions.TabStop = False
        '
        'lbl100
        '
        Me.lbl100.ForeColor = System.Drawing.Color.Maroon
        Me.lbl100.Location = New System.Drawing.Point(336, 19)
        Me.lbl100.Name = "lbl100"
        Me.lbl100.Size = New System.Drawing.Size(101, 18)
        Me.lbl100.TabIndex = 65
        Me.lbl100.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmbSpeedLevel
        '
        Me.cmbSpeedLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSpeedLevel.Items.AddRange(New Object() {"2", "4", "6", "8"})
        Me.cmbSpeedLevel.Location = New System.Drawing.Point(188, 85)
        Me.cmbSpeedLevel.Name = "cmbSpeedLevel"
        Me.cmbSpeedLevel.Size = New System.Drawing.Size(142, 21)
        Me.cmbSpeedLevel.TabIndex = 63
        '
        'lblSpeedLevel
        '
        Me.lblSpeedLevel.Location = New System.Drawing.Point(12, 85)
        Me.lblSpeedLevel.Name = "lblSpeedLevel"
        Me.lblSpeedLevel.Size = New System.Drawing.Size(168, 21)
        Me.lblSpeedLevel.TabIndex = 64
        Me.lblSpeedLevel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblSpeedLevel, "Specifies the speed level for BitBackup generation. (Default:4)")
        '
        'cmbMaxMemory
        '
        Me.cmbMaxMemory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMaxMemory.Items.AddRange(New Object() {"2", "4", "6", "8", "10", "12", "16"})
        Me.cmbMaxMemory.Location = New System.Drawing.Point(188, 56)
        Me.cmbMaxMemory.Name = "cmbMaxMemory"
        Me.cmbMaxMemory.Size = New System.Drawing.Size(142, 21)
        Me.cmbMaxMemory.TabIndex = 61
        '
        'lblMaxMemory
        '
        Me.lblMaxMemory.Location = New System.Drawing.Point(12, 55)
        Me.lblMaxMemory.Name = "lblMaxMemory"
        Me.lblMaxMemory.Size = New System.Drawing.Size(168, 21)
        Me.lblMaxMemory.TabIndex = 62
        Me.lblMaxMemory.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblMaxMemory, "Maximum Memory usage for BitBackup generation in size of MB. (Default:16)")
        '
        'lblBitBackupFolder
        '
        Me.lblBitBackupFolder.Location = New System.Drawing.Point(12, 21)
        Me.lblBitBackupFolder.Name = "lblBitBackupFolder"
        Me.lblBitBackupFolder.Size = New System.Drawing.Size(168, 23)
        Me.lblBitBackupFolder.TabIndex = 59
        Me.lblBitBackupFolder.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblBitBackupFolder, "Number of files stored in BitBackup folder (local storage). (Defualt - 5000)")
        '
        'txtBitBackupFolder
        '
        Me.txtBitBackupFolder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBitBackupFolder.Location = New System.Drawing.Point(188, 21)
        Me.txtBitBackupFolder.Name = "txtBitBackupFolder"
        Me.txtBitBackupFolder.Size = New System.Drawing.Size(142, 21)
        Me.txtBitBackupFolder.TabIndex = 60
        '
        'btnLogFolder
        '
        Me.btnLogFolder.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnLogFolder.ForeColor = System.Drawing.Color.White
        Me.btnLogFolder.Location = New System.Drawing.Point(406, 340)
        Me.btnLogFolder.Name = "btnLogFolder"
        Me.btnLogFolder.Size = New System.Drawing.Size(37, 24)
        Me.btnLogFolder.TabIndex = 59
        Me.btnLogFolder.Text = "..."
        Me.btnLogFolder.UseVisualStyleBackColor = False
        '
        'lblLogFolder
        '
        Me.lblLogFolder.Location = New System.Drawing.Point(12, 340)
        Me.lblLogFolder.Name = "lblLogFolder"
        Me.lblLogFolder.Size = New System.Drawing.Size(199, 18)
        Me.lblLogFolder.TabIndex = 54
        Me.lblLogFolder.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblLogFolder, "This is the location of Client's Log File")
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.Color.White
        Me.TabPage3.Controls.Add(Me.grpVirtualExclusions)
        Me.TabPage3.Controls.Add(Me.grpFolderExclusions)
        Me.TabPage3.Controls.Add(Me.cmbBackupSetName)
        Me.TabPage3.Controls.Add(Me.lblBackupSetName)
        Me.TabPage3.Controls.Add(Me.grpFileExclusions)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(457, 369)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Backup Exclusions"
        '
        'grpVirtualExclusions
        '
        Me.grpVirtualExclusions.Controls.Add(Me.chklistVirtualExclusions)
        Me.grpVirtualExclusions.Controls.Add(Me.btnUpdateVirtualExclusions)
        Me.grpVirtualExclusions.Location = New System.Drawing.Point(18, 249)
        Me.grpVirtualExclusions.Name = "grpVirtualExclusions"
        Me.grpVirtualExclusions.Size = New System.Drawing.Size(421, 100)
        Me.grpVirtualExclusions.TabIndex = 73
        Me.grpVirtualExclusions.TabStop = False
        Me.grpVirtualExclusions.Text = "Virtual Exclusions"
        '
        'chklistVirtualExclusions
        '
        Me.chklistVirtualExclusions.BackColor = System.Drawing.SystemColors.Window
        Me.chklistVirtualExclusions.FormattingEnabled = True
        Me.chklistVirtualExclusions.Items.AddRange(New Object() {"Windows Folder", "Temporary Folder", "Internet Cache Folder", "System Folder", "Cookie Folder", "History Folder", "Application Data Folder"})
        Me.chklistVirtualExclusions.Location = New System.Drawing.Point(12, 20)
        Me.chklistVirtualExclusions.Name = "chklistVirtualExclusions"
        Me.chklistVirtualExclusions.Size = New System.Drawing.Size(320, 68)
        Me.chklistVirtualExclusions.TabIndex = 4
        '
        'btnUpdateVirtualExclusions
        '
        Me.btnUpdateVirtualExclusions.Location = New System.Drawing.Point(338, 24)
        Me.btnUpdateVirtualExclusions.Name = "btnUpdateVirtualExclusions"
        Me.btnUpdateVirtualExclusions.Size = New System.Drawing.Size(73, 61)
        Me.btnUpdateVirtualExclusions.TabIndex = 2
        Me.btnUpdateVirtualExclusions.Text = "Update"
        Me.btnUpdateVirtualExclusions.UseVisualStyleBackColor = True
        '
        'grpFolderExclusions
        '
        Me.grpFolderExclusions.Controls.Add(Me.btnUpdateWildCardExclusions)
        Me.grpFolderExclusions.Controls.Add(Me.txtFolderExclusions)
        Me.grpFolderExclusions.Location = New System.Drawing.Point(18, 148)
        Me.grpFolderExclusions.Name = "grpFolderExclusions"
        Me.grpFolderExclusions.Size = New System.Drawing.Size(421, 100)
        Me.grpFolderExclusions.TabIndex = 72
        Me.grpFolderExclusions.TabStop = False
        Me.grpFolderExclusions.Text = "Wildcard Folder Exclusions"
        '
        'btnUpdateWildCardExclusions
        '
        Me.btnUpdateWildCardExclusions.Location = New System.Drawing.Point(338, 27)
        Me.btnUpdateWildCardExclusions.Name = "btnUpdateWildCardExclusions"
        Me.btnUpdateWildCardExclusions.Size = New System.Drawing.Size(73, 54)
        Me.btnUpdateWildCardExclusions.TabIndex = 2
        Me.btnUpdateWildCardExclusions.Text = "Update"
        Me.btnUpdateWildCardExclusions.UseVisualStyleBackColor = True
        '
        'txtFolderExclusions
        '
        Me.txtFolderExclusions.BackColor = System.Drawing.SystemColors.Window
        Me.txtFolderExclusions.Location = New System.Drawing.Point(12, 20)
        Me.txtFolderExclusions.Multiline = True
        Me.txtFolderExclusions.Name = "txtFolderExclusions"
        Me.txtFolderExclusions.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtFolderExclusions.Size = New System.Drawing.Size(320, 68)
        Me.txtFolderExclusions.TabIndex = 1
        '
        'cmbBackupSetName
        '
        Me.cmbBackupSetName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBackupSetName.Items.AddRange(New Object() {"True", "False"})
        Me.cmbBackupSetName.Location = New System.Drawing.Point(222, 14)
        Me.cmbBackupSetName.Name = "cmbBackupSetName"
        Me.cmbBackupSetName.Size = New System.Drawing.Size(217, 21)
        Me.cmbBackupSetName.TabIndex = 69
        '
        'lblBackupSetName
        '
        Me.lblBackupSetName.BackColor = System.Drawing.Color.White
        Me.lblBackupSetName.Location = New System.Drawing.Point(15, 14)
        Me.lblBackupSetName.Name = "lblBackupSetName"
        Me.lblBackupSetName.Size = New System.Drawing.Size(201, 21)
        Me.lblBackupSetName.TabIndex = 70
        Me.lblBackupSetName.Text = "Backupset Name"
        Me.lblBackupSetName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.lblBackupSetName, "BackupSet Name")
        '
        'grpFileExclusions
        '
        Me.grpFileExclusions.Controls.Add(Me.btnUpdateFileExclusions)
        Me.grpFileExclusions.Controls.Add(Me.txtFileExclusions)
        Me.grpFileExclusions.Location = New System.Drawing.Point(18, 46)
        Me.grpFileExclusions.Name = "grpFileExclusions"
        Me.grpFileExclusions.Size = New System.Drawing.Size(421, 100)
        Me.grpFileExclusions.TabIndex = 71
        Me.grpFileExclusions.TabStop = False
        Me.grpFileExclusions.Text = "Wildcard File Exclusions"
        '
        'btnUpdateFileExclusions
        '
        Me.btnUpdateFileExclusions.Location = New System.Drawing.Point(338, 29)
        Me.btnUpdateFileExclusions.Name = "btnUpdateFileExclusions"
        Me.btnUpdateFileExclusions.Size = New System.Drawing.Size(73, 54)
        Me.btnUpdateFileExclusions.TabIndex = 1
        Me.btnUpdateFileExclusions.Text = "Update"
        Me.btnUpdateFileExclusions.UseVisualStyleBackColor = True
        '
        'txtFileExclusions
        '
        Me.txtFileExclusions.BackColor = System.Drawing.SystemColors.Window
        Me.txtFileExclusions.Location = New System.Drawing.Point(12, 22)
        Me.txtFileExclusions.Multiline = True
        Me.txtFileExclusions.Name = "txtFileExclusions"
        Me.txtFileExclusions.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtFileExclusions.Size = New System.Drawing.Size(320, 68)
        Me.txtFileExclusions.TabIndex = 0
        '
        'frmClientLocks
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = My.Resources.Resources.imgbg
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(490, 550)
        Me.Controls.Add(Me.tabClientLocks)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Verdana", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmClientLocks"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.tabClientLocks.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.gbBitBackupPerfOptions.ResumeLayout(False)
        Me.gbBitBackupPerfOptions.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.grpVirtualExclusions.ResumeLayout(False)
        Me.grpFolderExclusions.ResumeLayout(False)
        Me.grpFolderExclusions.PerformLayout()
        Me.grpFileExclusions.ResumeLayout(False)
        Me.grpFileExclusions.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents tabClientLocks As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents chkLockDeleteFiles As System.Windows.Forms.CheckBox
    Friend WithEvents chkLockScheduler As System.Windows.Forms.CheckBox
    Friend WithEvents chkLockCopyToDisk As System.Windows.Forms.CheckBox
    Friend WithEvents chkLockFileSelection As System.Windows.Forms.CheckBox
    Friend WithEvents chkLockRunNow As System.Windows.Forms.CheckBox
    Friend WithEvents chkLockNewBackupSet As System.Windows.Forms.CheckBox
    Friend WithEvents chkLockAutoSelect As System.Windows.Forms.CheckBox
    Friend WithEvents chkLockEntireFileMenu As System.Windows.Forms.CheckBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents lblLogFolder As System.Windows.Forms.Label
    Friend WithEvents txtLogFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnLogFolder As System.Windows.Forms.Button
    Friend WithEvents gbBitBackupPerfOptions As System.Windows.Forms.GroupBox
    Friend WithEvents lbl100 As System.Windows.Forms.Label
    Friend WithEvents cmbSpeedLevel As System.Windows.Forms.ComboBox
    Friend WithEvents lblSpeedLevel As System.Windows.Forms.Label
    Friend WithEvents cmbMaxMemory As System.Windows.Forms.ComboBox
    Friend WithEvents lblMaxMemory As System.Windows.Forms.Label
    Friend WithEvents lblBitBackupFolder As System.Windows.Forms.Label
    Friend WithEvents txtBitBackupFolder As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents lbl365 As System.Windows.Forms.Label
    Friend WithEvents lbl55 As System.Windows.Forms.Label
    Friend WithEvents lbl6000 As System.Windows.Forms.Label
    Friend WithEvents lbl10001 As System.Windows.Forms.Label
    Friend WithEvents lbl10000 As System.Windows.Forms.Label
    Friend WithEvents cmbExcludeTempFiles As System.Windows.Forms.ComboBox
    Friend WithEvents lblExcludeTempFiles As System.Windows.Forms.Label
    Friend WithEvents lblRetainLogs As System.Windows.Forms.Label
    Friend WithEvents txtRetainLogs As System.Windows.Forms.TextBox
    Friend WithEvents cmbShowSchedule As System.Windows.Forms.ComboBox
    Friend WithEvents lblShowSchedule As System.Windows.Forms.Label
    Friend WithEvents lblStoreNameChars As System.Windows.Forms.Label
    Friend WithEvents txtStoreNameChars As System.Windows.Forms.TextBox
    Friend WithEvents lblTimeOut As System.Windows.Forms.Label
    Friend WithEvents txtTimeOut As System.Windows.Forms.TextBox
    Friend WithEvents lblSubFolderLimit As System.Windows.Forms.Label
    Friend WithEvents txtSubFolderLimit As System.Windows.Forms.TextBox
    Friend WithEvents lblQueueLimit As System.Windows.Forms.Label
    Friend WithEvents txtQueueLimit As System.Windows.Forms.TextBox
    Friend WithEvents folderbrowserDlg As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents cmbBackupSetName As System.Windows.Forms.ComboBox
    Friend WithEvents lblBackupSetName As System.Windows.Forms.Label
    Friend WithEvents grpVirtualExclusions As System.Windows.Forms.GroupBox
    Friend WithEvents grpFolderExclusions As System.Windows.Forms.GroupBox
    Friend WithEvents grpFileExclusions As System.Windows.Forms.GroupBox
    Friend WithEvents txtFileExclusions As System.Windows.Forms.TextBox
    Friend WithEvents btnUpdateVirtualExclusions As System.Windows.Forms.Button
    Friend WithEvents btnUpdateWildCardExclusions As System.Windows.Forms.Button
    Friend WithEvents txtFolderExclusions As System.Windows.Forms.TextBox
    Friend WithEvents btnUpdateFileExclusions As System.Windows.Forms.Button
    Friend WithEvents chklistVirtualExclusions As System.Windows.Forms.CheckedListBox
    Friend WithEvents chkLockActiveDirectory As System.Windows.Forms.CheckBox
    Friend WithEvents chkLockSQLServer As System.Windows.Forms.CheckBox
    Friend WithEvents chkLockSystemState As System.Windows.Forms.CheckBox
    Friend WithEvents chkLockExchangeServer As System.Windows.Forms.CheckBox
End Class
