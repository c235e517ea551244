' Runs an administrator dialog with three tab pages: client feature locks, advanced client
' settings, and exclusion lists for each backup set. Load localizes every caption from an INI file
' and opens the settings registry key for writing. It then ticks lock boxes from clsProperty
' flags, enables them by client edition, fills the settings fields from the registry, lists the
' backup sets and selects the first one. Selecting a set fills the exclusion editors and records
' BackupSetID, which the three Update buttons use to add and remove that set's WILDCARDS rows. OK
' writes the lock string to the database and the settings to the registry. Numeric fields are
' range-checked as they are edited and fall back to the loaded values when rejected.
Imports System.Resources
Imports ADODB
Imports QuadaVio.QuadaVio

Public Class frmClientLocks

    ''' <summary>
    ''' Resource manager over the embedded resources; created in Load and read only for the message
    ''' shown after file exclusions are saved.
    ''' </summary>
    Dim rm As ResourceManager

    ''' <summary>
    ''' Failures caught on this form are written here rather than shown to the user, apart from
    ''' PopulateBackupSet, which just returns False.
    ''' </summary>
    Dim cLog As New ClientLog
    ''' <summary>
    ''' Localized window title, filled by ChangeCulture and applied in Load, so ChangeCulture must
    ''' run before the title is set.
    ''' </summary>
    Dim sAdminOption As String
    ''' <summary>
    ''' Data-access object shared by set listing, set selection and the exclusion updates; those
    ''' callers set ConnectionString and Provider from clsProperty before use and call
    ''' CloseConnection afterwards.
    ''' </summary>
    Dim RDAL As New RBackupDAL.DataAccess
    ''' <summary>
    ''' Settings key under HKLM, opened writable in Load; GetAdminOptions and SaveAdminOptions both
    ''' need it, and if it was never opened their calls throw into their Catch blocks.
    ''' </summary>
    Dim root As Microsoft.Win32.RegistryKey = Nothing
    ''' <summary>
    ''' Value read from the registry in GetAdminOptions; the matching range validator puts this
    ''' value back into its text box when input is rejected. The next five integer fields work the
    ''' same way.
    ''' </summary>
    Dim nQueueLimit As Integer
    Dim nSubFolderLimit As Integer
    Dim nTimeOut As Integer
    Dim nStoreNameChars As Integer
    Dim nRetainLogs As Integer
    Dim nBitBackupFolder As Integer
    ''' <summary>
    ''' Chooses the OK button caption in ChangeButtonCaption: "Ok" shows the OK text, anything else
    ''' shows the Apply text.
    ''' </summary>
    Dim btnMode As String
    ''' <summary>
    ''' ID of the set chosen in cmbBackupSetName, resolved when the selection changes; it stays 0
    ''' until a set is selected and is spliced into every exclusion query and insert.
    ''' </summary>
    Dim BackupSetID As Integer
    ''' <summary>
    ''' Path of the language INI file; Load sets it before ChangeCulture, and every
    ''' GetLanguageValues call on this form reads from it.
    ''' </summary>
    Public strLangPath As String

    ''' <summary>
    ''' Sets every caption, tab title and tooltip from the SimpleInterface section of the language
    ''' file, passing the English text along as the fallback for each key. Tab pages are addressed
    ''' by indices 0 to 2, so this must run before Load may remove the first tab.
    ''' </summary>
    Private Sub ChangeCulture()
        Me.chkLockScheduler.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockScheduler", "Lock - Scheduler Window")
        Me.chkLockFileSelection.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockFileSelection", "Lock - Ability to Change / Add File Selections")
        Me.chkLockNewBackupSet.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockNewBackupSet", "Lock - Create New Backup Set")
        Me.chkLockEntireFileMenu.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockEntireFileMenu", "Lock - Create, Delete and Rename Backup Set")
        Me.chkLockAutoSelect.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockAutoSelect", "Lock - Auto-Select Feature")
        Me.chkLockRunNow.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockRunNow", "Lock - Backup Now")
        Me.chkLockCopyToDisk.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockCopyToDisk", "Lock - Copy to Disk")
        Me.chkLockDeleteFiles.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockDeleteFiles", "Lock - Delete Backup Set")
        btnOK.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnOk", "Ok")
        btnCancel.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnCancel", "Cancel")
        ' This value becomes the form title in Load, not a control caption.
        sAdminOption = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnAdminOptions", "Admin Options")
        tabClientLocks.TabPages(0).Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "tabClientLocks1", "Client Locks")
        tabClientLocks.TabPages(1).Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "tabClientLocks2", "Advanced Options")
        lblQueueLimit.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblQueueLimit", "Queue Limit")
        lblSubFolderLimit.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblSubFolderLimit", "Sub Folder Limit")
        lblTimeOut.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblTimeOut", "Timeout")
        lblStoreNameChars.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblStoreNameChars", "StoreName Chars")
        lblShowSchedule.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblShowSchedule", "Show Schedule")
        lblRetainLogs.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblRetainLogs", "Retain Logs")
        lblExcludeTempFiles.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblExcludeTempFiles", "Exclude Temp Files")
        lbl10000.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lbl10000", "(1-10000)")
        ' Both 1-10000 range labels read the same key, so one translation changes both.
        lbl10001.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lbl10000", "(1-10000)")
        lbl6000.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lbl60000", "(60-6000)")
        lbl55.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lbl55", "(0-55)")
        lbl365.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lbl365", "(3-365)")
        lbl100.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lbl100", "(100-10000)")
        gbBitBackupPerfOptions.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "gbBitBackupPerfOptions", "Bit Backup Performance Options")
        lblBitBackupFolder.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBitBackupFolder", "Bit Backup Folder")
        lblMaxMemory.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblMaxMemory", "MaxMemory")
        lblSpeedLevel.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblSpeedLevel", "Speed Level")
        lblLogFolder.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblLogFolder", "Log Folder")
        chkLockSystemState.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockSystemState", "Lock 'System State' plugin")
        chkLockActiveDirectory.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockActiveDirectory", "Lock 'Active Directory' plugin")
        chkLockSQLServer.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockSQLServer", "Lock 'SQL Server' plugin")
        chkLockExchangeServer.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkLockExchangeServer", "Lock 'Exchange Server' plugin")
        tabClientLocks.TabPages(2).Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupExclusions", "Backup Exclusions")
        lblBackupSetName.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBackupSetName", "Backupset Name")
        grpFileExclusions.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "grpFileExclusions", "Wildcard File Exclusions")
        grpFolderExclusions.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "grpFolderExclusions", "Wildcard Folder Exclusions")
        grpVirtualExclusions.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "grpVirtualExclusions", "Virtual Exclusions")
        ' The three Update buttons share the btnUpdate key.
        btnUpdateFileExclusions.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnUpdate", "Update")
        btnUpdateWildCardExclusions.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnUpdate", "Update")
        btnUpdateVirtualExclusions.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnUpdate", "Update")
        ' The tooltips state the client defaults; the limits the validators enforce appear in the
        ' bracketed range labels set above.
        ToolTip1.SetToolTip(lblQueueLimit, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblQueueLimitToolTip", "Number of files transferred at a time. (Default:250)"))
        ToolTip1.SetToolTip(lblSubFolderLimit, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblSubFolderLimitToolTip", "No. of files stored in each Backup folder on Server. (Default:10000)"))
        ToolTip1.SetToolTip(lblTimeOut, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblTimeOutToolTip", "Timeout value on client. (Default:60)"))
        ToolTip1.SetToolTip(lblStoreNameChars, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblStoreNameCharsToolTip", "Number of characters to retain from the Original Filename. (Default:0)"))
        ToolTip1.SetToolTip(lblShowSchedule, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblShowScheduleToolTip", "Shows the Tray Scheduler Window."))
        ToolTip1.SetToolTip(lblRetainLogs, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblRetainLogsToolTip", "Number of days to retain logs on the client. (Default:3)"))
        ToolTip1.SetToolTip(lblExcludeTempFiles, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblExcludeTempFilesToolTip", "Exclude Temp Files (*.tmp) during backup."))
        ToolTip1.SetToolTip(lblBitBackupFolder, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBitBackupFolderToolTip", "Number of files stored in BitBackup folder (local storage). (Defualt - 5000)"))
        ToolTip1.SetToolTip(lblMaxMemory, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblMaxMemoryToolTip", "Maximum Memory usage for BitBackup generation in size of MB. (Default:16)"))
        ToolTip1.SetToolTip(lblSpeedLevel, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblSpeedLevelToolTip", "Specifies the speed level for BitBackup generation. (Default:4)"))
        ToolTip1.SetToolTip(lblLogFolder, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblLogFolderToolTip", "This is the location of Client's Log File"))
        ToolTip1.SetToolTip(lblBackupSetName, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBackupSetNameToolTip", "BackupSetName"))
    End Sub

    ''' <summary>
    ''' Order matters here: the language path must exist before ChangeCulture, ChangeCulture must
    ''' fill sAdminOption before the title is applied, and PType must be read into ClientEdition
    ''' before CheckAdminOptions enables boxes by edition. Any exception is logged and leaves the
    ''' form open with whatever had been set up until then.
    ''' </summary>
    Private Sub frmClientLocks_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ProcName As String = "QuadaVio.frmClientLocks.Load"

        Try
            rm = New ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly)
            ' Example: with Language "en" the file is StartupPath\Culture\en\en.ini.
            clsProperty.LanguagePath = Application.StartupPath & "\Culture\" & clsProperty.Language & "\" & clsProperty.Language & ".ini"
            strLangPath = clsProperty.LanguagePath
            ChangeCulture()

            ' Opened with write access because SaveAdminOptions writes through this same key; if
            ' the key is missing, root stays Nothing and the next GetValue throws into the Catch.
            root = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings", True)
            Me.Text = sAdminOption
            Me.Icon = New Icon(Application.StartupPath & "\RBIcon.ico")
            ' PType selects the edition; both CheckAdminOptions and the edition test further down
            ' read it.
            clsProperty.ClientEdition = root.GetValue("PType")
            CheckAdminOptions()
            GetAdminOptions()
            ' Removing page 0 drops the Client Locks tab, and every remaining page shifts down one
            ' index.
            If clsProperty.CustomizeClientLOCK = True Then
                tabClientLocks.Controls.RemoveAt(0)
            End If

            ' The BitBackup lock disables the whole performance group box and with it every
            ' control inside.
            If clsProperty.BitBackupLOCK = True Then
                gbBitBackupPerfOptions.Enabled = False
            Else
                gbBitBackupPerfOptions.Enabled = True
            End If

            btnMode = "Ok"
            ChangeButtonCaption()
            ' The editors are emptied before the set list loads; selecting index 0 then raises
            ' SelectedIndexChanged, which fills them for the first set and sets BackupSetID.
            ClearBackupExclusions()
            If PopulateBackupSet() = True Then
                If cmbBackupSetName.Items.Count > 0 Then
                    cmbBackupSetName.SelectedIndex = 0
                End If
            End If

            ' Edition "0" disables the first two pages. If the Client Locks tab was removed above,
            ' indices 0 and 1 now refer to Advanced Options and Backup Exclusions.
            If clsProperty.ClientEdition = "0" Then
                tabClientLocks.TabPages.Item(0).Enabled = False
                tabClientLocks.TabPages.Item(1).Enabled = False
            End If

        Catch Excep As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & ProcName & " : " & Excep.Message)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only ticks boxes: a False flag leaves a box as it was, so this relies on the boxes starting
    ''' unchecked. The Scheduler, file menu, auto-select and Backup Now boxes are not touched by the
    ''' edition switch.
    ''' </summary>
    Private Sub CheckAdminOptions()
        If clsProperty.SchedulerLOCK = True Then
            chkLockScheduler.Checked = True
        End If
        If clsProperty.FileSelectionLOCK = True Then
            chkLockFileSelection.Checked = True
        End If
        If clsProperty.NewBackupSetLOCK = True Then
            chkLockNewBackupSet.Checked = True
        End If
        If clsProperty.FileMenuLOCK = True Then
            chkLockEntireFileMenu.Checked = True
        End If
        If clsProperty.AutoSelectLOCK = True Then
            chkLockAutoSelect.Checked = True
        End If
        If clsProperty.RunNowLOCK = True Then
            chkLockRunNow.Checked = True
        End If
        If clsProperty.CopyToDiskLOCK = True Then
            chkLockCopyToDisk.Checked = True
        End If
        If clsProperty.DeleteFilesLOCK = True Then
            chkLockDeleteFiles.Checked = True
        End If
        If clsProperty.SystemStateLOCK = True Then
            chkLockSystemState.Checked = True
        End If
        If clsProperty.ActiveDirectoryLOCK = True Then
            chkLockActiveDirectory.Checked = True
        End If
        If clsProperty.SQLServerLOCK = True Then
            chkLockSQLServer.Checked = True
        End If
        If clsProperty.ExchangeServerLOCK = True Then
            chkLockExchangeServer.Checked = True
        End If
        ' Edition 0 disables every edition-dependent box, 1 enables all of them except Active
        ' Directory and Exchange Server, and 2 enables all; any other value leaves the designer's
        ' settings. Disabled boxes keep their checked state, and GetClientLocksValue still reads
        ' them.
        Select Case clsProperty.ClientEdition
            Case 0
                chkLockFileSelection.Enabled = False
                chkLockNewBackupSet.Enabled = False
                chkLockCopyToDisk.Enabled = False
                chkLockDeleteFiles.Enabled = False
                chkLockSystemState.Enabled = False
                chkLockActiveDirectory.Enabled = False
                chkLockSQLServer.Enabled = False
                chkLockExchangeServer.Enabled = False
            Case 1
                chkLockFileSelection.Enabled = True
                chkLockNewBackupSet.Enabled = True
                chkLockCopyToDisk.Enabled = True
                chkLockDeleteFiles.Enabled = True
                chkLockSystemState.Enabled = True
                chkLockActiveDirectory.Enabled = False
                chkLockSQLServer.Enabled = True
                chkLockExchangeServer.Enabled = False
            Case 2
                chkLockFileSelection.Enabled = True
                chkLockNewBackupSet.Enabled = True
                chkLockCopyToDisk.Enabled = True
                chkLockDeleteFiles.Enabled = True
                chkLockSystemState.Enabled = True
                chkLockActiveDirectory.Enabled = True
                chkLockSQLServer.Enabled = True
                chkLockExchangeServer.Enabled = True
        End Select

    End Sub

    ''' <summary>
    ''' Builds a 24-character string of "0" and "1", one position per lock. Positions 0-4, 8-9 and
    ''' 12-16 come from the check boxes. Positions 5-7, 10-11 and 17-23 are copied from
    ''' clsProperty.arrayLock, whose entries are character codes, so locks without a box here keep
    ''' their stored value. Any stored code other than that of "0" becomes "1". Example: with only
    ''' Scheduler and Backup Now ticked and every copied code that of "0", the result is
    ''' 100000001000000000000000.
    ''' </summary>
    Private Function GetClientLocksValue() As String
        Dim ClientLock As String = ""

        If chkLockScheduler.Checked = True Then
            ClientLock = "1"
        Else
            ClientLock = "0"
        End If

        If chkLockFileSelection.Checked = True Then
            ClientLock = ClientLock & "1"
        Else
            ClientLock = ClientLock & "0"
        End If

        If chkLockNewBackupSet.Checked = True Then
            ClientLock = ClientLock & "1"
        Else
            ClientLock = ClientLock & "0"
        End If

        If chkLockEntireFileMenu.Checked = True Then
            ClientLock = ClientLock & "1"
        Else
            ClientLock = ClientLock & "0"
        End If

        If chkLockAutoSelect.Checked = True Then
            ClientLock = ClientLock & "1"
        Else
            ClientLock = ClientLock & "0"
        End If

        ' Position 5 has no box on this form; arrayLock needs at least 24 entries or one of these
        ' lookups throws.
        If Chr(clsProperty.arrayLock(5)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If

        If Chr(clsProperty.arrayLock(6)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If

        If Chr(clsProperty.arrayLock(7)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If

        ' The order of these appends is the position map: positions 8 and 9 are Backup Now and
        ' Copy to Disk, and adding or reordering a block shifts every later lock.
        If chkLockRunNow.Checked = True Then
            ClientLock = ClientLock & "1"
        Else
            ClientLock = ClientLock & "0"
        End If

        If chkLockCopyToDisk.Checked = True Then
            ClientLock = ClientLock & "1"
        Else
            ClientLock = ClientLock & "0"
        End If

        If Chr(clsProperty.arrayLock(10)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If

        If Chr(clsProperty.arrayLock(11)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If

        ' Positions 12 to 16 are Delete, System State, Active Directory, SQL Server and Exchange
        ' Server, in that order.
        If chkLockDeleteFiles.Checked = True Then
            ClientLock = ClientLock & "1"
        Else
            ClientLock = ClientLock & "0"
        End If

        If chkLockSystemState.Checked = True Then
            ClientLock = ClientLock & "1"
        Else
            ClientLock = ClientLock & "0"
        End If

        If chkLockActiveDirectory.Checked = True Then
            ClientLock = ClientLock & "1"
        Else
            ClientLock = ClientLock & "0"
        End If

        If chkLockSQLServer.Checked = True Then
            ClientLock = ClientLock & "1"
        Else
            ClientLock = ClientLock & "0"
        End If

        If chkLockExchangeServer.Checked = True Then
            ClientLock = ClientLock & "1"
        Else
            ClientLock = ClientLock & "0"
        End If

        ' Positions 17 to 23 are carried over unchanged from arrayLock.
        If Chr(clsProperty.arrayLock(17)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If

        If Chr(clsProperty.arrayLock(18)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If

        If Chr(clsProperty.arrayLock(19)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If

        If Chr(clsProperty.arrayLock(20)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If

        If Chr(clsProperty.arrayLock(21)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If

        If Chr(clsProperty.arrayLock(22)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If

        If Chr(clsProperty.arrayLock(23)) = "0" Then
            ClientLock = ClientLock & "0"
        Else
            ClientLock = ClientLock & "1"
        End If
        Return ClientLock
    End Function

    ''' <summary>
    ''' Saves the lock string through a fresh DataAccess object, then writes the eleven settings to
    ''' the registry as the text currently in each control. The registry writes happen whether or
    ''' not SaveClientLocks succeeded. The success message appears only when it returned True, and a
    ''' False result is logged instead. An exception stops at the failing step, so registry values
    ''' written before it stay written.
    ''' </summary>
    Private Sub SaveAdminOptions()

        Dim ProcName As String = "QuadaVio.frmClientLocks.SaveAdminOptions"
        Dim Val As Boolean
        Dim dal As New RBackupDAL.DataAccess

        Try
            dal.ConnectionString = clsProperty.ConnectionString
            dal.Provider = clsProperty.Provider
            Val = dal.SaveClientLocks(GetClientLocksValue)

            ' SetValue with a String stores string values, so an empty box is saved as an empty
            ' string rather than a number.
            root.SetValue("QueueLimit", txtQueueLimit.Text)
            root.SetValue("SubfolderLimit", txtSubFolderLimit.Text)
            root.SetValue("TimeOut", txtTimeOut.Text)
            root.SetValue("StoreNameChars", txtStoreNameChars.Text)
            root.SetValue("ShowSchedule", cmbShowSchedule.Text)
            root.SetValue("RetainLogs", txtRetainLogs.Text)
            root.SetValue("SkipTempFiles", cmbExcludeTempFiles.Text)
            root.SetValue("BitBackupFolderLimit", txtBitBackupFolder.Text)
            root.SetValue("BitMaxMemoryUsage", cmbMaxMemory.Text)
            root.SetValue("BitSpeedLevel", cmbSpeedLevel.Text)
            root.SetValue("LogFolder", txtLogFolder.Text)
            If Val = True Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "AdminOptionsMsg", "Admin Options") & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "UpdatedMsg", "Updated Successfully"), "Information", MessageBoxButtons.OK)
            Else
                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & ProcName & " : SaveClientLocks returned False")
            End If
        Catch Excep As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & ProcName & " : " & Excep.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The form closes even when saving failed; such failures appear only in the client log.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        SaveAdminOptions()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reads the six numeric settings into the n fields first so the validators have fallback
    ''' values, then fills the controls. A missing value comes back as Nothing, which converts to 0
    ''' for the integer fields and to empty text for the combo boxes and the log folder. Setting the
    ''' queue, subfolder and store-name boxes here fires their TextChanged validators.
    ''' </summary>
    Private Sub GetAdminOptions()
        nQueueLimit = root.GetValue("QueueLimit")
        nSubFolderLimit = root.GetValue("SubfolderLimit")
        nTimeOut = root.GetValue("TimeOut")
        nStoreNameChars = root.GetValue("StoreNameChars")
        nRetainLogs = root.GetValue("RetainLogs")
        nBitBackupFolder = root.GetValue("BitBackupFolderLimit")

        txtQueueLimit.Text = nQueueLimit
        txtSubFolderLimit.Text = nSubFolderLimit
        txtTimeOut.Text = nTimeOut
        txtStoreNameChars.Text = nStoreNameChars
        cmbShowSchedule.Text = root.GetValue("ShowSchedule")
        txtRetainLogs.Text = nRetainLogs
        cmbExcludeTempFiles.Text = root.GetValue("SkipTempFiles")
        txtBitBackupFolder.Text = nBitBackupFolder
        cmbMaxMemory.Text = root.GetValue("BitMaxMemoryUsage")
        cmbSpeedLevel.Text = root.GetValue("BitSpeedLevel")
        txtLogFolder.Text = root.GetValue("LogFolder")
    End Sub

    Private Sub btnLogFolder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLogFolder.Click
        ' The chosen path replaces the text only on OK, and it is stored in the registry only when
        ' the form's OK button is pressed.
        If folderbrowserDlg.ShowDialog() = DialogResult.OK Then
            txtLogFolder.Text = folderbrowserDlg.SelectedPath.ToString
        End If
    End Sub

    ''' <summary>
    ''' Keys for which isNumeric returns False are swallowed by marking the event handled, so they
    ''' never reach the box; each numeric box below uses the same filter.
    ''' </summary>
    Private Sub txtQueueLimit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtQueueLimit.KeyPress
        Dim KeyCode As Integer = Asc(e.KeyChar)
        If isNumeric(KeyCode) = False Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Checked on every change. This works because every prefix of a number from 1 to 10000 that
    ''' does not start with 0 is also in range. Example: typing 25 passes, while 10001 fails on its
    ''' last digit and nQueueLimit is restored. Empty text is skipped so the box can be cleared
    ''' while editing.
    ''' </summary>
    Private Sub txtQueueLimit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtQueueLimit.TextChanged
        If Not txtQueueLimit.Text = "" Then
            Dim nValue As Integer
            If (Not Integer.TryParse(txtQueueLimit.Text, nValue)) OrElse nValue < 1 OrElse nValue > 10000 Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EnterQueueLimitMsg", "Enter Queue Limit Within The Range Of (1 - 10000)"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Warning", "Warning"), MessageBoxButtons.OK)
                txtQueueLimit.Text = nQueueLimit
            End If
        End If
    End Sub

    Private Sub txtSubFolderLimit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSubFolderLimit.KeyPress
        Dim KeyCode As Integer = Asc(e.KeyChar)
        If isNumeric(KeyCode) = False Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Same 1-10000 rule as the queue limit, restoring nSubFolderLimit on failure.
    ''' </summary>
    Private Sub txtSubFolderLimit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSubFolderLimit.TextChanged
        If Not txtSubFolderLimit.Text = "" Then
            Dim nValue As Integer
            If (Not Integer.TryParse(txtSubFolderLimit.Text, nValue)) OrElse nValue < 1 OrElse nValue > 10000 Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EnterSubFolderLimitMsg", "Enter Sub Folder Limit Within The Range Of (1 - 10000)"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Warning", "Warning"), MessageBoxButtons.OK)
                txtSubFolderLimit.Text = nSubFolderLimit
            End If
        End If
    End Sub

    Private Sub txtTimeOut_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTimeOut.KeyPress
        Dim KeyCode As Integer = Asc(e.KeyChar)
        If isNumeric(KeyCode) = False Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Checked on leaving the box because the minimum of 60 would reject the first digit of any
    ''' valid value while typing. Example: 45 fails and restores nTimeOut; 600 passes.
    ''' </summary>
    Private Sub txtTimeOut_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTimeOut.LostFocus
        If Not txtTimeOut.Text = "" Then
            Dim nValue As Integer
            If (Not Integer.TryParse(txtTimeOut.Text, nValue)) OrElse nValue < 60 OrElse nValue > 6000 Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EnterTimeOutMsg", "Enter Timeout Limit Within The Range Of (60 - 6000)"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Warning", "Warning"), MessageBoxButtons.OK)
                txtTimeOut.Text = nTimeOut
            End If
        End If
    End Sub

    Private Sub txtStoreNameChars_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtStoreNameChars.KeyPress
        Dim KeyCode As Integer = Asc(e.KeyChar)
        If isNumeric(KeyCode) = False Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Only the upper bound is tested, since 0 is allowed and TryParse already fails on text that
    ''' is not a whole number. Example: 56 fails and restores nStoreNameChars.
    ''' </summary>
    Private Sub txtStoreNameChars_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtStoreNameChars.TextChanged
        If Not txtStoreNameChars.Text = "" Then
            Dim nValue As Integer
            If (Not Integer.TryParse(txtStoreNameChars.Text, nValue)) OrElse nValue > 55 Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EnterStoreNameMsg", "Enter Store Name Character Limit Within The Range Of (0 - 55)"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Warning", "Warning"), MessageBoxButtons.OK)
                txtStoreNameChars.Text = nStoreNameChars
            End If
        End If
    End Sub

    Private Sub txtRetainLogs_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtRetainLogs.KeyPress
        Dim KeyCode As Integer = Asc(e.KeyChar)
        If isNumeric(KeyCode) = False Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The range is 3-365 days, checked on LostFocus so that "1" on the way to "10" is not rejected.
    ''' </summary>
    Private Sub txtRetainLogs_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRetainLogs.LostFocus
        If Not txtRetainLogs.Text = "" Then
            Dim nValue As Integer
            If (Not Integer.TryParse(txtRetainLogs.Text, nValue)) OrElse nValue < 3 OrElse nValue > 365 Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EnterRetainLogMsg", "Enter Retain Logs Within The Range Of (3 - 365)"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Warning", "Warning"), MessageBoxButtons.OK)
                txtRetainLogs.Text = nRetainLogs
            End If
        End If
    End Sub

    Private Sub txtBitBackupFolder_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtBitBackupFolder.KeyPress
        Dim KeyCode As Integer = Asc(e.KeyChar)
        If isNumeric(KeyCode) = False Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Checked on leaving the box because the minimum of 100 would reject the first two digits of
    ''' any valid value while typing. Example: 99 fails and restores nBitBackupFolder.
    ''' </summary>
    Private Sub txtBitBackupFolder_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBitBackupFolder.LostFocus
        If Not txtBitBackupFolder.Text = "" Then
            Dim nValue As Integer
            If (Not Integer.TryParse(txtBitBackupFolder.Text, nValue)) OrElse nValue < 100 OrElse nValue > 10000 Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EnterBitBackupFolderLimitMsg", "Enter Bit Backup Folder Limit Within The Range Of (100 - 10000)"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Warning", "Warning"), MessageBoxButtons.OK)
                txtBitBackupFolder.Text = nBitBackupFolder
            End If
        End If
    End Sub

    Private Sub chkLockScheduler_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkLockScheduler.CheckedChanged

    End Sub

    ''' <summary>
    ''' Load sets btnMode to "Ok" before calling this, so the OK caption is the one shown when the
    ''' form opens.
    ''' </summary>
    Private Sub ChangeButtonCaption()
        If btnMode = "Ok" Then
            btnOK.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnOk", "Ok")
        Else
            btnOK.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnApply", "Apply")
        End If
    End Sub

    ''' <summary>
    ''' Refills the set-name combo from the reader returned by ExecReader_BN. Any exception returns
    ''' False, and Finally still closes the reader and the connection. True means the combo holds
    ''' whatever rows were read, possibly none.
    ''' </summary>
    Public Function PopulateBackupSet() As Boolean
        Dim rs As IDataReader = Nothing
        Dim ProcName As String = "frmClientLocks.PopulateBackupSet"
        Try
            cmbBackupSetName.Items.Clear()
            RDAL.ConnectionString = clsProperty.ConnectionString
            RDAL.Provider = clsProperty.Provider
            rs = RDAL.ExecReader("Name", "SetNames", "ID")
            rs = RDAL.ExecReader_BN("Name", "SetNames", "ID")
            Do While rs.Read
                ' Only names are stored; the ID is looked up again from the name when a set is
                ' selected.
                cmbBackupSetName.Items.Add(rs("Name").ToString)
            Loop
        Catch ex As Exception
            Return False
        Finally
            If rs IsNot Nothing Then
                rs.Close()
                rs.Dispose()
            End If
            RDAL.CloseConnection()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Fires when Load selects index 0 and whenever the user picks another set. It clears the
    ''' editors and resolves the set's ID into BackupSetID for the Update buttons. It then sorts
    ''' that set's WILDCARDS rows into the three editors by first character: % goes to the virtual
    ''' list, ? to the folder box, anything else to the file box. Example: rows *.tmp, ?cache?,
    ''' %Cookies% and *.bak give file text *.tmp;*.bak, folder text ?cache? and item 4 ticked.
    ''' </summary>
    Private Sub cmbBackupSetName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbBackupSetName.SelectedIndexChanged
        Dim rs As IDataReader = Nothing
        Try
            ClearBackupExclusions()
            RDAL.ConnectionString = clsProperty.ConnectionString
            RDAL.Provider = clsProperty.Provider
            BackupSetID = RDAL.GetSetID(Me.cmbBackupSetName.Text)
            ' BackupSetID is an Integer, so it joins the SQL as a plain number; only WILDCARDS
            ' rows, the exclusion entries, are read.
            rs = RDAL.GetReader("Select SetNameID,FilePath, FileName From BackupSet Where FilePath='WILDCARDS' and SetNameID = " & BackupSetID)
            Do While rs.Read
                ' Virtual names map to fixed check-list indices, so the list's item order must
                ' match these names; a % name not listed here is ignored.
                If rs("FileName").ToString.StartsWith("%") Then
                    If rs("FileName") = "%Windows%" Then
                        chklistVirtualExclusions.SetItemChecked(0, True)
                    ElseIf rs("FileName") = "%Temporary%" Then
                        chklistVirtualExclusions.SetItemChecked(1, True)
                    ElseIf rs("FileName") = "%Temporary Internet Files%" Then
                        chklistVirtualExclusions.SetItemChecked(2, True)
                    ElseIf rs("FileName") = "%System%" Then
                        chklistVirtualExclusions.SetItemChecked(3, True)
                    ElseIf rs("FileName") = "%Cookies%" Then
                        chklistVirtualExclusions.SetItemChecked(4, True)
                    ElseIf rs("FileName") = "%History%" Then
                        chklistVirtualExclusions.SetItemChecked(5, True)
                    ElseIf rs("FileName") = "%Application Data%" Then
                        chklistVirtualExclusions.SetItemChecked(6, True)
                    End If

                ElseIf rs("FileName").ToString.StartsWith("?") Then
                    If txtFolderExclusions.Text = "" Then
                        txtFolderExclusions.Text = rs("FileName")
                    Else
                        txtFolderExclusions.Text = txtFolderExclusions.Text & ";" & rs("FileName")
                    End If

                Else
                    ' The first name is taken as it is; later empty names are skipped so no empty
                    ' entries appear between semicolons.
                    If txtFileExclusions.Text = "" Then
                        txtFileExclusions.Text = rs("FileName")
                    ElseIf Not rs("FileName") = "" Then
                        txtFileExclusions.Text = txtFileExclusions.Text & ";" & rs("FileName")
                    End If
                End If
            Loop
        Catch Ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, _
                "[Failure] in Procedure: cmbBackupSetName_SelectedIndexChanged : " & Ex.Message)
        Finally
            If rs IsNot Nothing Then
                rs.Close()
                rs.Dispose()
            End If
            RDAL.CloseConnection()
        End Try

    End Sub

    ''' <summary>
    ''' Makes the set's file-type wildcard rows match the semicolon list in the file box, working
    ''' directly on backup.mdb through ADO. Rows whose name is in the list are kept and remembered,
    ''' other file-type rows are deleted, and list entries not remembered are inserted. Only rows
    ''' that TypeOfWildCard classes as 1 are touched, so folder and virtual rows stay. Example:
    ''' stored *.tmp and *.bak with text *.tmp;*.log delete *.bak, keep *.tmp and add *.log.
    ''' </summary>
    Private Sub btnUpdateFileExclusions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdateFileExclusions.Click

        Dim strSQL As String = ""
        Dim strVal As String = ""
        Dim rs As IDataReader = Nothing
        Dim nCount As Integer = 0
        Dim nAffected As Integer = 0
        Dim strSplit() As String
        Dim lCtr As Long
        Dim iCtr As Long
        Dim bValid As Boolean
        Dim bVal As Boolean
        Dim strDatabase As String
        ' Names of stored rows that are still in the list; entries found here are not inserted
        ' again.
        Dim NewCol As New Collection
        Dim cnBackupDB As ADODB.Connection = New ADODB.Connection
        Dim rsBk As ADODB.Recordset
        Dim bNoExclusions As Boolean

        Try
            RDAL.ConnectionString = clsProperty.ConnectionString
            RDAL.Provider = clsProperty.Provider

            strVal = txtFileExclusions.Text
            ' An empty box means delete every file-type row for the set, instead of splitting an
            ' empty string.
            If strVal = "" Then
                bNoExclusions = True
            Else
                strSplit = Split(strVal, ";")
            End If

            strDatabase = AppendBS(clsProperty.AppFolder) & "backup.mdb"
            cnBackupDB = New ADODB.Connection
            ' The Jet OLE DB provider opens the Access file directly, on a connection separate
            ' from the one the shared data-access object uses.
            cnBackupDB.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Data Source=" & strDatabase
            cnBackupDB.Open()
            rsBk = New ADODB.Recordset
            rsBk.CursorType = CursorTypeEnum.adOpenDynamic
            rsBk.LockType = LockTypeEnum.adLockOptimistic

            strSQL = "SELECT * FROM BackupSet WHERE SetNameID = " & BackupSetID & " AND FilePath = 'WILDCARDS'"

            ' A dynamic cursor with optimistic locking lets the loop delete the current row and
            ' add new ones through this same recordset.
            rsBk.Open(strSQL, cnBackupDB, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            ' This branch closes the recordset and the connection itself and exits, skipping the
            ' cleanup at the end.
            If bNoExclusions = True Then
                Do Until rsBk.EOF
                    If TypeOfWildCard(rsBk.Fields("FileName").Value) = 1 Then
                        rsBk.Delete(AffectEnum.adAffectCurrent)
                    End If
                    rsBk.MoveNext()
                Loop

                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "FileExclusionsMsg", "File Exclusions") & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "UpdatedMsg", "Updated Successfully"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "FileExclusionsMsg", "File Exclusions"), MessageBoxButtons.OK)
                rsBk.Close()
                cnBackupDB.Close()
                Exit Sub
            End If

            Do Until rsBk.EOF
                bVal = True
                If TypeOfWildCard(rsBk.Fields("FileName").Value) = 1 Then

                    ' Each match is stored keyed by its list index. If two stored rows share a
                    ' name they produce the same key, Add raises, and the Catch logs it with the
                    ' update only partly applied.
                    For lCtr = 0 To UBound(strSplit)
                        If rsBk.Fields("FileName").Value = strSplit(lCtr) Then
                            NewCol.Add(rsBk.Fields("Filename").Value, lCtr.ToString)
                            bVal = False
                            Exit For
                        End If
                    Next
                    If bVal = True Then
                        rsBk.Delete(AffectEnum.adAffectCurrent)
                    End If
                End If
                rsBk.MoveNext()
            Loop

            ' Entries are compared by value with the kept names and inserted as typed, without
            ' checking their wildcard type. An entry repeated in the box and not yet stored is
            ' inserted once for each occurrence.
            For lCtr = 0 To UBound(strSplit)

                bValid = True
                For iCtr = 1 To NewCol.Count

                    If strSplit(lCtr) = NewCol.Item(CInt(iCtr)) Then
                        bValid = False
                        Exit For
                    End If

                Next iCtr
                If bValid = True Then
                    ' New rows get Type 2, Status 1, Permanent N and Temp_Status 0, the same
                    ' values the other Update buttons write.
                    rsBk.AddNew()
                    rsBk.Fields("SetNameID").Value = BackupSetID
                    rsBk.Fields("FilePath").Value = "WILDCARDS"
                    rsBk.Fields("FileName").Value = strSplit(lCtr)
                    rsBk.Fields("FileExt").Value = ""
                    rsBk.Fields("Type").Value = 2
                    rsBk.Fields("Status").Value = 1
                    rsBk.Fields("Permanent").Value = "N"
                    rsBk.Fields("Temp_Status").Value = 0
                    rsBk.Update()

                End If
            Next lCtr


            ' This success text comes from the embedded resources through rm, not from the
            ' language INI file.
            MessageBox.Show(rm.GetString("FileExclusionsMsg") & " " & rm.GetString("UpdatedMsg"), rm.GetString("FileExclusionsMsg"), MessageBoxButtons.OK)
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, _
                 "[Failure] in Procedure: btnUpdateFileExclusions : " & ex.Message)
        End Try
        ' Reached after success or a logged exception, but not after the early exit for an empty
        ' box.
        RDAL.CloseConnection()

        ' Errors here are swallowed, for example when an exception struck before rsBk was created
        ' and Close is called on Nothing.
        Try
            rsBk.Close()
            rsBk = Nothing
            cnBackupDB.Close()
            cnBackupDB = Nothing
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Classifies a stored name as 1 for file, 2 for folder or 3 for virtual, and the first
    ''' matching test wins. Example: *.tmp and backup* give 1, ?cache? gives 2, and %Windows% gives
    ''' 3. ?cache, with no closing ?, and plain notes.txt fall through to 1. %data* also gives 1,
    ''' because the star tests run first.
    ''' </summary>
    Private Function TypeOfWildCard(ByVal strValue As String) As Integer
        On Error Resume Next
        'Returns the Type of WildCard
        '1 - File Exclusions
        '2 - Folder Exclusions
        '3 - Virtual Exclusions

        If Strings.Left(strValue, 1) = "*" Or Strings.Left(strValue, 2) = "*." Or Strings.Right(strValue, 1) = "*" Then
            TypeOfWildCard = 1
            Exit Function

        ElseIf Strings.Left(strValue, 1) = "?" And Strings.Right(strValue, 1) = "?" Then
            TypeOfWildCard = 2
            Exit Function

        ElseIf Strings.Left(strValue, 1) = "%" Then
            TypeOfWildCard = 3
            Exit Function
        Else
            TypeOfWildCard = 1
            Exit Function
        End If


    End Function

    ''' <summary>
    ''' Same keep, delete and insert procedure as the file button, applied to rows TypeOfWildCard
    ''' classes as 2 and to the folder box. Example: stored ?cache? and ?logs? with text
    ''' ?cache?;?tmp? delete ?logs?, keep ?cache? and add ?tmp?.
    ''' </summary>
    Private Sub btnUpdateWildCardExclusions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdateWildCardExclusions.Click

        Dim strSQL As String = ""
        Dim strVal As String = ""
        Dim rs As IDataReader = Nothing
        Dim nCount As Integer = 0
        Dim nAffected As Integer = 0
        Dim strSplit() As String
        Dim lCtr As Integer
        Dim iCtr As Integer
        Dim bValid As Boolean
        Dim bVal As Boolean
        Dim strDatabase As String
        Dim cnBackupDB As ADODB.Connection = New ADODB.Connection
        Dim rsBk As ADODB.Recordset
        Dim NewCol As New Collection
        Dim bNoExclusions As Boolean

        Try
            strVal = txtFolderExclusions.Text
            If strVal = "" Then
                bNoExclusions = True
            Else
                strSplit = Split(strVal, ";")
            End If
            strDatabase = AppendBS(clsProperty.AppFolder) & "backup.mdb"
            cnBackupDB = New ADODB.Connection
            cnBackupDB.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Data Source=" & strDatabase
            cnBackupDB.Open()
            rsBk = New ADODB.Recordset
            rsBk.CursorType = CursorTypeEnum.adOpenDynamic
            rsBk.LockType = LockTypeEnum.adLockOptimistic

            strSQL = "SELECT * FROM BackupSet WHERE SetNameID = " & BackupSetID & " AND FilePath = 'WILDCARDS'"
            rsBk.Open(strSQL, cnBackupDB, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            ' Empty text deletes every folder-type row for the set and exits before the shared
            ' cleanup.
            If bNoExclusions = True Then
                Do Until rsBk.EOF
                    If TypeOfWildCard(rsBk.Fields("FileName").Value) = 2 Then
                        rsBk.Delete(AffectEnum.adAffectCurrent)
                    End If
                    rsBk.MoveNext()
                Loop

                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "FolderExclusionsMsg", "Folder Exclusions") & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "UpdatedMsg", "Updated Successfully"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "FolderExclusionsMsg", "Folder Exclusions"), MessageBoxButtons.OK)
                rsBk.Close()
                cnBackupDB.Close()
                Exit Sub
            End If

            Do Until rsBk.EOF
                bVal = True
                If TypeOfWildCard(rsBk.Fields("FileName").Value) = 2 Then

                    For lCtr = 0 To UBound(strSplit)
                        If rsBk.Fields("Filename").Value = strSplit(lCtr) Then
                            NewCol.Add(rsBk.Fields("Filename").Value, lCtr.ToString)
                            bVal = False
                            Exit For
                        End If
                    Next
                    If bVal = True Then
                        rsBk.Delete(AffectEnum.adAffectCurrent)
                    End If
                End If
                rsBk.MoveNext()
            Loop


            For lCtr = 0 To UBound(strSplit)

                bValid = True
                For iCtr = 1 To NewCol.Count

                    ' NewCol.Item with an Integer index is positional and 1-based, which is why
                    ' iCtr starts at 1.
                    If strSplit(lCtr) = NewCol.Item(iCtr) Then
                        bValid = False
                        Exit For
                    End If

                Next iCtr
                If bValid = True Then
                    rsBk.AddNew()
                    rsBk.Fields("SetNameID").Value = BackupSetID
                    rsBk.Fields("FilePath").Value = "WILDCARDS"
                    rsBk.Fields("FileName").Value = strSplit(lCtr)
                    rsBk.Fields("FileExt").Value = ""
                    rsBk.Fields("Type").Value = 2
                    rsBk.Fields("Status").Value = 1
                    rsBk.Fields("Permanent").Value = "N"
                    rsBk.Fields("Temp_Status").Value = 0
                    rsBk.Update()

                End If
            Next lCtr
            MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "FolderExclusionsMsg", "Folder Exclusions") & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "UpdatedMsg", "Updated Successfully"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "FolderExclusionsMsg", "Folder Exclusions"), MessageBoxButtons.OK)
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, _
                 "[Failure] in Procedure: btnUpdateFolderExclusions : " & ex.Message)
        End Try
        RDAL.CloseConnection()

        Try
            rsBk.Close()
            rsBk = Nothing
            cnBackupDB.Close()
            cnBackupDB = Nothing
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Uses the shared data-access object with SQL strings instead of ADO. For each of the seven
    ''' virtual names, in check-list order, it looks up an existing row. It inserts one when the box
    ''' is ticked and none exists, deletes it by ID when unticked and one exists, and otherwise does
    ''' nothing. Example: %Cookies% ticked with no row inserts it; %History% unticked with a row of
    ''' ID 57 deletes where ID=57.
    ''' </summary>
    Private Sub btnUpdateVirtualExclusions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdateVirtualExclusions.Click
        Dim strSQL As String = ""
        Dim rs As IDataReader = Nothing
        Dim nCount As Integer = 0
        Dim nAffected As Integer = 0

        Try
            RDAL.ConnectionString = clsProperty.ConnectionString
            RDAL.Provider = clsProperty.Provider

            ' After the read loop nCount holds the found row's ID, or 0 when no row matches; the
            ' tests below treat 0 as absent.
            strSQL = "Select ID From BackupSet Where SetNameID=" & BackupSetID & " and FilePath='WILDCARDS' and FileName='%Windows%'"
            rs = RDAL.GetReader(strSQL)
            Do While rs.Read
                ' nCount is 0 on entry, so the first row's value is read from column 0, the
                ' selected ID.
                nCount = Convert.ToInt32(rs(nCount))
            Loop
            rs.Close()
            If chklistVirtualExclusions.GetItemChecked(0) = True Then
                If nCount = 0 Then
                    strSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                             " Values (" & BackupSetID & ",'WILDCARDS','%Windows%',2,1,'N',0)"
                    nAffected = RDAL.InsertCommand(strSQL)
                End If
            Else
                If nCount = 0 Then
                Else
                    strSQL = "Delete From BackupSet Where ID=" & nCount
                    nAffected = RDAL.DeleteCommand(strSQL)
                End If
            End If

            ' Reset so the next lookup starts at column 0 and a missing row reads as 0; each of
            ' the following names repeats this pattern.
            nCount = 0

            strSQL = "Select ID From BackupSet Where SetNameID=" & BackupSetID & " and FilePath='WILDCARDS' and FileName='%Temporary%'"
            rs = RDAL.GetReader(strSQL)
            Do While rs.Read
                nCount = Convert.ToInt32(rs(nCount))
            Loop
            rs.Close()
            If chklistVirtualExclusions.GetItemChecked(1) = True Then
                If nCount = 0 Then
                    strSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                             " Values (" & BackupSetID & ",'WILDCARDS','%Temporary%',2,1,'N',0)"
                    nAffected = RDAL.InsertCommand(strSQL)
                End If
            Else
                If nCount = 0 Then
                Else
                    strSQL = "Delete From BackupSet Where ID=" & nCount
                    nAffected = RDAL.DeleteCommand(strSQL)
                End If
            End If


            nCount = 0

            strSQL = "Select ID From BackupSet Where SetNameID=" & BackupSetID & " and FilePath='WILDCARDS' and FileName='%Temporary Internet Files%'"
            rs = RDAL.GetReader(strSQL)
            Do While rs.Read
                nCount = Convert.ToInt32(rs(nCount))
            Loop
            rs.Close()
            If chklistVirtualExclusions.GetItemChecked(2) = True Then
                If nCount = 0 Then
                    strSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                             " Values (" & BackupSetID & ",'WILDCARDS','%Temporary Internet Files%',2,1,'N',0)"
                    nAffected = RDAL.InsertCommand(strSQL)
                End If
            Else
                If nCount = 0 Then
                Else
                    strSQL = "Delete From BackupSet Where ID=" & nCount
                    nAffected = RDAL.DeleteCommand(strSQL)
                End If
            End If

            nCount = 0

            strSQL = "Select ID From BackupSet Where SetNameID=" & BackupSetID & " and FilePath='WILDCARDS' and FileName='%System%'"
            rs = RDAL.GetReader(strSQL)
            Do While rs.Read
                nCount = Convert.ToInt32(rs(nCount))
            Loop
            rs.Close()
            If chklistVirtualExclusions.GetItemChecked(3) = True Then
                If nCount = 0 Then
                    strSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                             " Values (" & BackupSetID & ",'WILDCARDS','%System%',2,1,'N',0)"
                    nAffected = RDAL.InsertCommand(strSQL)
                End If
            Else
                If nCount = 0 Then
                Else
                    strSQL = "Delete From BackupSet Where ID=" & nCount
                    nAffected = RDAL.DeleteCommand(strSQL)
                End If
            End If

            nCount = 0

            strSQL = "Select ID From BackupSet Where SetNameID=" & BackupSetID & " and FilePath='WILDCARDS' and FileName='%Cookies%'"
            rs = RDAL.GetReader(strSQL)
            Do While rs.Read
                nCount = Convert.ToInt32(rs(nCount))
            Loop
            rs.Close()
            If chklistVirtualExclusions.GetItemChecked(4) = True Then
                If nCount = 0 Then
                    strSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                             " Values (" & BackupSetID & ",'WILDCARDS','%Cookies%',2,1,'N',0)"
                    nAffected = RDAL.InsertCommand(strSQL)
                End If
            Else
                If nCount = 0 Then
                Else
                    strSQL = "Delete From BackupSet Where ID=" & nCount
                    nAffected = RDAL.DeleteCommand(strSQL)
                End If
            End If

            nCount = 0

            strSQL = "Select ID From BackupSet Where SetNameID=" & BackupSetID & " and FilePath='WILDCARDS' and FileName='%History%'"
            rs = RDAL.GetReader(strSQL)
            Do While rs.Read
                nCount = Convert.ToInt32(rs(nCount))
            Loop
            rs.Close()
            If chklistVirtualExclusions.GetItemChecked(5) = True Then
                If nCount = 0 Then
                    strSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                             " Values (" & BackupSetID & ",'WILDCARDS','%History%',2,1,'N',0)"
                    nAffected = RDAL.InsertCommand(strSQL)
                End If
            Else
                If nCount = 0 Then
                Else
                    strSQL = "Delete From BackupSet Where ID=" & nCount
                    nAffected = RDAL.DeleteCommand(strSQL)
                End If
            End If

            nCount = 0

            strSQL = "Select ID From BackupSet Where SetNameID=" & BackupSetID & " and FilePath='WILDCARDS' and FileName='%Application Data%'"
            rs = RDAL.GetReader(strSQL)
            Do While rs.Read
                nCount = Convert.ToInt32(rs(nCount))
            Loop
            rs.Close()
            If chklistVirtualExclusions.GetItemChecked(6) = True Then
                If nCount = 0 Then
                    strSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                             " Values (" & BackupSetID & ",'WILDCARDS','%Application Data%',2,1,'N',0)"
                    nAffected = RDAL.InsertCommand(strSQL)
                End If
            Else
                If nCount = 0 Then
                Else
                    strSQL = "Delete From BackupSet Where ID=" & nCount
                    nAffected = RDAL.DeleteCommand(strSQL)
                End If
            End If

            MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "VirtualExclusionsMsg", "Virtual Exclusions") & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "UpdatedMsg", "Updated Successfully"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "VirtualExclusionsMsg", "Virtual Exclusions"), MessageBoxButtons.OK)

        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, _
                 "[Failure] in Procedure: btnUpdateVirtualExclusions : " & ex.Message)
            ' Finally still closes the connection on this early exit.
            Exit Sub
        Finally
            RDAL.CloseConnection()
        End Try


    End Sub

    ''' <summary>
    ''' Resets all three exclusion editors so one set's values do not carry over when another set is
    ''' loaded.
    ''' </summary>
    Private Sub ClearBackupExclusions()
        txtFileExclusions.Text = ""
        txtFolderExclusions.Text = ""
        For i As Integer = 0 To chklistVirtualExclusions.Items.Count - 1
            chklistVirtualExclusions.SetItemChecked(i, False)
        Next
    End Sub

    ''' <summary>
    ''' Reads one key from a section of the given INI file through a new clsINIReadWrite on each
    ''' call, handing DefaultValue to INIRead.
    ''' </summary>
    Public Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Dim cINIAccess As New clsINIReadWrite
        Return cINIAccess.INIRead(FilePath, Section, Key, DefaultValue)
    End Function

End Class
