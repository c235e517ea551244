' Localizes every caption and tooltip on the backup-set form, and saves the chosen backup set's
' settings. changeCulture moves itself onto the form's UI thread and reads each string from the
' language file at strLangPath under the "SimpleInterface" section. It also fills several string
' fields (sBackupSet, sNone and the step and system tooltips) that are not attached to a control
' here. When every lookup has succeeded it sets bCultureLoaded and raises InitCompleted. SaveSet
' turns the radio-button and file-type selections into two integers, then inserts or updates a set
' through RDAL depending on whether the form is in create or edit mode. It closes the RDAL
' connection in every case.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.IO.Path
Imports System.Data.SqlClient
Imports System.IO.FileStream
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices
Imports RBAutoSuggest
Imports System.ServiceProcess
Imports RBCrypt
Imports RBRemoteConfig
Imports RBCommonDal
Imports RBStrings
Imports RBCommon
Imports RBVssOps
Imports RBLogging
Imports QuadaVio.QuadaVio

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Description: Change culture of all controls in frmBackup according to selected language
    ''' </summary>
    Private Sub changeCulture()
        ' One Try covers every assignment. If any lookup or control access throws, the rest are
        ' skipped: later controls keep their previous text, bCultureLoaded stays unset and
        ' InitCompleted is not raised.
        Try
            ' When called from a worker thread, Invoke runs this same method synchronously on the
            ' thread that owns the form's handle and blocks until it finishes. The early Exit Sub
            ' stops the caller's thread from doing the work a second time and touching controls
            ' across threads.
            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(AddressOf changeCulture))
                Exit Sub
            End If

            ' A non-empty CustomVersion takes precedence over ProductVersion. Either way the label
            ' is the localized "Version" word, one space, then the chosen version string.
            If (clsProperty.CustomVersion <> "") Then
                ' Every lookup passes the same four things: the language file path, the
                ' "SimpleInterface" section, a key, and the English text tied to that key.
                lblVersion.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "Version", "Version") & " " & clsProperty.CustomVersion
            Else
                lblVersion.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "Version", "Version") & " " & clsProperty.ProductVersion
            End If
            ' Captions for the backup-set selection page: the create/edit choice, the set name,
            ' the desktop shortcut option and the delete button.
            lblHeadBackup.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblHeadBackup", "Backup Set")
            rbCreateBackupSet.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbCreateBackupSet", "Create New Backup Set")
            rbEditBackupSet.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbEditBackupSet", "Edit Existing Backup Set")
            lblBSName.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblBSName", "Backup Set Name")
            chkShortcut.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbShortcut", "Create Backup Set Shortcut on Desktop")
            btnBSDelete.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnBSDelete", "Delete Backup Set")

            ' Captions for the two buttons that start a backup immediately.
            btnRunNow.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnRunNow", "Backup Now")
            btnCopyToDisk.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnCopyToDisk", "Run Copy-to-Disk")

            ' Scheduling page captions. The backup-type radio buttons below map one-to-one onto
            ' the type codes that SaveSet writes.
            lblHeadScheduling.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblHeadScheduling", "Scheduling")
            gbBackupType.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "gbBackupType", "Backup Type")
            lblBTypeMsg.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblBTypeMsg", "*Please see the Help document for explanation of the backup types")
            lblStartTime24Hour.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblStartTime24Hour", "(24 hour clock)")
            rbIncremental.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbIncremental", "Incremental")
            rbDifferential.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbDifferential", "Differential")
            rbFull.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbFull", "Full")
            rbBitbackup.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbBitbackup", "Bit Backup")

            ' Schedule frequency options. None of these choices is read by SaveSet, which stores
            ' only the backup type and the user-defined flag.
            gbSchedule.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "gbSchedule", "Backup Schedule")
            rbDaily.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbDaily", "Daily")
            rbWeekly.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbWeekly", "Weekly")
            rbMonthly.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbMonthly", "Monthly")
            rbOnceOnly.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbOnceOnly", "Once Only")
            rbOnDemand.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbOnDemand", "On Demand")
            rbNetReady.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbNetReady", "NET Ready")
            lblNetReadyAction.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblNetReadyAction", "Action")
            ' The language keys for check boxes use a "cb" prefix, not the "chk" prefix of the
            ' control names. A key therefore cannot always be found by searching for the control
            ' name.
            chkEvery.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbEvery", "Every")
            chkFirst.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbFirst", "First")
            chkSecond.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbSecond", "Second")
            chkThird.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbThird", "Third")
            chkFourth.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbFourth", "Fourth")
            chkFifth.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbFifth", "Fifth")
            chkSunday.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbSunday", "Sunday")
            chkMonday.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbMonday", "Monday")
            chkTuesday.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbTuesday", "Tuesday")
            chkWednesday.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbWednesday", "Wednesday")
            chkThursday.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbThursday", "Thursday")
            chkFriday.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbFriday", "Friday")
            chkSaturday.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbSaturday", "Saturday")
            lblStartTime.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblStartTime", "Start Time")
            lblStartDate.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblStartDate", "Start Date")
            ' Only the label's displayed text comes from the language file here, so a translation
            ' can show a local date pattern next to the start-date field.
            lblDateFormat.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblDateFormat", "mm/dd/yyyy")

            ' Windows account section. The local-system check box is looked up under the key
            ' cbLocalAccount, not under its control name.
            gbWinAccount.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "gbWinAccount", "Windows Account Information")
            lblUserName.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblUserName", "UserName")
            lblPassword.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblPassword", "Password")
            chkSystem.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "cbLocalAccount", "Use Local System Account")
            btnSAdvanced.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSAdvanced", "Advanced")
            lblAdvFileSelection.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblAdvFileSelection", "File Explorer")

            ' These three auto-select button captions are assigned again a few statements further
            ' down under different keys. The later values are the ones that remain on screen.
            btnAutoAdd.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnAdd", "Add")
            btnAutoEdit.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnEdit", "Edit")
            btnAutoDelete.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnRemove", "Remove")
            btnAutoSelect.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnAutoSelect", "Edit File Types")
            btnOk.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnOk", "Ok")
            btnAutoCancel.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnAutoCancel", "Cancel")
            ' These assignments overwrite the three above. With the English text, for example,
            ' btnAutoDelete ends up showing "Delete" rather than "Remove".
            btnAutoAdd.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnAutoAdd", "Add")
            btnAutoEdit.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnAutoEdit", "Edit")
            btnAutoDelete.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnAutoDelete", "Delete")
            gbUType.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "gbUType", "User Defined File Types")
            lblFTypeName.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblFTypeName", "File Type Name")
            lblFileExtension.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblFileExtension", "File Extension")
            btnAddToList.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSaveExt", "Save")
            btnASClear.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnCancel", "Cancel")

            ' Tab pages are addressed by index, so tabAutoSelect must hold at least two pages.
            ' Otherwise the indexer throws and the shared Catch skips everything after it. Both
            ' captions are replaced again later with the tabAutoSelect1/tabAutoSelect2 keys.
            tabAutoSelect.TabPages.Item(0).Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "tabSysTypes", "System File Types")
            tabAutoSelect.TabPages.Item(1).Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "tabUserTypes", "User Defined File Types")
            lblAttemptWindow.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblAttemptWindow", "Attempt")
            lblFileSet.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblFileSet", "File Sets")
            ' Same control and same key as the earlier File Explorer caption, so this repeat
            ' yields the same text.
            lblAdvFileSelection.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblAdvFileSelection", "File Explorer")
            lblIncludeTypes.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblIncludeTypes", "Included Types")
            lblExcludeTypes.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblExcludeTypes", "Excluded Types")
            ' sBackupSet is a plain string field, not a control. It keeps the localized "Backup
            ' Set" text for use outside this method.
            sBackupSet = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblBackup", "Backup Set")
            gbBitBackupOptions.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "gbBitBackupOptions", "Bit Backup Options")
            btnRename.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnRename", "Change Backupset Name")
            ' These replace the tab captions set earlier from tabSysTypes/tabUserTypes, so the
            ' tabAutoSelect1/tabAutoSelect2 entries decide what the tabs finally show.
            tabAutoSelect.TabPages(0).Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "tabAutoSelect1", "System File Type")
            tabAutoSelect.TabPages(1).Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "tabAutoSelect2", "User Defined File Type")
            rbRollForwardThreshold.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbRollForwardThreshold", "Roll Forward Threshold")
            rbThresholdSize.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbThresholdSize", "Threshold Size")
            chkDiffMode.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "chkDiffMode", "Differential Mode")

            ' Wizard navigation labels. lblCancel shares the btnCancel key with btnASClear, so one
            ' translation changes both.
            lblCancel.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnCancel", "Cancel")
            lblBack.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnBack", "Back")
            lblFinish.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnFinish", "Finish")
            lblNext.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnNext", "Next")

            chksuspend.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "chksuspend", "Suspend")
            lblFileSetNotes.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblFileSetNotes", "* These file sets will take longer to scan.")
            ' sNone is another string field filled for later use, not a control caption.
            sNone = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "None", "None")

            ' Hover help is attached through the single ToolTip1 component. SetToolTip replaces
            ' any tooltip text previously set for the same control.
            ToolTip1.SetToolTip(rbCreateBackupSet, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbCreateBackupSetToolTip", "Select to create new backup set"))

            ToolTip1.SetToolTip(chkShortcut, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "chkShortcutToolTip", "Select this checkbox to create a shortcut on your desktop that will run this Backup Set immediately."))

            ' The rename button's tooltip uses the same key as its caption, so both always show
            ' identical text.
            ToolTip1.SetToolTip(btnRename, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnRename", "Change Backupset Name"))

            ToolTip1.SetToolTip(btnBSDelete, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnBSDeleteToolTip", "Select this button to delete this Backup Set"))

            ToolTip1.SetToolTip(btnRunNow, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnRunNowToolTip", "Select this button to start a backup of the currently selected Backup Set now."))

            ToolTip1.SetToolTip(btnCopyToDisk, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnCopyToDiskToolTip", "Select this button to start a backup of the currently selected Backup Set, which will back up files to a LOCAL DISK DRIVE instead of the Online Backup server. This button is most often used to do a first full backup that might be too big to send over the Internet."))

            ToolTip1.SetToolTip(btnInclude, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnIncludeToolTip", "INCLUDE: Select this button to include a file, folder, or object in a backup."))

            ToolTip1.SetToolTip(btnExclude, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnExcludeToolTip", "EXCLUDE: Select this button to exclude a file, folder or object from a backup. This over-rides the green checkmark that might be placed on a higher priority folder."))

            ToolTip1.SetToolTip(btnClear, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnClearToolTip", "CLEAR: Clears a green check or red x for the selected file, folder or object."))

            ToolTip1.SetToolTip(btnClearAll, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnClearAllToolTip", "CLEAR ALL: Clears all file selections from within the currently selected folder."))

            ' Caption for the included-file-types label, read from a key with a "1" suffix.
            lblFTypeIncluded.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblFTypeIncluded1", "Included File Types:")

            ToolTip1.SetToolTip(rbIncremental, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbIncrementalToolTip", "Only files that have changed, mark as backed up"))

            ToolTip1.SetToolTip(rbDifferential, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbDifferentialToolTip", "Only files that have changed, do not mark as backed"))

            ToolTip1.SetToolTip(rbFull, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbFullToolTip", "All files in the backup set, even those that don't neet it."))

            ToolTip1.SetToolTip(rbBitbackup, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbBitBackupToolTip", "Only the changes within files, partial-file backup"))

            ToolTip1.SetToolTip(rbDaily, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbDailyToolTip", "Backup Set Daily"))

            ToolTip1.SetToolTip(rbWeekly, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbWeeklyToolTip", "Backup Set Weekly"))

            ToolTip1.SetToolTip(rbMonthly, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbMonthlyToolTip", "Backup Set Monthly"))

            ToolTip1.SetToolTip(rbOnceOnly, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbOnceOnlyToolTip", "Only Backup Once"))

            ToolTip1.SetToolTip(rbOnDemand, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbOnDemandToolTip", "Only On Demand (Manually)"))

            ToolTip1.SetToolTip(rbRollForwardThreshold, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbRollForwardThresholdToolTip", "No of BitBackups to do before re-sending entire file."))

            ToolTip1.SetToolTip(rbThresholdSize, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbThresholdSizeToolTip", "% of BitBackup size to whole file size that trigger re-sending entire file."))

            ' The local-system tooltip is built from four separately translated parts. Each of the
            ' first three ends with vbCrLf so every part shows on its own line, and the last part
            ' has no trailing break.
            SystemToolTip = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "chkSystemToolTip1", "Checking this option will make the backups invisible. ") & vbCrLf

            SystemToolTip = SystemToolTip & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "chkSystemToolTip2", "The backups will continue to run, but in the background.") & vbCrLf

            SystemToolTip = SystemToolTip & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "chkSystemToolTip3", "If you want to view the backup progress screen, uncheck this option") & vbCrLf

            SystemToolTip = SystemToolTip & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "chkSystemToolTip4", "and enter the logged-in user information.")

            ToolTip1.SetToolTip(chkSystem, SystemToolTip)

            ToolTip1.SetToolTip(rbEditBackupSet, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "rbEditBackupSetToolTip", "Select to make changes to the backup set"))

            ' The include/exclude/clear buttons on the other two panels reuse the main panel's
            ' keys, so one translation covers all three sets of buttons.
            ToolTip1.SetToolTip(btnAInclude, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnIncludeToolTip", "INCLUDE: Select this button to include a file, folder, or object in a backup."))

            ToolTip1.SetToolTip(btnAExclude, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnExcludeToolTip", "EXCLUDE: Select this button to exclude a file, folder or object from a backup. This over-rides the green checkmark that might be placed on a higher priority folder."))

            ToolTip1.SetToolTip(btnAClear, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnClearToolTip", "CLEAR: Clears a green check or red x for the selected file, folder or object."))

            ToolTip1.SetToolTip(btnAClearAll, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnClearAllToolTip", "CLEAR ALL: Clears all file selections from within the currently selected folder."))

            ToolTip1.SetToolTip(btnUInclude, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnIncludeToolTip", "INCLUDE: Select this button to include a file, folder, or object in a backup."))

            ToolTip1.SetToolTip(btnUExclude, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnExcludeToolTip", "EXCLUDE: Select this button to exclude a file, folder or object from a backup. This over-rides the green checkmark that might be placed on a higher priority folder."))

            ToolTip1.SetToolTip(btnUClear, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnClearToolTip", "CLEAR: Clears a green check or red x for the selected file, folder or object."))


            ' Tooltip for the start-time drop-down. It matches the "(24 hour clock)" caption set
            ' earlier.
            ToolTip1.SetToolTip(ddlStartTime, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "StartTimeToolTip", "Your backup will start at the time you select here. Select a time to start your backup, using a 24 hour clock."))

            ToolTip1.SetToolTip(btnSAdvanced, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSAdvancedToolTip", "Click here for Advanced Backup Set options. You will need the Administrator?s password to continue."))

            ToolTip1.SetToolTip(gbBackupType, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "gbBackupTypeToolTip", "Select a Backup Type for the files in this Backup Set. Scroll over the Backup Type for a further description."))

            ToolTip1.SetToolTip(gbSchedule, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "gbScheduleToolTip", "Select a schedule for this backup set."))

            ' StepOneToolTip, StepTwoToolTip and StepThreeToolTip are fields assembled from
            ' numbered keys (step1_1 to step1_4 and so on) joined with vbCrLf. They are stored
            ' here and not attached to any control in this method.
            StepOneToolTip = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "step1_1", "STEP 1 of 3 : Edit Backup Set: Select a Backup Set to edit from") & vbCrLf

            StepOneToolTip = StepOneToolTip & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "step1_2", "the Backup Set Name drop down box, or to create a new Backup Set,") & vbCrLf

            StepOneToolTip = StepOneToolTip & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "step1_3", "select Create New Backup Set and select the Next button.") & vbCrLf

            StepOneToolTip = StepOneToolTip & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "step1_4", "You can alternatively select one of the buttons below.")

            StepTwoToolTip = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "step2_1", "STEP 2 of 3 : Select Files: Use this page to select files to back up.") & vbCrLf

            StepTwoToolTip = StepTwoToolTip & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "step2_2", "You can place a checkmark beside a File Set on the left, and you can") & vbCrLf

            StepTwoToolTip = StepTwoToolTip & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "step2_3", "also select individual folders and files using the File Explorer on the right.") & vbCrLf

            StepTwoToolTip = StepTwoToolTip & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "step2_4", "In the File Explorer, a green checkmark (top right of the screen) selects an item for backup.") & vbCrLf


            StepTwoToolTip = StepTwoToolTip & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "step2_5", "A red X excludes an item from the backup. Right-click an item for more options.")

            ' Step three has a single part, and unlike the other step texts it keeps a trailing
            ' vbCrLf.
            StepThreeToolTip = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "step3_1", "STEP 3 of 3 : Set a Schedule: Use this page to set a schedule and other options for your Backup Set.") & vbCrLf

            ' The flag is set only after every assignment above has succeeded, so a true value
            ' means the whole form carries localized text.
            bCultureLoaded = True

            ' Because of the Invoke redirect at the top, the event is raised on the UI thread.
            ' Handlers can therefore touch controls directly and see every caption already set.
            RaiseEvent InitCompleted()
        Catch ex As Exception
            ' Errors are written only when DLog is "True" or "DEV-SI". In any other mode the
            ' exception is swallowed with no trace and no rethrow.
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in changeCulture() method :: " & ex.Message)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Description: To save selected backup set settings in db or to create new backupset with entered values
    ''' </summary>
    Private Sub SaveSet()
        ' Backup type code stored with the set: 1 incremental, 2 differential, 3 full, 4 bit
        ' backup.
        Dim iBackupType As Integer
        Dim sProcName As String = "QuadaVio.SaveSet"
        Dim iBackupSetID As Integer
        Dim iUserDefined As Integer = 0
        Try
            ' The first checked radio button decides the code, and 1 is used when none is checked.
            ' For example, rbFull checked gives 3, and no selection at all also gives 1, the same
            ' as incremental.
            If rbIncremental.Checked = True Then
                iBackupType = 1
            ElseIf rbDifferential.Checked = True Then
                iBackupType = 2
            ElseIf rbFull.Checked = True Then
                iBackupType = 3
            ElseIf rbBitbackup.Checked = True Then
                iBackupType = 4
            Else
                iBackupType = 1
            End If
            ' iUserDefined becomes 1 when bUserDefined is already true, or when any entry in
            ' arrFileTypes1 has status Include; otherwise it stays 0. For example, with three
            ' entries where the second is Include, the loop stops at the second entry and sets 1.
            If (bUserDefined) Then
                iUserDefined = 1
            Else
                Dim objFileTypes As New clsFileTypes
                ' An empty arrFileTypes1 skips the loop and leaves 0. If the list is Nothing, For
                ' Each throws, the Catch logs it, and no set is written.
                For Each objFileTypes In arrFileTypes1
                    If objFileTypes.FileTypeStatus = FileTypeStatus.Include Then
                        iUserDefined = 1
                        Exit For
                    End If
                Next
            End If
            ' Create and edit are chosen by the two radio buttons. If neither is checked, nothing
            ' is written, but the Finally still closes the connection.
            If rbCreateBackupSet.Checked Then
                ' The new set's ID comes from RDAL.GetMaxID over the ID column of the SetNames
                ' table and is passed straight to InsertSet.
                iBackupSetID = RDAL.GetMaxID("ID", "SetNames")
                ' The name is trimmed before insert, and the SQL instance name and the encrypted
                ' SQL credentials from clsProperty go with every call.
                RDAL.InsertSet(iBackupSetID, Trim(txtBSName.Text), iBackupType, iUserDefined, SQLConn.SQLInstanceName, clsProperty.strEncSQLUser, clsProperty.strEncSQLPass)
            ElseIf rbEditBackupSet.Checked Then
                ' In edit mode the ID is found from RDAL.BUSetName, not from the combo box. The
                ' name then written is cmbBSName.Text as typed, without trimming, so renaming
                ' flows through this path.
                iBackupSetID = RDAL.GetSetID(RDAL.BUSetName)
                RDAL.UpdateSet(iBackupSetID, cmbBSName.Text, iBackupType, iUserDefined, SQLConn.SQLInstanceName, clsProperty.strEncSQLUser, clsProperty.strEncSQLPass)
            End If
        Catch ex As Exception
            ' Save failures are always logged, unlike changeCulture's conditional logging. Nothing
            ' is rethrown, so the caller cannot tell from this method whether the save succeeded.
            cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Procedure: " & sProcName & " : " & ex.Message)
        Finally
            ' The connection is closed whether the calls above return normally or throw.
            RDAL.CloseConnection()
        End Try
    End Sub

End Class
