' Event handlers for the backup-set form: choosing between creating a new set and editing an
' existing one, keeping the schedule controls consistent, and saving everything when the user
' finishes. The mode radio buttons reset or load the form. Most schedule handlers call
' UncheckAll/DisableAll, ValidateOK, validateForms and enableFinish, and store the validateForms
' result in the shared clsBackup.bFinish flag. Most handlers check the form-level LoadingSet flag
' and skip their reset work while a set is being loaded into the controls. btnFinish_Click checks
' the name and password, then writes the set, schedule, file selections, file types and plugins in
' a fixed order through RDAL. It then shows frmClient and disposes this form. The shared lists
' arrFileTypes, arrFileTypes1 and arrSelectedFilePath, together with RDAL.BUSetID, carry data
' between these steps.
#Region " Imports "

Imports RBS_Common.Utilities
Imports System.Management
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports ADODB
Imports RBSysUtilities
Imports QuadaVio.BrowseFolder
Imports Microsoft.VisualBasic.DateAndTime
Imports RBCommon.cComputerInfo
Imports RBAddUserDomainControl
Imports ShortcutHelper

#End Region

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form


#Region " Create OR Edit Backup Set"

    ''' <summary>
    ''' CheckedChanged fires on both check and uncheck, so the work runs only when this button
    ''' becomes checked. It hides the edit-only controls, empties the name box and sets
    ''' clsBackup.AutoMode to "Add". Errors are logged only when clsProperty.DLog is "True" or
    ''' "DEV-SI"; otherwise they are swallowed silently.
    ''' </summary>
    Private Sub rbCreateBackupSet_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbCreateBackupSet.CheckedChanged
        Try
            If rbCreateBackupSet.Checked Then
                Me.Cursor = Cursors.WaitCursor
                chksuspend.Visible = False
                chksuspend.Checked = False
                txtBSName.Text = ""
                txtBSName.Visible = True
                cmbBSName.Visible = False
                ' Clearing BUSetName leaves the set shown before (its ID becomes 0), so the form
                ' is cleared without writing into it; btnFinish_Click looks the new ID up by name.
                RDAL.BUSetName = ""
                btnRunNow.Visible = False
                btnCopyToDisk.Visible = False
                btnBSDelete.Visible = False
                pnlNext.Visible = False

                ' Both lists are emptied so that a later finish does not write file types or paths
                ' that were loaded for the previously shown set.
                arrFileTypes.Clear()
                arrSelectedFilePath.Clear()
                clsBackup.AutoMode = "Add"
                btnRename.Visible = False
                lblHBSName.Text = ""

                ' ClearForms runs after the set name is cleared, once all mode-specific controls
                ' have been switched.
                ClearForms()
                Me.Cursor = Cursors.Default
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in rbCreateBackupSet_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Switches to edit mode: the combo box replaces the name text box, and the run, copy, delete
    ''' and rename buttons are shown. The first set in the list is then loaded, if there is one.
    ''' </summary>
    Private Sub rbEditBackupSet_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbEditBackupSet.CheckedChanged
        Dim sProcName As String = "QuadaVio.rbEditBackupSet_CheckedChanged"
        Try
            If rbEditBackupSet.Checked Then
                Me.Cursor = Cursors.WaitCursor
                If chksuspend.Visible = False Then
                    chksuspend.Visible = True
                End If
                cmbBSName.Visible = True
                txtBSName.Visible = False
                btnRunNow.Visible = True

                btnCopyToDisk.Visible = True
                btnBSDelete.Visible = True
                btnRename.Visible = True
                ' The buttons get an explicit 8.75 pt Verdana font only for the "English US"
                ' language setting; other languages keep whatever font the buttons already have.
                If clsProperty.Language.ToString = "English US" Then
                    btnCopyToDisk.Font = New System.Drawing.Font("Verdana", 8.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                    btnBSDelete.Font = New System.Drawing.Font("Verdana", 8.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                    btnRunNow.Font = New System.Drawing.Font("Verdana", 8.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                    btnRename.Font = New System.Drawing.Font("Verdana", 8.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                End If
                If cmbBSName.Items.Count > 0 Then
                    ' pnlNext is only made visible here when bHasChanged is set; it is never
                    ' hidden in this branch.
                    If bHasChanged Then
                        pnlNext.Visible = True
                    End If
                    ' If the index was already 0, the combo box raises no SelectedIndexChanged
                    ' event. The direct call to cmbBSName_SelectedIndexChanged makes sure the
                    ' first set is always loaded into the form.
                    cmbBSName.SelectedIndex = 0
                    comboPosition = 0
                    cmbBSName_SelectedIndexChanged(sender, e)
                End If
                Me.Cursor = Cursors.Default
            End If
        Catch ex As Exception
            ' The loop walks the whole InnerException chain and puts two newlines after each
            ' message. Unlike the DLog-gated handlers, this failure is always written to the log.
            Dim msg As String
            Dim currentEx As Exception
            msg = ""
            currentEx = ex
            Do Until (currentEx Is Nothing)
                msg = msg & currentEx.Message & System.Environment.NewLine & System.Environment.NewLine
                currentEx = currentEx.InnerException
            Loop
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & sProcName & " : " & msg.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Uses On Error GoTo: any runtime error jumps to ErrorHandler, which logs Err.Description and
    ''' leaves through ExitProc. Steps that already completed before the error stay written; nothing
    ''' is undone.
    ''' </summary>
    Private Sub btnFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim strSavedMsg As String
        Dim sProcName As String = "QuadaVio.btnFinish_Click"
        On Error GoTo ErrorHandler

        Me.Cursor = Cursors.WaitCursor
        ' The name must be non-blank after trimming. It comes from txtBSName when creating and
        ' from cmbBSName when editing, so an input such as "   " is rejected.
        If rbCreateBackupSet.Checked Then
            If Trim(txtBSName.Text) = "" Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "BackupSetNameEmptyMsg", "Empty Backup Set Name, Not Allowed"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        Else
            If Trim(cmbBSName.Text) = "" Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "BackupSetNameEmptyMsg", "Empty Backup Set Name, Not Allowed"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        End If


        ' A password is required only for a scheduled set (rbOnDemand unchecked) that runs under a
        ' Windows account (chkSystem unchecked). The user name is not checked here.
        If rbOnDemand.Checked = False Then
            If chkSystem.Checked = False Then
                If txtPassword.Text = "" Then
                    MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "WindowsAccountEmptyMsg", "Enter Windows Account Password, Cannot Be Empty"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "Schedule", "Schedule"), MessageBoxButtons.OK)
                    Me.Cursor = Cursors.Default
                    Exit Sub
                End If
            End If
        End If

        ' SaveSet and SaveSchedule run before the ID lookup. In create mode, RDAL.BUSetID only
        ' points at the new set after the following GetSetID call, so every RDAL call below uses
        ' the new set's ID.
        SaveSet()
        SaveSchedule()
        Dim BSlastselected As String
        If rbCreateBackupSet.Checked Then
            RDAL.BUSetID = RDAL.GetSetID(Trim(txtBSName.Text))
            BSlastselected = Trim(txtBSName.Text)
        Else
            BSlastselected = cmbBSName.Text
        End If
        ' The selected paths are written under the set's ID and name, then the list is cleared so
        ' that they are not applied again.
        RDAL.IncludeExcludeFile(RDAL.BUSetID, BSlastselected, arrSelectedFilePath)

        arrSelectedFilePath.Clear()
        ' The set's stored file extensions are deleted before SaveFileType writes both type lists.
        ' The saved types therefore come from arrFileTypes and arrFileTypes1 as they stand at this
        ' point.
        RDAL.DeleteBackupSet(RDAL.BUSetID, 1)
        RDAL.DeleteFileExt(RDAL.BUSetID)
        SaveFileType(arrFileTypes)

        SaveFileType(arrFileTypes1)
        RDAL.SetAutoSelect(RDAL.BUSetID)

        Dim newplugins As Boolean = RDAL.InsertPlugins(RDAL.dtPlugin)

        ' In create mode the desktop shortcut to rbclient.exe is always written through
        ' Link.Update, named ProductName_setname; for a set "Docs" the name is
        ' clsProperty.ProductName & "_Docs". In edit mode one is written only when Link.Exists
        ' finds none for that folder and target.
        If chkShortcut.Checked Then
            If rbCreateBackupSet.Checked Then
                Link.Update(GetSpecialFolderPath("Desktop"),
                        clsProperty.AppFolder & "\\rbclient.exe",
                        clsProperty.ProductName & "_" & txtBSName.Text,
                        txtBSName.Text,
                        True)
            Else
                If Not Link.Exists(GetSpecialFolderPath("Desktop"), clsProperty.AppFolder & "\\rbclient.exe") Then
                    Link.Update(GetSpecialFolderPath("Desktop"),
                        clsProperty.AppFolder & "\\rbclient.exe",
                        clsProperty.ProductName & "_" & cmbBSName.Text,
                        cmbBSName.Text,
                        True)
                End If
            End If
        End If

        Me.Cursor = Cursors.Default
        ' Create mode reports the "SavedMsg" text and edit mode the "UpdatedMsg" text, both after
        ' the localized "Backup Set" label and the trimmed or selected set name.
        If rbCreateBackupSet.Checked = True Then
            strSavedMsg = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "BackupSet", "Backup Set") & ": " & BSlastselected & " " & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "SavedMsg", "Saved Successfully")
        Else
            strSavedMsg = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "BackupSet", "Backup Set") & ": " & BSlastselected & " " & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "UpdatedMsg", "Updated Successfully")
        End If
        MsgBox(strSavedMsg, MsgBoxStyle.OkOnly, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "SaveSet", "Save Set"))
        cCrypto = Nothing

        ' Dispose(True) tears this form down right after frmClient is shown, so no code after this
        ' point may touch this form's controls.
        frmClient.Show()
        Dispose(True)

ExitProc:
        Exit Sub

ErrorHandler:
        cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & sProcName & " : " & Err.Description)
        Resume ExitProc
        Resume
    End Sub

#End Region

#Region " Schedule "

    ''' <summary>
    ''' An unchecked box means the schedule runs under a user account: the user name is pre-filled
    ''' from clsProperty.CurrentUserName and each empty field's label turns red to flag it as
    ''' required. Checking the box clears and disables both fields and resets the labels to black.
    ''' The Indeterminate state changes nothing.
    ''' </summary>
    Private Sub chkSystem_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSystem.CheckStateChanged
        Try
            If chkSystem.CheckState = CheckState.Unchecked Then
                txtUserName.Enabled = True
                txtPassword.Enabled = True
                txtUserName.Text = clsProperty.CurrentUserName
                If txtUserName.Text = "" Then
                    lblUserName.ForeColor = Color.Red
                End If
                If txtPassword.Text = "" Then
                    lblPassword.ForeColor = Color.Red
                End If
            ElseIf chkSystem.CheckState = CheckState.Checked Then
                txtUserName.Text = ""
                txtPassword.Text = ""
                txtUserName.Enabled = False
                txtPassword.Enabled = False
                lblUserName.ForeColor = System.Drawing.Color.Black
                lblPassword.ForeColor = System.Drawing.Color.Black
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkSystem_CheckStateChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the weekly, monthly and once-only handlers, this one does not test LoadingSet. Its
    ''' reset and validation therefore also run while a set is being loaded.
    ''' </summary>
    Private Sub rbDaily_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbDaily.CheckedChanged
        Dim isValid As Boolean
        Try
            If rbDaily.Checked Then
                UncheckAll(False)
                ' DisableAll receives the same arguments, (False, 1), in the daily and once-only
                ' handlers; weekly passes (False, 2) and monthly passes (True, 1).
                DisableAll(False, 1)
                clsBackup.bFinish = validateForms()
                enableFinish()
                Exit Sub
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in rbDaily_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when weekly becomes checked outside set loading. It enables all seven day boxes
    ''' and pre-checks chkEvery, then recomputes bFinish.
    ''' </summary>
    Private Sub rbWeekly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbWeekly.CheckedChanged
        Dim isValid As Boolean
        Try
            If rbWeekly.Checked = True And LoadingSet = False Then
                UncheckAll(False)
                DisableAll(False, 2)
                chkEvery.Enabled = True
                chkEvery.Checked = True
                chkSunday.Enabled = True
                chkMonday.Enabled = True
                chkTuesday.Enabled = True
                chkWednesday.Enabled = True
                chkThursday.Enabled = True
                chkFriday.Enabled = True
                chkSaturday.Enabled = True
                isValid = ValidateOK()
                clsBackup.bFinish = validateForms() 'allow finish button if value reflated
                enableFinish()
                Exit Sub
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in rbWeekly_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each day box follows the same pattern: checking it calls IsNormal(False), and unchecking it
    ''' calls ValidateOK, both only outside set loading. validateForms and enableFinish run on every
    ''' change, so the Finish state also follows values set during loading.
    ''' </summary>
    Private Sub chkSunday_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSunday.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkSunday.Checked = True Then
                IsNormal(False)
            ElseIf LoadingSet = False And chkSunday.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkSunday_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as chkSunday_CheckedChanged, for Monday.
    ''' </summary>
    Private Sub chkMonday_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkMonday.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkMonday.Checked = True Then
                IsNormal(False)
            ElseIf LoadingSet = False And chkMonday.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkMonday_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as chkSunday_CheckedChanged, for Tuesday.
    ''' </summary>
    Private Sub chkTuesday_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkTuesday.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkTuesday.Checked = True Then
                IsNormal(False)
            ElseIf LoadingSet = False And chkTuesday.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()

        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkTuesday_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as chkSunday_CheckedChanged, for Wednesday.
    ''' </summary>
    Private Sub chkWednesday_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkWednesday.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkWednesday.Checked = True Then
                IsNormal(False)
            ElseIf LoadingSet = False And chkWednesday.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkWednesday_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as chkSunday_CheckedChanged, for Thursday.
    ''' </summary>
    Private Sub chkThursday_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkThursday.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkThursday.Checked = True Then
                IsNormal(False)
            ElseIf LoadingSet = False And chkThursday.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkThursday_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as chkSunday_CheckedChanged, for Friday.
    ''' </summary>
    Private Sub chkFriday_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFriday.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkFriday.Checked = True Then
                IsNormal(False)
            ElseIf LoadingSet = False And chkFriday.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkFriday_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as chkSunday_CheckedChanged, for Saturday.
    ''' </summary>
    Private Sub chkSaturday_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSaturday.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkSaturday.Checked = True Then
                IsNormal(False)
            ElseIf LoadingSet = False And chkSaturday.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkSaturday_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Monthly clears and disables chkEvery, which the weekly handler checks and enables. Switching
    ''' from weekly to monthly therefore never leaves chkEvery checked.
    ''' </summary>
    Private Sub rbMonthly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbMonthly.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And rbMonthly.Checked = True Then
                UncheckAll(False)
                DisableAll(True, 1)
                chkEvery.Checked = False
                chkEvery.Enabled = False
                isValid = ValidateOK()
                clsBackup.bFinish = validateForms() 'allow finish button if value reflated
                enableFinish()
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in rbMonthly_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The week-of-month boxes (first to fifth) share one pattern: checking calls ChangeNormal, and
    ''' unchecking calls ValidateOK, both only outside set loading. The Finish state is recomputed
    ''' on every change.
    ''' </summary>
    Private Sub chkFirst_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFirst.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkFirst.Checked = True Then
                ChangeNormal()
            ElseIf LoadingSet = False And chkFirst.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkFirst_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as chkFirst_CheckedChanged, for the second week.
    ''' </summary>
    Private Sub chkSecond_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSecond.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkSecond.Checked = True Then
                ChangeNormal()
            ElseIf LoadingSet = False And chkSecond.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkSecond_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as chkFirst_CheckedChanged, for the third week.
    ''' </summary>
    Private Sub chkThird_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkThird.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkThird.Checked = True Then
                ChangeNormal()
            ElseIf LoadingSet = False And chkThird.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkThird_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as chkFirst_CheckedChanged, for the fourth week.
    ''' </summary>
    Private Sub chkFourth_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFourth.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkFourth.Checked = True Then
                ChangeNormal()
            ElseIf LoadingSet = False And chkFourth.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkFourth_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as chkFirst_CheckedChanged, for the fifth week.
    ''' </summary>
    Private Sub chkFifth_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFifth.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And chkFifth.Checked = True Then
                ChangeNormal()
            ElseIf LoadingSet = False And chkFifth.Checked = False Then
                isValid = ValidateOK()
            End If
            clsBackup.bFinish = validateForms()
            enableFinish()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in chkFifth_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The start date picker and its labels are shown only while once-only is checked, so this
    ''' handler acts on both check and uncheck to show or hide them.
    ''' </summary>
    Private Sub rbOnceOnly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbOnceOnly.CheckedChanged
        Dim isValid As Boolean
        Try
            If LoadingSet = False And rbOnceOnly.Checked = True Then
                lblStartDate.Visible = True
                dtpStartDate.Visible = True
                lblDateFormat.Visible = True
                UncheckAll(False)
                DisableAll(False, 1)
            ElseIf LoadingSet = False And rbOnceOnly.Checked = False Then
                lblStartDate.Visible = False
                dtpStartDate.Visible = False
                lblDateFormat.Visible = False
            End If
            ' pnlFinish is enabled on every change, even during loading. Unlike the other schedule
            ' handlers, no validateForms result is computed first.
            pnlFinish.Enabled = True
            Exit Sub
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in rbOnceOnly_CheckedChanged() method :: " & ex.Message)
        End Try
    End Sub

#End Region

End Class
