Imports System.IO
Imports QuadaVio.QuadaVio

''' <summary>
''' The main window of the simple interface: the most recent backup from the catalogue, and the
''' buttons that open the backup-set wizard, Run Now, Preferences, the log folder and the file
''' dates. It reads the settings when it opens; the client locks disable what they name.
''' </summary>
Public Class frmClient
    Inherits Form

    ''' <summary>
    ''' Timer1 polls every 2 seconds for the end of a started backup. A WinForms Timer starts
    ''' disabled, so it does nothing until something sets Enabled.
    ''' </summary>
    Friend WithEvents Timer1 As New Timer With {.Interval = 2000}
    ''' <summary>
    ''' Tails the client log once a second while a backup runs. Like Timer1, it starts disabled.
    ''' </summary>
    Friend WithEvents timerBackupLog As New Timer With {.Interval = 1000}
    Friend WithEvents grpLastBackup As New GroupBox With {.Text = "Last Backup", .Location = New Point(12, 12), .Size = New Size(400, 122)}
    Friend WithEvents lblSetName As New Label With {.Text = "Backup Set", .Location = New Point(12, 22), .AutoSize = True}
    Friend WithEvents lblLastSet As New Label With {.Location = New Point(140, 22), .AutoSize = True}
    Friend WithEvents lblDate As New Label With {.Text = "Date", .Location = New Point(12, 46), .AutoSize = True}
    Friend WithEvents lblLastDate As New Label With {.Location = New Point(140, 46), .AutoSize = True}
    Friend WithEvents lblStatus As New Label With {.Text = "Status", .Location = New Point(12, 70), .AutoSize = True}
    Friend WithEvents lblLastStatus As New Label With {.Location = New Point(140, 70), .AutoSize = True}
    Friend WithEvents lblFiles As New Label With {.Text = "Files", .Location = New Point(12, 94), .AutoSize = True}
    Friend WithEvents lblLastFiles As New Label With {.Location = New Point(140, 94), .AutoSize = True}
    Friend WithEvents btnBackupSet As New Button With {.Text = "Backup Sets", .Location = New Point(12, 146), .Size = New Size(128, 28)}
    Friend WithEvents btnRunNow As New Button With {.Text = "Backup Now", .Location = New Point(148, 146), .Size = New Size(128, 28)}
    Friend WithEvents btnSettings As New Button With {.Text = "Preferences", .Location = New Point(284, 146), .Size = New Size(128, 28)}
    Friend WithEvents btnLogFolder As New Button With {.Text = "Log Folder", .Location = New Point(12, 180), .Size = New Size(128, 28)}
    Friend WithEvents btnFileDates As New Button With {.Text = "File Dates", .Location = New Point(148, 180), .Size = New Size(128, 28)}
    Friend WithEvents lblBackupLog As New Label With {.Location = New Point(12, 216), .Size = New Size(400, 18)}
    Friend WithEvents dlgFolder As New FolderBrowserDialog
    ''' <summary>
    ''' Writes the failure and load entries of this form to the client log.
    ''' </summary>
    Private cLog As New ClientLog
    ''' <summary>
    ''' Set by SetCulture. StatusText reads captions from it, so SetCulture must run before
    ''' ShowRecentBackup.
    ''' </summary>
    Private strLangPath As String

    ''' <summary>
    ''' The form builds its controls in code. The group box owns the four caption/value label pairs,
    ''' and the form owns the group, the buttons and the log line.
    ''' </summary>
    Public Sub New()
        Text = "QuadaVio"
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(424, 242)
        grpLastBackup.Controls.AddRange(New Control() {lblSetName, lblLastSet, lblDate, lblLastDate, lblStatus, lblLastStatus, lblFiles, lblLastFiles})
        Controls.AddRange(New Control() {grpLastBackup, btnBackupSet, btnRunNow, btnSettings, btnLogFolder, btnFileDates, lblBackupLog})
    End Sub

    ''' <summary>
    ''' The order matters. clsProperty.Load supplies the language, connection string and provider
    ''' that the later calls use. SetClientLockValue fills the lock flags that SetClientLocks then
    ''' applies.
    ''' </summary>
    Private Sub frmClient_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        clsProperty.Load()
        Try
            ' The icon is optional. A missing file is skipped, and a file that fails to load is
            ' ignored so the form still opens.
            If File.Exists(Application.StartupPath & "\RBIcon.ico") Then Icon = New Icon(Application.StartupPath & "\RBIcon.ico")
        Catch ex As Exception
        End Try
        SetCulture()
        RefreshDB()
        SetClientLockValue()
        SetClientLocks()
        ShowRecentBackup()
        cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Loaded] Simple Interface")
    End Sub

    ''' <summary>
    ''' Each caller gets its own connection object and closes it in its own Finally block.
    ''' </summary>
    Private Function NewDAL() As RBackupDAL.DataAccess
        Dim dal As New RBackupDAL.DataAccess
        dal.ConnectionString = clsProperty.ConnectionString
        dal.Provider = clsProperty.Provider
        dal.RBackupDALVersion = clsProperty.ProductVersion
        Return dal
    End Function

    ''' <summary>Reads the backup sets, their selections, schedules and the preferences from the catalogue into clsProperty.</summary>
    Public Sub RefreshDB()
        Try
            ' The flag is false while the tables are replaced. The Finally block sets it back to
            ' true even when a query fails, so it marks the end of a load attempt, not a
            ' successful one.
            clsProperty.bDSLoaded = False
            ' Ordering by ID keeps the set list in creation order whenever the table is re-read.
            clsProperty.dtSetNames = FillTable("SELECT * FROM SetNames ORDER BY ID")
            clsProperty.dtBackupset = SetNames.GetBackupSets
            clsProperty.dtSchedule = FillTable("SELECT * FROM Schedule")
            clsProperty.dtPreferences = FillTable("SELECT * FROM Preferences")
            ' TempPath changes only when a first preferences row exists and its value is neither
            ' null nor empty. Otherwise the earlier TempPath stays.
            If clsProperty.dtPreferences.Rows.Count > 0 AndAlso Not IsDBNull(clsProperty.dtPreferences.Rows(0)("TempPath")) Then
                If CStr(clsProperty.dtPreferences.Rows(0)("TempPath")) <> "" Then clsProperty.TempPath = CStr(clsProperty.dtPreferences.Rows(0)("TempPath"))
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: frmClient.RefreshDB : " & ex.Message)
        Finally
            clsProperty.bDSLoaded = True
        End Try
    End Sub

    ''' <summary>
    ''' Reads the 25-character lock string from the catalogue. Positions: 0 Scheduler, 1 File
    ''' Selection, 2 New Backup Set, 3 File Menu, 4 Auto-Select, 5 Customize Client, 6 BitBackup,
    ''' 7 NETReady, 8 Run Now, 9 Copy to Disk, 10 Map Network Drive, 12 Delete Files, 13 System
    ''' State, 14 Active Directory, 15 SQL Server, 16 Exchange Server, 17 SharePoint; "1" locks.
    ''' </summary>
    Public Sub SetClientLockValue()
        ' All 25 positions start as "0" (unlocked). If ReadClientLocks throws, the client runs
        ' with nothing locked.
        Dim locks As String = "0000000000000000000000000"
        ' Created outside the Try so that the Finally block can close it after a failed read.
        Dim dal As RBackupDAL.DataAccess = NewDAL()
        Try
            locks = dal.ReadClientLocks()
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: frmClient.SetClientLockValue : " & ex.Message)
        Finally
            dal.CloseConnection()
        End Try
        ' Keeps the raw lock string as ASCII bytes, so an unlocked position is 48 and a locked one
        ' is 49.
        clsProperty.arrayLock = System.Text.Encoding.ASCII.GetBytes(locks)
        ' True only when every character is "0". For example, "0000000010000000000000000" gives
        ' false because position 8 (Run Now) is locked.
        clsProperty.noLOCK = locks.Replace("0", "") = ""
        ' Positions beyond the end of a short string count as unlocked instead of throwing.
        ' Position 11 is never read.
        Dim at = Function(i As Integer) i < locks.Length AndAlso locks(i) = "1"c
        clsProperty.SchedulerLOCK = at(0)
        clsProperty.FileSelectionLOCK = at(1)
        clsProperty.NewBackupSetLOCK = at(2)
        clsProperty.FileMenuLOCK = at(3)
        clsProperty.AutoSelectLOCK = at(4)
        clsProperty.CustomizeClientLOCK = at(5)
        clsProperty.BitBackupLOCK = at(6)
        clsProperty.NETReadyLOCK = at(7)
        clsProperty.RunNowLOCK = at(8)
        clsProperty.CopyToDiskLOCK = at(9)
        clsProperty.MapNetworkDriveLOCK = at(10)
        clsProperty.DeleteFilesLOCK = at(12)
        clsProperty.SystemStateLOCK = at(13)
        clsProperty.ActiveDirectoryLOCK = at(14)
        clsProperty.SQLServerLOCK = at(15)
        clsProperty.ExchangeServerLOCK = at(16)
        clsProperty.SharePointLOCK = at(17)
    End Sub

    ''' <summary>Disables what the locks name: the wizard (file menu), Run Now and the preferences (customize client).</summary>
    Public Sub SetClientLocks()
        ' The file menu lock disables both the backup-set wizard and the file dates button.
        btnBackupSet.Enabled = Not clsProperty.FileMenuLOCK
        btnRunNow.Enabled = Not clsProperty.RunNowLOCK
        btnSettings.Enabled = Not clsProperty.CustomizeClientLOCK
        btnFileDates.Enabled = Not clsProperty.FileMenuLOCK
    End Sub

    ''' <summary>Shows the most recent backup session of the catalogue: its set, date, status and files.</summary>
    Public Sub ShowRecentBackup()
        Dim dal As RBackupDAL.DataAccess = NewDAL()
        Try
            ' Only the first row is read. Sorting by DateStamp and then ID, both descending, makes
            ' two sessions with the same stamp resolve to the one inserted later.
            Using r As IDataReader = dal.GetReader("SELECT SetNames.[Name] AS SetName, BackupAudit.DateStamp, BackupAudit.[Status], BackupAudit.Selected, BackupAudit.Transferred, BackupAudit.TransferredBytes " &
                                                   "FROM BackupAudit INNER JOIN SetNames ON SetNames.ID = BackupAudit.SetNameID ORDER BY BackupAudit.DateStamp DESC, BackupAudit.ID DESC")
                If r.Read() Then
                    lblLastSet.Text = CStr(r("SetName"))
                    ' The "g" format gives the short date and time of the current culture.
                    lblLastDate.Text = If(IsDBNull(r("DateStamp")), "", CDate(r("DateStamp")).ToString("g"))
                    ' A null status becomes -1, which StatusText shows as an empty caption.
                    lblLastStatus.Text = StatusText(If(IsDBNull(r("Status")), -1, CInt(r("Status"))))
                    ' Shows transferred over selected, for example "12 / 15". A null count shows
                    ' as 0.
                    lblLastFiles.Text = If(IsDBNull(r("Transferred")), "0", CStr(r("Transferred"))) & " / " & If(IsDBNull(r("Selected")), "0", CStr(r("Selected")))
                    grpLastBackup.Enabled = True
                Else
                    ' With no audit rows yet, the fields are blanked and the group is greyed out.
                    DisableLastBackupFields()
                End If
            End Using
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: frmClient.ShowRecentBackup : " & ex.Message)
            ' On a failed query the fields are cleared as well, so no stale values stay on screen.
            DisableLastBackupFields()
        Finally
            dal.CloseConnection()
        End Try
    End Sub

    ''' <summary>BackupAudit.Status as the backup run writes it: 6 finished, 7 recovered; 1 and 4 a run that never finished.</summary>
    Private Function StatusText(ByVal status As Integer) As String
        ' Any status other than 6, 7 or -1 counts as failed, including values this switch does not
        ' name.
        Select Case status
            Case 6, 7 : Return GetLanguageValues(strLangPath, "SimpleInterface", "Successful", "Successful")
            Case -1 : Return ""
            Case Else : Return GetLanguageValues(strLangPath, "SimpleInterface", "Failed", "Failed")
        End Select
    End Function

    ''' <summary>Empties and greys the last-backup fields (no backup yet, or one is running).</summary>
    Public Sub DisableLastBackupFields()
        lblLastSet.Text = "" : lblLastDate.Text = "" : lblLastStatus.Text = "" : lblLastFiles.Text = ""
        grpLastBackup.Enabled = False
    End Sub

    ''' <summary>Reads the captions of the chosen language (Culture\&lt;lang&gt;\&lt;lang&gt;.ini beside the program).</summary>
    Public Sub SetCulture()
        ' For a language value L, the path is StartupPath\Culture\L\L.ini.
        clsProperty.LanguagePath = Application.StartupPath & "\Culture\" & clsProperty.Language & "\" & clsProperty.Language & ".ini"
        strLangPath = clsProperty.LanguagePath
        clsProperty.strStep = GetLanguageValues(strLangPath, "SimpleInterface", "Step", "Step")
        clsProperty.strOf = GetLanguageValues(strLangPath, "SimpleInterface", "Of", "of")
        ' The window title falls back to the product name when the file has no entry.
        Text = GetLanguageValues(strLangPath, "SimpleInterface", "frmClient", clsProperty.ProductName)
        grpLastBackup.Text = GetLanguageValues(strLangPath, "SimpleInterface", "LastBackup", "Last Backup")
        lblSetName.Text = GetLanguageValues(strLangPath, "SimpleInterface", "lblBackup", "Backup Set")
        lblDate.Text = GetLanguageValues(strLangPath, "SimpleInterface", "lblDate", "Date")
        lblStatus.Text = GetLanguageValues(strLangPath, "SimpleInterface", "lblStatus", "Status")
        lblFiles.Text = GetLanguageValues(strLangPath, "SimpleInterface", "lblFiles", "Files")
        btnBackupSet.Text = GetLanguageValues(strLangPath, "SimpleInterface", "lblBackupSet", "Backup Sets")
        btnRunNow.Text = GetLanguageValues(strLangPath, "SimpleInterface", "btnRunNow", "Backup Now")
        btnSettings.Text = GetLanguageValues(strLangPath, "SimpleInterface", "Preferences", "Preferences")
        btnLogFolder.Text = GetLanguageValues(strLangPath, "SimpleInterface", "LogFolder", "Log Folder")
        btnFileDates.Text = GetLanguageValues(strLangPath, "SimpleInterface", "frmModifyDateSetting", "Set Modified Date Time")
    End Sub

    Public Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        ' Creates a new reader for each lookup and passes the caller's default through to it.
        Return New clsINIReadWrite().INIRead(FilePath, Section, Key, DefaultValue)
    End Function

    Private Shared Function BackupRunning() As Boolean
        ' True while any process named "rbclient" exists, whichever backup it is running.
        Return Process.GetProcessesByName("rbclient").Length > 0
    End Function

    ' While a started backup runs the last-backup fields wait; when it ends they show it.
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        ' Keeps polling until the process is gone. Then it stops, re-reads the catalogue so the
        ' new audit row is present, and shows it.
        If BackupRunning() Then Exit Sub
        Timer1.Enabled = False
        RefreshDB()
        ShowRecentBackup()
    End Sub

    ' Shows the newest line of the client's log while a backup runs.
    Private Sub timerBackupLog_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerBackupLog.Tick
        Try
            ' FileShare.ReadWrite lets the log be opened while the backup process is still writing
            ' to it.
            Using log As New FileStream(ClientLog.LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                ' Only the last 4096 bytes are read. For a 10000-byte log, reading starts at 5904;
                ' a log shorter than 4096 bytes is read from 0. A cut first line does not matter
                ' because only the last line is shown.
                log.Seek(Math.Max(0, log.Length - 4096), SeekOrigin.Begin)
                ' Splitting on both CR and LF and dropping empty entries stops a trailing CRLF
                ' from leaving a blank last line.
                Dim lines As String() = New StreamReader(log).ReadToEnd().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If lines.Length > 0 Then lblBackupLog.Text = lines(lines.Length - 1)
            End Using
        Catch ex As Exception
        End Try
        ' The log line is read once more before this timer stops, so the final entry of the run
        ' stays visible. A missing or unreadable log is skipped silently until the next tick.
        If Not BackupRunning() Then timerBackupLog.Enabled = False
    End Sub

    Private Sub btnBackupSet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBackupSet.Click
        ' Stops the poll so it cannot refresh a hidden window.
        Timer1.Enabled = False
        Hide()
        frmBackup.Show()
        ' The wizard starts loading when it is first activated. Under X without a window manager
        ' no window is ever activated, so the main window starts its load timer as activation would.
        frmBackup.MainTimer.Enabled = True
    End Sub

    Private Sub btnRunNow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRunNow.Click
        ' Modal and owned by this window, so the main window stays blocked until Run Now closes.
        frmRunNow.ShowDialog(Me)
    End Sub

    Private Sub btnSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSettings.Click
        ' The main window hides while the preferences window is open modeless. Nothing here shows
        ' it again.
        Hide()
        frmSettings.Show()
    End Sub

    Private Sub btnLogFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLogFolder.Click
        frmEditLogFolder.ShowDialog(Me)
    End Sub

    ''' <summary>Asks for a folder and opens the dialog that sets the modified date of its files.</summary>
    Private Sub btnFileDates_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFileDates.Click
        If dlgFolder.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        ' The chosen folder reaches the date dialog through its default instance's label before
        ' the dialog opens. Cancelling the folder browser opens nothing.
        frmModifyDateSetting.lblSourcePath.Text = dlgFolder.SelectedPath
        frmModifyDateSetting.ShowDialog(Me)
    End Sub
End Class
