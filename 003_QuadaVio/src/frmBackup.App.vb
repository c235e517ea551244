' Manages the backup-set page of the backup form. It keeps the set name limited to letters, digits
' and spaces and checks it against the database. It turns file-set checkboxes into backup-source
' folder selections or saved file-type entries, and deletes a set together with its scheduled
' task, desktop shortcut and database rows. It also reloads all panes when another set is picked,
' and starts a backup by launching rbclient.exe on a worker thread. The handlers share form-level
' flags (isFolderViewChecked, bUserDefined, bAutoSelect, bHasChanged, isBackupSetVerfied,
' bBSLoaded) and the current set held in RDAL.BUSetName and RDAL.BUSetID, which LoadSettings sets
' before any per-set loader runs.
Imports RBackupDAL.DataAccess
Imports QuadaVio.QuadaVio
Imports System.IO
Imports System.Threading
Imports System.IO.IsolatedStorage
Imports RBSysLibNet82
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports Spinner
Imports LogicNP.FolderViewControl
Imports Microsoft.Win32
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Permissions
Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

#Region "Declares"

#End Region

#Region "User-Defined Functions"
    ' Check Whether AD is free and usable
    Function isActiveDirectoryInstalled() As Boolean
        ' Returns True once GetCurrentForest resolves a forest and False when it raises either of
        ' the two caught Active Directory exceptions, as it does on a machine with no reachable
        ' domain; any other exception type is not caught and reaches the caller.
        Try
            Dim d As System.DirectoryServices.ActiveDirectory.Forest
            d = System.DirectoryServices.ActiveDirectory.Forest.GetCurrentForest
            Return True
        Catch ex As System.DirectoryServices.ActiveDirectory.ActiveDirectoryOperationException
            Return False
        Catch ex As System.DirectoryServices.ActiveDirectory.ActiveDirectoryObjectNotFoundException
            Return False
        End Try
    End Function
#End Region

#Region "Subroutine Section"

#Region " txtBSName"

    Private Sub txtBSName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtBSName.KeyPress
        ' Typed characters are filtered by code: backspace (8), Enter (13) and space (32) pass
        ' untouched, as do A–Z (65–90), a–z (97–122) and 0–9 (48–57); anything else, for example
        ' '-' (45) or '_' (95), sets Handled so the TextBox drops the key.
        Dim asciiCode As Integer = Asc(e.KeyChar)
        If Not (asciiCode = 8 Or asciiCode = 13 Or asciiCode = 32) Then
            'if it's not a backspace, enter, chr(13) or a space
            If ((asciiCode >= 65 And asciiCode <= 90) _
                                Or (asciiCode >= 97 And asciiCode <= 122) _
                                Or (asciiCode >= 48 And asciiCode <= 57)) = False Then
                e.Handled = True
            Else
                e.Handled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any edit clears isBackupSetVerfied so the next LostFocus checks the name against the
    ''' database again; an empty box hides the Next panel and clears bHasChanged.
    ''' </summary>
    Private Sub txtBSName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBSName.TextChanged
        Try
            isBackupSetVerfied = False
            If txtBSName.Text.Length = 0 Then
                pnlNext.Visible = False
                bHasChanged = False
            Else
                pnlNext.Visible = True
                bHasChanged = True
            End If
        Catch ex As Exception
            ' The failure is written to the log only when debug logging is on, i.e. DLog is "True"
            ' or "DEV-SI"; otherwise it is swallowed.
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in txtBSName_TextChanged() method :: " & ex.Message)
            End If
        End Try
    End Sub
#End Region

#Region " FileSet"
    Private Sub lvFileSet_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvFileSet.Enter
        ' Clearing the flag on entry means that clicks the user makes in the list are always
        ' processed by lvFileSet_ItemCheck.
        isFolderViewChecked = False
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the check state changes, so e.CurrentValue holds the old state:
    ''' Unchecked here means the item is being checked now, and Checked means it is being unchecked.
    ''' </summary>
    Private Sub lvFileSet_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lvFileSet.ItemCheck
        Const moduleName As String = "QuadaVio." & "lvFileSet_ItemCheck"
        ' When isFolderViewChecked is set, exactly one ItemCheck is ignored and the flag is reset,
        ' so a check applied while syncing from the folder view does not re-run the selection
        ' logic.
        If Not isFolderViewChecked Then
            Dim objFileExt As New FileSet
            Try
                System.Threading.Thread.Sleep(50)
                ' The user-defined row only toggles the Auto Select button and the
                ' bUserDefined/bAutoSelect flags; it touches no paths or file types, hence the
                ' early exit.
                If Me.lvFileSet.Items(e.Index).Text.ToLower = "user-defined file set*" Then
                    If e.CurrentValue = CheckState.Unchecked Then
                        btnAutoSelect.Visible = True
                        bUserDefined = True
                        bAutoSelect = True
                    Else
                        btnAutoSelect.Visible = False
                        bUserDefined = False
                        bAutoSelect = False
                    End If
                    Exit Sub
                Else
                    ' Each FileSet entry is either a folder path, sent to SelectBackupSource with
                    ' mode 1 when checking and 3 when unchecking, or an extension entry whose path
                    ' is "HKEY_CLASSES_ROOT", turned into a file-type record.
                    Dim FileSets As ArrayList = GetFileSet(Me.lvFileSet.Items(e.Index).Text)
                    clsBackup.bSelectFileSet = True
                    Dim fileType As clsFileTypes
                    If e.CurrentValue = CheckState.Unchecked Then
                        For Each objFileExt In FileSets
                            If Not objFileExt.FileSetPath = "HKEY_CLASSES_ROOT" Then
                                clsBackup.SyncBackupSource = False
                                SelectBackupSource(objFileExt.FileSetPath.ToString, 1)
                            Else
                                fileType = New clsFileTypes
                                With fileType
                                    .FileTypeName = clsFileIcon.GetFileDescription(objFileExt.FileSetExt)
                                    .FileTypeExt = objFileExt.FileSetExt
                                    .FileTypeStatus = FileTypeStatus.Include
                                    .UserDefined = False
                                End With
                                ' Remove Selected File Type From the File Type lists, if Found
                                Dim uType_index As Integer
                                Dim bRemovedSet As Boolean = False
                                ' Any existing record for the same type is removed from both
                                ' arrFileTypes1 and arrFileTypes before the new record is added to
                                ' arrFileTypes1, so the extension ends up listed once, in
                                ' arrFileTypes1 only.
                                uType_index = getTypeIndex(fileType, arrFileTypes1)
                                If uType_index >= 0 Then
                                    arrFileTypes1.RemoveAt(uType_index)
                                    bRemovedSet = True
                                End If

                                uType_index = getTypeIndex(fileType, Me.arrFileTypes)
                                If uType_index >= 0 Then
                                    arrFileTypes.RemoveAt(uType_index)
                                    bRemovedSet = True
                                End If
                                arrFileTypes1.Add(fileType)
                                Me.bAutoSelect = True
                                CheckFileType(1)
                                'System file Type definition 
                                If bUserDefined Then
                                    SaveFileType(arrFileTypes)
                                End If
                                SaveFileType(Me.arrFileTypes1)
                            End If
                        Next objFileExt
                    ElseIf e.CurrentValue = CheckState.Checked Then
                        For Each objFileExt In FileSets
                            If Not objFileExt.FileSetPath = "HKEY_CLASSES_ROOT" Then
                                clsBackup.SyncBackupSource = False
                                SelectBackupSource(objFileExt.FileSetPath.ToString, 3)
                            Else
                                fileType = New clsFileTypes
                                With fileType
                                    .FileTypeName = clsFileIcon.GetFileDescription(objFileExt.FileSetExt)
                                    .FileTypeExt = objFileExt.FileSetExt
                                    ' On uncheck the record carries status 3 in place of Include,
                                    ' and it is still added to arrFileTypes1 so the saved list
                                    ' records the new status.
                                    .FileTypeStatus = 3
                                    .UserDefined = False
                                End With
                                Dim uType_index As Integer
                                Dim bAddSet As Boolean = False
                                uType_index = getTypeIndex(fileType, arrFileTypes1)
                                If uType_index >= 0 Then
                                    arrFileTypes1.RemoveAt(uType_index)
                                    bAddSet = True
                                End If
                                uType_index = getTypeIndex(fileType, Me.arrFileTypes)
                                If uType_index >= 0 Then
                                    arrFileTypes.RemoveAt(uType_index)
                                    bAddSet = True
                                End If

                                arrFileTypes1.Add(fileType)
                                'System file Type definition
                                If bUserDefined Then
                                    SaveFileType(Me.arrFileTypes)
                                End If
                                SaveFileType(Me.arrFileTypes1)

                                CheckFileType(1)
                            End If
                        Next
                    End If
                    ' After the loop objFileExt holds the last entry of the set, or the empty
                    ' FileSet created above when the set had no entries, so this refresh runs only
                    ' when the last entry is an extension entry.
                    If objFileExt.FileSetPath = "HKEY_CLASSES_ROOT" Then
                        Dim strItem As String
                        ' Each remembered node path is selected again in the folder view, and
                        ' expanded nodes get their extension selection and overlays reapplied to
                        ' match the changed type lists.
                        For Each strItem In ChildNodePath
                            folderView.SelectNode(strItem, True)
                            If folderView.SelectedNode.Expanded Then
                                Dim myNode As FOVTreeNode = folderView.SelectedNode
                                SelectFileSetExt(myNode, Nothing)
                                OverlayFileSet(myNode, Nothing)
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' Errors are logged and not rethrown, so a failed check leaves whatever changes
                ' were made before the exception in place.
                cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & moduleName & " : " & ex.Message)
            End Try
        Else
            isFolderViewChecked = False
        End If

    End Sub

#End Region

#Region " Set Name"

    ''' <summary>
    ''' Runs only while the name is unverified and non-blank. GetSetID returns a non-zero ID for a
    ''' name already in use, which shows the duplicate message and hides Next; otherwise the header
    ''' shows the new name. The verified flag is not set here, so every later focus loss checks
    ''' again.
    ''' </summary>
    Private Sub txtBSName_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBSName.LostFocus
        If Not isBackupSetVerfied Then
            If Trim(Me.txtBSName.Text) = "" Then Exit Sub
            Dim isNameExist As Integer = 0
            isNameExist = RDAL.GetSetID(Trim(Me.txtBSName.Text))
            If isNameExist <> 0 Then

                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSetAlreadyExistMsg", "Backup Set Name Already Exist, Duplicates Not Allowed"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                pnlNext.Visible = False
            Else
                Me.lblHBSName.Text = sBackupSet & " - " & Me.txtBSName.Text
            End If
        End If
    End Sub

    Private Sub btnBSDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBSDelete.Click
        Const moduleName As String = "QuadaVio." & "btnBSDelete_Click"
        ' A set ID of 0 means no set is loaded, so there is nothing to delete.
        If Me.RDAL.BUSetID = 0 Then Exit Sub ' If BU_ID is 0 , Exit !!!
        Dim msg As String
        Dim BSName As String
        Try
            Dim btn(0) As String
            ' The last remaining set cannot be deleted; the user must add another first.
            If Me.RDAL.GetSetCount = 1 Then ' If Backupset Count is 1 , Error !!!
                btn(0) = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnOk", "Ok")
                ' PatchMsgBox receives one caption per button of the following MsgBox: one for the
                ' OK box here, two for Yes/No after the ReDim below.
                UniMsgBox.PatchMsgBox(btn)
                MsgBox(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "LastBackupSetDeleteMsg", "You cannot delete the last Backup Set. Please add a new Backup Set before deleting this one."), MsgBoxStyle.Information, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"))
                Exit Sub
            End If


            msg = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "DeleteBackupSetMsg", "Are you sure you want to delete this backup set") & " - " & Me.cmbBSName.Text & " ?" & vbCrLf
            msg += GetLanguageValues(strLangPath.ToString, "SimpleInterface", "DeleteBackupSetMsg1", "Deleting the backup set will NOT delete files for this backup set on the backup server.") & vbCrLf
            msg += GetLanguageValues(strLangPath.ToString, "SimpleInterface", "DeleteBackupSetMsg2", "Use the 'Advanced Interface' to delete the backup set if you wish to delete the files stored on the backup server.") & vbCrLf
            msg += GetLanguageValues(strLangPath.ToString, "SimpleInterface", "DeleteBackupSetMsg3", "Select 'Yes' to proceed. 'No' to cancel.") & vbCrLf
            ReDim btn(1)
            btn(0) = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnYes", "Yes")
            btn(1) = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnNo", "No")
            UniMsgBox.PatchMsgBox(btn)
            Dim Result As MsgBoxResult = MsgBox(msg, MsgBoxStyle.Question + MsgBoxStyle.YesNo, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"))

            If Result = MsgBoxResult.Yes Then
                BSName = Me.cmbBSName.Text

                '-- Check the BackupJob is running or not
                Dim status As Integer
                Dim TaskName As String

                ' The scheduled task is named "rb-" plus the trimmed set name, e.g. set "Docs "
                ' gives "rb-Docs"; a non-zero TaskStatus means the task exists and it is removed
                ' before the database rows.
                TaskName = "rb-" & Trim(BSName)

                status = TaskStatus(TaskName)
                If status <> 0 Then

                    TaskName = "rb-" & Trim(BSName)

                    deleteTask(TaskName)

                End If
                '---delete from all users desktop
                Link.Update(GetSpecialFolderPath("Desktop"), clsProperty.AppFolder & "\\rbclient.exe", clsProperty.ProductName & "_" & BSName, BSName, False)


                'Now Deleting...
                Me.RDAL.DeleteSet(Me.RDAL.BUSetID)
                ' Along with DeleteSet just above, every table keyed by the current set ID is
                ' cleared in turn: schedule, backup set rows, catalog and audit entries.
                Me.RDAL.DeleteSchedule(Me.RDAL.BUSetID)
                Me.RDAL.DeleteBackupSet(Me.RDAL.BUSetID, 0)
                Me.RDAL.DeleteCatalog(Me.RDAL.BUSetID)
                Me.RDAL.DeleteBackupAudit(Me.RDAL.BUSetID)

                ' After asking the client form to refresh, the loop spins until
                ' clsProperty.bDSLoaded turns True, so PopulateBackupSet reads the refreshed data
                ' and no longer lists the deleted set.
                frmClient.RefreshDB()
                Do Until clsProperty.bDSLoaded
                Loop
                PopulateBackupSet()
                ' Selecting index 0 raises SelectedIndexChanged, which loads the first remaining
                ' set through LoadSettings unless the combo is still marked as loading.
                Me.cmbBSName.SelectedIndex = 0

                'Check Whether Any backupsets exist with ScheduleName "True" ,if no schedulenames found make all backupset to be deleted off
                ChangeSetSch("True")
                ' The five parts join into a confirmation such as "Backup Set - Docs deleted",
                ' with both words taken from the language file.
                Dim msgParts(4) As String
                msgParts(0) = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set")
                msgParts(1) = " - "
                msgParts(2) = BSName
                msgParts(3) = " "
                msgParts(4) = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "deleted", "deleted")
                MessageBox.Show(String.Concat(msgParts), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & moduleName & " : " & ex.Message)
        End Try
    End Sub

    Private Sub cmbBSName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbBSName.SelectedIndexChanged
        Const moduleName As String = "QuadaVio." & "cmbBSName_SelectedIndexChanged"
        ' Changes raised while the combo is being filled are ignored.
        If Me.bCmbBSName_Loading Then Exit Sub
        Try
            ' Settings reload only when the picked name differs from the loaded set and the form
            ' is not in create mode; bAutoSelect is reset first because LoadSettings only ever
            ' sets it to True.
            If Not (RDAL.BUSetName = cmbBSName.Text) And Not Me.rbCreateBackupSet.Checked Then
                bAutoSelect = False
                prgLoading.Visible = True
                prgLoading.Value = 20
                LoadSettings()
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & moduleName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Calls from other threads are marshalled to the UI thread and the original call returns at
    ''' once. Whatever happens, Init2Completed is raised with bBSLoaded, which is True only when the
    ''' whole load, or the blank-name shortcut, finished without an exception.
    ''' </summary>
    Public Sub LoadSettings()
        If InvokeRequired Then Invoke(New MethodInvoker(AddressOf LoadSettings)) : Exit Sub

        Try
            Me.Cursor = Cursors.WaitCursor
            Dim fnName As String = "Load Settings"
            bBSLoaded = False
            ' The set shown before is left first, so that clearing the form writes nothing into it.
            RDAL.BUSetName = ""
            If bClearForms Then
                ClearForms()
            End If

            ' A blank combo skips every per-set loader but still runs the initialize block, so the
            ' form shows and reports loaded with no set selected.
            If Trim(Me.cmbBSName.Text) = "" Then GoTo initialize

            comboPosition = Me.cmbBSName.SelectedIndex
            RDAL.BUSetName = Me.cmbBSName.Text
            ' The combo's SelectedValue is taken as the set ID; it must be set before the loaders
            ' below, which all read RDAL.BUSetID or RDAL.BUSetName.
            RDAL.BUSetID = Me.cmbBSName.SelectedValue
            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "Loading SetName: " & cmbBSName.Text)

            '********************************************************************

            'Booting Backup Exclusions
            LoadBackupExclusions()

            '********************************************************************

            'Booting Actions for  BackupNetReady
            BindNetReadyAction()

            '********************************************************************


            'Booting Schedule Pane
            populateSchedule()

            '********************************************************************

            'Loading FileSet Values
            LoadFileSetExt()
            LoadBackupSet()
            '********************************************************************

            'Selected Specified FileTypes
            LoadAutoSelect()
            ' The AutoSelect column of the matching set row can only raise bAutoSelect to True; a
            ' False value leaves the flag as the caller set it.
            Dim Rows() As DataRow = clsProperty.dtSetNames.Select("ID=" & RDAL.BUSetID)
            For Each dr As DataRow In Rows
                If dr("AutoSelect") = True Then
                    bAutoSelect = dr("AutoSelect")
                End If
            Next

            'If Global Varible bAutoselect is true and arrylist contains filetypes data Bydefault its userdefined
            If arrFileTypes.Count > 0 And bAutoSelect = True Then
                bUserDefined = True
            End If
            ' Checking the item raises lvFileSet_ItemCheck, which shows the Auto Select button and
            ' sets both flags to True; an item that is already checked raises no event.
            If bUserDefined Then
                Dim myItem As ListViewItem
                For Each myItem In lvFileSet.Items
                    If myItem.Text.ToLower = "user-defined file set*" Then
                        myItem.Checked = True
                    End If
                Next
            End If

            '********************************************************************

            Me.lblHBSName.Text = sBackupSet & " - " & RDAL.BUSetName
            Me.pnlNext.Visible = True
            ' Progress moves 20 (set by the caller), 75, 85, 95 and 100 as the plugin and SQL
            ' Server nodes are loaded.
            prgLoading.Value = 75
            bHasChanged = True
            RDAL.PopulateAddedPlugins()
            prgLoading.Value = 85
            PopulateSQLServerNodes()
            SelectPluignsInFolderView("ALL")
            prgLoading.Value = 95

' Reached both after a full load and straight from the blank-name check above.
initialize:
            Me.Cursor = Cursors.Default
            intStep = 1
            Me.Visible = True
            clsProperty.BackupSetSettingsLoaded = True
            prgLoading.Value = 100
            Me.bBSLoaded = True
        Catch ex As Exception
            ' On failure bBSLoaded stays False, only the cursor is restored, and the form's
            ' visibility and progress are left as they were.
            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Procedure: " & "LoadSettings() " & ex.Message)
            Me.Cursor = Cursors.Default
        End Try
        RaiseEvent Init2Completed(Me.bBSLoaded)
    End Sub

#End Region

#Region " Run Now "

    Private Sub btnRunNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRunNow.Click
        Dim IsSuspend As String
        Const moduleName As String = "QuadaVio." & "btnRunNow_Click"
        '--- To Check the Backup Job is suspended ---
        Dim dr As IDataReader = RDAL.LoadScheduleValues()
        'Grab the schedule name from the schedule table.
        Dim strName As String
        ' Schedule rows are scanned for the one whose Name equals the current set; with no match
        ' IsSuspend stays Nothing, which is not "True", so the backup starts without asking.
        While dr.Read
            strName = CType(dr("Name"), String)
            If strName = RDAL.BUSetName Then
                IsSuspend = Convert.ToString(dr.Item("Suspended"))
                Exit While
            End If
        End While
        dr.Close()

        ' A suspended set runs only after the user confirms; declining is logged and nothing
        ' starts.
        If IsSuspend = "True" Then
            Dim str As String = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Suspend", "The BackupSet selected is suspended ,Click 'Yes' to run the BackupJob and 'No' to exit the Operation")
            Dim strtitle As String = "SimpleInterface"
            Dim res As DialogResult = MessageBox.Show(str, strtitle, MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk)
            If res = DialogResult.Yes Then
                ' The launch runs on a separate thread so the form stays responsive, and the
                ' client's backup-log timer is switched on right after the thread starts.
                Dim t As New Thread(AddressOf StartBackupNow)
                Try
                    t.Start()
                    frmClient.timerBackupLog.Enabled = True
                Catch ex As Exception
                    cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & moduleName & " : " & ex.Message)
                End Try
            Else
                cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Tried to run ] in Module: " & moduleName & " : " & RDAL.BUSetName.ToString & "But it is suspended")

                Exit Sub
            End If
        Else
            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Backup Started] : " & "BackupSet : " & RDAL.BUSetName.ToString)
            Dim rbThread As New Thread(AddressOf StartBackupNow)
            Try
                rbThread.Start()
                frmClient.timerBackupLog.Enabled = True
            Catch ex As Exception
                cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & moduleName & " : " & ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Builds the argument "runSIM " plus the set name, e.g. "runSIM Docs", calls
    ''' CheckClientProcess, then starts rbclient.exe from the application folder with that argument.
    ''' </summary>
    Private Sub StartBackupNow()
        Dim sType As String
        sType = "runSIM " & RDAL.BUSetName.ToString
        CheckClientProcess()
        Process.Start(clsProperty.AppFolder & "\rbclient.exe", sType)
    End Sub
#End Region

#End Region

End Class
