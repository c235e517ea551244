Option Strict Off
Option Explicit On 

Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.IO
Imports System.Threading
Imports RBSysLibNet82.basIni
Imports RBackupDAL.DBRB6X
Imports rbSpinProgress
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient

Namespace QuadaVio
Partial Public Class frmBackupSet
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBackupSet))
        Me.lblStep = New System.Windows.Forms.Label
        Me.btnBack = New System.Windows.Forms.Button
        Me.btnNext = New System.Windows.Forms.Button
        Me.PnlStep1 = New System.Windows.Forms.Panel
        Me.btnRename = New System.Windows.Forms.Button
        Me.lblLoading = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.SpinProgress1 = New rbSpinProgress.SpinProgress
        Me.txtBSName = New System.Windows.Forms.TextBox
        Me.lblBSName = New System.Windows.Forms.Label
        Me.cmbBSName = New System.Windows.Forms.ComboBox
        Me.btnRunNow = New System.Windows.Forms.Button
        Me.btnCopyToDisk = New System.Windows.Forms.Button
        Me.btnBSDelete = New System.Windows.Forms.Button
        Me.chkShortcut = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.rbCreateBackupSet = New System.Windows.Forms.RadioButton
        Me.rbEditBackupSet = New System.Windows.Forms.RadioButton
        Me.pbBackupSet = New System.Windows.Forms.PictureBox
        Me.lblHeadBackup = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.PnlStep2 = New System.Windows.Forms.Panel
        Me.folderView = New LogicNP.FolderViewControl.FolderView
        Me.btnAutoSelect = New System.Windows.Forms.Button
        Me.chkAutoSelect = New System.Windows.Forms.CheckBox
        Me.lblFileSet = New System.Windows.Forms.Label
        Me.lblAdvFileSelection = New System.Windows.Forms.Label
        Me.lvFileSet = New System.Windows.Forms.ListView
        Me.pnlButtons = New System.Windows.Forms.Panel
        Me.btnClear = New System.Windows.Forms.Button
        Me.btnExclude = New System.Windows.Forms.Button
        Me.btnInclude = New System.Windows.Forms.Button
        Me.gbAutoSelect = New System.Windows.Forms.GroupBox
        Me.lblIncludeTypes = New System.Windows.Forms.Label
        Me.lblFTypeExcluded = New System.Windows.Forms.Label
        Me.lblFTypeIncluded = New System.Windows.Forms.Label
        Me.lblExcludeTypes = New System.Windows.Forms.Label
        Me.cmenuFileSelect = New System.Windows.Forms.ContextMenu
        Me.mnuFInclude = New System.Windows.Forms.MenuItem
        Me.mnuFExclude = New System.Windows.Forms.MenuItem
        Me.mnuFClear = New System.Windows.Forms.MenuItem
        Me.PnlStep3 = New System.Windows.Forms.Panel
        Me.gbSchedule = New System.Windows.Forms.GroupBox
        Me.lblAttemptWindow = New System.Windows.Forms.Label
        Me.dtpStartDate = New System.Windows.Forms.DateTimePicker
        Me.ddlAttemptWindow = New System.Windows.Forms.ComboBox
        Me.btnSAdvanced = New System.Windows.Forms.Button
        Me.lblStartDate = New System.Windows.Forms.Label
        Me.lblDateFormat = New System.Windows.Forms.Label
        Me.lblStartTime = New System.Windows.Forms.Label
        Me.chkEvery = New System.Windows.Forms.CheckBox
        Me.chkFirst = New System.Windows.Forms.CheckBox
        Me.chkSecond = New System.Windows.Forms.CheckBox
        Me.chkThird = New System.Windows.Forms.CheckBox
        Me.chkFourth = New System.Windows.Forms.CheckBox
        Me.chkFifth = New System.Windows.Forms.CheckBox
        Me.chkThursday = New System.Windows.Forms.CheckBox
        Me.rbDaily = New System.Windows.Forms.RadioButton
        Me.rbWeekly = New System.Windows.Forms.RadioButton
        Me.rbMonthly = New System.Windows.Forms.RadioButton
        Me.rbOnceOnly = New System.Windows.Forms.RadioButton
        Me.rbOnDemand = New System.Windows.Forms.RadioButton
        Me.chkWednesday = New System.Windows.Forms.CheckBox
        Me.chkSunday = New System.Windows.Forms.CheckBox
        Me.chkFriday = New System.Windows.Forms.CheckBox
        Me.chkMonday = New System.Windows.Forms.CheckBox
        Me.chkTuesday = New System.Windows.Forms.CheckBox
        Me.chkSaturday = New System.Windows.Forms.CheckBox
        Me.ddlStartTime = New System.Windows.Forms.ComboBox
        Me.txtStartDate = New System.Windows.Forms.TextBox
        Me.txtOverridePW = New System.Windows.Forms.TextBox
        Me.gbBitBackupOptions = New System.Windows.Forms.GroupBox
        Me.nudPatchNumber = New Spinner.rbSpinner
        Me.rbThresholdSize = New System.Windows.Forms.RadioButton
        Me.rbRollForwardThreshold = New System.Windows.Forms.RadioButton
        Me.chkDiffMode = New System.Windows.Forms.CheckBox
        Me.cmbPatchThreshold = New System.Windows.Forms.ComboBox
        Me.gbBackupType = New System.Windows.Forms.GroupBox
        Me.rbIncremental = New System.Windows.Forms.RadioButton
        Me.rbDifferential = New System.Windows.Forms.RadioButton
        Me.rbFull = New System.Windows.Forms.RadioButton
        Me.rbBitbackup = New System.Windows.Forms.RadioButton
        Me.lblHeadScheduling = New System.Windows.Forms.Label
        Me.gbWinAccount = New System.Windows.Forms.GroupBox
        Me.chkSystem = New System.Windows.Forms.CheckBox
        Me.txtUserName = New System.Windows.Forms.TextBox
        Me.lblUserName = New System.Windows.Forms.Label
        Me.lblPassword = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.btnFinish = New System.Windows.Forms.Button
        Me.pnlStep5 = New System.Windows.Forms.Panel
        Me.btnAutoCancel = New System.Windows.Forms.Button
        Me.btnOk = New System.Windows.Forms.Button
        Me.tabAutoSelect = New System.Windows.Forms.TabControl
        Me.tabSysTypes = New System.Windows.Forms.TabPage
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.btnAClear = New System.Windows.Forms.Button
        Me.btnAExclude = New System.Windows.Forms.Button
        Me.btnAInclude = New System.Windows.Forms.Button
        Me.lvFileTypes = New System.Windows.Forms.ListView
        Me.tabUserTypes = New System.Windows.Forms.TabPage
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.btnUClear = New System.Windows.Forms.Button
        Me.btnUExclude = New System.Windows.Forms.Button
        Me.btnUInclude = New System.Windows.Forms.Button
        Me.btnAutoDelete = New System.Windows.Forms.Button
        Me.btnAutoEdit = New System.Windows.Forms.Button
        Me.btnAutoAdd = New System.Windows.Forms.Button
        Me.lvUserTypes = New System.Windows.Forms.ListView
        Me.cmenuUserSelect = New System.Windows.Forms.ContextMenu
        Me.mnuUInclude = New System.Windows.Forms.MenuItem
        Me.mnuUExclude = New System.Windows.Forms.MenuItem
        Me.mnuUClear = New System.Windows.Forms.MenuItem
        Me.gbUType = New System.Windows.Forms.GroupBox
        Me.txtTypeName = New System.Windows.Forms.TextBox
        Me.lblFTypeName = New System.Windows.Forms.Label
        Me.txtTypeExt = New System.Windows.Forms.TextBox
        Me.lblFileExtension = New System.Windows.Forms.Label
        Me.btnAddToList = New System.Windows.Forms.Button
        Me.btnASClear = New System.Windows.Forms.Button
        Me.imgIconList = New System.Windows.Forms.ImageList(Me.components)
        Me.imgUserIconList = New System.Windows.Forms.ImageList(Me.components)
        Me.imgIconList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.dlgFolderBrowser = New System.Windows.Forms.FolderBrowserDialog
        Me.lblHBSName = New System.Windows.Forms.Label
        Me.ImgIconList2 = New System.Windows.Forms.ImageList(Me.components)
        Me.TimerLoading = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.PnlStep1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.pbBackupSet, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PnlStep2.SuspendLayout()
        Me.pnlButtons.SuspendLayout()
        Me.gbAutoSelect.SuspendLayout()
        Me.PnlStep3.SuspendLayout()
        Me.gbSchedule.SuspendLayout()
        Me.gbBitBackupOptions.SuspendLayout()
        Me.gbBackupType.SuspendLayout()
        Me.gbWinAccount.SuspendLayout()
        Me.pnlStep5.SuspendLayout()
        Me.tabAutoSelect.SuspendLayout()
        Me.tabSysTypes.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.tabUserTypes.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.gbUType.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblStep
        '
        Me.lblStep.BackColor = System.Drawing.Color.Transparent
        Me.lblStep.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStep.ForeColor = System.Drawing.Color.White
        Me.lblStep.Location = New System.Drawing.Point(368, 0)
        Me.lblStep.Name = "lblStep"
        Me.lblStep.Size = New System.Drawing.Size(200, 24)
        Me.lblStep.TabIndex = 0
        Me.lblStep.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBack
        '
        Me.btnBack.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnBack.Location = New System.Drawing.Point(376, 380)
        Me.btnBack.Name = "btnBack"
        Me.btnBack.Size = New System.Drawing.Size(88, 24)
        Me.btnBack.TabIndex = 9
        Me.btnBack.Visible = False
        '
        'btnNext
        '
        Me.btnNext.Enabled = False
        Me.btnNext.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnNext.Location = New System.Drawing.Point(472, 380)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(88, 24)
        Me.btnNext.TabIndex = 9
        '
        'PnlStep1
        '
        Me.PnlStep1.BackColor = System.Drawing.Color.Transparent
        Me.PnlStep1.Controls.Add(Me.btnRename)
        Me.PnlStep1.Controls.Add(Me.lblLoading)
        Me.PnlStep1.Controls.Add(Me.GroupBox2)
        Me.PnlStep1.Controls.Add(Me.btnRunNow)
        Me.PnlStep1.Controls.Add(Me.btnCopyToDisk)
        Me.PnlStep1.Controls.Add(Me.btnBSDelete)
        Me.PnlStep1.Controls.Add(Me.chkShortcut)
        Me.PnlStep1.Controls.Add(Me.GroupBox1)
        Me.PnlStep1.Controls.Add(Me.pbBackupSet)
        Me.PnlStep1.Controls.Add(Me.lblHeadBackup)
        Me.PnlStep1.Location = New System.Drawing.Point(0, 24)
        Me.PnlStep1.Name = "PnlStep1"
        Me.PnlStep1.Size = New System.Drawing.Size(576, 352)
        Me.PnlStep1.TabIndex = 2
        '
        'btnRename
        '
        Me.btnRename.BackColor = System.Drawing.SystemColors.Control
        Me.btnRename.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnRename.Location = New System.Drawing.Point(184, 240)
        Me.btnRename.Name = "btnRename"
        Me.btnRename.Size = New System.Drawing.Size(183, 24)
        Me.btnRename.TabIndex = 20
        Me.ToolTip1.SetToolTip(Me.btnRename, "To rename the backup set")
        Me.btnRename.UseVisualStyleBackColor = False
        Me.btnRename.Visible = False
        '
        'lblLoading
        '
        Me.lblLoading.Location = New System.Drawing.Point(14, 327)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(104, 16)
        Me.lblLoading.TabIndex = 16
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.SpinProgress1)
        Me.GroupBox2.Controls.Add(Me.txtBSName)
        Me.GroupBox2.Controls.Add(Me.lblBSName)
        Me.GroupBox2.Controls.Add(Me.cmbBSName)
        Me.GroupBox2.Location = New System.Drawing.Point(184, 140)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(368, 60)
        Me.GroupBox2.TabIndex = 14
        Me.GroupBox2.TabStop = False
        '
        'SpinProgress1
        '
        Me.SpinProgress1.BackColor = System.Drawing.Color.White
        Me.SpinProgress1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SpinProgress1.BehindTransistionSegmentIsActive = False
        Me.SpinProgress1.Enabled = False
        Me.SpinProgress1.Location = New System.Drawing.Point(333, 22)
        Me.SpinProgress1.Name = "SpinProgress1"
        Me.SpinProgress1.Size = New System.Drawing.Size(23, 24)
        Me.SpinProgress1.TabIndex = 18
        Me.SpinProgress1.TransistionSegment = 3
        Me.SpinProgress1.Visible = False
        '
        'txtBSName
        '
        Me.txtBSName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtBSName.Location = New System.Drawing.Point(128, 24)
        Me.txtBSName.Name = "txtBSName"
        Me.txtBSName.Size = New System.Drawing.Size(200, 21)
        Me.txtBSName.TabIndex = 2
        '
        'lblBSName
        '
        Me.lblBSName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblBSName.Location = New System.Drawing.Point(16, 22)
        Me.lblBSName.Name = "lblBSName"
        Me.lblBSName.Size = New System.Drawing.Size(106, 24)
        Me.lblBSName.TabIndex = 15
        '
        'cmbBSName
        '
        Me.cmbBSName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbBSName.Location = New System.Drawing.Point(127, 24)
        Me.cmbBSName.Name = "cmbBSName"
        Me.cmbBSName.Size = New System.Drawing.Size(200, 21)
        Me.cmbBSName.TabIndex = 3
        '
        'btnRunNow
        '
        Me.btnRunNow.BackColor = System.Drawing.SystemColors.Control
        Me.btnRunNow.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnRunNow.Location = New System.Drawing.Point(184, 265)
        Me.btnRunNow.Name = "btnRunNow"
        Me.btnRunNow.Size = New System.Drawing.Size(183, 24)
        Me.btnRunNow.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.btnRunNow, "To start the backup set manually")
        Me.btnRunNow.UseVisualStyleBackColor = False
        '
        'btnCopyToDisk
        '
        Me.btnCopyToDisk.BackColor = System.Drawing.SystemColors.Control
        Me.btnCopyToDisk.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCopyToDisk.Location = New System.Drawing.Point(369, 265)
        Me.btnCopyToDisk.Name = "btnCopyToDisk"
        Me.btnCopyToDisk.Size = New System.Drawing.Size(183, 24)
        Me.btnCopyToDisk.TabIndex = 8
        Me.ToolTip1.SetToolTip(Me.btnCopyToDisk, "To backup the datas to a local drive")
        Me.btnCopyToDisk.UseVisualStyleBackColor = False
        '
        'btnBSDelete
        '
        Me.btnBSDelete.BackColor = System.Drawing.SystemColors.Control
        Me.btnBSDelete.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnBSDelete.Location = New System.Drawing.Point(369, 240)
        Me.btnBSDelete.Name = "btnBSDelete"
        Me.btnBSDelete.Size = New System.Drawing.Size(183, 24)
        Me.btnBSDelete.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.btnBSDelete, "To delete the backup set")
        Me.btnBSDelete.UseVisualStyleBackColor = False
        '
        'chkShortcut
        '
        Me.chkShortcut.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkShortcut.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkShortcut.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.chkShortcut.Location = New System.Drawing.Point(184, 208)
        Me.chkShortcut.Name = "chkShortcut"
        Me.chkShortcut.Size = New System.Drawing.Size(368, 16)
        Me.chkShortcut.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.chkShortcut, "Check this option to create a desktop shortcut")
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbCreateBackupSet)
        Me.GroupBox1.Controls.Add(Me.rbEditBackupSet)
        Me.GroupBox1.Location = New System.Drawing.Point(184, 76)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(368, 64)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        '
        'rbCreateBackupSet
        '
        Me.rbCreateBackupSet.Checked = True
        Me.rbCreateBackupSet.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbCreateBackupSet.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.rbCreateBackupSet.Location = New System.Drawing.Point(16, 13)
        Me.rbCreateBackupSet.Name = "rbCreateBackupSet"
        Me.rbCreateBackupSet.Size = New System.Drawing.Size(344, 24)
        Me.rbCreateBackupSet.TabIndex = 0
        Me.rbCreateBackupSet.TabStop = True
        Me.ToolTip1.SetToolTip(Me.rbCreateBackupSet, "Select to create new backup set")
        '
        'rbEditBackupSet
        '
        Me.rbEditBackupSet.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbEditBackupSet.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.rbEditBackupSet.Location = New System.Drawing.Point(16, 37)
        Me.rbEditBackupSet.Name = "rbEditBackupSet"
        Me.rbEditBackupSet.Size = New System.Drawing.Size(344, 24)
        Me.rbEditBackupSet.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.rbEditBackupSet, "Select to make changes to the backup set")
        '
        'pbBackupSet
        '
        Me.pbBackupSet.Location = New System.Drawing.Point(11, 56)
        Me.pbBackupSet.Name = "pbBackupSet"
        Me.pbBackupSet.Size = New System.Drawing.Size(151, 250)
        Me.pbBackupSet.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbBackupSet.TabIndex = 0
        Me.pbBackupSet.TabStop = False
        '
        'lblHeadBackup
        '
        Me.lblHeadBackup.BackColor = System.Drawing.Color.Transparent
        Me.lblHeadBackup.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeadBackup.ForeColor = System.Drawing.SystemColors.Highlight
        Me.lblHeadBackup.Location = New System.Drawing.Point(184, 32)
        Me.lblHeadBackup.Name = "lblHeadBackup"
        Me.lblHeadBackup.Size = New System.Drawing.Size(384, 24)
        Me.lblHeadBackup.TabIndex = 0
        '
        'btnCancel
        '
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnCancel.Location = New System.Drawing.Point(8, 380)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 24)
        Me.btnCancel.TabIndex = 11
        '
        'PnlStep2
        '
        Me.PnlStep2.BackColor = System.Drawing.Color.White
        Me.PnlStep2.Controls.Add(Me.folderView)
        Me.PnlStep2.Controls.Add(Me.btnAutoSelect)
        Me.PnlStep2.Controls.Add(Me.chkAutoSelect)
        Me.PnlStep2.Controls.Add(Me.lblFileSet)
        Me.PnlStep2.Controls.Add(Me.lblAdvFileSelection)
        Me.PnlStep2.Controls.Add(Me.lvFileSet)
        Me.PnlStep2.Controls.Add(Me.pnlButtons)
        Me.PnlStep2.Controls.Add(Me.gbAutoSelect)
        Me.PnlStep2.Location = New System.Drawing.Point(0, 24)
        Me.PnlStep2.Name = "PnlStep2"
        Me.PnlStep2.Size = New System.Drawing.Size(578, 352)
        Me.PnlStep2.TabIndex = 5
        '
        'folderView
        '
        Me.folderView.Location = New System.Drawing.Point(272, 32)
        Me.folderView.Name = "folderView"
        Me.folderView.ShowFiles = True
        Me.folderView.ShowSpecialFolders = False
        Me.folderView.ShowUIDialogs = False
        Me.folderView.Size = New System.Drawing.Size(296, 227)
        Me.folderView.TabIndex = 20
        '
        'btnAutoSelect
        '
        Me.btnAutoSelect.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAutoSelect.Location = New System.Drawing.Point(358, 263)
        Me.btnAutoSelect.Name = "btnAutoSelect"
        Me.btnAutoSelect.Size = New System.Drawing.Size(210, 24)
        Me.btnAutoSelect.TabIndex = 15
        '
        'chkAutoSelect
        '
        Me.chkAutoSelect.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAutoSelect.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.chkAutoSelect.Location = New System.Drawing.Point(8, 264)
        Me.chkAutoSelect.Name = "chkAutoSelect"
        Me.chkAutoSelect.Size = New System.Drawing.Size(329, 24)
        Me.chkAutoSelect.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.chkAutoSelect, "Turn On/Off Auto Select Features")
        '
        'lblFileSet
        '
        Me.lblFileSet.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileSet.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.lblFileSet.Location = New System.Drawing.Point(8, 9)
        Me.lblFileSet.Name = "lblFileSet"
        Me.lblFileSet.Size = New System.Drawing.Size(208, 16)
        Me.lblFileSet.TabIndex = 17
        '
        'lblAdvFileSelection
        '
        Me.lblAdvFileSelection.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAdvFileSelection.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.lblAdvFileSelection.Location = New System.Drawing.Point(272, 9)
        Me.lblAdvFileSelection.Name = "lblAdvFileSelection"
        Me.lblAdvFileSelection.Size = New System.Drawing.Size(208, 16)
        Me.lblAdvFileSelection.TabIndex = 17
        '
        'lvFileSet
        '
        Me.lvFileSet.CheckBoxes = True
        Me.lvFileSet.Location = New System.Drawing.Point(8, 32)
        Me.lvFileSet.Name = "lvFileSet"
        Me.lvFileSet.Size = New System.Drawing.Size(260, 227)
        Me.lvFileSet.TabIndex = 12
        Me.lvFileSet.UseCompatibleStateImageBehavior = False
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnClear)
        Me.pnlButtons.Controls.Add(Me.btnExclude)
        Me.pnlButtons.Controls.Add(Me.btnInclude)
        Me.pnlButtons.Location = New System.Drawing.Point(490, 3)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(75, 26)
        Me.pnlButtons.TabIndex = 21
        '
        'btnClear
        '
        Me.btnClear.BackColor = System.Drawing.SystemColors.Control
        Me.btnClear.Location = New System.Drawing.Point(50, 3)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(21, 21)
        Me.btnClear.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.btnClear, "Clear")
        Me.btnClear.UseVisualStyleBackColor = False
        '
        'btnExclude
        '
        Me.btnExclude.BackColor = System.Drawing.SystemColors.Control
        Me.btnExclude.Location = New System.Drawing.Point(26, 3)
        Me.btnExclude.Name = "btnExclude"
        Me.btnExclude.Size = New System.Drawing.Size(22, 21)
        Me.btnExclude.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.btnExclude, "Exclude")
        Me.btnExclude.UseVisualStyleBackColor = False
        '
        'btnInclude
        '
        Me.btnInclude.BackColor = System.Drawing.SystemColors.Control
        Me.btnInclude.Location = New System.Drawing.Point(3, 3)
        Me.btnInclude.Name = "btnInclude"
        Me.btnInclude.Size = New System.Drawing.Size(21, 21)
        Me.btnInclude.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.btnInclude, "Include")
        Me.btnInclude.UseVisualStyleBackColor = False
        '
        'gbAutoSelect
        '
        Me.gbAutoSelect.Controls.Add(Me.lblIncludeTypes)
        Me.gbAutoSelect.Controls.Add(Me.lblFTypeExcluded)
        Me.gbAutoSelect.Controls.Add(Me.lblFTypeIncluded)
        Me.gbAutoSelect.Controls.Add(Me.lblExcludeTypes)
        Me.gbAutoSelect.Location = New System.Drawing.Point(8, 282)
        Me.gbAutoSelect.Name = "gbAutoSelect"
        Me.gbAutoSelect.Size = New System.Drawing.Size(560, 67)
        Me.gbAutoSelect.TabIndex = 19
        Me.gbAutoSelect.TabStop = False
        '
        'lblIncludeTypes
        '
        Me.lblIncludeTypes.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIncludeTypes.ForeColor = System.Drawing.Color.Black
        Me.lblIncludeTypes.Location = New System.Drawing.Point(8, 13)
        Me.lblIncludeTypes.Name = "lblIncludeTypes"
        Me.lblIncludeTypes.Size = New System.Drawing.Size(112, 24)
        Me.lblIncludeTypes.TabIndex = 20
        '
        'lblFTypeExcluded
        '
        Me.lblFTypeExcluded.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFTypeExcluded.ForeColor = System.Drawing.Color.Firebrick
        Me.lblFTypeExcluded.Location = New System.Drawing.Point(128, 43)
        Me.lblFTypeExcluded.Name = "lblFTypeExcluded"
        Me.lblFTypeExcluded.Size = New System.Drawing.Size(424, 16)
        Me.lblFTypeExcluded.TabIndex = 19
        '
        'lblFTypeIncluded
        '
        Me.lblFTypeIncluded.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFTypeIncluded.ForeColor = System.Drawing.Color.DarkGreen
        Me.lblFTypeIncluded.Location = New System.Drawing.Point(128, 17)
        Me.lblFTypeIncluded.Name = "lblFTypeIncluded"
        Me.lblFTypeIncluded.Size = New System.Drawing.Size(424, 16)
        Me.lblFTypeIncluded.TabIndex = 18
        '
        'lblExcludeTypes
        '
        Me.lblExcludeTypes.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExcludeTypes.ForeColor = System.Drawing.Color.Black
        Me.lblExcludeTypes.Location = New System.Drawing.Point(8, 43)
        Me.lblExcludeTypes.Name = "lblExcludeTypes"
        Me.lblExcludeTypes.Size = New System.Drawing.Size(112, 16)
        Me.lblExcludeTypes.TabIndex = 20
        '
        'cmenuFileSelect
        '
        Me.cmenuFileSelect.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFInclude, Me.mnuFExclude, Me.mnuFClear})
        '
        'mnuFInclude
        '
        Me.mnuFInclude.Index = 0
        Me.mnuFInclude.Text = "Include"
        '
        'mnuFExclude
        '
        Me.mnuFExclude.Index = 1
        Me.mnuFExclude.Text = "Exclude"
        '
        'mnuFClear
        '
        Me.mnuFClear.Index = 2
        Me.mnuFClear.Text = "Clear"
        '
        'PnlStep3
        '
        Me.PnlStep3.BackColor = System.Drawing.Color.White
        Me.PnlStep3.Controls.Add(Me.gbSchedule)
        Me.PnlStep3.Controls.Add(Me.gbBitBackupOptions)
        Me.PnlStep3.Controls.Add(Me.gbBackupType)
        Me.PnlStep3.Controls.Add(Me.gbWinAccount)
        Me.PnlStep3.Location = New System.Drawing.Point(0, 24)
        Me.PnlStep3.Name = "PnlStep3"
        Me.PnlStep3.Size = New System.Drawing.Size(576, 352)
        Me.PnlStep3.TabIndex = 6
        '
        'gbSchedule
        '
        Me.gbSchedule.Controls.Add(Me.lblAttemptWindow)
        Me.gbSchedule.Controls.Add(Me.dtpStartDate)
        Me.gbSchedule.Controls.Add(Me.ddlAttemptWindow)
        Me.gbSchedule.Controls.Add(Me.btnSAdvanced)
        Me.gbSchedule.Controls.Add(Me.lblStartDate)
        Me.gbSchedule.Controls.Add(Me.lblDateFormat)
        Me.gbSchedule.Controls.Add(Me.lblStartTime)
        Me.gbSchedule.Controls.Add(Me.chkEvery)
        Me.gbSchedule.Controls.Add(Me.chkFirst)
        Me.gbSchedule.Controls.Add(Me.chkSecond)
        Me.gbSchedule.Controls.Add(Me.chkThird)
        Me.gbSchedule.Controls.Add(Me.chkFourth)
        Me.gbSchedule.Controls.Add(Me.chkFifth)
        Me.gbSchedule.Controls.Add(Me.chkThursday)
        Me.gbSchedule.Controls.Add(Me.rbDaily)
        Me.gbSchedule.Controls.Add(Me.rbWeekly)
        Me.gbSchedule.Controls.Add(Me.rbMonthly)
        Me.gbSchedule.Controls.Add(Me.rbOnceOnly)
        Me.gbSchedule.Controls.Add(Me.rbOnDemand)
        Me.gbSchedule.Controls.Add(Me.chkWednesday)
        Me.gbSchedule.Controls.Add(Me.chkSunday)
        Me.gbSchedule.Controls.Add(Me.chkFriday)
        Me.gbSchedule.Controls.Add(Me.chkMonday)
        Me.gbSchedule.Controls.Add(Me.chkTuesday)
        Me.gbSchedule.Controls.Add(Me.chkSaturday)
        Me.gbSchedule.Controls.Add(Me.ddlStartTime)
        Me.gbSchedule.Controls.Add(Me.txtStartDate)
        Me.gbSchedule.Controls.Add(Me.txtOverridePW)
        Me.gbSchedule.Location = New System.Drawing.Point(8, 51)
        Me.gbSchedule.Name = "gbSchedule"
        Me.gbSchedule.Size = New System.Drawing.Size(552, 195)
        Me.gbSchedule.TabIndex = 5
        Me.gbSchedule.TabStop = False
        '
        'lblAttemptWindow
        '
        Me.lblAttemptWindow.Location = New System.Drawing.Point(340, 52)
        Me.lblAttemptWindow.Name = "lblAttemptWindow"
        Me.lblAttemptWindow.Size = New System.Drawing.Size(102, 17)
        Me.lblAttemptWindow.TabIndex = 18
        Me.lblAttemptWindow.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dtpStartDate
        '
        Me.dtpStartDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpStartDate.Location = New System.Drawing.Point(447, 105)
        Me.dtpStartDate.Name = "dtpStartDate"
        Me.dtpStartDate.Size = New System.Drawing.Size(96, 21)
        Me.dtpStartDate.TabIndex = 43
        Me.dtpStartDate.Value = New Date(2007, 8, 14, 0, 0, 0, 0)
        Me.dtpStartDate.Visible = False
        '
        'ddlAttemptWindow
        '
        Me.ddlAttemptWindow.Items.AddRange(New Object() {"23 Hour", "22 Hour", "21 Hour", "20 Hour", "19 Hour", "18 Hour", "17 Hour", "16 Hour", "15 Hour", "14 Hour", "13 Hour", "12 Hour", "11 Hour", "10 Hour", "9 Hour", "8 Hour", "7 Hour", "6 Hour", "5 Hour", "4 Hour", "3 Hour", "2 Hour", "1 Hour", "Unlimited"})
        Me.ddlAttemptWindow.Location = New System.Drawing.Point(448, 51)
        Me.ddlAttemptWindow.Name = "ddlAttemptWindow"
        Me.ddlAttemptWindow.Size = New System.Drawing.Size(96, 21)
        Me.ddlAttemptWindow.TabIndex = 42
        Me.ToolTip1.SetToolTip(Me.ddlAttemptWindow, "No. of hours to attempt contact the server before quitting.")
        '
        'btnSAdvanced
        '
        Me.btnSAdvanced.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnSAdvanced.Location = New System.Drawing.Point(410, 156)
        Me.btnSAdvanced.Name = "btnSAdvanced"
        Me.btnSAdvanced.Size = New System.Drawing.Size(136, 24)
        Me.btnSAdvanced.TabIndex = 43
        '
        'lblStartDate
        '
        Me.lblStartDate.Location = New System.Drawing.Point(442, 110)
        Me.lblStartDate.Name = "lblStartDate"
        Me.lblStartDate.Size = New System.Drawing.Size(104, 16)
        Me.lblStartDate.TabIndex = 18
        Me.lblStartDate.Visible = False
        '
        'lblDateFormat
        '
        Me.lblDateFormat.Location = New System.Drawing.Point(445, 108)
        Me.lblDateFormat.Name = "lblDateFormat"
        Me.lblDateFormat.Size = New System.Drawing.Size(96, 16)
        Me.lblDateFormat.TabIndex = 19
        Me.lblDateFormat.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblDateFormat.Visible = False
        '
        'lblStartTime
        '
        Me.lblStartTime.Location = New System.Drawing.Point(349, 23)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(93, 16)
        Me.lblStartTime.TabIndex = 16
        Me.lblStartTime.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'chkEvery
        '
        Me.chkEvery.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkEvery.Location = New System.Drawing.Point(122, 23)
        Me.chkEvery.Name = "chkEvery"
        Me.chkEvery.Size = New System.Drawing.Size(105, 16)
        Me.chkEvery.TabIndex = 28
        '
        'chkFirst
        '
        Me.chkFirst.Location = New System.Drawing.Point(122, 47)
        Me.chkFirst.Name = "chkFirst"
        Me.chkFirst.Size = New System.Drawing.Size(105, 16)
        Me.chkFirst.TabIndex = 29
        '
        'chkSecond
        '
        Me.chkSecond.Location = New System.Drawing.Point(122, 71)
        Me.chkSecond.Name = "chkSecond"
        Me.chkSecond.Size = New System.Drawing.Size(105, 16)
        Me.chkSecond.TabIndex = 30
        '
        'chkThird
        '
        Me.chkThird.Location = New System.Drawing.Point(122, 95)
        Me.chkThird.Name = "chkThird"
        Me.chkThird.Size = New System.Drawing.Size(105, 16)
        Me.chkThird.TabIndex = 31
        '
        'chkFourth
        '
        Me.chkFourth.Location = New System.Drawing.Point(122, 119)
        Me.chkFourth.Name = "chkFourth"
        Me.chkFourth.Size = New System.Drawing.Size(105, 16)
        Me.chkFourth.TabIndex = 32
        '
        'chkFifth
        '
        Me.chkFifth.Location = New System.Drawing.Point(122, 143)
        Me.chkFifth.Name = "chkFifth"
        Me.chkFifth.Size = New System.Drawing.Size(105, 16)
        Me.chkFifth.TabIndex = 33
        '
        'chkThursday
        '
        Me.chkThursday.Location = New System.Drawing.Point(240, 119)
        Me.chkThursday.Name = "chkThursday"
        Me.chkThursday.Size = New System.Drawing.Size(110, 16)
        Me.chkThursday.TabIndex = 38
        '
        'rbDaily
        '
        Me.rbDaily.Checked = True
        Me.rbDaily.Location = New System.Drawing.Point(8, 23)
        Me.rbDaily.Name = "rbDaily"
        Me.rbDaily.Size = New System.Drawing.Size(105, 16)
        Me.rbDaily.TabIndex = 23
        Me.rbDaily.TabStop = True
        Me.ToolTip1.SetToolTip(Me.rbDaily, "Backup Set Daily")
        '
        'rbWeekly
        '
        Me.rbWeekly.Location = New System.Drawing.Point(8, 47)
        Me.rbWeekly.Name = "rbWeekly"
        Me.rbWeekly.Size = New System.Drawing.Size(105, 16)
        Me.rbWeekly.TabIndex = 24
        Me.ToolTip1.SetToolTip(Me.rbWeekly, "Backup Set Weekly")
        '
        'rbMonthly
        '
        Me.rbMonthly.Location = New System.Drawing.Point(8, 71)
        Me.rbMonthly.Name = "rbMonthly"
        Me.rbMonthly.Size = New System.Drawing.Size(105, 16)
        Me.rbMonthly.TabIndex = 25
        Me.ToolTip1.SetToolTip(Me.rbMonthly, "Backup Set Monthly")
        '
        'rbOnceOnly
        '
        Me.rbOnceOnly.Location = New System.Drawing.Point(8, 95)
        Me.rbOnceOnly.Name = "rbOnceOnly"
        Me.rbOnceOnly.Size = New System.Drawing.Size(105, 16)
        Me.rbOnceOnly.TabIndex = 26
        Me.ToolTip1.SetToolTip(Me.rbOnceOnly, "Only Backup Once")
        '
        'rbOnDemand
        '
        Me.rbOnDemand.Location = New System.Drawing.Point(8, 119)
        Me.rbOnDemand.Name = "rbOnDemand"
        Me.rbOnDemand.Size = New System.Drawing.Size(105, 16)
        Me.rbOnDemand.TabIndex = 27
        Me.ToolTip1.SetToolTip(Me.rbOnDemand, "Only On Demand (Manually)")
        '
        'chkWednesday
        '
        Me.chkWednesday.Location = New System.Drawing.Point(240, 95)
        Me.chkWednesday.Name = "chkWednesday"
        Me.chkWednesday.Size = New System.Drawing.Size(110, 16)
        Me.chkWednesday.TabIndex = 37
        '
        'chkSunday
        '
        Me.chkSunday.Location = New System.Drawing.Point(240, 23)
        Me.chkSunday.Name = "chkSunday"
        Me.chkSunday.Size = New System.Drawing.Size(110, 16)
        Me.chkSunday.TabIndex = 34
        '
        'chkFriday
        '
        Me.chkFriday.Location = New System.Drawing.Point(240, 143)
        Me.chkFriday.Name = "chkFriday"
        Me.chkFriday.Size = New System.Drawing.Size(110, 16)
        Me.chkFriday.TabIndex = 39
        '
        'chkMonday
        '
        Me.chkMonday.Location = New System.Drawing.Point(240, 47)
        Me.chkMonday.Name = "chkMonday"
        Me.chkMonday.Size = New System.Drawing.Size(110, 16)
        Me.chkMonday.TabIndex = 35
        '
        'chkTuesday
        '
        Me.chkTuesday.Location = New System.Drawing.Point(240, 71)
        Me.chkTuesday.Name = "chkTuesday"
        Me.chkTuesday.Size = New System.Drawing.Size(110, 16)
        Me.chkTuesday.TabIndex = 36
        '
        'chkSaturday
        '
        Me.chkSaturday.Location = New System.Drawing.Point(240, 167)
        Me.chkSaturday.Name = "chkSaturday"
        Me.chkSaturday.Size = New System.Drawing.Size(110, 16)
        Me.chkSaturday.TabIndex = 40
        '
        'ddlStartTime
        '
        Me.ddlStartTime.Items.AddRange(New Object() {"23:45", "23:30", "23:15", "23:00", "22:45", "22:30", "22:15", "22:00", "21:45", "21:30", "21:15", "21:00", "20:45", "20:30", "20:15", "20:00", "19:45", "19:30", "19:15", "19:00", "18:45", "18:30", "18:15", "18:00", "17:45", "17:30", "17:15", "17:00", "16:45", "16:30", "16:15", "16:00", "15:45", "15:30", "15:15", "15:00", "14:45", "14:30", "14:15", "14:00", "13:45", "13:30", "13:15", "13:00", "12:45", "12:30", "12:15", "12:00", "11:45", "11:30", "11:15", "11:00", "10:45", "10:30", "10:15", "10:00", "09:45", "09:30", "09:15", "09:00", "08:45", "08:30", "08:15", "08:00", "07:45", "07:30", "07:15", "07:00", "06:45", "06:30", "06:15", "06:00", "05:45", "05:30", "05:15", "05:00", "04:45", "04:30", "04:15", "04:00", "03:45", "03:30", "03:15", "03:00", "02:45", "02:30", "02:15", "02:00", "01:45", "01:30", "01:15", "01:00", "00:45", "00:30", "00:15", "00:00"})
        Me.ddlStartTime.Location = New System.Drawing.Point(448, 21)
        Me.ddlStartTime.Name = "ddlStartTime"
        Me.ddlStartTime.Size = New System.Drawing.Size(96, 21)
        Me.ddlStartTime.TabIndex = 41
        '
        'txtStartDate
        '
        Me.txtStartDate.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtStartDate.Location = New System.Drawing.Point(463, 105)
        Me.txtStartDate.Name = "txtStartDate"
        Me.txtStartDate.Size = New System.Drawing.Size(80, 21)
        Me.txtStartDate.TabIndex = 20
        Me.txtStartDate.Visible = False
        '
        'txtOverridePW
        '
        Me.txtOverridePW.Location = New System.Drawing.Point(427, 158)
        Me.txtOverridePW.Name = "txtOverridePW"
        Me.txtOverridePW.Size = New System.Drawing.Size(20, 21)
        Me.txtOverridePW.TabIndex = 44
        '
        'gbBitBackupOptions
        '
        Me.gbBitBackupOptions.Controls.Add(Me.nudPatchNumber)
        Me.gbBitBackupOptions.Controls.Add(Me.rbThresholdSize)
        Me.gbBitBackupOptions.Controls.Add(Me.rbRollForwardThreshold)
        Me.gbBitBackupOptions.Controls.Add(Me.chkDiffMode)
        Me.gbBitBackupOptions.Controls.Add(Me.cmbPatchThreshold)
        Me.gbBitBackupOptions.Enabled = False
        Me.gbBitBackupOptions.Location = New System.Drawing.Point(8, 249)
        Me.gbBitBackupOptions.Name = "gbBitBackupOptions"
        Me.gbBitBackupOptions.Size = New System.Drawing.Size(288, 97)
        Me.gbBitBackupOptions.TabIndex = 6
        Me.gbBitBackupOptions.TabStop = False
        '
        'nudPatchNumber
        '
        Me.nudPatchNumber.BackColor = System.Drawing.Color.Transparent
        Me.nudPatchNumber.Location = New System.Drawing.Point(177, 20)
        Me.nudPatchNumber.Maximum = 365
        Me.nudPatchNumber.Minimum = 0
        Me.nudPatchNumber.Name = "nudPatchNumber"
        Me.nudPatchNumber.Size = New System.Drawing.Size(105, 21)
        Me.nudPatchNumber.TabIndex = 54
        Me.nudPatchNumber.Value = 0
        '
        'rbThresholdSize
        '
        Me.rbThresholdSize.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbThresholdSize.Location = New System.Drawing.Point(12, 44)
        Me.rbThresholdSize.Name = "rbThresholdSize"
        Me.rbThresholdSize.Size = New System.Drawing.Size(163, 19)
        Me.rbThresholdSize.TabIndex = 53
        Me.ToolTip1.SetToolTip(Me.rbThresholdSize, "% of BitBackup size to whole file size that trigger re-sending entire file.")
        '
        'rbRollForwardThreshold
        '
        Me.rbRollForwardThreshold.Checked = True
        Me.rbRollForwardThreshold.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbRollForwardThreshold.Location = New System.Drawing.Point(12, 20)
        Me.rbRollForwardThreshold.Name = "rbRollForwardThreshold"
        Me.rbRollForwardThreshold.Size = New System.Drawing.Size(163, 19)
        Me.rbRollForwardThreshold.TabIndex = 52
        Me.rbRollForwardThreshold.TabStop = True
        Me.ToolTip1.SetToolTip(Me.rbRollForwardThreshold, "No of BitBackups to do before re-sending entire file.")
        '
        'chkDiffMode
        '
        Me.chkDiffMode.Location = New System.Drawing.Point(12, 70)
        Me.chkDiffMode.Name = "chkDiffMode"
        Me.chkDiffMode.Size = New System.Drawing.Size(230, 19)
        Me.chkDiffMode.TabIndex = 51
        '
        'cmbPatchThreshold
        '
        Me.cmbPatchThreshold.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPatchThreshold.Items.AddRange(New Object() {"25%", "50%", "75%", "100%"})
        Me.cmbPatchThreshold.Location = New System.Drawing.Point(178, 43)
        Me.cmbPatchThreshold.Name = "cmbPatchThreshold"
        Me.cmbPatchThreshold.Size = New System.Drawing.Size(61, 21)
        Me.cmbPatchThreshold.TabIndex = 50
        '
        'gbBackupType
        '
        Me.gbBackupType.Controls.Add(Me.rbIncremental)
        Me.gbBackupType.Controls.Add(Me.rbDifferential)
        Me.gbBackupType.Controls.Add(Me.rbFull)
        Me.gbBackupType.Controls.Add(Me.rbBitbackup)
        Me.gbBackupType.Controls.Add(Me.lblHeadScheduling)
        Me.gbBackupType.Location = New System.Drawing.Point(8, 1)
        Me.gbBackupType.Name = "gbBackupType"
        Me.gbBackupType.Size = New System.Drawing.Size(552, 48)
        Me.gbBackupType.TabIndex = 4
        Me.gbBackupType.TabStop = False
        '
        'rbIncremental
        '
        Me.rbIncremental.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbIncremental.Location = New System.Drawing.Point(9, 19)
        Me.rbIncremental.Name = "rbIncremental"
        Me.rbIncremental.Size = New System.Drawing.Size(104, 16)
        Me.rbIncremental.TabIndex = 19
        Me.ToolTip1.SetToolTip(Me.rbIncremental, "Only files that have changed, mark as backed up")
        '
        'rbDifferential
        '
        Me.rbDifferential.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbDifferential.Location = New System.Drawing.Point(174, 19)
        Me.rbDifferential.Name = "rbDifferential"
        Me.rbDifferential.Size = New System.Drawing.Size(88, 16)
        Me.rbDifferential.TabIndex = 20
        Me.ToolTip1.SetToolTip(Me.rbDifferential, "Only files that have changed, do not mark as backed ")
        '
        'rbFull
        '
        Me.rbFull.Checked = True
        Me.rbFull.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbFull.Location = New System.Drawing.Point(323, 19)
        Me.rbFull.Name = "rbFull"
        Me.rbFull.Size = New System.Drawing.Size(64, 16)
        Me.rbFull.TabIndex = 21
        Me.rbFull.TabStop = True
        Me.ToolTip1.SetToolTip(Me.rbFull, "All files in the backup set, even those that don't neet it.")
        '
        'rbBitbackup
        '
        Me.rbBitbackup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rbBitbackup.Location = New System.Drawing.Point(448, 20)
        Me.rbBitbackup.Name = "rbBitbackup"
        Me.rbBitbackup.Size = New System.Drawing.Size(96, 16)
        Me.rbBitbackup.TabIndex = 22
        Me.ToolTip1.SetToolTip(Me.rbBitbackup, "Only the changes within files, partial-file backup")
        '
        'lblHeadScheduling
        '
        Me.lblHeadScheduling.BackColor = System.Drawing.Color.Transparent
        Me.lblHeadScheduling.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeadScheduling.ForeColor = System.Drawing.SystemColors.Highlight
        Me.lblHeadScheduling.Location = New System.Drawing.Point(400, 16)
        Me.lblHeadScheduling.Name = "lblHeadScheduling"
        Me.lblHeadScheduling.Size = New System.Drawing.Size(144, 24)
        Me.lblHeadScheduling.TabIndex = 4
        Me.lblHeadScheduling.Visible = False
        '
        'gbWinAccount
        '
        Me.gbWinAccount.Controls.Add(Me.chkSystem)
        Me.gbWinAccount.Controls.Add(Me.txtUserName)
        Me.gbWinAccount.Controls.Add(Me.lblUserName)
        Me.gbWinAccount.Controls.Add(Me.lblPassword)
        Me.gbWinAccount.Controls.Add(Me.txtPassword)
        Me.gbWinAccount.Location = New System.Drawing.Point(301, 249)
        Me.gbWinAccount.Name = "gbWinAccount"
        Me.gbWinAccount.Size = New System.Drawing.Size(259, 97)
        Me.gbWinAccount.TabIndex = 5
        Me.gbWinAccount.TabStop = False
        '
        'chkSystem
        '
        Me.chkSystem.Location = New System.Drawing.Point(12, 15)
        Me.chkSystem.Name = "chkSystem"
        Me.chkSystem.Size = New System.Drawing.Size(241, 24)
        Me.chkSystem.TabIndex = 46
        Me.ToolTip1.SetToolTip(Me.chkSystem, "Select this option to schedule the backup set using local system account")
        '
        'txtUserName
        '
        Me.txtUserName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtUserName.Location = New System.Drawing.Point(107, 45)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(144, 21)
        Me.txtUserName.TabIndex = 44
        '
        'lblUserName
        '
        Me.lblUserName.Location = New System.Drawing.Point(11, 48)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(88, 11)
        Me.lblUserName.TabIndex = 0
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(11, 72)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(88, 11)
        Me.lblPassword.TabIndex = 0
        '
        'txtPassword
        '
        Me.txtPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPassword.Location = New System.Drawing.Point(107, 69)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(144, 21)
        Me.txtPassword.TabIndex = 45
        '
        'btnFinish
        '
        Me.btnFinish.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnFinish.Location = New System.Drawing.Point(472, 380)
        Me.btnFinish.Name = "btnFinish"
        Me.btnFinish.Size = New System.Drawing.Size(88, 24)
        Me.btnFinish.TabIndex = 10
        '
        'pnlStep5
        '
        Me.pnlStep5.BackColor = System.Drawing.Color.White
        Me.pnlStep5.Controls.Add(Me.btnAutoCancel)
        Me.pnlStep5.Controls.Add(Me.btnOk)
        Me.pnlStep5.Controls.Add(Me.tabAutoSelect)
        Me.pnlStep5.Location = New System.Drawing.Point(0, 24)
        Me.pnlStep5.Name = "pnlStep5"
        Me.pnlStep5.Size = New System.Drawing.Size(576, 352)
        Me.pnlStep5.TabIndex = 11
        '
        'btnAutoCancel
        '
        Me.btnAutoCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAutoCancel.Location = New System.Drawing.Point(300, 321)
        Me.btnAutoCancel.Name = "btnAutoCancel"
        Me.btnAutoCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnAutoCancel.TabIndex = 18
        '
        'btnOk
        '
        Me.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOk.Location = New System.Drawing.Point(214, 321)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(80, 24)
        Me.btnOk.TabIndex = 17
        '
        'tabAutoSelect
        '
        Me.tabAutoSelect.Controls.Add(Me.tabSysTypes)
        Me.tabAutoSelect.Controls.Add(Me.tabUserTypes)
        Me.tabAutoSelect.Location = New System.Drawing.Point(5, 5)
        Me.tabAutoSelect.Name = "tabAutoSelect"
        Me.tabAutoSelect.SelectedIndex = 0
        Me.tabAutoSelect.Size = New System.Drawing.Size(563, 310)
        Me.tabAutoSelect.TabIndex = 16
        '
        'tabSysTypes
        '
        Me.tabSysTypes.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.tabSysTypes.Controls.Add(Me.Panel1)
        Me.tabSysTypes.Controls.Add(Me.lvFileTypes)
        Me.tabSysTypes.Location = New System.Drawing.Point(4, 22)
        Me.tabSysTypes.Name = "tabSysTypes"
        Me.tabSysTypes.Size = New System.Drawing.Size(555, 284)
        Me.tabSysTypes.TabIndex = 0
        Me.tabSysTypes.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnAClear)
        Me.Panel1.Controls.Add(Me.btnAExclude)
        Me.Panel1.Controls.Add(Me.btnAInclude)
        Me.Panel1.Location = New System.Drawing.Point(477, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(75, 26)
        Me.Panel1.TabIndex = 23
        '
        'btnAClear
        '
        Me.btnAClear.BackColor = System.Drawing.SystemColors.Control
        Me.btnAClear.Location = New System.Drawing.Point(50, 3)
        Me.btnAClear.Name = "btnAClear"
        Me.btnAClear.Size = New System.Drawing.Size(21, 21)
        Me.btnAClear.TabIndex = 0
        Me.btnAClear.UseVisualStyleBackColor = False
        '
        'btnAExclude
        '
        Me.btnAExclude.BackColor = System.Drawing.SystemColors.Control
        Me.btnAExclude.Location = New System.Drawing.Point(26, 3)
        Me.btnAExclude.Name = "btnAExclude"
        Me.btnAExclude.Size = New System.Drawing.Size(22, 21)
        Me.btnAExclude.TabIndex = 0
        Me.btnAExclude.UseVisualStyleBackColor = False
        '
        'btnAInclude
        '
        Me.btnAInclude.BackColor = System.Drawing.SystemColors.Control
        Me.btnAInclude.Location = New System.Drawing.Point(3, 3)
        Me.btnAInclude.Name = "btnAInclude"
        Me.btnAInclude.Size = New System.Drawing.Size(21, 21)
        Me.btnAInclude.TabIndex = 0
        Me.btnAInclude.UseVisualStyleBackColor = False
        '
        'lvFileTypes
        '
        Me.lvFileTypes.ContextMenu = Me.cmenuFileSelect
        Me.lvFileTypes.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvFileTypes.Location = New System.Drawing.Point(2, 35)
        Me.lvFileTypes.Name = "lvFileTypes"
        Me.lvFileTypes.Size = New System.Drawing.Size(550, 246)
        Me.lvFileTypes.TabIndex = 0
        Me.lvFileTypes.UseCompatibleStateImageBehavior = False
        '
        'tabUserTypes
        '
        Me.tabUserTypes.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.tabUserTypes.Controls.Add(Me.Panel2)
        Me.tabUserTypes.Controls.Add(Me.btnAutoDelete)
        Me.tabUserTypes.Controls.Add(Me.btnAutoEdit)
        Me.tabUserTypes.Controls.Add(Me.btnAutoAdd)
        Me.tabUserTypes.Controls.Add(Me.lvUserTypes)
        Me.tabUserTypes.Controls.Add(Me.gbUType)
        Me.tabUserTypes.Location = New System.Drawing.Point(4, 22)
        Me.tabUserTypes.Name = "tabUserTypes"
        Me.tabUserTypes.Size = New System.Drawing.Size(555, 284)
        Me.tabUserTypes.TabIndex = 1
        Me.tabUserTypes.UseVisualStyleBackColor = True
        Me.tabUserTypes.Visible = False
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.btnUClear)
        Me.Panel2.Controls.Add(Me.btnUExclude)
        Me.Panel2.Controls.Add(Me.btnUInclude)
        Me.Panel2.Location = New System.Drawing.Point(465, 6)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(80, 26)
        Me.Panel2.TabIndex = 24
        '
        'btnUClear
        '
        Me.btnUClear.BackColor = System.Drawing.SystemColors.Control
        Me.btnUClear.Location = New System.Drawing.Point(55, 3)
        Me.btnUClear.Name = "btnUClear"
        Me.btnUClear.Size = New System.Drawing.Size(23, 21)
        Me.btnUClear.TabIndex = 0
        Me.btnUClear.UseVisualStyleBackColor = False
        '
        'btnUExclude
        '
        Me.btnUExclude.BackColor = System.Drawing.SystemColors.Control
        Me.btnUExclude.Location = New System.Drawing.Point(29, 3)
        Me.btnUExclude.Name = "btnUExclude"
        Me.btnUExclude.Size = New System.Drawing.Size(23, 21)
        Me.btnUExclude.TabIndex = 0
        Me.btnUExclude.UseVisualStyleBackColor = False
        '
        'btnUInclude
        '
        Me.btnUInclude.BackColor = System.Drawing.SystemColors.Control
        Me.btnUInclude.Location = New System.Drawing.Point(3, 3)
        Me.btnUInclude.Name = "btnUInclude"
        Me.btnUInclude.Size = New System.Drawing.Size(23, 21)
        Me.btnUInclude.TabIndex = 0
        Me.btnUInclude.UseVisualStyleBackColor = False
        '
        'btnAutoDelete
        '
        Me.btnAutoDelete.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAutoDelete.Location = New System.Drawing.Point(465, 102)
        Me.btnAutoDelete.Name = "btnAutoDelete"
        Me.btnAutoDelete.Size = New System.Drawing.Size(80, 24)
        Me.btnAutoDelete.TabIndex = 10
        '
        'btnAutoEdit
        '
        Me.btnAutoEdit.Enabled = False
        Me.btnAutoEdit.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAutoEdit.Location = New System.Drawing.Point(465, 70)
        Me.btnAutoEdit.Name = "btnAutoEdit"
        Me.btnAutoEdit.Size = New System.Drawing.Size(80, 24)
        Me.btnAutoEdit.TabIndex = 9
        '
        'btnAutoAdd
        '
        Me.btnAutoAdd.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAutoAdd.Location = New System.Drawing.Point(465, 38)
        Me.btnAutoAdd.Name = "btnAutoAdd"
        Me.btnAutoAdd.Size = New System.Drawing.Size(80, 24)
        Me.btnAutoAdd.TabIndex = 8
        '
        'lvUserTypes
        '
        Me.lvUserTypes.ContextMenu = Me.cmenuUserSelect
        Me.lvUserTypes.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvUserTypes.HideSelection = False
        Me.lvUserTypes.Location = New System.Drawing.Point(3, 3)
        Me.lvUserTypes.Name = "lvUserTypes"
        Me.lvUserTypes.Size = New System.Drawing.Size(453, 157)
        Me.lvUserTypes.TabIndex = 0
        Me.lvUserTypes.UseCompatibleStateImageBehavior = False
        '
        'cmenuUserSelect
        '
        Me.cmenuUserSelect.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuUInclude, Me.mnuUExclude, Me.mnuUClear})
        '
        'mnuUInclude
        '
        Me.mnuUInclude.Index = 0
        Me.mnuUInclude.Text = "Include"
        '
        'mnuUExclude
        '
        Me.mnuUExclude.Index = 1
        Me.mnuUExclude.Text = "Exclude"
        '
        'mnuUClear
        '
        Me.mnuUClear.Index = 2
        Me.mnuUClear.Text = "Clear"
        '
        'gbUType
        '
        Me.gbUType.Controls.Add(Me.txtTypeName)
        Me.gbUType.Controls.Add(Me.lblFTypeName)
        Me.gbUType.Controls.Add(Me.txtTypeExt)
        Me.gbUType.Controls.Add(Me.lblFileExtension)
        Me.gbUType.Controls.Add(Me.btnAddToList)
        Me.gbUType.Controls.Add(Me.btnASClear)
        Me.gbUType.Enabled = False
        Me.gbUType.Location = New System.Drawing.Point(6, 160)
        Me.gbUType.Name = "gbUType"
        Me.gbUType.Size = New System.Drawing.Size(450, 104)
        Me.gbUType.TabIndex = 5
        Me.gbUType.TabStop = False
        '
        'txtTypeName
        '
        Me.txtTypeName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtTypeName.Location = New System.Drawing.Point(104, 24)
        Me.txtTypeName.Name = "txtTypeName"
        Me.txtTypeName.Size = New System.Drawing.Size(336, 21)
        Me.txtTypeName.TabIndex = 8
        '
        'lblFTypeName
        '
        Me.lblFTypeName.Location = New System.Drawing.Point(8, 24)
        Me.lblFTypeName.Name = "lblFTypeName"
        Me.lblFTypeName.Size = New System.Drawing.Size(104, 16)
        Me.lblFTypeName.TabIndex = 10
        '
        'txtTypeExt
        '
        Me.txtTypeExt.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtTypeExt.Location = New System.Drawing.Point(104, 56)
        Me.txtTypeExt.Name = "txtTypeExt"
        Me.txtTypeExt.Size = New System.Drawing.Size(112, 21)
        Me.txtTypeExt.TabIndex = 9
        '
        'lblFileExtension
        '
        Me.lblFileExtension.Location = New System.Drawing.Point(8, 56)
        Me.lblFileExtension.Name = "lblFileExtension"
        Me.lblFileExtension.Size = New System.Drawing.Size(88, 16)
        Me.lblFileExtension.TabIndex = 10
        '
        'btnAddToList
        '
        Me.btnAddToList.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAddToList.Location = New System.Drawing.Point(288, 72)
        Me.btnAddToList.Name = "btnAddToList"
        Me.btnAddToList.Size = New System.Drawing.Size(72, 24)
        Me.btnAddToList.TabIndex = 5
        '
        'btnASClear
        '
        Me.btnASClear.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnASClear.Location = New System.Drawing.Point(368, 72)
        Me.btnASClear.Name = "btnASClear"
        Me.btnASClear.Size = New System.Drawing.Size(72, 24)
        Me.btnASClear.TabIndex = 5
        '
        'imgIconList
        '
        Me.imgIconList.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.imgIconList.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgIconList.TransparentColor = System.Drawing.Color.Transparent
        '
        'imgUserIconList
        '
        Me.imgUserIconList.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.imgUserIconList.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgUserIconList.TransparentColor = System.Drawing.Color.Transparent
        '
        'imgIconList1
        '
        Me.imgIconList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.imgIconList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgIconList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'lblHBSName
        '
        Me.lblHBSName.BackColor = System.Drawing.Color.Transparent
        Me.lblHBSName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHBSName.ForeColor = System.Drawing.Color.White
        Me.lblHBSName.Location = New System.Drawing.Point(8, 0)
        Me.lblHBSName.Name = "lblHBSName"
        Me.lblHBSName.Size = New System.Drawing.Size(288, 24)
        Me.lblHBSName.TabIndex = 0
        Me.lblHBSName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ImgIconList2
        '
        Me.ImgIconList2.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImgIconList2.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImgIconList2.TransparentColor = System.Drawing.Color.Transparent
        '
        'frmBackupSet
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 14)
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(570, 408)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnBack)
        Me.Controls.Add(Me.lblStep)
        Me.Controls.Add(Me.lblHBSName)
        Me.Controls.Add(Me.btnFinish)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.pnlStep5)
        Me.Controls.Add(Me.PnlStep3)
        Me.Controls.Add(Me.PnlStep1)
        Me.Controls.Add(Me.PnlStep2)
        Me.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmBackupSet"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.PnlStep1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.pbBackupSet, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PnlStep2.ResumeLayout(False)
        Me.pnlButtons.ResumeLayout(False)
        Me.gbAutoSelect.ResumeLayout(False)
        Me.PnlStep3.ResumeLayout(False)
        Me.gbSchedule.ResumeLayout(False)
        Me.gbSchedule.PerformLayout()
        Me.gbBitBackupOptions.ResumeLayout(False)
        Me.gbBackupType.ResumeLayout(False)
        Me.gbWinAccount.ResumeLayout(False)
        Me.gbWinAccount.PerformLayout()
        Me.pnlStep5.ResumeLayout(False)
        Me.tabAutoSelect.ResumeLayout(False)
        Me.tabSysTypes.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.tabUserTypes.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.gbUType.ResumeLayout(False)
        Me.gbUType.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
End Namespace
