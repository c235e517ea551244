' Handles the backup form's events for choosing when a backup runs, which file types it selects
' automatically, and the password check before the advanced dialog. Most input changes call
' validateForms, store the result in clsBackup.bFinish and then call enableFinish, so the finish
' state follows the current form. User-defined types are added and edited in lvUserTypes through a
' small editor whose mode is passed in clsBackup.AutoMode, while deletions are also recorded in
' arrFileTypes. The registered file type list loads once on a BackgroundWorker that reports
' progress to prgFileTypes and ends by showing the panel chosen by intStep. Each handler catches
' its own exceptions and writes them to the log only when DLog is "True" or "DEV-SI"; otherwise
' the exception is dropped.
Option Strict Off
Option Explicit On
Imports System.IO
Imports RBSysLibNet82
Imports RBackupDAL
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO
Imports System.Management
Imports System.ComponentModel
Imports System.Reflection
Imports RBExch2010
Imports QuadaVio.QuadaVio
Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

    ' ============================================================================================================
    ' CONTAINS APPLICATION DETAILS SPECIFIC TO TASK CREATION
    ' ============================================================================================================
#Region "Constant/Variable Declaration"

#End Region

    Private Sub rbOnDemand_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbOnDemand.CheckedChanged
        Try
            ' The on-demand branch runs only when the form is not loading a saved set and the
            ' button has just become checked. The Else branch runs when the button is unchecked
            ' and also whenever LoadingSet is True, so loading a set always re-enables the
            ' schedule controls and re-validates.
            If Not LoadingSet And rbOnDemand.Checked Then
                UncheckAll(False)
                DisableAll(False, 1)

                ' An on-demand task has no start time, attempt window or Windows account, so those
                ' controls are locked and the finish panel is opened at once.
                ddlStartTime.Enabled = False
                ddlAttemptWindow.Enabled = False
                gbWinAccount.Enabled = False
                pnlFinish.Enabled = True
            Else
                ddlStartTime.Enabled = True
                ddlAttemptWindow.Enabled = True
                gbWinAccount.Enabled = True
                ' The validation result is stored in clsBackup.bFinish before enableFinish runs.
                clsBackup.bFinish = validateForms()
                enableFinish()
            End If

        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in rbOnDemand_CheckedChanged() method :: " & ex.Message)
            End If

        End Try
    End Sub

#Region "Advanced Routine"

    Private Sub btnSAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSAdvanced.Click
        Dim clsEncrypt As New clsEncrypt
        Try

            ' Once the override password has been accepted, OverrideLOCKS stays True, so later
            ' clicks open the advanced dialog directly without asking again.
            If Not clsProperty.OverrideLOCKS Then
                Dim loginForm As frmLogin
                Dim rdr As IDataReader = Nothing
                Dim strPW As String = Nothing


                ' The stored override password is read encrypted from Preferences and decrypted.
                ' If several rows come back, the last one read is the one passed to the login
                ' form. If no row comes back, strPW stays Nothing.
                rdr = RDAL.ExecReader("OverridePW", "Preferences", "")
                While rdr.Read()
                    txtOverridePW.Text = DESBytesNew.DecryptStringNew(CType(rdr.Item("OverridePW"), String))
                    strPW = txtOverridePW.Text
                End While
                ' The reader and the shared RDAL connection are closed before the modal login
                ' dialog opens.
                If Not rdr Is Nothing Then
                    rdr.Close()
                    rdr.Dispose()
                    RDAL.CloseConnection()
                End If

                loginForm = New frmLogin(strPW, "")
                If loginForm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    clsProperty.OverrideLOCKS = True
                    fAdvanced = New frmAdvanced()
                    fAdvanced.ShowDialog()
                Else
                    ' A cancelled or failed login leaves OverrideLOCKS False and returns without
                    ' opening the advanced dialog.
                    Exit Sub
                End If
            Else
                fAdvanced = New frmAdvanced()
                fAdvanced.ShowDialog()
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in btnSAdvanced_Click() method :: " & ex.Message)
            End If
        End Try

    End Sub

#End Region

    Private Sub chkSystem_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSystem.CheckedChanged
        Try
            ' Any change to the system checkbox can change whether the form is complete, so the
            ' finish state is recomputed.
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in chkSystem_CheckedChanged() method :: " & ex.Message)
            End If

        End Try
    End Sub

    Private Sub txtUserName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUserName.TextChanged
        Try
            ' Validation and label colouring are skipped until bFormLoaded is set, so filling the
            ' field during setup does not trigger them.
            If bFormLoaded Then

                clsBackup.bFinish = validateForms()

                ' An empty user name turns its label red as a cue that the field is required.
                If txtUserName.Text = "" Then
                    lblUserName.ForeColor = Color.Red
                Else
                    lblUserName.ForeColor = Color.Black
                End If
                enableFinish()
            End If

        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in txtUserName_TextChanged() method :: " & ex.Message)
            End If
        End Try
    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged
        Try
            ' Unlike the user name handler, this one does not wait for bFormLoaded and runs on
            ' every change.
            clsBackup.bFinish = validateForms()
            If txtPassword.Text = "" Then
                lblPassword.ForeColor = Color.Red
            Else
                lblPassword.ForeColor = Color.Black
            End If
            enableFinish()

        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in txtPassword_TextChanged() method :: " & ex.Message)
            End If
        End Try
    End Sub

    Private Sub lvFileTypes_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvFileTypes.ColumnClick
        Try
            ' The sort order flips on every click, even when a different column is clicked. For
            ' example, if the list is ascending on column 0, clicking column 2 sorts column 2
            ' descending.
            lvwColumnSorter.SortColumn = e.Column

            ' Determine what the last sort order was and change it.
            If lvwColumnSorter.Order = SortOrder.Ascending Then
                lvwColumnSorter.Order = SortOrder.Descending
            Else
                lvwColumnSorter.Order = SortOrder.Ascending
            End If

            ' Assign the new SORT to the ListView.
            lvFileTypes.ListViewItemSorter = lvwColumnSorter

            ' Finally, sort the list.
            Me.lvFileTypes.Sort()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in lvFileTypes_ColumnClick() method :: " & ex.Message)
            End If
        End Try
    End Sub

    Private Sub btnAutoAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoAdd.Click
        Try
            ' Opens the type editor and locks the list and its buttons until btnAddToList or
            ' btnASClear finishes the edit. AutoMode "Add" tells btnAddToList to append a new row.
            gbUType.Visible = True
            lvUserTypes.Enabled = False
            Panel2.Enabled = False
            btnAutoAdd.Enabled = False
            btnAutoEdit.Enabled = False
            btnAutoDelete.Enabled = False
            clsBackup.AutoMode = "Add"
            btnOk.Visible = False
            btnAutoCancel.Visible = False

        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in btnAutoAdd_Click() method :: " & ex.Message)
            End If
        End Try
    End Sub

    Private Sub btnAutoEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoEdit.Click
        Try
            ' The controls are locked before FocusedItem is read. With no focused item, the
            ' exception reaches the catch while the editor is already showing.
            gbUType.Visible = True
            lvUserTypes.Enabled = False
            Panel2.Enabled = False
            btnAutoAdd.Enabled = False
            btnAutoEdit.Enabled = False
            btnAutoDelete.Enabled = False
            btnOk.Visible = False
            btnAutoCancel.Visible = False
            clsBackup.AutoMode = "Edit"
            ' intASIndex remembers which row is being edited, because btnAddToList writes back by
            ' index and not by focus.
            intASIndex = lvUserTypes.FocusedItem.Index
            txtTypeName.Text = lvUserTypes.FocusedItem.SubItems(0).Text
            txtTypeExt.Text = lvUserTypes.FocusedItem.SubItems(1).Text
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in btnAutoEdit_Click() method :: " & ex.Message)
            End If
        End Try
    End Sub

    Private Sub btnAutoDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoDelete.Click
        Dim clsFType As New clsFileTypes
        Try

            Dim lIndex As Integer
            ' Builds a record for the focused row with status "3" and UserDefined set. The row's
            ' name and extension are what getTypeIndex uses to find a match.
            With clsFType
                .FileTypeName = lvUserTypes.FocusedItem.SubItems(0).Text
                .FileTypeExt = lvUserTypes.FocusedItem.SubItems(1).Text
                .FileTypeStatus = CStr(3)
                .UserDefined = True
            End With

            ' getTypeIndex returns a negative index when there is no match. Any existing entry is
            ' replaced rather than duplicated, and the deletion is kept as an entry in
            ' arrFileTypes, not removed from it.
            lIndex = getTypeIndex(clsFType, arrFileTypes)
            If lIndex >= 0 Then
                arrFileTypes.RemoveAt(lIndex)
            End If
            arrFileTypes.Add(clsFType)
            ' The row leaves the visible list, but only its status-3 record stays in arrFileTypes.
            lvUserTypes.FocusedItem.Remove()
            btnAutoAdd.Enabled = True
            btnAutoEdit.Enabled = False
            btnAutoDelete.Enabled = False

        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in btnAutoDelete_Click() method :: " & ex.Message)
            End If
        End Try
    End Sub

    Private Sub btnAddToList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddToList.Click
        Try

            ' The add and edit paths change only lvUserTypes and leave arrFileTypes as it is. The
            ' empty check tests the raw text, but only the add path trims it.
            If clsBackup.AutoMode = "Add" Then
                If txtTypeName.Text <> "" And txtTypeExt.Text <> "" Then
                    Dim lvItem As ListViewItem
                    lvItem = New System.Windows.Forms.ListViewItem(Trim(txtTypeName.Text), 0)
                    lvItem.SubItems.Add(Trim(txtTypeExt.Text))
                    lvUserTypes.Items.Add(lvItem)
                Else
                    MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "FileTypesEmptyMsg", "Empty File Types Not Allowed"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "AddUserDefinedFileTypes", "Add User Defined File Types"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            ElseIf clsBackup.AutoMode = "Edit" Then
                If txtTypeName.Text <> "" And txtTypeExt.Text <> "" Then
                    ' The edit path writes the text back untrimmed to the row saved in intASIndex
                    ' by btnAutoEdit.
                    lvUserTypes.Items(intASIndex).SubItems(0).Text = txtTypeName.Text
                    lvUserTypes.Items(intASIndex).SubItems(1).Text = txtTypeExt.Text
                    btnAutoEdit.Enabled = False
                Else
                    MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "FileTypesEmptyMsg", "Empty File Types Not Allowed"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "EditUserDefinedFileTypes", "Edit User Defined File Types"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

            End If
            ' ClearAutoSelect runs after every path, including after the warning boxes and when
            ' AutoMode is neither "Add" nor "Edit".
            ClearAutoSelect()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in btnAddToList_Click() method :: " & ex.Message)
            End If
        End Try
    End Sub

    Private Sub btnASClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnASClear.Click
        ClearAutoSelect()
    End Sub


    Private Sub bgrLoadFileTypes_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgrLoadFileTypes.DoWork
        ' Runs on the worker thread, so LoadFileTypes sees InvokeRequired as True and takes its
        ' loading path.
        LoadFileTypes()
    End Sub

    Private Sub LoadFileTypes()
        Try

            ' Work happens only off the UI thread. The call marshalled through Invoke re-enters on
            ' the UI thread, where InvokeRequired is False, so that pass returns at once. After
            ' it, the worker reports progress 30, 50 and 100 as each stage ends.
            If Me.InvokeRequired Then
                Dim d As New MethodInvoker(AddressOf LoadFileTypes)
                Me.Invoke(d)
                bgrLoadFileTypes.ReportProgress(30)

                ' SetFileIcons runs only while lvFileTypesLoaded is False. If it throws, the flag
                ' stays False and the error is ignored, so the type list is still populated.
                If lvFileTypesLoaded = False Then
                    Try
                        SetFileIcons()
                        lvFileTypesLoaded = True
                    Catch ex As Exception

                    End Try
                End If

                bgrLoadFileTypes.ReportProgress(50)
                PopulateRegFileType()
                bgrLoadFileTypes.ReportProgress(100)
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in InitHanlder() method :: " & ex.Message)
            End If
        End Try
    End Sub

    Private Sub bgrLoadFileTypes_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bgrLoadFileTypes.ProgressChanged
        ' ProgressChanged is raised on the UI thread, so the bar can be set directly from the
        ' worker's 30, 50 and 100 reports.
        prgFileTypes.Value = e.ProgressPercentage
    End Sub

    Private Sub bgrLoadFileTypes_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgrLoadFileTypes.RunWorkerCompleted
        ' Finishes the same way as a later click on btnAutoSelect: it hides the progress bar,
        ' checks the file types and shows the panel for intStep. It runs even if loading failed,
        ' because LoadFileTypes catches its own exceptions.
        prgFileTypes.Visible = False
        CheckFileType(0)
        ShowPanel()
    End Sub

    Private Sub btnAutoSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoSelect.Click
        Try
            Cursor = Cursors.WaitCursor
            ' intStep is set to 5 before ShowPanel is reached, either directly below or later from
            ' RunWorkerCompleted.
            intStep = 5
            ' bFileType makes sure the background load starts only on the first click. Later
            ' clicks show the panel straight away. The bar starts at 10 before the worker's first
            ' report of 30.
            If bFileType = False Then
                bFileType = True
                prgFileTypes.Visible = True
                prgFileTypes.Value = 10
                bgrLoadFileTypes.WorkerReportsProgress = True
                bgrLoadFileTypes.WorkerSupportsCancellation = True
                bgrLoadFileTypes.RunWorkerAsync()
            Else
                CheckFileType(0)
                ShowPanel()
            End If
            ' The cursor is restored as soon as RunWorkerAsync returns, not when loading ends.
            Cursor = Cursors.Default
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in btnAutoSelect_Click() method :: " & ex.Message)
            End If
        End Try

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try


            Dim clsFType As New clsFileTypes
            Dim iCount As Integer = 0
            ' Returns to step 2 after resetting the included and excluded labels to sNone and
            ' clearing the icon list. It then re-checks the types and re-enables the auto-select
            ' controls before showing the panel.
            intStep = 2
            lblFTypeIncluded.Text = sNone
            lblFTypeExcluded.Text = sNone
            imgIconList1.Images.Clear()
            CheckFileType(0)
            EnableAutoSelect(True)
            ShowPanel()

        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(System.DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in btnOk_Click() method :: " & ex.Message)
            End If
        End Try
    End Sub

    Private Sub btnAutoCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoCancel.Click
        ' Returns to the same step as btnOk, but keeps the labels, icons and auto-select control
        ' state as they are.
        intStep = 2
        ShowPanel()
    End Sub

    ''' <summary>
    ''' The handler is empty and never sets e.Cancel, so closing goes ahead unchanged.
    ''' </summary>
    Private Sub frmBackup_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

    End Sub

End Class
