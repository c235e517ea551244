' Loads a saved backup set from the shared tables in clsProperty into the form. populateSchedule
' fills the schedule, advanced options and credentials from the set's schedule row. LoadBackupSet
' rebuilds arrSelectedFilePath and marks the folder tree. LoadFileSetExt and LoadAutoSelect turn
' the set's Type 1 rows into file-set check marks, user type list items and the arrFileTypes1 and
' arrFileTypes lists. Every query filters on RDAL.BUSetID, so that id must be set before any of
' these run. LoadAutoSelect skips types already held in arrFileTypes1, which LoadFileSetExt fills,
' and Overlay_AutoSelect_Types then reads arrFileTypes to set icons for registry types. Failures
' are written to cLog rather than raised.
Option Explicit On

Imports System.IO
Imports System.Security.Cryptography
Imports System.Reflection
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Management
Imports LogicNP.FolderViewControl
Imports RBSysLibNet82
Imports RBackupDAL

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies the schedule row of the current backup set into the schedule controls, the
    ''' ScheduleOptions advanced settings and the credential fields. The loop ends with Exit For, so
    ''' only the first matching row is used, and no row leaves the controls untouched.
    ''' </summary>
    Private Sub populateSchedule()

        ' Any runtime error jumps to Err_Handler, which logs it and exits, so the controls stay as
        ' far as they had been set when the error occurred.
        On Error GoTo Err_Handler

        Const cstrProcName As String = "QuadaVio.populateSchedule"

        Dim drSchedule As DataRow()
        Dim dr As DataRow
        Dim iBUType As Integer
        Dim iFrequency As Integer
        Dim bNoUserName As Boolean
        Dim bNoPassword As Boolean
        Dim iLoop As Integer
        Dim strSuspended As String
        Dim regkey As RegistryKey
        Dim sNetReadyAction As String

        ' The schedule table is filtered by the set id held in RDAL, giving zero or more rows.
        drSchedule = clsProperty.dtSchedule.Select("SetNameID=" & RDAL.BUSetID)

        For iLoop = 0 To drSchedule.Length - 1
            dr = drSchedule(iLoop)

            iBUType = CInt(dr.Item("BUType"))
            iFrequency = CInt(dr.Item("Frequency"))
            ' The Suspended value is compared as text, so only a value that reads exactly "True"
            ' counts as suspended.
            If dr.Item("Suspended") = "True" Then
                strSuspended = "True"
            Else
                strSuspended = "False"
            End If

            'When user create the backup set, all radio button in the frequency box does not checked
            'so we need to assign the schedule as not checked radio button
            If Not rbCreateBackupSet.Checked Then
                If strSuspended = "True" Then
                    ' When not creating a new set, a suspended schedule is shown as On Demand
                    ' (frequency 4), while chksuspend below still records the suspension.
                    iFrequency = 4
                End If
            End If

            If strSuspended = "True" Then
                chksuspend.Checked = True
            Else
                chksuspend.Checked = False
            End If

            ' Get Network Ready Action field data.
            sNetReadyAction = Convert.ToString(dr.Item("NETReady"))

            ' Initialize visibility of Network Ready Action combo & its label.
            lblNetReadyAction.Visible = False
            ' These are hidden for every row and shown again only in the Network Ready branch, so
            ' they never stay visible from an earlier load.
            cmbNetReadyAction.Visible = False

            ' Backup type codes 1 to 4 select incremental, differential, full or bit backup; any
            ' other value leaves the radio buttons unchanged.
            Select Case iBUType
                Case 1
                    rbIncremental.Checked = True
                Case 2
                    rbDifferential.Checked = True
                Case 3
                    rbFull.Checked = True
                Case 4
                    rbBitbackup.Checked = True
            End Select

            ' Only Once Only (3) shows the start date field, filled from SetDate; every other
            ' frequency hides it.
            Select Case iFrequency
                Case 0 'Daily
                    rbDaily.Checked = True
                    DisableAll(False, 1)
                    lblStartDate.Visible = False
                    lblDateFormat.Visible = False
                    txtStartDate.Visible = False

                Case 1 'Weekly
                    lblStartDate.Visible = False
                    lblDateFormat.Visible = False
                    txtStartDate.Visible = False
                    rbWeekly.Checked = True
                    chkEvery.Enabled = True
                    chkEvery.Checked = True
                    DisableAll(False, 2)
                    ValidateOK()

                Case 2 'Monthly
                    ' Monthly clears and disables the weekday controls first and turns off
                    ' chkEvery, then sets the week-of-month boxes from the First to Fifth columns.
                    UncheckAll(False)
                    DisableAll(True, 1)
                    chkEvery.Checked = False
                    chkEvery.Enabled = False
                    rbMonthly.Checked = True
                    lblStartDate.Visible = False
                    lblDateFormat.Visible = False
                    txtStartDate.Visible = False
                    If CBool(dr.Item("First")) Then
                        chkFirst.Checked = True
                    Else
                        chkFirst.Checked = False
                    End If

                    If CBool(dr.Item("Second")) Then
                        chkSecond.Checked = True
                    Else
                        chkSecond.Checked = False
                    End If

                    If CBool(dr.Item("Third")) Then
                        chkThird.Checked = True
                    Else
                        chkThird.Checked = False
                    End If

                    If CBool(dr.Item("Fourth")) Then
                        chkFourth.Checked = True
                    Else
                        chkFourth.Checked = False
                    End If

                    If CBool(dr.Item("Fifth")) Then
                        chkFifth.Checked = True
                    Else
                        chkFifth.Checked = False
                    End If
                    ValidateOK()
                Case 3
                    rbOnceOnly.Checked = True
                    lblStartDate.Visible = True
                    lblDateFormat.Visible = True
                    txtStartDate.Visible = True
                    txtStartDate.Text = CStr(dr.Item("SetDate"))
                    DisableAll(False, 1)

                Case 4 'On Demand
                    rbOnDemand.Checked = True
                    DisableAll(False, 1)
                    lblStartDate.Visible = False
                    lblDateFormat.Visible = False
                    txtStartDate.Visible = False

                Case 5 'Network Ready
                    rbNetReady.Checked = True
                    DisableAll(False, 1)
                    lblStartDate.Visible = False
                    lblDateFormat.Visible = False
                    txtStartDate.Visible = False

                    ' Initialize Network Ready Action combo & its label.
                    lblNetReadyAction.Visible = True
                    cmbNetReadyAction.Visible = True

                    ' Set up index to select for combo box, default value is the first entry.
                    If String.IsNullOrEmpty(sNetReadyAction) Then
                        cmbNetReadyAction.SelectedIndex = 0
                    Else
                        ' The stored action code maps to the combo index: "10" gives 0 and "11"
                        ' gives 1. Any other code, or an empty one, falls back to index 0.
                        Select Case sNetReadyAction
                            Case "10" : cmbNetReadyAction.SelectedIndex = 0
                            Case "11" : cmbNetReadyAction.SelectedIndex = 1
                            Case Else : cmbNetReadyAction.SelectedIndex = 0
                        End Select
                    End If
            End Select


            ' Weekday boxes are read only for weekly or monthly schedules, and enabledays runs
            ' before each box that is checked so that the box can be changed.
            If iFrequency = 1 Or iFrequency = 2 Then 'weekly or monthly

                'select the check boxes by checking the table values.
                If CBool(dr.Item("Sun")) Then
                    enabledays()
                    chkSunday.Checked = True
                Else
                    chkSunday.Checked = False
                End If

                If CBool(dr.Item("Mon")) Then
                    enabledays()
                    chkMonday.Checked = True
                Else
                    chkMonday.Checked = False
                End If

                If CBool(dr.Item("Tue")) Then
                    enabledays()
                    chkTuesday.Checked = True
                Else
                    chkTuesday.Checked = False
                End If

                If CBool(dr.Item("Wed")) Then
                    enabledays()
                    chkWednesday.Checked = True
                Else
                    chkWednesday.Checked = False
                End If

                If CBool(dr.Item("Thu")) Then
                    enabledays()
                    chkThursday.Checked = True
                Else
                    chkThursday.Checked = False
                End If

                If CBool(dr.Item("Fri")) Then
                    enabledays()
                    chkFriday.Checked = True
                Else
                    chkFriday.Checked = False
                End If

                If CBool(dr.Item("Sat")) Then
                    enabledays()
                    chkSaturday.Checked = True
                Else
                    chkSaturday.Checked = False
                End If

            End If

            ' The start time is shown as a 24-hour clock value, for example 14:30.
            ddlStartTime.Text = Format(dr.Item("StartTime"), "HH:mm")

            ' rm is a class-level field and is replaced with a new resource manager on each pass.
            rm = New System.Resources.ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly())

            regkey = Nothing
            regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings", True)

            ' With the English US culture the attempt window text is built from fixed English
            ' words, and otherwise the words come from the language file. A window of 0 means
            ' unlimited, and a value of 3 gives "3 Hour" or the translated word for Hour.
            If regkey.GetValue("Culture") = "English US" Then
                If dr.Item("Window") = 0 Then
                    ddlAttemptWindow.Text = "Unlimited"
                Else
                    ddlAttemptWindow.Text = CStr(dr.Item("Window") & " Hour")
                End If
            Else
                If dr.Item("Window") = 0 Then
                    ddlAttemptWindow.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "ddlUnlimited", "Unlimited")
                Else
                    ddlAttemptWindow.Text = CStr(dr.Item("Window") & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "ddlAttemptHour", "Hour"))
                End If
            End If


            'Advanced Settings
            If Not IsDBNull(dr.Item("CompLevel")) Then
                ScheduleOptions.CompressionLevel = CInt(dr.Item("CompLevel"))
            End If
            If Not IsDBNull(dr.Item("SchedulerFlags")) Then
                ScheduleOptions.PowerOptions = CStr(dr.Item("SchedulerFlags"))
            End If
            If Not IsDBNull(dr.Item("PurgeDeleted")) Then
                ScheduleOptions.PurgeIfDeleted = CInt(dr.Item("PurgeDeleted"))
            End If
            If Not IsDBNull(dr.Item("SizeLimit")) Then
                ScheduleOptions.SessionQuota = CInt(dr.Item("SizeLimit"))
            End If
            If Not IsDBNull(dr.Item("Permanent")) Then
                ScheduleOptions.KeepLatestVersionOnline = CInt(dr.Item("Permanent"))
            End If
            If Not IsDBNull(dr.Item("FileSelection")) Then
                ScheduleOptions.FileSelection = CByte(dr.Item("FileSelection"))
            End If
            ' The order matters: a non-null SetsOnServer selects purging by set count, and a
            ' non-zero PurgeDays after it overrides that with purging by days. For example,
            ' SetsOnServer 5 with PurgeDays 30 ends with PurgeMethod.Days and PurgeDays 30.
            If Not IsDBNull(dr.Item("SetsOnServer")) Then
                ScheduleOptions.NumberOfBackupSetsToKeepOnline = CInt(dr.Item("SetsOnServer"))
                ScheduleOptions.PurgeMethod = PurgeMethod.Sets
            End If
            If Not IsDBNull(dr.Item("PurgeDays")) AndAlso dr.Item("PurgeDays") <> 0 Then
                ScheduleOptions.PurgeDays = CInt(dr.Item("PurgeDays"))
                ScheduleOptions.PurgeMethod = PurgeMethod.Days
            End If
            If Not IsDBNull(dr.Item("ShutDown")) Then
                ScheduleOptions.LogoffOrShutDown = CInt(dr.Item("ShutDown"))
            End If
            If Not IsDBNull(dr.Item("StoreMethod")) Then
                ScheduleOptions.StoreMethod = CInt(dr.Item("StoreMethod"))
            End If
            If Not IsDBNull(dr.Item("EncryptMethod")) Then
                ScheduleOptions.EncryptionMethod = CInt(dr.Item("EncryptMethod"))
            End If
            If Not IsDBNull(dr.Item("PatchNumber")) Then
                nudPatchNumber.Value = CInt(dr.Item("PatchNumber"))
            End If
            If Not IsDBNull(dr.Item("PatchThreshold")) Then
                ' The threshold is shown as a percentage, so a value of 20 reads "20%". For bit
                ' backups (type 4) a value above 0 selects the size threshold option, and 0
                ' selects roll-forward.
                cmbPatchThreshold.Text = CStr(dr.Item("PatchThreshold") & "%")
                If iBUType = 4 Then
                    If Convert.ToInt32(dr.Item("PatchThreshold")) > 0 Then
                        rbThresholdSize.Checked = True
                    Else
                        rbRollForwardThreshold.Checked = True
                    End If
                End If
            End If
            If Not IsDBNull(dr.Item("PatchMode")) Then
                chkDiffMode.Checked = Convert.ToInt32(dr.Item("PatchMode")) <> 0
            End If

            ' Both flags start as true and are cleared only when the matching column holds a
            ' non-empty encrypted value, which is decrypted with clsBackup.sKey into the text box.
            bNoUserName = True
            bNoPassword = True

            If Not IsDBNull(dr.Item("WindowsUserName")) Then
                If dr.Item("WindowsUserName") <> "" Then
                    txtUserName.Text = cCrypto.stringDecrypt(CStr(dr.Item("WindowsUserName")), clsBackup.sKey)
                    bNoUserName = False
                End If
            End If

            If Not IsDBNull(dr.Item("WindowsPassword")) Then
                If dr.Item("WindowsPassword") <> "" Then
                    txtPassword.Text = cCrypto.stringDecrypt(CStr(dr.Item("WindowsPassword")), clsBackup.sKey)
                    bNoPassword = False
                End If
            End If

            ' With neither a user name nor a password stored, the set is treated as running under
            ' the system account and the finish panel is enabled.
            If bNoUserName = True And bNoPassword = True Then
                chkSystem.Checked = True
                pnlFinish.Enabled = True
            Else
                chkSystem.Checked = False
            End If

            Exit For
        Next

Exit_Procedure:
        Exit Sub

Err_Handler:
        ' The log entry records the time, the product version, the procedure name and the error
        ' text.
        cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & cstrProcName & " : " & Err.Description)

        Resume Exit_Procedure
        Resume

    End Sub

    ''' <summary>
    ''' Rebuilds arrSelectedFilePath from the set's file and folder rows (Type 2 or 3, excluding the
    ''' WILDCARDS entry) and marks each selected path in the folder view and through
    ''' SyncBackupSource.
    ''' </summary>
    Private Sub LoadBackupSet()
        Const cstrProcName As String = "QuadaVio.LoadBackupSet"

        Dim dr As DataRow
        Dim sPath As String
        Dim iStatus As Integer
        Dim FileSelection As RBackupDAL.FileSelection

        Dim bExistStatus As Boolean
        Dim iArrayIndex As Integer
        Dim IsDrives As Boolean
        Dim selNode As FOVTreeNode

        Try
            ' BoldList starts empty on each load.
            BoldList = New ArrayList

            Dim PathFilter As String = " SetNameID=" & RDAL.BUSetID & " and (Type=2 or Type=3) and FilePath <> 'WILDCARDS'"
            arrSelectedFilePath.Clear()
            For Each dr In clsProperty.dtBackupset.Select(PathFilter)
                ' The inner Try swallows errors for one row, so a bad row is skipped and the other
                ' rows still load.
                Try
                    FileSelection = New RBackupDAL.FileSelection
                    IsDrives = False

                    'DISKDRIVE
                    If dr.Item("FilePath") = "DISKDRIVE" Then
                        ' For DISKDRIVE rows FileName holds the drive root itself, and the row is
                        ' skipped when that drive is not among the machine's logical drives.
                        sPath = CStr(dr.Item("FileName"))
                        IsDrives = True

                        If Not isDriveExist(sPath) Then
                            Continue For
                        End If
                    Else
                        ' A backslash is added only when FilePath does not already end in one:
                        ' "C:\Data" with "a.txt" gives "C:\Data\a.txt", and "C:\" with "a.txt"
                        ' gives "C:\a.txt".
                        If Microsoft.VisualBasic.Right(CStr(dr.Item("FilePath")), 1) <> "\" Then
                            sPath = CStr(dr.Item("FilePath") & "\" & dr.Item("FileName"))
                        Else
                            sPath = CStr(dr.Item("FilePath") & dr.Item("FileName"))
                        End If

                        bExistStatus = False
                        If IO.Directory.Exists(sPath) Then
                            bExistStatus = True
                        End If

                        If IO.File.Exists(sPath) Then
                            bExistStatus = True
                        End If

                        ' A path that exists neither as a folder nor as a file is left out of the
                        ' selection altogether.
                        If Not bExistStatus Then Continue For
                    End If

                    ' Get the latest IE status
                    If Int(dr.Item("Status")) = 2 Then
                        iStatus = 1 ' Status
                    Else
                        iStatus = 2
                    End If

                    ' Paths containing pagefile.sys skip the tree marking and SyncBackupSource,
                    ' but are still recorded in arrSelectedFilePath below.
                    If InStr(sPath, "pagefile.sys") Then GoTo NextSelectedPath

                    If IsDrives Then
                        ' The root node is selected before the drive is looked up. selNode is read
                        ' again after SelectNode and is Nothing when no node was selected.
                        folderView.GetNodeFromID(clsBackup.RootNode).Selected = True
                        selNode = folderView.SelectedNode
                        folderView.SelectNode(sPath, True)
                        selNode = folderView.SelectedNode
                        If Not selNode Is Nothing Then
                            ' The found drive node gets the status icon and is bolded together
                            ' with its parents.
                            changeIcon(selNode, iStatus)

                            If (iStatus = 1) Or (iStatus = 2) Then
                                selNode.Bold = True
                                boldParent(selNode, True, False)
                            Else
                                selNode.Bold = False
                            End If
                        End If
                    Else
                        ' If the file is a Bold or error then bold the parent node in FV
                        If (iStatus = 1) Or (iStatus = 2) Then
                            boldParent(sPath)
                        End If
                    End If

                    SyncBackupSource(sPath, iStatus)

NextSelectedPath:
                    ' Add to the array list only if it exists in the drive.
                    FileSelection.FilePath = sPath
                    FileSelection.IEStatus = iStatus

                    ' When getArrayIndex returns a non-negative index, that entry is removed
                    ' before the new one is added, so a later row for the same path replaces the
                    ' earlier one and moves to the end of the list.
                    iArrayIndex = getArrayIndex(FileSelection, arrSelectedFilePath)

                    If iArrayIndex >= 0 Then
                        arrSelectedFilePath.RemoveAt(iArrayIndex)
                    End If

                    arrSelectedFilePath.Add(FileSelection)
                Catch e As Exception
                End Try
            Next

        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & cstrProcName & " : " & ex.Message)
        Finally

        End Try
    End Sub

    ' Declare arDrives at class level to preserve its value between calls

    Public Function isDriveExist(ByVal drv As String) As Boolean
        Try
            If arDrives.Length <= 0 Then
                arDrives = IO.Directory.GetLogicalDrives()
            End If
        Catch ex As Exception
            arDrives = IO.Directory.GetLogicalDrives()
        End Try

        For Each drive As String In arDrives
            ' The match is an exact, case-sensitive string comparison, so "C:\" matches the root
            ' returned for drive C but "C:" and "c:\" do not.
            If drive = drv Then
                Return (True)
            End If
        Next

        Return (False)
    End Function

    ''' <summary>
    ''' Adds the set's Type 1 file type rows to arrFileTypes and shows the user-defined ones in
    ''' lvUserTypes. Types that getTypeIndex finds in arrFileTypes1 are skipped.
    ''' </summary>
    Private Sub LoadAutoSelect()
        Const cstrProcName As String = "QuadaVio.LoadAutoSelect"

        Dim sTypeFilter As String
        Dim objTypes As clsFileTypes
        Dim iTypeArrIndex As Integer
        Dim dr As DataRow
        Dim iArrayIndex As Integer
        Dim lvi As ListViewItem
        Dim sFile As String

        Try
            sTypeFilter = "SetNameID=" & RDAL.BUSetID & " and Type = 1"

            arrFileTypes.Clear()
            For Each dr In clsProperty.dtBackupset.Select(sTypeFilter)
                objTypes = New clsFileTypes
                Dim loopObjTypes As clsFileTypes = objTypes
                loopObjTypes.FileTypeName = CStr(dr.Item("FileName"))
                loopObjTypes.FileTypeExt = CStr(dr.Item("FileExt"))
                loopObjTypes.FileTypeStatus = CStr(dr.Item("Status"))
                ' Rows whose FilePath is HKEY_CLASSES_ROOT come from the registry type list and
                ' are marked as not user defined. All other rows are user defined.
                If dr.Item("FilePath") = "HKEY_CLASSES_ROOT" Then
                    loopObjTypes.UserDefined = False
                Else
                    loopObjTypes.UserDefined = True
                End If


                iTypeArrIndex = getTypeIndex(objTypes, arrFileTypes1)

                'add to the array list only if it does not exists in the type list.
                If iTypeArrIndex = -1 Then
                    iArrayIndex = 0

                    If dr.Item("FilePath") = "HKEY_CLASSES_ROOT" Then
                        ' Registry types are not added to lvUserTypes. They only raise
                        ' bOverlayFileType, and their icons are set later by
                        ' Overlay_AutoSelect_Types.
                        bOverlayFileType = True
                    Else
                        sFile = CStr(dr.Item("FileName"))
                        lvi = Nothing
                        ' Select the ICON Images based on the status that we retrieved from the schedule data
                        If dr.Item("Status") = 2 Then
                            lvi = New ListViewItem(sFile, 1)
                        ElseIf dr.Item("Status") = 1 Then
                            lvi = New ListViewItem(sFile, 2)
                        End If
                        lvi.SubItems.Add(dr.Item("FileExt"))
                        lvUserTypes.Items.Add(lvi)
                    End If

                    ' As in LoadBackupSet, an existing matching entry is removed so that the
                    ' newest row for a type is the one kept.
                    iArrayIndex = getTypeIndex(objTypes, arrFileTypes)

                    If iArrayIndex >= 0 Then
                        arrFileTypes.RemoveAt(iArrayIndex)
                    End If
                    arrFileTypes.Add(objTypes)
                End If

            Next

        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & cstrProcName & " : " & ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Sets the icon of each registry file type in lvFileTypes from the status saved in
    ''' arrFileTypes: status 2 gets iIconIndex and status 1 gets eIconIndex.
    ''' </summary>
    Private Sub Overlay_AutoSelect_Types()
        Const cstrProcName As String = "QuadaVio.Overlay_AutoSelect_Types"

        Dim objTypes As New clsFileTypes
        Dim iRegIndex As Integer

        ' Controls may only be changed on the thread that created them, so a call from another
        ' thread re-invokes this method on the form's thread and returns.
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf Overlay_AutoSelect_Types))
        Else
            Try
                For Each objTypes In arrFileTypes
                    iRegIndex = 0

                    ' User-defined types live in lvUserTypes and are skipped here. The extension
                    ' is looked up in lvFileTypes to find the item to change.
                    If Not objTypes.UserDefined Then ' Do not overlay registry filetypes
                        iRegIndex = GetLVItemIndex(objTypes.FileTypeExt, lvFileTypes)

                        If CDbl(objTypes.FileTypeStatus) = 2 Then
                            lvFileTypes.Items(iRegIndex).ImageIndex = iIconIndex
                        ElseIf CDbl(objTypes.FileTypeStatus) = 1 Then
                            lvFileTypes.Items(iRegIndex).ImageIndex = eIconIndex
                        End If
                    End If
                Next
            Catch ex As Exception
                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & cstrProcName & " : " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checks or clears the file sets in lvFileSet that match the set's registry file type rows,
    ''' and records those rows in arrFileTypes1, which LoadAutoSelect reads to skip types already
    ''' covered by a file set.
    ''' </summary>
    Private Sub LoadFileSetExt()
        Const cstrProcName As String = "QuadaVio.LoadFileSetExt"

        Dim dr As DataRow
        Dim iStatus As Integer
        Dim dataReader As IDataReader = Nothing
        Dim strFileSetName As String = ""
        Dim FileSetFound As Boolean
        Dim FileSet As QuadaVio.FileSet
        Dim fileTypeObj As clsFileTypes
        Dim iArrayIndex As Integer
        Dim lvi As ListViewItem

        Try

            arrFileTypes1.Clear()
            For Each dr In clsProperty.dtBackupset.Select(" SetNameID=" & RDAL.BUSetID & " and Type = 1")
                ' Check the Status of the schedule. If the schedule was upgraded from v6.2 to v7.x then the initial Status may be 1 (false) and
                ' we do not want to check the File Sets if the Status is false.
                If dr.Item("Status") = 2 Then
                    iStatus = 1
                Else
                    iStatus = 2
                End If

                ' Only registry-sourced types can belong to a file set, so user-defined rows are
                ' ignored here.
                If (dr.Item("FilePath") = "HKEY_CLASSES_ROOT") Then
                    ' Get the filetype in the dataset.
                    FileSet = New QuadaVio.FileSet
                    FileSetFound = False
                    ' The first file set in arrFileSet with the same extension wins, and its name
                    ' is used to find the list item.
                    For Each FileSet In arrFileSet
                        If FileSet.FileSetExt = dr.Item("FileExt") Then
                            FileSetFound = True
                            strFileSetName = FileSet.FileSetName
                            Exit For
                        End If
                    Next

                    If FileSetFound Then
                        ' Every list item with that file set name is checked when the row's status
                        ' is 2 and cleared otherwise.
                        For Each lvi In lvFileSet.Items
                            If lvi.Text = strFileSetName Then
                                If iStatus = 1 Then
                                    lvi.Checked = True
                                Else
                                    lvi.Checked = False
                                End If
                            End If
                        Next

                        fileTypeObj = New clsFileTypes
                        Dim loopObjTypes As clsFileTypes = fileTypeObj
                        loopObjTypes.FileTypeName = CStr(dr.Item("FileName"))
                        loopObjTypes.FileTypeExt = CStr(dr.Item("FileExt"))
                        loopObjTypes.FileTypeStatus = CStr(dr.Item("Status"))
                        ' Inside this branch FilePath is always HKEY_CLASSES_ROOT, so UserDefined
                        ' ends up False.
                        If dr.Item("FilePath") = "HKEY_CLASSES_ROOT" Then
                            loopObjTypes.UserDefined = False
                        Else
                            loopObjTypes.UserDefined = True
                        End If

                        ' A type already in arrFileTypes1 is replaced, so the list holds one entry
                        ' per type, taken from the last matching row.
                        iArrayIndex = getTypeIndex(fileTypeObj, arrFileTypes1)

                        If iArrayIndex >= 0 Then
                            arrFileTypes1.RemoveAt(iArrayIndex)
                        End If

                        arrFileTypes1.Add(fileTypeObj)
                    End If
                End If
            Next

        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & cstrProcName & " : " & ex.Message)
        End Try
    End Sub

End Class
