' Handles the file-type and saving side of the backup set form. The include, exclude and clear
' menu handlers record each system or user file type's status in the shared arrFileTypes list. The
' OK button turns that list into the included and excluded summary labels and returns to step 2.
' SaveSet writes the set record, and SaveSchedule writes its schedule row and rebuilds the Windows
' scheduled task with its triggers. When a set is being created, SaveSchedule looks the set up by
' the name typed in, so it relies on the row SaveSet inserts. PopulateBackupSet reads every set
' name into arrBackupSet, and PopulateBackupSetList copies them into the set-name combo on the UI
' thread.
Imports Microsoft.Win32
Imports RBSysLibNet
Imports RBackupDAL
Imports RBSysLibNet.Filetype

Imports Microsoft.VisualBasic.ControlChars

Imports System.Threading
Imports System.ComponentModel

Namespace QuadaVio
Partial Public Class frmBackupSet
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Summarises arrFileTypes into the two labels and returns the wizard to step 2. Status 2
    ''' entries go to the included label and status 1 entries to the excluded label, comma
    ''' separated. For example, doc(2), txt(2) and exe(1) give "doc,txt" and "exe". Cleared entries
    ''' (status 3) appear in neither label.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Dim clsFile As New clsFileTypes
        Dim largeIcon As System.Drawing.Icon
        Dim iIndex As Integer

        intStep = 2
        lblFTypeIncluded.Text = ""
        lblFTypeExcluded.Text = ""
        imgIconList1.Images.Clear()

        ' Each entry's default large icon is looked up from its extension, including entries that
        ' end up in neither label.
        For Each clsFile In arrFileTypes
            largeIcon = clsFileIcon.GetDefaultIcon(clsFile.FileTypeExt, clsFileIcon.IconSize.LargeIcon, "")
            imgIconList.Images.Add(largeIcon)
            If clsFile.FileTypeStatus = 2 Then
                ' The empty check keeps a leading comma off the first extension.
                If lblFTypeIncluded.Text = "" Then
                    lblFTypeIncluded.Text = clsFile.FileTypeExt
                Else
                    lblFTypeIncluded.Text = lblFTypeIncluded.Text & "," & clsFile.FileTypeExt
                End If
            ElseIf clsFile.FileTypeStatus = 1 Then
                If lblFTypeExcluded.Text = "" Then
                    lblFTypeExcluded.Text = clsFile.FileTypeExt
                Else
                    lblFTypeExcluded.Text = lblFTypeExcluded.Text & "," & clsFile.FileTypeExt
                End If

            End If

        Next

        lblFTypeIncluded.Text = lblFTypeIncluded.Text

        lblFTypeExcluded.Text = lblFTypeExcluded.Text

        ' Once the labels are rebuilt, auto-select is switched on and ShowPanel redraws the panel
        ' for step 2.
        EnableAutoSelect(True)

        ShowPanel()

    End Sub

    ''' <summary>
    ''' Goes back to step 2 without rebuilding the labels. Status changes already made in
    ''' arrFileTypes stay in the list.
    ''' </summary>
    Private Sub btnAutoCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoCancel.Click
        intStep = 2
        ShowPanel()


    End Sub

    ''' <summary>
    ''' Marks the focused system file type as included (status 2) and gives it the include icon. Any
    ''' existing entry that getTypeIndex finds is removed before the new one is appended, so the
    ''' latest choice replaces the earlier one instead of adding a second entry.
    ''' </summary>
    Private Sub mnuFInclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFInclude.Click
        Dim clsFile As New clsFileTypes
        Dim iTypeIndex As Integer

        lvFileTypes.FocusedItem.ImageIndex = iIconIndex
        With clsFile
            .FileTypeName = lvFileTypes.FocusedItem.SubItems(0).Text
            .FileTypeExt = lvFileTypes.FocusedItem.SubItems(1).Text
            .FileTypeStatus = 2
            .UserDefined = False
        End With

        ' getTypeIndex returns a negative value when the type is not yet in the list. In that case
        ' nothing is removed and the entry is simply appended.
        iTypeIndex = getTypeIndex(clsFile, arrFileTypes)
        If iTypeIndex >= 0 Then
            arrFileTypes.RemoveAt(iTypeIndex)
        End If
        arrFileTypes.Add(clsFile)


    End Sub

    ''' <summary>
    ''' Same as the include handler, but with status 1 and the exclude icon.
    ''' </summary>
    Private Sub mnuFExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFExclude.Click
        Dim clsFile As New clsFileTypes
        Dim iTypeIndex As Integer

        lvFileTypes.FocusedItem.ImageIndex = eIconIndex
        With clsFile
            .FileTypeName = lvFileTypes.FocusedItem.SubItems(0).Text
            .FileTypeExt = lvFileTypes.FocusedItem.SubItems(1).Text
            .FileTypeStatus = 1
            .UserDefined = False
        End With

        iTypeIndex = getTypeIndex(clsFile, arrFileTypes)
        If iTypeIndex >= 0 Then
            arrFileTypes.RemoveAt(iTypeIndex)
        End If
        arrFileTypes.Add(clsFile)
    End Sub

    ''' <summary>
    ''' Clearing stores a status 3 entry instead of deleting the type from the list. SaveFileType
    ''' therefore still writes it, and btnOk_Click leaves it out of both labels.
    ''' </summary>
    Private Sub mnuFClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFClear.Click
        Dim clsFile As New clsFileTypes
        Dim iTypeIndex As Integer

        ' Restores the item's own icon by using its list position as the image index. This only
        ' works while the image list holds one icon per row in the same order as the rows.
        lvFileTypes.FocusedItem.ImageIndex = lvFileTypes.FocusedItem.Index
        With clsFile
            .FileTypeName = lvFileTypes.FocusedItem.SubItems(0).Text
            .FileTypeExt = lvFileTypes.FocusedItem.SubItems(1).Text
            .FileTypeStatus = 3
            .UserDefined = False
        End With

        iTypeIndex = getTypeIndex(clsFile, arrFileTypes)
        If iTypeIndex >= 0 Then
            arrFileTypes.RemoveAt(iTypeIndex)
        End If
        arrFileTypes.Add(clsFile)
    End Sub

    ''' <summary>
    ''' User-defined counterpart of the system include handler. It uses the fixed image index 1 and
    ''' sets UserDefined, which makes SaveFileType store the entry under USER_TYPE rather than
    ''' HKEY_CLASSES_ROOT.
    ''' </summary>
    Private Sub mnuUInclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUInclude.Click
        Dim clsFile As New clsFileTypes
        Dim iTypeIndex As Integer

        lvUserTypes.FocusedItem.ImageIndex = 1 'iIconIndex
        With clsFile
            .FileTypeName = lvUserTypes.FocusedItem.SubItems(0).Text
            .FileTypeExt = lvUserTypes.FocusedItem.SubItems(1).Text
            .FileTypeStatus = 2
            .UserDefined = True
        End With

        iTypeIndex = getTypeIndex(clsFile, arrFileTypes)
        If iTypeIndex >= 0 Then
            arrFileTypes.RemoveAt(iTypeIndex)
        End If
        arrFileTypes.Add(clsFile)

    End Sub

    ''' <summary>
    ''' User-defined exclude (status 1), shown with the fixed image index 2.
    ''' </summary>
    Private Sub mnuUExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUExclude.Click
        Dim clsFile As New clsFileTypes
        Dim iTypeIndex As Integer

        lvUserTypes.FocusedItem.ImageIndex = 2 'eIconIndex
        With clsFile
            .FileTypeName = lvUserTypes.FocusedItem.SubItems(0).Text
            .FileTypeExt = lvUserTypes.FocusedItem.SubItems(1).Text
            .FileTypeStatus = 1
            .UserDefined = True
        End With

        iTypeIndex = getTypeIndex(clsFile, arrFileTypes)
        If iTypeIndex >= 0 Then
            arrFileTypes.RemoveAt(iTypeIndex)
        End If
        arrFileTypes.Add(clsFile)
    End Sub

    ''' <summary>
    ''' User-defined clear (status 3), which puts back image index 0.
    ''' </summary>
    Private Sub mnuUClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUClear.Click
        Dim clsFile As New clsFileTypes
        Dim iTypeIndex As Integer

        lvUserTypes.FocusedItem.ImageIndex = 0
        With clsFile
            .FileTypeName = lvUserTypes.FocusedItem.SubItems(0).Text
            .FileTypeExt = lvUserTypes.FocusedItem.SubItems(1).Text
            .FileTypeStatus = 3
            .UserDefined = True
        End With

        iTypeIndex = getTypeIndex(clsFile, arrFileTypes)
        If iTypeIndex >= 0 Then
            arrFileTypes.RemoveAt(iTypeIndex)
        End If
        arrFileTypes.Add(clsFile)
    End Sub

    Private Sub frmBackup_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

    End Sub

    ''' <summary>
    ''' Reapplies every caption from the resource manager after the culture in clsProperty.CInfo
    ''' changes. When it is called from another thread, it re-invokes itself on the form's thread,
    ''' because the controls may only be touched there.
    ''' </summary>
    Private Sub changeCulture()

        If Me.InvokeRequired Then
            Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf changeCulture))
        Else
            ' Both cultures are set before any lookup, so rm.GetString resolves strings for the
            ' new language.
            Thread.CurrentThread.CurrentCulture = clsProperty.CInfo
            Thread.CurrentThread.CurrentUICulture = clsProperty.CInfo

            'change the text of all the controls based on 
            'the resource files
            'Main form
            '---------------------------------------------------------------------
            Me.lblHeadBackup.Text = rm.GetString("lblHeadBackup")
            Me.rbCreateBackupSet.Text = rm.GetString("rbCreateBackupSet")
            Me.rbEditBackupSet.Text = rm.GetString("rbEditBackupSet")
            Me.lblBSName.Text = rm.GetString("lblBSName")
            Me.chkShortcut.Text = rm.GetString("cbShortcut")
            Me.btnBSDelete.Text = rm.GetString("btnBSDelete")
            Me.btnRunNow.Text = rm.GetString("btnRunNow")
            Me.btnCopyToDisk.Text = rm.GetString("btnCopyToDisk")
            Me.lblHeadScheduling.Text = rm.GetString("lblHeadScheduling")
            Me.gbBackupType.Text = rm.GetString("gbBackupType")
            Me.rbIncremental.Text = rm.GetString("rbIncremental")
            Me.rbDifferential.Text = rm.GetString("rbDifferential")
            Me.rbFull.Text = rm.GetString("rbFull")
            Me.rbBitbackup.Text = rm.GetString("rbBitbackup")

            'Scheduling tab page
            '---------------------------------------------------------------------
            Me.gbSchedule.Text = rm.GetString("gbSchedule")
            Me.rbDaily.Text = rm.GetString("rbDaily")
            Me.rbWeekly.Text = rm.GetString("rbWeekly")
            Me.rbMonthly.Text = rm.GetString("rbMonthly")
            Me.rbOnceOnly.Text = rm.GetString("rbOnceOnly")
            Me.rbOnDemand.Text = rm.GetString("rbOnDemand")
            Me.chkEvery.Text = rm.GetString("cbEvery")
            Me.chkFirst.Text = rm.GetString("cbFirst")
            Me.chkSecond.Text = rm.GetString("cbSecond")
            Me.chkThird.Text = rm.GetString("cbThird")
            Me.chkFourth.Text = rm.GetString("cbFourth")
            Me.chkFifth.Text = rm.GetString("cbFifth")
            Me.chkSunday.Text = rm.GetString("cbSunday")
            Me.chkMonday.Text = rm.GetString("cbMonday")
            Me.chkTuesday.Text = rm.GetString("cbTuesday")
            Me.chkWednesday.Text = rm.GetString("cbWednesday")
            Me.chkThursday.Text = rm.GetString("cbThursday")
            Me.chkFriday.Text = rm.GetString("cbFriday")
            Me.chkSaturday.Text = rm.GetString("cbSaturday")
            Me.lblStartTime.Text = rm.GetString("lblStartTime")
            Me.lblStartDate.Text = rm.GetString("lblStartDate")
            Me.lblDateFormat.Text = rm.GetString("lblDateFormat")
            Me.gbWinAccount.Text = rm.GetString("gbWinAccount")
            Me.lblUserName.Text = rm.GetString("lblUserName")
            Me.lblPassword.Text = rm.GetString("lblPassword")
            Me.chkSystem.Text = rm.GetString("cbLocalAccount")
            Me.btnSAdvanced.Text = rm.GetString("btnSAdvanced")


            Me.lblAdvFileSelection.Text = rm.GetString("lblAdvFileSelection")

            Me.btnCancel.Text = rm.GetString("btnCancel")
            Me.btnBack.Text = rm.GetString("btnBack")
            Me.btnNext.Text = rm.GetString("btnNext")
            Me.btnFinish.Text = rm.GetString("btnFinish")

            ' These three buttons are assigned again further down with different keys. Those later
            ' assignments are the ones that remain visible.
            Me.btnAutoAdd.Text = rm.GetString("btnAdd")
            Me.btnAutoEdit.Text = rm.GetString("btnEdit")
            Me.btnAutoDelete.Text = rm.GetString("btnRemove")


            'Reset item text in the Autoselect tab page
            '---------------------------------------------------------------------

            Me.chkAutoSelect.Text = rm.GetString("chkAutoSelect")
            Me.btnAutoSelect.Text = rm.GetString("btnAutoSelect")

            Me.btnOk.Text = rm.GetString("btnOk")
            Me.btnAutoCancel.Text = rm.GetString("btnAutoCancel")

            Me.btnAutoAdd.Text = rm.GetString("btnAutoAdd")
            Me.btnAutoEdit.Text = rm.GetString("btnAutoEdit")
            Me.btnAutoDelete.Text = rm.GetString("btnAutoDelete")

            Me.gbUType.Text = rm.GetString("gbUType")

            Me.lblFTypeName.Text = rm.GetString("lblFTypeName")
            Me.lblFileExtension.Text = rm.GetString("lblFileExtension")

            Me.btnAddToList.Text = rm.GetString("btnAddToList")
            Me.btnASClear.Text = rm.GetString("btnASClear")

            ' The two auto-select tab captions set here are overwritten by the tabAutoSelect1 and
            ' tabAutoSelect2 keys below.
            Dim TabLoop As TabControl.TabPageCollection = Me.tabAutoSelect.TabPages
            TabLoop(0).Text = rm.GetString("tabSysTypes")
            TabLoop(1).Text = rm.GetString("tabUserTypes")

            'Advanced Options
            '---------------------------------------------------------------------
            Me.lblAttemptWindow.Text = rm.GetString("lblAttemptWindow")
            Me.lblFileSet.Text = rm.GetString("lblFileSet")
            Me.lblAdvFileSelection.Text = rm.GetString("lblAdvFileSelection")
            Me.lblIncludeTypes.Text = rm.GetString("lblIncludeTypes")
            Me.lblExcludeTypes.Text = rm.GetString("lblExcludeTypes")

            'Backup Sets
            '---------------------------------------------------------------------
            sBackupSet = rm.GetString("lblBackup")
            Me.gbBitBackupOptions.Text = rm.GetString("gbBitBackupOptions")
            Me.btnRename.Text = rm.GetString("btnRename")

            Me.tabAutoSelect.TabPages(0).Text = rm.GetString("tabAutoSelect1")
            Me.tabAutoSelect.TabPages(1).Text = rm.GetString("tabAutoSelect2")

            'Bitbackup options
            Me.rbRollForwardThreshold.Text = rm.GetString("rbRollForwardThreshold")
            Me.rbThresholdSize.Text = rm.GetString("rbThresholdSize")
            Me.chkDiffMode.Text = rm.GetString("chkDiffMode")


        End If
    End Sub

    ''' <summary>
    ''' Writes the set record for the current mode. In create mode it inserts under a new ID from
    ''' GetMaxID, using the trimmed name from the text box. In edit mode it updates the row whose ID
    ''' matches RDAL.BUSetName, using the combo text. Exceptions are logged and not rethrown, so the
    ''' caller carries on even if the write failed.
    ''' </summary>
    Private Sub SaveSet()

        Dim pStoreMethod As Integer
        Dim pAutoSelect As Integer
        Dim pBackupSetID As Integer

        Dim sFn As String = "QuadaVio.SaveSet"
        Try

            ' Store method codes: 1 incremental, 2 differential, 3 full, 4 bitbackup. If no option
            ' is checked, the value falls back to 1.
            If rbIncremental.Checked Then
                pStoreMethod = 1
            ElseIf rbDifferential.Checked Then
                pStoreMethod = 2
            ElseIf rbFull.Checked Then
                pStoreMethod = 3
            ElseIf rbBitbackup.Checked Then
                pStoreMethod = 4
            Else
                pStoreMethod = 1
            End If

            ' The auto-select flag is stored as 1 or 0.
            If chkAutoSelect.Checked Then
                pAutoSelect = 1
            Else
                pAutoSelect = 0
            End If

            'if creating a backupSet
            If rbCreateBackupSet.Checked Then

                'get the ID from teh DB
                pBackupSetID = RDAL.GetMaxID("ID", "SetNames")

                'Do the INSERTS into the table
                RDAL.InsertSet(pBackupSetID, Trim(txtBSName.Text), pStoreMethod, pAutoSelect)

            ElseIf rbEditBackupSet.Checked Then

                'if editing a backupSet
                'get the ID from teh DB
                pBackupSetID = RDAL.GetSetID(RDAL.BUSetName)

                ' The combo text is written as given, without trimming, unlike the create path.
                RDAL.UpdateSet(pBackupSetID, cmbBSName.Text, pStoreMethod, pAutoSelect)

            End If

        Catch ex As Exception

            'Log the error
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sFn & " : " & ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Collects the scheduling controls into ScheduleOptions and writes them with InsertSchedule or
    ''' UpdateSchedule. Unless the set is on demand, it then replaces the Windows task and adds its
    ''' triggers. Any runtime error jumps to ErrorHandler, which logs it and leaves. Database writes
    ''' made before the error are not undone.
    ''' </summary>
    Private Sub SaveSchedule()

        Dim sFn As String = "QuadaVio.SaveSchedule"
        Dim iDay As Integer
        Dim sDate_Time As String
        Dim dStartDate As Date
        Dim iFreq As Integer
        Dim IsSelected As Boolean = False
        Dim intResult As Integer

        Dim sTaskName As String
        Dim sSchDay As String
        Dim sSchWeek As String
        Dim sWeekMask As String

        ' Week flags: index 0 is "every", and 1 to 5 are the first to fifth week. Day flags: index
        ' 0 is Sunday through index 6, Saturday.
        Dim arrSchWeek(5) As Boolean
        Dim arrSchDay(6) As Boolean
        Dim scheduleReader As IDataReader

        sSchDay = ""
        sSchWeek = ""
        sWeekMask = ""

        Dim oTaskScheduler As New TaskScheduler()

        On Error GoTo ErrorHandler

        'Get Scheduling options
        '--------------------------------------------------------------------
        'Get Frequency
        If rbDaily.Checked Then
            ' Frequency codes: 0 daily, 1 weekly, 2 monthly, 3 once only, 4 on demand. If no
            ' option is checked, Frequency keeps whatever value it already held.
            ScheduleOptions.Frequency = 0
        ElseIf rbWeekly.Checked Then
            ScheduleOptions.Frequency = 1
        ElseIf rbMonthly.Checked Then
            ScheduleOptions.Frequency = 2
        ElseIf rbOnceOnly.Checked Then
            ScheduleOptions.Frequency = 3
        ElseIf rbOnDemand.Checked Then
            ScheduleOptions.Frequency = 4
        End If
        iFreq = ScheduleOptions.Frequency

        'Get START DATE
        ScheduleOptions.StartDate = dtpStartDate.Value
        dStartDate = dtpStartDate.Value

        If chkEvery.Checked Then
            arrSchWeek(0) = True
        Else
            arrSchWeek(0) = False
        End If
        If chkFirst.Checked Then
            arrSchWeek(1) = True
        Else
            arrSchWeek(1) = False
        End If
        If chkSecond.Checked Then
            arrSchWeek(2) = True
        Else
            arrSchWeek(2) = False
        End If
        If chkThird.Checked Then
            arrSchWeek(3) = True
        Else
            arrSchWeek(3) = False
        End If
        If chkFourth.Checked Then
            arrSchWeek(4) = True
        Else
            arrSchWeek(4) = False
        End If
        If chkFifth.Checked Then
            arrSchWeek(5) = True
        Else
            arrSchWeek(5) = False
        End If

        If chkSunday.Checked Then
            arrSchDay(0) = True
        Else
            arrSchDay(0) = False
        End If
        If chkMonday.Checked Then
            arrSchDay(1) = True
        Else
            arrSchDay(1) = False
        End If
        If chkTuesday.Checked Then
            arrSchDay(2) = True
        Else
            arrSchDay(2) = False
        End If
        If chkWednesday.Checked Then
            arrSchDay(3) = True
        Else
            arrSchDay(3) = False
        End If
        If chkThursday.Checked Then
            arrSchDay(4) = True
        Else
            arrSchDay(4) = False
        End If
        If chkFriday.Checked Then
            arrSchDay(5) = True
        Else
            arrSchDay(5) = False
        End If
        If chkSaturday.Checked Then
            arrSchDay(6) = True
        Else
            arrSchDay(6) = False
        End If

        'Get START TIME
        sDate_Time = Format(CObj(ddlStartTime.Text), "Medium Time")
        ScheduleOptions.StartTime = Format(CObj(ddlStartTime.Text), "Medium Time")
        ScheduleOptions.ServerTime = ScheduleOptions.StartTime

        'Get Attempt window
        If ddlAttemptWindow.Text = "Unlimited" Then
            ScheduleOptions.Window = 0
        Else
            ' Only the first two characters are read and trimmed. For example, "12 hours" gives
            ' 12, and "4 hours" gives "4 ", which becomes 4.
            ScheduleOptions.Window = Convert.ToInt32(ddlAttemptWindow.Text.Substring(0, 2).ToString.Trim)
        End If

        'Get STORE METHOD
        ScheduleOptions.StoreMethod = 1

        'Get the patchNumber and patchThreshold(only for BitBack-4)
        If rbBitbackup.Checked Then
            'condition to check whether the ROLLFORWARD PATCH NUMBER radiobutton is checked 
            If rbRollForwardThreshold.Checked Then
                ' nudPatchNumber.Value is a Decimal and is converted implicitly on assignment.
                ScheduleOptions.PatchNumber = nudPatchNumber.Value
                ScheduleOptions.PatchThreshold = 0
            Else ' THRESHOLD SIZE is checked
                ScheduleOptions.PatchNumber = 0
                ' Drops the last two characters of the threshold text, so "50MB" is stored as 50.
                ScheduleOptions.PatchThreshold = cmbPatchThreshold.Text.Substring(0, cmbPatchThreshold.Text.Length - 2)
            End If
        Else
            ' Sets that are not bitbackup always get patch number 1 and no threshold.
            ScheduleOptions.PatchNumber = 1
            ScheduleOptions.PatchThreshold = 0
        End If

        'Get Account info
        If Not chkSystem.Checked Then
            'Encrypt your username and sipher
            If txtUserName.Text <> "" Then
                ' Each credential is encrypted only when it is non-empty. A blank field leaves the
                ' previous ScheduleOptions value unchanged.
                ScheduleOptions.wUsername = cCrypto.stringEncrypt(txtUserName.Text, clsBackup.sKey)
            End If
            If txtPassword.Text <> "" Then
                ScheduleOptions.wPassword = cCrypto.stringEncrypt(txtPassword.Text, clsBackup.sKey)
            End If
        End If


        'Code here to get the encryption status that goes inside the database
        scheduleReader = Nothing
        scheduleReader = RDAL.ExecReader("EncryptMethod", "Preferences", "")
        ' If the Preferences read returns several rows, the last row's EncryptMethod is the one
        ' kept.
        While scheduleReader.Read
            ScheduleOptions.EncryptionMethod = CInt(scheduleReader.Item("EncryptMethod"))
        End While
        scheduleReader.Dispose()

        'get the new notifyID
        If rbCreateBackupSet.Checked Then
            ' A new set is found by its trimmed name, so the row inserted by SaveSet must already
            ' exist when this runs.
            glngDisplaySetID = RDAL.GetSetID(Trim(txtBSName.Text))
        ElseIf rbEditBackupSet.Checked Then
            glngDisplaySetID = RDAL.BUSetID
        End If

        If rbCreateBackupSet.Checked Then
            RDAL.InsertSchedule(glngDisplaySetID, ScheduleOptions.Frequency, arrSchWeek, arrSchDay, ScheduleOptions.StartDate, CDate(ScheduleOptions.StartTime), ScheduleOptions.ServerTime, ScheduleOptions.Window, ScheduleOptions.StoreMethod, ScheduleOptions.KeepLatestVersionOnline, ScheduleOptions.PurgeDays, ScheduleOptions.SessionQuota, ScheduleOptions.NumberOfBackupSetsToKeepOnline, ScheduleOptions.CompressionLevel, ScheduleOptions.EncryptionMethod, ScheduleOptions.PatchNumber, ScheduleOptions.PatchThreshold, ScheduleOptions.UseTaskScheduler, ScheduleOptions.wUsername, ScheduleOptions.wPassword, ScheduleOptions.PowerOptions, ScheduleOptions.FileSelection, ScheduleOptions.PurgeIfDeleted, ScheduleOptions.PatchMode, ScheduleOptions.LogoffOrShutDown)
        ElseIf rbEditBackupSet.Checked Then
            RDAL.UpdateSchedule(glngDisplaySetID, ScheduleOptions.Frequency, arrSchWeek, arrSchDay, ScheduleOptions.StartDate, CDate(ScheduleOptions.StartTime), ScheduleOptions.ServerTime, ScheduleOptions.Window, ScheduleOptions.StoreMethod, ScheduleOptions.KeepLatestVersionOnline, ScheduleOptions.PurgeDays, ScheduleOptions.SessionQuota, ScheduleOptions.NumberOfBackupSetsToKeepOnline, ScheduleOptions.CompressionLevel, ScheduleOptions.EncryptionMethod, ScheduleOptions.PatchNumber, ScheduleOptions.PatchThreshold, ScheduleOptions.UseTaskScheduler, ScheduleOptions.wUsername, ScheduleOptions.wPassword, ScheduleOptions.PowerOptions, ScheduleOptions.FileSelection, ScheduleOptions.PurgeIfDeleted, ScheduleOptions.PatchMode, ScheduleOptions.LogoffOrShutDown)
        End If


        'Create a new windows task

        If Not rbOnDemand.Checked Then

            ' The scheduled task runs rbclient.exe from the application folder.
            oTaskScheduler.ApplicationExe = clsProperty.AppFolder & "\" & "rbclient.exe"  ' you will find it in the AppFolder

            If rbCreateBackupSet.Checked Then
                sTaskName = Trim(txtBSName.Text.Trim)
            Else
                sTaskName = Trim(cmbBSName.Text.Trim)
            End If

            ' Any existing task named "rb-" plus the set name is deleted first, so saving again
            ' replaces the task instead of failing on a duplicate.
            If TaskStatus("rb-" & sTaskName) Then
                deleteTask("rb-" & sTaskName)
            End If

            ' For a named account the plain text credentials go to the task. With the local system
            ' box checked, strTaskUser and strTaskPass keep whatever values they already held.
            If Not chkSystem.Checked Then
                strTaskUser = txtUserName.Text
                strTaskPass = txtPassword.Text
            End If

            oTaskScheduler.CreateWindowsTask(sTaskName, strTaskUser, strTaskPass, "001", 0, False)

            ' On-demand sets (frequency 4) get no trigger. The day mask is built first, Sunday
            ' first. For example, Monday and Friday checked give "0100010".
            If iFreq < 4 Then

                For iDay = 0 To 6 Step 1
                    If arrSchDay(iDay) = True Then
                        sSchDay = sSchDay & "1"
                    Else
                        sSchDay = sSchDay & "0"
                    End If
                Next

                ' Monthly schedules get one trigger per selected week, and the "every" flag at
                ' index 0 is not read here. sSchWeek gains one digit per week. After each trigger
                ' it is rebuilt from padstr on an empty string, so later weeks append to that. For
                ' example, with first and third checked, a trigger is made at week 1, week 2 only
                ' appends "0", and a second trigger is made at week 3.
                If iFreq = 2 Then
                    For iDay = 1 To 5 Step 1
                        If arrSchWeek(iDay) = True Then
                            sSchWeek = sSchWeek & "1"
                            IsSelected = True
                        Else
                            sSchWeek = sSchWeek & "0"
                        End If

                        If IsSelected Then
                            sWeekMask = padstr(sSchWeek, "0", iDay, True)

                            'Now create the trigger
                            intResult = CreateTrigger("rb-" & sTaskName, Hour(CDate(sDate_Time)), Minute(CDate(sDate_Time)), iFreq, sSchDay, sWeekMask, Year(dStartDate), Month(dStartDate), dStartDate.Day)

                            ' A failed trigger is logged and the loop goes on to the next selected
                            ' week.
                            If intResult <> 0 Then
                                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sFn & " : " & "Error in assigning Schedules for the scheduled task")
                            End If

                            sSchWeek = padstr("", "0", iDay, True)
                            IsSelected = False
                        End If
                    Next
                Else
                    'Now create the trigger
                    intResult = CreateTrigger("rb-" & sTaskName, Hour(CDate(sDate_Time)), Minute(CDate(sDate_Time)), iFreq, sSchDay, sSchWeek, Year(dStartDate), Month(dStartDate), dStartDate.Day)

                    If intResult <> 0 Then
                        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sFn & " : " & "Failed To Create Scheduled Task")
                    End If
                End If
            End If
        End If

' A normal finish reaches the end of the procedure here, which keeps it out of the error handler
' below.
ExitProc:
        Exit Sub
ErrorHandler:
        ' Logs the runtime error and leaves through ExitProc, so the error is not raised to the
        ' caller.
        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sFn & " : " & Err.Description)
        Resume ExitProc
        Resume
    End Sub
    ''' <summary>
    ''' Writes each file-type entry against RDAL.BUSetID with its include or exclude status. System
    ''' types are stored under the HKEY_CLASSES_ROOT path and user-defined types under USER_TYPE.
    ''' The whole loop sits inside one Try, so the first failure is logged and the remaining entries
    ''' are not written.
    ''' </summary>
    Private Sub SaveFileType(ByVal arrFileExt As ArrayList)
        Dim sFn As String = "QuadaVio.SaveFileType"
        Dim clsExt As New clsFileTypes
        Try
            For Each clsExt In arrFileExt
                Dim clsFileSel As New RBackupDAL.FileSelection
                If Not clsExt.UserDefined Then
                    clsFileSel.FilePath = "HKEY_CLASSES_ROOT"
                Else
                    clsFileSel.FilePath = "USER_TYPE"
                End If
                clsFileSel.FileExt = clsExt.FileTypeExt
                clsFileSel.FileName = clsExt.FileTypeName
                clsFileSel.IEStatus = clsExt.FileTypeStatus
                ' The numeric status is passed as a string: 1 exclude, 2 include, 3 cleared.
                RDAL.IncludeExcludeFileExt(RDAL.BUSetID, clsFileSel.FilePath, clsFileSel.FileName, clsFileSel.FileExt, CStr(clsFileSel.IEStatus))
            Next
        Catch exSQL As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sFn & " : " & exSQL.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Loads every set name into arrBackupSet and refreshes the combo. If reading fails, the error
    ''' is logged and the combo is left as it was.
    ''' </summary>
    Public Sub PopulateBackupSet()
        Dim BsReader As IDataReader = Nothing
        Dim sFn As String = "QuadaVio.PopulateBackupSet"

        Try

            Dim intCount As Integer = 0
            ' ReDim to -1 starts with an empty array, so a table with no rows leaves the combo
            ' empty.
            ReDim arrBackupSet(-1)
            BsReader = RDAL.ExecReader("Name", "SetNames", "ID")
            While BsReader.Read
                ' The array grows by one slot per row. For example, three rows give indexes 0 to
                ' 2.
                ReDim Preserve arrBackupSet(intCount)
                arrBackupSet(intCount) = BsReader.Item("Name").ToString()

                intCount += 1

            End While

            PopulateBackupSetList()


        Catch ex As Exception
            'Log the Error Here
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sFn & " : " & ex.Message)

        Finally
            ' The reader is closed and the connection released on both success and failure.
            If Not BsReader Is Nothing Then
                BsReader.Close()
                BsReader.Dispose()
            End If
            RDAL.CloseConnection()

        End Try

    End Sub

    ''' <summary>
    ''' Replaces the combo items with arrBackupSet in array order. When called from another thread,
    ''' it re-invokes itself on the form's thread first.
    ''' </summary>
    Private Sub PopulateBackupSetList()
        If Me.InvokeRequired Then
            Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf PopulateBackupSetList))
        Else
            Dim index As Integer = 0
            cmbBSName.Items.Clear()
            ' The text is cleared as well, so no set name stays selected after the refill.
            cmbBSName.Text = ""

            While (index < arrBackupSet.Length)

                cmbBSName.Items.Add(arrBackupSet(index).ToString())

                index += 1
            End While
        End If
    End Sub

End Class

End Namespace
