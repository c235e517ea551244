' Loads a saved backup set into the backup-set form: its schedule, its selected files and folders,
' and its auto-selected file types, and also builds an icon list from file extensions registered
' under HKEY_CLASSES_ROOT. Each loader asks RDAL for an IDataReader for RDAL.BUSetID and walks its
' rows. It pushes values into controls and into the form-level lists arrSelectedFilePath,
' arrFileTypes and arrFileTypes1, then closes the reader and calls RDAL.CloseConnection whether or
' not an error occurred. LoadAutoSelect skips rows already recorded in arrFileTypes1 by
' LoadFileSetExt. Overlay_AutoSelect_Types later reads arrFileTypes to mark lvFileTypes. Errors
' are logged and swallowed, not raised.
#Region " Imports "

Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data
Imports System.Data.SqlClient
Imports LogicNP.FolderViewControl
Imports System.IO

Imports Microsoft.Win32

#End Region

Namespace QuadaVio
    Partial Public Class frmBackupSet
        Inherits System.Windows.Forms.Form

        ''' <summary>
        ''' Applies the stored schedule of the current set to the form: the backup type radio, the
        ''' frequency radio with its day and week-of-month boxes, start time, attempt window, the
        ''' ScheduleOptions values, patch settings and Windows credentials.
        ''' </summary>
        Private Sub populateSchedule()

            ' Any runtime error after this point jumps to ErrHandler, which logs it, closes the
            ' reader and the connection, and leaves through CleanExit. The caller never sees the
            ' error, and any fields not yet applied keep their previous values.
            On Error GoTo ErrHandler

            Dim odbSched As IDataReader
            Dim sProcName As String = "QuadaVio.populateSchedule"
            Dim iBuType As Integer
            Dim iFrequency As Integer
            Dim bUName, bPassword As Boolean

            ' The reader keeps the data connection busy until it is closed after the loop, so
            ' every exit path must close it and call RDAL.CloseConnection.
            odbSched = RDAL.ExecSchedule(RDAL.BUSetID)

            While (odbSched.Read())

                ' Rows for other sets are ignored. If several rows match, each later row
                ' overwrites the controls set by the earlier one.
                If odbSched("SetNames.ID") = RDAL.BUSetID Then

                    iBuType = odbSched("BUType")
                    iFrequency = odbSched("Frequency")
                    ' BUType 1 to 4 select incremental, differential, full and bit backup. Any
                    ' other value leaves the radio buttons as they were.
                    Select Case iBuType
                        Case 1
                            rbIncremental.Checked = True
                        Case 2
                            rbDifferential.Checked = True
                        Case 3
                            rbFull.Checked = True
                        Case 4
                            rbBitbackup.Checked = True
                    End Select

                    ' Only OnceOnly (3) shows the start date label, format hint and text box.
                    ' Daily, Weekly, Monthly and OnDemand hide them, and an unknown frequency code
                    ' changes none of these controls.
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
                            ' ValidateOK runs here, before the day-of-week boxes below are loaded
                            ' from the row.
                            ValidateOK()

                        Case 2 'Monthly
                            ' Monthly turns off and disables chkEvery, then sets each
                            ' week-of-month box directly from its Boolean column. A DBNull in any
                            ' of the five columns cannot be converted to Boolean and sends control
                            ' to ErrHandler.
                            UncheckAll(False)
                            DisableAll(True, 1)
                            chkEvery.Checked = False
                            chkEvery.Enabled = False
                            rbMonthly.Checked = True
                            lblStartDate.Visible = False
                            lblDateFormat.Visible = False
                            txtStartDate.Visible = False

                            If odbSched("First") Then
                                chkFirst.Checked = True
                            Else
                                chkFirst.Checked = False
                            End If
                            If odbSched("Second") Then
                                chkSecond.Checked = True
                            Else
                                chkSecond.Checked = False
                            End If
                            If odbSched("Third") Then
                                chkThird.Checked = True
                            Else
                                chkThird.Checked = False
                            End If
                            If odbSched("Fourth") Then
                                chkFourth.Checked = True
                            Else
                                chkFourth.Checked = False
                            End If
                            If odbSched("Fifth") Then
                                chkFifth.Checked = True
                            Else
                                chkFifth.Checked = False
                            End If
                            ValidateOK()

                        Case 3 'OnceOnly
                            rbOnceOnly.Checked = True
                            lblStartDate.Visible = True
                            lblDateFormat.Visible = True
                            txtStartDate.Visible = True
                            ' SetDate is shown through VB's default string conversion of the
                            ' stored value, not through an explicit format.
                            txtStartDate.Text = odbSched("SetDate")
                            DisableAll(False, 1)

                        Case 4 'OnDemand
                            rbOnDemand.Checked = True
                            DisableAll(False, 1)
                            lblStartDate.Visible = False
                            lblDateFormat.Visible = False
                            txtStartDate.Visible = False

                    End Select

                    ' Day-of-week columns are applied only for Weekly (1) and Monthly (2). Each
                    ' set day calls enabledays before ticking its box, so enabledays runs once per
                    ' ticked day and not at all when no day is stored. Unset days are explicitly
                    ' unticked.
                    If iFrequency = 1 Or iFrequency = 2 Then
                        If odbSched("Sun") Then
                            enabledays()
                            chkSunday.Checked = True
                        Else
                            chkSunday.Checked = False
                        End If
                        If odbSched("Mon") Then
                            enabledays()
                            chkMonday.Checked = True
                        Else
                            chkMonday.Checked = False
                        End If
                        If odbSched("Tue") Then
                            enabledays()
                            chkTuesday.Checked = True
                        Else
                            chkTuesday.Checked = False
                        End If
                        If odbSched("Wed") Then
                            enabledays()
                            chkWednesday.Checked = True
                        Else
                            chkWednesday.Checked = False
                        End If
                        If odbSched("Thu") Then
                            enabledays()
                            chkThursday.Checked = True
                        Else
                            chkThursday.Checked = False
                        End If
                        If odbSched("Fri") Then
                            enabledays()
                            chkFriday.Checked = True
                        Else
                            chkFriday.Checked = False
                        End If
                        If odbSched("Sat") Then
                            enabledays()
                            chkSaturday.Checked = True
                        Else
                            chkSaturday.Checked = False
                        End If
                    End If

                    ' The "HH:mm" pattern gives a 24-hour time, so a stored StartTime of 2:30 PM
                    ' shows as "14:30".
                    ddlStartTime.Text = Format(odbSched("StartTime"), "HH:mm")

                    ' A Window of 0 means no limit. Any other value is shown in hours, for example
                    ' 4 becomes "4 Hour".
                    If odbSched("Window") = 0 Then
                        ddlAttemptWindow.Text = "Unlimited"
                    Else
                        ddlAttemptWindow.Text = (odbSched("Window") & " Hour")
                    End If


                    ' Each optional option column is copied into ScheduleOptions only when it is
                    ' not DBNull. A null column leaves whatever value ScheduleOptions already
                    ' held.
                    If Not IsDBNull(odbSched("CompLevel")) Then
                        ScheduleOptions.CompressionLevel = odbSched("CompLevel")
                    End If

                    If Not IsDBNull(odbSched("SchedulerFlags")) Then
                        ScheduleOptions.PowerOptions = odbSched("SchedulerFlags")
                    End If

                    If Not IsDBNull(odbSched("PurgeDeleted")) Then
                        ScheduleOptions.PurgeIfDeleted = odbSched("PurgeDeleted")
                    End If

                    If Not IsDBNull(odbSched("SizeLimit")) Then
                        ScheduleOptions.SessionQuota = odbSched("SizeLimit")
                    End If

                    If Not IsDBNull(odbSched("Permanent")) Then
                        ScheduleOptions.KeepLatestVersionOnline = odbSched("Permanent")
                    End If

                    If Not IsDBNull(odbSched("FileSelection")) Then
                        ScheduleOptions.FileSelection = odbSched("FileSelection")
                    End If

                    If Not IsDBNull(odbSched("SetsOnServer")) Then
                        ScheduleOptions.NumberOfBackupSetsToKeepOnline = odbSched("SetsOnServer")
                    End If

                    If Not IsDBNull(odbSched("PurgeDays")) Then
                        ScheduleOptions.PurgeDays = odbSched("PurgeDays")
                    End If

                    If Not IsDBNull(odbSched("ShutDown")) Then
                        ScheduleOptions.LogoffOrShutDown = odbSched("ShutDown")
                    End If

                    If Not IsDBNull(odbSched("StoreMethod")) Then
                        ScheduleOptions.StoreMethod = odbSched("StoreMethod")
                    End If

                    If Not IsDBNull(odbSched("EncryptMethod")) Then
                        ScheduleOptions.EncryptionMethod = odbSched("EncryptMethod")
                    End If

                    If Not IsDBNull(odbSched("PatchNumber")) Then
                        ' NumericUpDown.Value throws when the number falls outside the control's
                        ' Minimum and Maximum. That sends control to ErrHandler and skips the
                        ' threshold and credential fields below.
                        nudPatchNumber.Value = CInt(odbSched("PatchNumber"))
                    End If
                    If Not IsDBNull(odbSched("PatchThreshold")) Then
                        ' The stored threshold is shown with a percent sign, so 20 becomes "20%".
                        cmbPatchThreshold.Text = (odbSched("PatchThreshold") & "%")
                    End If

                    ' Both flags start True and are cleared only when a non-empty stored user name
                    ' or password is decrypted. chkSystem is ticked and btnFinish enabled only
                    ' when neither credential is stored; otherwise chkSystem keeps its current
                    ' state.
                    bUName = True
                    bPassword = True
                    'LOAD XP CREDENTIALS
                    If Not IsDBNull(odbSched("WindowsUserName")) Then
                        If odbSched("WindowsUserName") <> "" Then
                            ' Stored credentials are decrypted with clsBackup.sKey. A decryption
                            ' failure goes to ErrHandler and leaves the rest of the credential
                            ' handling undone.
                            txtUserName.Text = cCrypto.stringDecrypt(odbSched("WindowsUserName"), clsBackup.sKey)
                            bUName = False
                        End If
                    End If
                    If Not IsDBNull(odbSched("WindowsPassword")) Then
                        If odbSched("WindowsPassword") <> "" Then
                            txtPassword.Text = cCrypto.stringDecrypt(odbSched("WindowsPassword"), clsBackup.sKey)
                            bPassword = False
                        End If
                    End If
                    If bUName And bPassword Then
                        chkSystem.Checked = True
                        btnFinish.Enabled = True
                    End If
                End If


            End While

            'Close DataReader
            odbSched.Close()
            odbSched.Dispose()
            ' Closing the connection after the reader matches the cleanup in ErrHandler, so both
            ' exits release it.
            RDAL.CloseConnection()

CleanExit:
            Exit Sub

ErrHandler:
            ' Err.Description carries the message of the error that triggered the jump here.
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sProcName & " : " & Err.Description)
            If Not IsNothing(odbSched) Then
                odbSched.Close()
                odbSched.Dispose()
            End If
            RDAL.CloseConnection()
            ' Resume CleanExit clears the pending error and leaves the Sub normally.
            Resume CleanExit
            Resume
        End Sub

#Region " Populate Backupset "

        ''' <summary>
        ''' Rebuilds arrSelectedFilePath from the stored file selections of the current set and
        ''' marks each path in folderView with an include or exclude icon and bolding. Paths that no
        ''' longer exist on disk are dropped without notice.
        ''' </summary>
        Private Sub LoadBackupSet()
            Dim odbSet As IDataReader
            Dim iStatus As Integer
            Dim selectedFilepath As RBackupDAL.FileSelection
            Dim targetDirInfo As DirectoryInfo
            Dim targetFileInfo As FileInfo
            Dim index As Integer
            Dim node As FOVTreeNode
            Dim strFilePath As String
            Dim sProcName As String = "QuadaVio.LoadBackupSet"

            ' Starting at Nothing lets the Finally block tell whether ExecBackupSet returned a
            ' reader before an exception.
            odbSet = Nothing

            Try
                arrSelectedFilePath.Clear()

                odbSet = RDAL.ExecBackupSet(RDAL.BUSetID)

                While (odbSet.Read())

                    selectedFilepath = New RBackupDAL.FileSelection

                    ' A "DISKDRIVE" row stores the whole path in FileName. Otherwise FilePath and
                    ' FileName are joined with one backslash: "C:\Data" plus "a.txt" gives
                    ' "C:\Data\a.txt", while "C:\" plus "a.txt" gives "C:\a.txt".
                    If odbSet("FilePath") = "DISKDRIVE" Then
                        strFilePath = odbSet("FileName")
                    Else
                        If Microsoft.VisualBasic.Right(odbSet("FilePath"), 1) <> "\" Then
                            strFilePath = odbSet("FilePath") & "\" & odbSet("FileName")
                        Else
                            strFilePath = odbSet("FilePath") & odbSet("FileName")
                        End If
                    End If

                    ' A stored entry may be a folder or a file, so it is checked both ways. It is
                    ' kept if either exists.
                    targetDirInfo = New System.IO.DirectoryInfo(strFilePath)
                    targetFileInfo = New System.IO.FileInfo(strFilePath)

                    If targetDirInfo.Exists = False And targetFileInfo.Exists = False Then

                    Else
                        ' The stored status is mapped to the tree's status: stored 2 becomes 1,
                        ' and any other value becomes 2. LoadFileSetExt uses the same mapping.
                        If Int(odbSet("Status")) = 2 Then
                            iStatus = 1
                        Else
                            iStatus = 2
                        End If

                        ' InStr returns a nonzero position on a match, which VB treats as True.
                        ' Any path containing "pagefile.sys" (case-sensitive) is left out of the
                        ' tree but is still added to arrSelectedFilePath below.
                        If InStr(strFilePath, "pagefile.sys") Then
                            'Skip
                        Else
                            'Select in FolderView
                            folderView.GetNodeFromID(clsBackup.RootNode).Selected = True
                            node = folderView.SelectedNode
                            ' The root node is selected first, then the stored path is selected.
                            ' The node read back from SelectedNode is the one whose icon and bold
                            ' state change, and bolding also propagates to its parents through
                            ' boldParent.
                            folderView.SelectNode(strFilePath, True)
                            node = folderView.SelectedNode
                            changeIcon(node, iStatus)
                            If iStatus = 1 Or iStatus = 2 Then
                                node.Bold = True
                                boldParent(node, True, False)
                            Else
                                node.Bold = False
                                boldParent(node, False, False)
                            End If
                            'Sync Backup Source
                            SyncBackupSource(strFilePath, iStatus)
                        End If

                        With selectedFilepath
                            .FilePath = strFilePath
                            .IEStatus = iStatus
                        End With
                        'Check to avoid duplicate entry
                        index = getArrayIndex(selectedFilepath, arrSelectedFilePath)
                        If index >= 0 Then
                            arrSelectedFilePath.RemoveAt(index)
                        End If
                        'Populate array
                        arrSelectedFilePath.Add(selectedFilepath)
                    End If
                End While

            Catch ex As Exception
                ' An exception stops reading the remaining rows. Entries added before it stay in
                ' arrSelectedFilePath and remain marked in the tree.
                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sProcName & " : " & ex.Message)

            Finally
                If Not IsNothing(odbSet) Then
                    odbSet.Close()
                    odbSet.Dispose()
                End If
                RDAL.CloseConnection()
            End Try
        End Sub
#End Region

#Region " Populate AutoSelect "
        ''' <summary>
        ''' Rebuilds arrFileTypes and the included and excluded extension labels from the stored
        ''' auto-select rows, adds user-defined types to lvUserTypes, and turns auto-select on. Rows
        ''' already recorded in arrFileTypes1 are skipped.
        ''' </summary>
        Private Sub LoadAutoSelect()
            Dim odbSet As IDataReader
            Dim filetypes As clsFileTypes
            Dim i As Integer
            Dim index, index1 As Integer
            Dim item As ListViewItem
            Dim sFTypeName As String
            Dim sProcName As String = "QuadaVio.LoadAutoSelect"

            odbSet = Nothing

            Try
                odbSet = RDAL.ExecAutoSelect(RDAL.BUSetID)

                ' chkAutoSelect is ticked and both labels are cleared before any row is read, so a
                ' set with no rows still ends with auto-select on and empty labels.
                chkAutoSelect.Checked = True
                lblFTypeIncluded.Text = ""
                lblFTypeExcluded.Text = ""
                arrFileTypes.Clear()

                While (odbSet.Read())
                    filetypes = New clsFileTypes
                    With filetypes
                        .FileTypeName = odbSet("FileName")
                        .FileTypeExt = odbSet("FileExt")
                        .FileTypeStatus = odbSet("Status")
                        ' Rows whose FilePath is "HKEY_CLASSES_ROOT" are registered types
                        ' (UserDefined False). Any other path marks a user-defined type.
                        If odbSet("FilePath") = "HKEY_CLASSES_ROOT" Then
                            .UserDefined = False
                        Else
                            .UserDefined = True
                        End If
                    End With
                    'Checking for duplicate entry
                    index = getTypeIndex(filetypes, arrFileTypes1)
                    If index = -1 Then
                        i = 0
                        ' Status 2 appends the extension to the included label and status 1 to the
                        ' excluded label, comma-separated. For example, ".doc" then ".xls" with
                        ' status 2 give ".doc, .xls". Any other status appears in neither label.
                        If odbSet("Status") = 2 Then
                            If lblFTypeIncluded.Text = "" Then
                                lblFTypeIncluded.Text = odbSet("FileExt")
                            Else
                                lblFTypeIncluded.Text = lblFTypeIncluded.Text & ", " & odbSet("FileExt")
                            End If
                        ElseIf odbSet("Status") = 1 Then
                            If lblFTypeExcluded.Text = "" Then
                                lblFTypeExcluded.Text = odbSet("FileExt")
                            Else
                                lblFTypeExcluded.Text = lblFTypeExcluded.Text & ", " & odbSet("FileExt")
                            End If
                        End If
                        ' Registered types only set bOverlayFileType. A user-defined type becomes
                        ' a row in lvUserTypes with image 1 for include or image 2 for exclude and
                        ' its extension as a sub-item. Other statuses add no row.
                        If odbSet("FilePath") = "HKEY_CLASSES_ROOT" Then
                            bOverlayFileType = True
                        Else
                            sFTypeName = odbSet("FileName")
                            item = Nothing
                            If odbSet("Status") = 2 Then
                                item = New ListViewItem(sFTypeName, 1)
                            ElseIf odbSet("Status") = 1 Then
                                item = New ListViewItem(sFTypeName, 2)
                            End If
                            If Not IsNothing(item) Then
                                item.SubItems.Add(odbSet("FileExt"))
                                lvUserTypes.Items.Add(item)
                            End If
                        End If

                        ' As in LoadBackupSet, an existing match is replaced, so each type appears
                        ' once in arrFileTypes and holds the last row's values.
                        index1 = getTypeIndex(filetypes, arrFileTypes)
                        'Fix duplicate entry
                        If index1 >= 0 Then
                            arrFileTypes.RemoveAt(index1)
                        End If
                        arrFileTypes.Add(filetypes)
                    End If
                End While

                If chkAutoSelect.Checked Then
                    EnableAutoSelect(True)
                End If

            Catch ex As Exception
                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sProcName & " : " & ex.Message)

            Finally
                If Not IsNothing(odbSet) Then
                    odbSet.Close()
                    odbSet.Dispose()
                End If
                RDAL.CloseConnection()
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Sets the include or exclude icon in lvFileTypes for each registered (not user-defined)
        ''' type in arrFileTypes. When called off the UI thread it re-invokes itself there, and
        ''' Invoke blocks the caller until the update finishes.
        ''' </summary>
        Private Sub Overlay_AutoSelect_Types()
            'Used here to overlay existing Autoselect file types in [SET_FILE_TYPE]
            'against file types that exist in [FILE_SET_EXT] table. 
            'Until set expansion function is implemented, auto selection in
            'FileSet class does not occur, thus an additional function like this
            'is required to include the auto selected file fype extensions when a
            'quadavio agent is removed and re-added.
            Dim sProcName As String = "QuadaVio.Overlay_AutoSelect_Types"
            ' The new instance is replaced by the For Each loop variable on the first pass.
            Dim filetype As New clsFileTypes
            Dim index As Integer

            If Me.InvokeRequired = True Then
                'MUST BE CALLED AS A DELEGATE, NO CONFLICT MUST OCCUR
                Me.Invoke(New MethodInvoker(AddressOf Overlay_AutoSelect_Types))
            Else
                Try
                    For Each filetype In arrFileTypes
                        index = 0
                        If Not filetype.UserDefined Then
                            'Autoselect has status of include = 2
                            index = GetLVItemIndex(filetype.FileTypeExt, lvFileTypes)
                            If filetype.FileTypeStatus = 2 Then
                                lvFileTypes.Items(index).ImageIndex = iIconIndex
                            ElseIf filetype.FileTypeStatus = 1 Then
                                lvFileTypes.Items(index).ImageIndex = eIconIndex
                            End If
                        End If
                    Next
                Catch ex As Exception
                    cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sProcName & " : " & ex.Message)
                End Try
            End If

        End Sub


#Region " Load File Set Extensions"
        ''' <summary>
        ''' From the same auto-select rows, takes each registered type whose extension belongs to an
        ''' entry in arrFileSet. It ticks or unticks the matching file-set row in lvFileSet and
        ''' records the type in arrFileTypes1, which LoadAutoSelect then uses to skip those rows.
        ''' </summary>
        Private Sub LoadFileSetExt()
            Dim odbSet As IDataReader
            Dim iStatus As Integer
            Dim index As Integer
            Dim item As ListViewItem
            Dim filetypes As clsFileTypes
            Dim sFileSetName As String = ""
            Dim bExist As Boolean
            Dim filesetExt As FileSet
            Dim sProcName As String = "QuadaVio.LoadFileSetExt"

            odbSet = Nothing

            Try
                odbSet = RDAL.ExecAutoSelect(RDAL.BUSetID)

                ' Only arrFileTypes1 is reset; the check states already in lvFileSet are changed
                ' only for sets that appear in the rows.
                arrFileTypes1.Clear()

                While (odbSet.Read())
                    ' Stored status 2 maps to 1, which ticks the file-set row; anything else
                    ' leaves it unticked.
                    If odbSet("Status") = 2 Then
                        iStatus = 1
                    Else
                        iStatus = 2
                    End If
                    If odbSet("FilePath") = "HKEY_CLASSES_ROOT" Then
                        filesetExt = New FileSet
                        bExist = False
                        ' The first FileSet whose extension equals the row's extension supplies
                        ' the set name. If several stored extensions belong to one set, the last
                        ' row processed decides that set's check state.
                        For Each filesetExt In arrFileSet
                            If filesetExt.FileSetExt = odbSet("FileExt") Then
                                bExist = True
                                sFileSetName = filesetExt.FileSetName
                                Exit For
                            End If
                        Next
                        If bExist = True Then
                            ' Every lvFileSet row whose text equals the set name is updated, not
                            ' just the first.
                            For Each item In lvFileSet.Items
                                If item.Text = sFileSetName Then
                                    If iStatus = 1 Then
                                        item.Checked = True
                                    Else
                                        item.Checked = False
                                    End If
                                End If
                            Next
                            filetypes = New clsFileTypes
                            With filetypes
                                .FileTypeName = odbSet("FileName")
                                .FileTypeExt = odbSet("FileExt")
                                .FileTypeStatus = odbSet("Status")
                                If odbSet("FilePath") = "HKEY_CLASSES_ROOT" Then
                                    .UserDefined = False
                                Else
                                    .UserDefined = True
                                End If
                            End With
                            ' Replacing an existing match keeps one entry per type in
                            ' arrFileTypes1, holding the last row's values.
                            index = getTypeIndex(filetypes, arrFileTypes1)
                            'Fix duplicate entry
                            If index >= 0 Then
                                arrFileTypes1.RemoveAt(index)
                            End If
                            arrFileTypes1.Add(filetypes)
                        End If
                    End If
                End While

            Catch ex As Exception
                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sProcName & " : " & ex.Message)

            Finally
                If Not IsNothing(odbSet) Then
                    odbSet.Close()
                    odbSet.Dispose()
                End If
                RDAL.CloseConnection()
            End Try
        End Sub
#End Region

#Region " Get Registered File Type "
        ''' <summary>
        ''' Lists every subkey of HKEY_CLASSES_ROOT into arrRegFileType. For each name starting with
        ''' "." whose default value is not blank, it loads the large default icon and appends it to
        ''' imgIconList, then calls AddImgIconList1 once after the scan.
        ''' </summary>
        Private Sub SetFileIcons()
            Dim sProcName As String = "frmBackupSet.SetFileIcons"
            Dim index As Integer
            Dim key, agentkey As Microsoft.Win32.RegistryKey

            Try
                key = Registry.ClassesRoot
                arrRegFileType = key.GetSubKeyNames

                For index = 0 To arrRegFileType.Length - 1
                    If Microsoft.VisualBasic.Left(arrRegFileType(index), 1) = "." Then
                        agentkey = Registry.ClassesRoot.OpenSubKey(arrRegFileType(index), False)
                        ' GetValue(Nothing) reads the key's default value. Trim turns a missing
                        ' value into "", so extensions without a default value are skipped.
                        If Trim(agentkey.GetValue(Nothing)) <> "" Then
                            ' fIcon is a form-level field, and AddImgIconList reads it, so it must
                            ' hold the current icon when that call is made.
                            fIcon = clsFileIcon.GetDefaultIcon(arrRegFileType(index), clsFileIcon.IconSize.LargeIcon, "")
                            If Not IsNothing(fIcon) Then
                                AddImgIconList()
                            End If
                            ' nIndex counts every qualifying extension even when no icon was
                            ' returned, so it can exceed the number of images added.
                            nIndex += 1
                        End If
                        agentkey.Close()
                    End If
                Next
                AddImgIconList1()

            Catch ex As Exception
                ' An exception ends the scan. Icons already added stay in imgIconList, and
                ' AddImgIconList1 is not called.
                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, sProcName & " : " & ex.Message)
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' Adds the current fIcon to imgIconList on the UI thread. Invoke waits for the add to
        ''' finish, so SetFileIcons cannot replace fIcon before it is used.
        ''' </summary>
        Private Sub AddImgIconList()
            If Me.InvokeRequired = True Then
                Me.Invoke(New MethodInvoker(AddressOf AddImgIconList))
            Else
                imgIconList.Images.Add(fIcon)
            End If
        End Sub
    End Class

End Namespace
