' Saves a backup set's schedule and file-type choices and fills the backup-set combo on the backup
' form. SaveSchedule reads the schedule controls into the shared ScheduleOptions object and
' inserts or updates the schedule row through RDAL. It then rebuilds the Windows scheduled task
' named "rb-" plus the set name and adds its triggers. SaveFileType writes each include or exclude
' file extension for RDAL.BUSetID. PopulateBackupSet and PopulateBackupSetList fill cmbBSName,
' either by binding to clsProperty.dtSetNames or by adding the items of arrBackupSet, and both
' move to the UI thread first.
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.IO
Imports RBackupDAL.DataTrans
Imports QuadaVio.QuadaVio

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

#Region "Declaration Section"


#End Region

#Region "Private Sub SaveSchedule"

    ''' <summary>
    ''' Both the create path and the edit path run through here, chosen by rbCreateBackupSet or
    ''' rbEditBackupSet. ScheduleOptions fields that are not set below, such as PurgeDays and
    ''' CompressionLevel, are passed on exactly as other code left them.
    ''' </summary>
    Private Sub SaveSchedule()

        'variable declaration

        Dim strFunName As String = "QuadaVio.SaveSchedule"
        Dim strQuery As String = ""
        ' Slot 0 holds "every", and slots 1 to 5 hold the first through fifth week of the month,
        ' each stored as 1 for checked or 0 for not.
        Dim int_Day(5) As Integer
        ' Slots 0 to 6 hold Sunday through Saturday as 1 or 0.
        Dim int_Week(6) As Integer
        Dim istatus As Integer
        Dim iRet As Integer
        Dim bWeekChecked As Boolean
        Dim mTime As String
        Dim nthDayWeek As String = ""
        Dim dayWeeks As String = ""
        Dim StringDays As String = ""
        Dim sWeeks As String = ""
        ' Builds the Windows task itself. The triggers and the user are added later through
        ' CreateTrigger and ChangeUser.
        Dim TS As New QuadaVio.TaskScheduler

        ' On any runtime error, control goes to L1, which logs one generic failure and leaves the
        ' sub, so later steps such as task creation do not run.
        On Error GoTo L1
        ' NETReady stays "0" unless the net-ready option is selected.
        ScheduleOptions.NETReady = "0"

        If chksuspend.Checked = True Then
            ScheduleOptions.bsuspend = "True"

        Else
            ScheduleOptions.bsuspend = "False"
        End If

        If rbDaily.Checked = True Then
            ' Frequency codes are 0 daily, 1 weekly, 2 monthly, 3 once only, 4 on demand and 5 net
            ' ready. If no option is checked, the previous value is kept.
            ScheduleOptions.Frequency = 0
        ElseIf rbWeekly.Checked = True Then
            ScheduleOptions.Frequency = 1
        ElseIf rbMonthly.Checked = True Then
            ScheduleOptions.Frequency = 2
        ElseIf rbOnceOnly.Checked = True Then
            ScheduleOptions.Frequency = 3
        ElseIf rbOnDemand.Checked = True Then
            ScheduleOptions.Frequency = 4
        ElseIf rbNetReady.Checked = True Then
            ScheduleOptions.Frequency = 5
            ' The first action in the list stores "10", and any other action stores "11".
            If cmbNetReadyAction.SelectedIndex = 0 Then
                ScheduleOptions.NETReady = "10"
            Else
                ScheduleOptions.NETReady = "11"
            End If
        End If

        ' A copy of the frequency code that picks the trigger path below. It is also passed to
        ' CreateTrigger as a string.
        istatus = ScheduleOptions.Frequency
        ScheduleOptions.StartDate = dtpStartDate.Value
        Dim dtStartDate As DateTime = dtpStartDate.Value

        If chkEvery.Checked = True Then
            int_Day(0) = 1
        Else
            int_Day(0) = 0
        End If

        If chkFirst.Checked = True Then
            int_Day(1) = 1
        Else
            int_Day(1) = 0
        End If

        If chkSecond.Checked = True Then
            int_Day(2) = 1
        Else
            int_Day(2) = 0
        End If

        If chkThird.Checked = True Then
            int_Day(3) = 1
        Else
            int_Day(3) = 0
        End If

        If chkFourth.Checked = True Then
            int_Day(4) = 1
        Else
            int_Day(4) = 0
        End If

        If chkFifth.Checked = True Then
            int_Day(5) = 1
        Else
            int_Day(5) = 0
        End If
        '___________________________________________________

        If chkSunday.Checked = True Then
            int_Week(0) = 1
        Else
            int_Week(0) = 0
        End If

        If chkMonday.Checked = True Then
            int_Week(1) = 1
        Else
            int_Week(1) = 0
        End If

        If chkTuesday.Checked = True Then
            int_Week(2) = 1
        Else
            int_Week(2) = 0
        End If

        If chkWednesday.Checked = True Then
            int_Week(3) = 1
        Else
            int_Week(3) = 0
        End If

        If chkThursday.Checked = True Then
            int_Week(4) = 1
        Else
            int_Week(4) = 0
        End If

        If chkFriday.Checked = True Then
            int_Week(5) = 1
        Else
            int_Week(5) = 0
        End If

        If chkSaturday.Checked = True Then
            int_Week(6) = 1
        Else
            int_Week(6) = 0
        End If

        ' mTime is read again by Hour and Minute when triggers are built, and it must hold a
        ' parseable time.
        mTime = Format(ddlStartTime.Text, "Medium Time")

        ScheduleOptions.StartTime = Format(ddlStartTime.Text, "Medium Time")
        ' The server time is always saved equal to the start time.
        ScheduleOptions.ServerTime = ScheduleOptions.StartTime


        If ddlAttemptWindow.Text = "Unlimited" Then
            ScheduleOptions.Window = 0
        Else
            ' Takes the first two characters and trims them, so "5 hours" gives 5 and "12 hours"
            ' gives 12. Text shorter than two characters throws and goes to L1.
            ScheduleOptions.Window = Convert.ToInt32(ddlAttemptWindow.Text.Substring(0, 2).Trim)
        End If

        ScheduleOptions.StoreMethod = 1

        ' Set Patch Info
        If rbBitbackup.Checked = True Then
            ' In bit backup, either a fixed patch count or a percentage threshold is stored, and
            ' the other is 0. Other backup types store PatchNumber 1.
            If rbRollForwardThreshold.Checked = True Then
                ScheduleOptions.PatchNumber = nudPatchNumber.Value
                ScheduleOptions.PatchThreshold = 0
            Else
                ScheduleOptions.PatchNumber = 0
                ' Drops the last character of the combo text, so "50%" becomes "50".
                ScheduleOptions.PatchThreshold = cmbPatchThreshold.Text.Substring(0, cmbPatchThreshold.Text.Length - 1)
            End If
        Else
            ScheduleOptions.PatchNumber = 1
            ScheduleOptions.PatchThreshold = 0
        End If

        ' Username and password are stored encrypted with clsBackup.sKey. A blank box leaves the
        ' earlier stored value unchanged. The system account stores both as empty.
        If Not chkSystem.Checked Then
            If txtUserName.Text <> "" Then
                ScheduleOptions.wUsername = cCrypto.stringEncrypt(txtUserName.Text, clsBackup.sKey)
            End If
            If txtPassword.Text <> "" Then
                ScheduleOptions.wPassword = cCrypto.stringEncrypt(txtPassword.Text, clsBackup.sKey)
            End If
        Else
            ScheduleOptions.wUsername = ""
            ScheduleOptions.wPassword = ""
        End If

        Dim drEncrypt As IDataReader = Nothing
        drEncrypt = RDAL.ExecReader("EncryptMethod", "Preferences", "")


        ' If the Preferences query returns several rows, the last one wins. If it returns none,
        ' EncryptionMethod keeps its earlier value.
        While drEncrypt.Read
            ScheduleOptions.EncryptionMethod = drEncrypt.Item("EncryptMethod")
        End While

        drEncrypt.Dispose()


        If Me.rbCreateBackupSet.Checked = True Then
            ' In create mode the ID is looked up from the trimmed set name, so the set must
            ' already exist under that name. In edit mode the ID comes from RDAL.BUSetID.
            glngDisplaySetID = RDAL.GetSetID(Trim(txtBSName.Text))
        ElseIf Me.rbEditBackupSet.Checked = True Then
            glngDisplaySetID = RDAL.BUSetID
        End If

        If Me.rbCreateBackupSet.Checked = True Then
            ' A new schedule is always saved with suspend "False", no matter what chksuspend says.
            RDAL.InsertSchedule(glngDisplaySetID, ScheduleOptions.Frequency, int_Day, int_Week,
                                    ScheduleOptions.StartDate, ScheduleOptions.StartTime, ScheduleOptions.ServerTime,
                                    ScheduleOptions.Window, ScheduleOptions.StoreMethod, ScheduleOptions.KeepLatestVersionOnline,
                                    ScheduleOptions.PurgeDays, ScheduleOptions.SessionQuota,
                                    ScheduleOptions.NumberOfBackupSetsToKeepOnline, ScheduleOptions.CompressionLevel,
                                    ScheduleOptions.EncryptionMethod, ScheduleOptions.PatchNumber,
                                    ScheduleOptions.PatchThreshold, ScheduleOptions.UseTaskScheduler,
                                    ScheduleOptions.wUsername, ScheduleOptions.wPassword,
                                    ScheduleOptions.PowerOptions, ScheduleOptions.FileSelection, ScheduleOptions.PurgeIfDeleted,
                                    ScheduleOptions.PatchMode, ScheduleOptions.LogoffOrShutDown, ScheduleOptions.NETReady, "False")

        ElseIf Me.rbEditBackupSet.Checked = True Then
            ' An update saves the suspend flag from chksuspend as the string "True" or "False".
            RDAL.UpdateSchedule(glngDisplaySetID, ScheduleOptions.Frequency, int_Day, int_Week,
                                ScheduleOptions.StartDate, ScheduleOptions.StartTime, ScheduleOptions.ServerTime,
                                ScheduleOptions.Window, ScheduleOptions.StoreMethod, ScheduleOptions.KeepLatestVersionOnline,
                                ScheduleOptions.PurgeDays, ScheduleOptions.SessionQuota,
                                ScheduleOptions.NumberOfBackupSetsToKeepOnline, ScheduleOptions.CompressionLevel,
                                ScheduleOptions.EncryptionMethod, ScheduleOptions.PatchNumber,
                                ScheduleOptions.PatchThreshold, ScheduleOptions.UseTaskScheduler,
                                ScheduleOptions.wUsername, ScheduleOptions.wPassword,
                                ScheduleOptions.PowerOptions, ScheduleOptions.FileSelection, ScheduleOptions.PurgeIfDeleted,
                                ScheduleOptions.PatchMode, ScheduleOptions.LogoffOrShutDown, ScheduleOptions.NETReady, ScheduleOptions.bsuspend)
        End If

        Call ChangeSetSch("True")

        Dim strBackupSetName As String

        If Me.rbCreateBackupSet.Checked Then
            strBackupSetName = Trim(Me.txtBSName.Text.Trim)
        Else
            strBackupSetName = Trim(Me.cmbBSName.Text.Trim)
        End If

        If rbOnDemand.Checked = False Then

            ' Every schedule except on demand gets a scheduled task that runs rbclient.exe from
            ' the application folder.
            TS.ApplicationExe = clsProperty.AppFolder & "\" & "rbclient.exe"

            Dim sTaskName As String = "rb-" & strBackupSetName
            ' Any task already named "rb-" plus the set name is deleted first, so the new one
            ' replaces it instead of clashing.
            If TaskStatus(sTaskName) Then
                Dim sTaskName2 As String = "rb-" & strBackupSetName
                deleteTask(sTaskName2)
            End If

            ' With the system account checked, the public strTaskUser and strTaskPass fields are
            ' cleared.
            If chkSystem.Checked = False Then
                ' Task credentials are the plain text from the boxes, not the encrypted copies
                ' saved above.
                strTaskUser = txtUserName.Text
                strTaskPass = txtPassword.Text
            Else
                strTaskUser = ""
                strTaskPass = ""
            End If
            TS.CreateWindowsTask(strBackupSetName, strTaskUser, strTaskPass, "001", 0, False)

            ' Codes 0 to 3 get triggers. Net ready (5) gets a task but no trigger here.
            If istatus < 4 Then
                ' Builds a seven-character mask with Sunday first. For example, Monday and Friday
                ' checked gives "0100010".
                For count As Integer = 0 To int_Week.Length - 1
                    If int_Week(count) <> 0 Then
                        dayWeeks = dayWeeks & "1"
                    Else
                        dayWeeks = dayWeeks & "0"
                    End If
                Next
                If istatus = 2 Then

                    ' Starts at slot 1, so "every" (slot 0) is not used for monthly triggers. Each
                    ' checked week of the month gets its own trigger.
                    For count As Integer = 1 To int_Day.Length - 1
                        If int_Day(count) <> 0 Then
                            nthDayWeek = nthDayWeek & "1"
                            bWeekChecked = True
                        Else
                            nthDayWeek = nthDayWeek & "0"
                        End If
                        If bWeekChecked Then
                            ' The flag string, whose last character is "1" for this week, goes
                            ' through padstr with the week number. For example, with only the
                            ' second week checked, "01" and count 2 give that trigger's weeks
                            ' value.
                            sWeeks = padstr(nthDayWeek, "0", count, True)
                            Dim sTaskName2 As String = "rb-" & strBackupSetName
                            iRet = CreateTrigger(sTaskName2, Hour(mTime), Minute(mTime), CStr(istatus), dayWeeks, sWeeks, Year(dtStartDate), Month(dtStartDate), dtStartDate.Day)
                            If iRet Then
                                ' A failed trigger is logged and the loop goes on to the next
                                ' week.
                                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strFunName & " : " & _
                                         "Error in assigning Schedules for the scheduled task")
                            End If
                            ' After each trigger, the flag string is rebuilt by padstr from an
                            ' empty string, so later weeks build on that instead of on earlier "1"
                            ' flags.
                            nthDayWeek = padstr("", "0", count, True)
                            bWeekChecked = False
                        End If
                    Next
                    ' Sets the task's user unless both the user and the password are empty, which
                    ' is the system-account case.
                    If Not (String.IsNullOrEmpty(strTaskUser) And String.IsNullOrEmpty(strTaskPass)) Then
                        Dim sTaskName2 As String = "rb-" & strBackupSetName
                        iRet = ChangeUser(sTaskName2, strTaskUser, strTaskPass, 1)
                    End If
                Else
                    Dim sTaskName2 As String = "rb-" & strBackupSetName
                    ' Daily, weekly and once-only schedules get a single trigger, with an empty
                    ' weeks string and the day mask.
                    iRet = CreateTrigger(sTaskName2, Hour(mTime), Minute(mTime), CStr(istatus), dayWeeks, nthDayWeek, Year(dtStartDate), Month(dtStartDate), dtStartDate.Day)

                    If Not (String.IsNullOrEmpty(strTaskUser) And String.IsNullOrEmpty(strTaskPass)) Then
                        Dim sTaskName3 As String = "rb-" & strBackupSetName
                        iRet = ChangeUser(sTaskName3, strTaskUser, strTaskPass, 1)
                    End If
                    ' If credentials were given, iRet holds the ChangeUser result here. Otherwise
                    ' it holds the CreateTrigger result.
                    If iRet Then
                        cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strFunName & " : " & _
                                "Failed To Create Scheduled Task")
                    End If
                End If
            End If
        Else

            ' On-demand sets keep no scheduled task, so any existing one is removed.
            Dim sTaskName As String = "rb-" & strBackupSetName
            If TaskStatus(sTaskName) Then
                Dim sTaskName2 As String = "rb-" & strBackupSetName
                deleteTask(sTaskName2)
            End If
        End If

L0:
        Exit Sub

L1:
        cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strFunName &
                        " : " & "Failed to create scheduled task")

        ' Clears the error state and exits through L0.
        Resume L0
        Resume
        RDAL.CloseConnection()
    End Sub

#End Region

#Region "Private Sub SaveFileType"

    ''' <summary>
    ''' Each item must be a clsFileTypes. One failing item stops the rest, and the exception message
    ''' is logged.
    ''' </summary>
    Private Sub SaveFileType(ByVal arrFileExt As ArrayList)

        'variable declaration 
        Dim strFunName As String = "QuadaVio.SaveFileType"

        Dim objFileSelection As RBackupDAL.FileSelection
        Dim clsFile As New clsFileTypes

        Try
            For Each clsFile In arrFileExt
                objFileSelection = New RBackupDAL.FileSelection
                If (clsFile.UserDefined = False) Then
                    ' Built-in extensions are recorded with the path "HKEY_CLASSES_ROOT", and
                    ' user-defined ones with "USER_TYPE".
                    objFileSelection.FilePath = "HKEY_CLASSES_ROOT"
                Else
                    objFileSelection.FilePath = "USER_TYPE"
                End If

                objFileSelection.FileExt = clsFile.FileTypeExt
                objFileSelection.FileName = clsFile.FileTypeName
                objFileSelection.IEStatus = clsFile.FileTypeStatus

                ' Rows are always written against RDAL.BUSetID, the set currently being edited.
                RDAL.IncludeExcludeFileExt(RDAL.BUSetID, objFileSelection.FilePath, objFileSelection.FileName, objFileSelection.FileExt, objFileSelection.IEStatus)
            Next


        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strFunName & " : " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Public Sub - PopulateBackupSet()"

    Public Sub PopulateBackupSet()

        ' call required procedures to populate backup set in combo

        If Me.InvokeRequired Then
            ' Re-runs itself on the UI thread, because the combo may only be changed from that
            ' thread.
            Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf PopulateBackupSet))
            Exit Sub
        End If

        Dim strFunName As String = "QuadaVio.PopulateBackupSet"

        Try

            ' This flag is cleared only when the list has at least one item. It stays True if the
            ' list is empty or if binding throws.
            bCmbBSName_Loading = True

            SetNamesTable = New DataTable
            SetNamesTable = clsProperty.dtSetNames

            With cmbBSName
                ' The combo shows each row's "Name" column and gives its "ID" column as the
                ' selected value.
                .DataSource = SetNamesTable
                .DisplayMember = "Name"
                .ValueMember = "ID"
            End With

            'this code is added to fix if user switches between two backup sets, then the first one is automatically selected.
            If cmbBSName.Items.Count >= 1 Then
                bCmbBSName_Loading = False
                ' The flag is cleared before selecting index 0, so this selection is not treated
                ' as part of loading. After every reload the first set is selected.
                cmbBSName.SelectedIndex = 0

                comboPosition = 0
            End If

        Catch ex As Exception
            ' write error to log file
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strFunName & " : " & ex.Message)
        End Try

        ' Set and raised even when binding failed, so anything waiting for InitCompleted is not
        ' left blocked.
        bBackupSetLoaded = True

        RaiseEvent InitCompleted()

    End Sub

#End Region

#Region "Private Sub PopulateBackupSetList"

    Private Sub PopulateBackupSetList()

        Try
            If Me.InvokeRequired Then
                ' Runs again on the UI thread and then leaves this call.
                Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf PopulateBackupSetList))
                Exit Sub
            End If

            Dim iCounter As Integer = 0
            ' Fills Items directly from arrBackupSet, each shown through ToString, instead of
            ' binding to a data source.
            Me.cmbBSName.Items.Clear()
            Me.cmbBSName.Text = ""

            While iCounter < arrBackupSet.Length
                Me.cmbBSName.Items.Add(arrBackupSet(iCounter).ToString)
                iCounter += 1
            End While

        Catch ex As Exception
            ' Errors are logged only when clsProperty.DLog is "True" or "DEV-SI". Otherwise they
            ' are dropped silently.
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in PopulateBackupSetList() method :: " & ex.Message)
        End Try

    End Sub

#End Region


End Class
