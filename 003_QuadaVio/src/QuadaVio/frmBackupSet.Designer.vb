Namespace QuadaVio
Partial Class frmBackupSet
    Inherits System.Windows.Forms.Form

    Private intStep As Integer
    Private rm As System.Resources.ResourceManager
    Private includeIconIndex As Integer
    Private excludeIconIndex As Integer
    Private strDesktopPath As String
    Private strMyDocPath As String
    Private strMyPicturePath As String
    Private strMyMediaPath As String
    Private strOutlookPath As String
    Private strOutlookExpPath As String
    Private strRegistryPath As String
    Private strFavoritesPath As String
    Private strFontPath As String
    Private strPluginsPath As String
    Private strSystemStatePath As String
    Private strActiveDirPath As String
    Private arrSelectedFilePath As New ArrayList
    Private arrFileTypes As New ArrayList
    Private arrFileTypes1 As New ArrayList
    Private arrFileSet As New ArrayList
    Private bFileType As Boolean = False
    Private bOverlayFileType As Boolean = False
    Private customIconIndex As Integer
    Private FInfo As System.IO.DirectoryInfo
    Private clsNode As New clsProperty
    Private lvwColumnSorter As New ListViewColumnSorter
    Private nIndex As Integer = 0
    Private iIconIndex As Integer
    Private eIconIndex As Integer
    Private intASIndex As Integer
    Private fIcon As Icon
    Private root As Microsoft.Win32.RegistryKey
    Private threadPanel As System.Threading.Thread
    Private threadCulture As System.Threading.Thread
    Private threadSourcePath As System.Threading.Thread
    Private threadRegFile As System.Threading.Thread
    Private threadFileSet As System.Threading.Thread
    Private threadBackupSet As System.Threading.Thread
    Private threadClearForms As System.Threading.Thread
    Private threadProgress As System.Threading.Thread
    Private threadLoadSettings As System.Threading.Thread
    Private threadDisplayLoading As System.Threading.Thread
    Private threadIconIndex As System.Threading.Thread
    Private threadRunProgress As System.Threading.Thread
    Private threadSetIcons As System.Threading.Thread
    Private ChildNodePath As New ArrayList
    Private cLog As New ClientLog
    Private arrRegFileType As Array
    Private arrBackupSet As String()
    Private arrPreBackupSet As String() = New String() {}
    Private bOverridePW As Boolean = False
    Private sBackupSet As String
    Private btnLocation(3) As Point
    Private isFolderViewChecked As Boolean = False
    Private comboPosition As Integer = -1
    Public dataSet As New DataSet
    Public Shared LoadingSet As Boolean
    Public Shared glngDisplaySetID As Integer
    Public strTaskUser As String
    Public strTaskPass As String
    Public strFlags As String
    Public RDAL As New RBackupDAL.DataAccess
    Public clsBackup As New clsProperty
    Public fAdvanced As frmAdvanced
    Private cCrypto As New RBSysLibNet82.cCryptoSys

    Private Declare Ansi Function createTask Lib "Schedule.dll" Alias "CreateTask" (ByRef TaskName As String) As Integer
    Private Declare Ansi Function deleteTask Lib "Schedule.dll" Alias "DeleteTask" (ByRef TaskName As String) As Integer
    Private Declare Ansi Function ApplicationName Lib "Schedule.dll" (ByRef TaskName As String, ByRef Name As String) As Integer
    Private Declare Ansi Function ApplicationParameter Lib "Schedule.dll" (ByRef TaskName As String, ByRef Parameter As String) As Integer
    Private Declare Ansi Function SetScheduleFlags Lib "Schedule.dll" (ByRef TaskName As String, ByRef strFlags As String) As Integer
    Private Declare Ansi Function ChangeUser Lib "Schedule.dll" (ByRef TaskName As String, ByRef UserName As String, ByRef Password As String) As Integer
    Private Declare Ansi Function TaskStatus Lib "Schedule.dll" (ByRef TaskName As String) As Integer
    Private Declare Ansi Function CreateTrigger Lib "Schedule.dll" (ByRef TaskName As String, ByVal intHour As Integer, ByVal intMin As Integer, ByRef strFreq As String, ByRef strDays As String, ByRef strWeeks As String, ByVal intYear As Integer, ByVal intMonth As Integer, ByVal intDate As Integer) As Integer
    Private Declare Ansi Function DeleteTrigger Lib "Schedule.dll" (ByRef TaskName As String) As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents PnlStep1 As System.Windows.Forms.Panel
    Friend WithEvents pbBackupSet As System.Windows.Forms.PictureBox
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblStep As System.Windows.Forms.Label
    Friend WithEvents rbCreateBackupSet As System.Windows.Forms.RadioButton
    Friend WithEvents rbEditBackupSet As System.Windows.Forms.RadioButton
    Friend WithEvents lblHeadBackup As System.Windows.Forms.Label
    Friend WithEvents gbBackupType As System.Windows.Forms.GroupBox
    Friend WithEvents rbIncremental As System.Windows.Forms.RadioButton
    Friend WithEvents rbDifferential As System.Windows.Forms.RadioButton
    Friend WithEvents rbFull As System.Windows.Forms.RadioButton
    Friend WithEvents rbBitbackup As System.Windows.Forms.RadioButton
    Friend WithEvents gbSchedule As System.Windows.Forms.GroupBox
    Friend WithEvents gbWinAccount As System.Windows.Forms.GroupBox
    Friend WithEvents rbDaily As System.Windows.Forms.RadioButton
    Friend WithEvents rbWeekly As System.Windows.Forms.RadioButton
    Friend WithEvents rbMonthly As System.Windows.Forms.RadioButton
    Friend WithEvents rbOnceOnly As System.Windows.Forms.RadioButton
    Friend WithEvents rbOnDemand As System.Windows.Forms.RadioButton
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents btnFinish As System.Windows.Forms.Button
    Friend WithEvents chkEvery As System.Windows.Forms.CheckBox
    Friend WithEvents chkFirst As System.Windows.Forms.CheckBox
    Friend WithEvents chkSecond As System.Windows.Forms.CheckBox
    Friend WithEvents chkThird As System.Windows.Forms.CheckBox
    Friend WithEvents chkFourth As System.Windows.Forms.CheckBox
    Friend WithEvents chkFifth As System.Windows.Forms.CheckBox
    Friend WithEvents chkThursday As System.Windows.Forms.CheckBox
    Friend WithEvents chkWednesday As System.Windows.Forms.CheckBox
    Friend WithEvents chkSunday As System.Windows.Forms.CheckBox
    Friend WithEvents chkFriday As System.Windows.Forms.CheckBox
    Friend WithEvents chkMonday As System.Windows.Forms.CheckBox
    Friend WithEvents chkTuesday As System.Windows.Forms.CheckBox
    Friend WithEvents chkSaturday As System.Windows.Forms.CheckBox
    Friend WithEvents chkSystem As System.Windows.Forms.CheckBox
    Friend WithEvents lblStartTime As System.Windows.Forms.Label
    Friend WithEvents dtpStartDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents txtStartDate As System.Windows.Forms.TextBox
    Friend WithEvents lblStartDate As System.Windows.Forms.Label
    Friend WithEvents lblDateFormat As System.Windows.Forms.Label
    Friend WithEvents lblHeadScheduling As System.Windows.Forms.Label
    Friend WithEvents btnSAdvanced As System.Windows.Forms.Button
    Friend WithEvents pnlStep5 As System.Windows.Forms.Panel
    Friend WithEvents tabAutoSelect As System.Windows.Forms.TabControl
    Friend WithEvents lvFileTypes As System.Windows.Forms.ListView
    Friend WithEvents tabUserTypes As System.Windows.Forms.TabPage
    Friend WithEvents lvUserTypes As System.Windows.Forms.ListView
    Friend WithEvents gbUType As System.Windows.Forms.GroupBox
    Friend WithEvents txtTypeName As System.Windows.Forms.TextBox
    Friend WithEvents txtTypeExt As System.Windows.Forms.TextBox
    Friend WithEvents btnAddToList As System.Windows.Forms.Button
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents imgIconList As System.Windows.Forms.ImageList
    Friend WithEvents btnAutoDelete As System.Windows.Forms.Button
    Friend WithEvents btnAutoEdit As System.Windows.Forms.Button
    Friend WithEvents btnAutoAdd As System.Windows.Forms.Button
    Friend WithEvents btnASClear As System.Windows.Forms.Button
    Friend WithEvents btnAutoSelect As System.Windows.Forms.Button
    Friend WithEvents chkAutoSelect As System.Windows.Forms.CheckBox
    Friend WithEvents btnAutoCancel As System.Windows.Forms.Button
    Friend WithEvents cmenuFileSelect As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuFInclude As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFExclude As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFClear As System.Windows.Forms.MenuItem
    Friend WithEvents cmenuUserSelect As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuUInclude As System.Windows.Forms.MenuItem
    Friend WithEvents mnuUExclude As System.Windows.Forms.MenuItem
    Friend WithEvents mnuUClear As System.Windows.Forms.MenuItem
    Friend WithEvents imgUserIconList As System.Windows.Forms.ImageList
    Friend WithEvents imgIconList1 As System.Windows.Forms.ImageList
    Friend WithEvents lblFTypeName As System.Windows.Forms.Label
    Friend WithEvents lblFileExtension As System.Windows.Forms.Label
    Friend WithEvents tabSysTypes As System.Windows.Forms.TabPage
    Friend WithEvents dlgFolderBrowser As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents lblHBSName As System.Windows.Forms.Label
    Friend WithEvents chkShortcut As System.Windows.Forms.CheckBox
    Friend WithEvents PnlStep2 As System.Windows.Forms.Panel
    Friend WithEvents PnlStep3 As System.Windows.Forms.Panel
    Friend WithEvents lblFileSet As System.Windows.Forms.Label
    Friend WithEvents lblAdvFileSelection As System.Windows.Forms.Label
    Friend WithEvents lvFileSet As System.Windows.Forms.ListView
    Friend WithEvents ImgIconList2 As System.Windows.Forms.ImageList
    Friend WithEvents btnRunNow As System.Windows.Forms.Button
    Friend WithEvents btnCopyToDisk As System.Windows.Forms.Button
    Friend WithEvents btnBSDelete As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents lblBSName As System.Windows.Forms.Label
    Friend WithEvents cmbBSName As System.Windows.Forms.ComboBox
    Friend WithEvents txtBSName As System.Windows.Forms.TextBox
    Friend WithEvents gbAutoSelect As System.Windows.Forms.GroupBox
    Friend WithEvents lblFTypeExcluded As System.Windows.Forms.Label
    Friend WithEvents lblFTypeIncluded As System.Windows.Forms.Label
    Friend WithEvents lblIncludeTypes As System.Windows.Forms.Label
    Friend WithEvents lblExcludeTypes As System.Windows.Forms.Label
    Friend WithEvents lblAttemptWindow As System.Windows.Forms.Label
    Friend WithEvents ddlAttemptWindow As System.Windows.Forms.ComboBox
    Friend WithEvents ddlStartTime As System.Windows.Forms.ComboBox
    Friend WithEvents TimerLoading As System.Windows.Forms.Timer
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents SpinProgress1 As rbSpinProgress.SpinProgress
    Friend WithEvents txtOverridePW As System.Windows.Forms.TextBox
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents btnExclude As System.Windows.Forms.Button
    Friend WithEvents btnInclude As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnAClear As System.Windows.Forms.Button
    Friend WithEvents btnAExclude As System.Windows.Forms.Button
    Friend WithEvents btnAInclude As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents btnUClear As System.Windows.Forms.Button
    Friend WithEvents btnUExclude As System.Windows.Forms.Button
    Friend WithEvents btnUInclude As System.Windows.Forms.Button
    Friend WithEvents gbBitBackupOptions As System.Windows.Forms.GroupBox
    Friend WithEvents chkDiffMode As System.Windows.Forms.CheckBox
    Friend WithEvents cmbPatchThreshold As System.Windows.Forms.ComboBox
    Friend WithEvents rbRollForwardThreshold As System.Windows.Forms.RadioButton
    Friend WithEvents rbThresholdSize As System.Windows.Forms.RadioButton
    Friend WithEvents btnRename As System.Windows.Forms.Button
    Friend WithEvents nudPatchNumber As Spinner.rbSpinner
    Friend WithEvents folderView As LogicNP.FolderViewControl.FolderView

End Class
End Namespace
