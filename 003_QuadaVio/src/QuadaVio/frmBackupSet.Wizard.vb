' Drives a wizard form that creates a new backup set or edits an existing one. On load it opens
' the settings key in the registry and fills the schedule controls from clsAdvanceSetup defaults.
' It then starts background threads that fill the panels, culture, icons and the file-set and
' backup-set lists. Next and Back change a shared page counter, intStep, and call ShowPanel.
' Schedule radio buttons and day or week checkboxes reset one another, then pass validateForms
' into clsBackup.bFinish and call enableFinish. Finish saves the set, schedule, paths and file
' types through RDAL and returns to frmClient; Cancel and closing the form share one clean-up that
' stops live loader threads.
#Region " Imports "

Imports Microsoft.Win32
Imports LogicNP.FolderViewControl
Imports System.Threading
Imports RBSysLib

#End Region ' Imports

Namespace QuadaVio
Partial Public Class frmBackupSet
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles the closing of the form by running the same clean-up as the Cancel button
    ''' </summary>
    ''' <param name="sender">The form being closed</param>
    ''' <param name="e">The closing event data</param>
    ''' <remarks></remarks>
    Private Sub frmBackupSet_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing the window from the title bar reuses the Cancel clean-up. Live loader threads
        ' are stopped and frmClient is shown again, the same as when Cancel is pressed.
        btnCancel_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Prepares the wizard in a fixed order: logging, registry key, data access, images, predefined
    ''' sets, loader threads, then the folder tree and the schedule defaults from clsAdvanceSetup.
    ''' Any exception jumps to the outer Catch, so every step after the failing one is skipped and
    ''' only a log line records it.
    ''' </summary>
    Private Sub frmBackup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles MyBase.Load
        Const sFuncName As String = "QuadaVio.frmBackup_Load"

        Dim img As Image
        Dim tmpNode As FOVTreeNode
        Dim strChildNode As String
        Dim iconMe As Icon
        Dim regKey As RegistryKey
        Try
            '[Log] writes the opening of backup sets to the log
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Loading] Backup Set")

            ' rm is created before any loader thread starts. It reads the "QuadaVio.resource"
            ' resources embedded in the running assembly.
            rm = New Resources.ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly)

            regKey = Nothing
            ' The Wow6432Node path is tried first and the plain path only if that key is missing.
            ' Both are opened writable (second argument True). regKey is not read again until
            ' OverrideLocks near the end of the load.
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\FennoVik, Inc.\\QuadaVio\\Settings", True)
            If regKey Is Nothing Then
                regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\FennoVik, Inc.\\QuadaVio\\Settings", True)
            End If

            '[Functionality] Sets the product name of the program to the title of the form
            Me.Text = clsProperty.ProductName

            ' bFinish starts False, so Finish stays off until validateForms reports that the form
            ' is complete.
            clsBackup.bFinish = False
            clsBackup.CurrentUserName = Environment.UserName

            ' The data layer gets its connection string and the OleDb provider before
            ' Read_Predefined_Set and the loader threads run.
            RDAL.ConnectionString = clsProperty.ConnectionString
            RDAL.Provider = RBackupDAL.EnumProviders.OleDb

            ' Both files are loaded from the folder of the executable. A missing icon or image
            ' raises an exception, ends the load at the outer Catch and leaves the remaining
            ' defaults unset.
            iconMe = New Icon(Application.StartupPath + "\RBIcon.ico")
            Me.Icon = iconMe

            img = Image.FromFile(Application.StartupPath + "\Img\Backupset.gif") 'load .gif file into img
            pbBackupSet.Image = img                                             'put .gif in picturebox

            Read_Predefined_Set()

            ' intStep is the wizard page counter shared with Next, Back and btnAutoSelect. Loading
            ' starts on page 1.
            intStep = 1

            ' Load the panels, culture, icons and sets on background threads
            threadPanel = New Thread(AddressOf ShowPanel)
            threadCulture = New Thread(AddressOf changeCulture)
            threadSetIcons = New Thread(AddressOf SetFileIcons)
            threadFileSet = New Thread(AddressOf PopulateFileSet)
            threadBackupSet = New Thread(AddressOf PopulateBackupSet)
            threadIconIndex = New Thread(AddressOf SetIconIndex)
            Try

                ' The backup-set and icon loaders start first. All six Start calls share one Try,
                ' so an exception from one call leaves the threads after it unstarted and is only
                ' logged.
                threadBackupSet.Start()
                threadSetIcons.Start()

                threadPanel.Start()
                threadCulture.Start()
                threadFileSet.Start()
                threadIconIndex.Start()

            Catch exThread As Exception
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " + sFuncName + " : " + exThread.Message)
            End Try

            ' LoadingSet is cleared before the schedule defaults below are applied. The handlers
            ' that check it therefore run their reset logic for those defaults. For example,
            ' Frequency 2 checks rbWeekly, which clears the day boxes and then enables them.
            LoadingSet = False

            dtpStartDate.Text = FormatDateTime(Today, DateFormat.ShortDate)

            ' The folder tree is rooted at the Drives special folder. The ID of its first node is
            ' kept in clsBackup.RootNode, and that node is then selected by its path.
            folderView.SetSpecialFolderAsRoot(LogicNP.FolderViewControl.SpecialFolders.Drives)

            clsBackup.RootNode = folderView.GetFirstNode.ID

            folderView.SelectNode(folderView.GetFirstNode.Path, True)

            ' The children of the selected node are walked with GetChild and then NextSibling.
            ' Each path is appended to ChildNodePath; with drives C:\ and D:\ two entries are
            ' added. A node with no children gives Nothing at once and adds nothing.
            tmpNode = folderView.SelectedNode.GetChild(True)

            'gets the path of the folder
            While Not tmpNode Is Nothing
                strChildNode = tmpNode.Path
                ChildNodePath.Add(strChildNode)
                tmpNode = tmpNode.NextSibling
            End While

            ' A frmAdvanced instance exists from load onward. btnSAdvanced replaces it with a new
            ' one each time it opens the dialog.
            fAdvanced = New frmAdvanced

            enableFinish()

            'Automatically inserts the current UserName in the UserName textbox
            txtUserName.Text = clsBackup.CurrentUserName
            txtUserName.ForeColor = Color.Black

            btnAutoSelect.Enabled = False
            ' Mode "Add" makes btnAddToList append a new row instead of overwriting the row at
            ' intASIndex.
            clsBackup.AutoMode = "Add"
            clsBackup.sKey = "<ENCRYPTION_KEY>"

            clsBackup.bSelectFileSet = False

            ' LoadAdvanceSetup fills clsAdvanceSetup. Every default below is read from it, so it
            ' must run first.
            LoadAdvanceSetup()

            ' KeepOnline is copied as a plain True or False into the schedule options.
            If clsAdvanceSetup.KeepOnline = True Then
                ScheduleOptions.KeepLatestVersionOnline = True
            Else
                ScheduleOptions.KeepLatestVersionOnline = False
            End If

            dtpStartDate.Text = FormatDateTime(Today, DateFormat.ShortDate)

            ' The purge method, the day count and the number of sets kept online are copied
            ' unchanged from the advanced setup.
            ScheduleOptions.PurgeMethod = clsAdvanceSetup.PurgeMethod
            ScheduleOptions.PurgeDays = clsAdvanceSetup.PurgeDays
            ScheduleOptions.NumberOfBackupSetsToKeepOnline = clsAdvanceSetup.PurgeSets

            ' When AutoSelect is True the checkbox is enabled and checked, which raises
            ' chkAutoSelect_CheckedChanged. When it is False, Enabled is left as it was and only
            ' the check and the button are cleared.
            If clsAdvanceSetup.AutoSelect = True Then
                chkAutoSelect.Enabled = True
                chkAutoSelect.Checked = True
                btnAutoSelect.Enabled = True
            Else
                chkAutoSelect.Checked = False
                btnAutoSelect.Enabled = False
            End If

            ' BUType 1 selects incremental, 2 differential, 3 full and 4 bit backup. Any other
            ' value, 0 included, falls back to full.
            If clsAdvanceSetup.BUType = 1 Then
                rbIncremental.Checked = True
            ElseIf clsAdvanceSetup.BUType = 2 Then
                rbDifferential.Checked = True
            ElseIf clsAdvanceSetup.BUType = 3 Then
                rbFull.Checked = True
            ElseIf clsAdvanceSetup.BUType = 4 Then
                rbBitbackup.Checked = True
            Else
                rbFull.Checked = True
            End If

            ' An empty StartTime shows "12:00"; any other text is put in the box as it is.
            If clsAdvanceSetup.StartTime <> "" Then
                ddlStartTime.Text = clsAdvanceSetup.StartTime
            Else
                ddlStartTime.Text = "12:00"
            End If

            ' Frequency 1 to 5 selects daily, weekly, monthly, once only or on demand; any other
            ' value selects daily. Checking a radio button raises its CheckedChanged handler,
            ' which resets the related checkboxes.
            If clsAdvanceSetup.Frequency = 1 Then
                rbDaily.Checked = True
            ElseIf clsAdvanceSetup.Frequency = 2 Then
                rbWeekly.Checked = True
            ElseIf clsAdvanceSetup.Frequency = 3 Then
                rbMonthly.Checked = True
            ElseIf clsAdvanceSetup.Frequency = 4 Then
                rbOnceOnly.Checked = True
            ElseIf clsAdvanceSetup.Frequency = 5 Then
                rbOnDemand.Checked = True
            Else
                rbDaily.Checked = True
            End If

            ' Window "0" selects "Unlimited". Other values get " Hour" appended, so "6" selects "6
            ' Hour". An empty value writes "6 Hour" into the text instead of the selection.
            If clsAdvanceSetup.Window <> "" Then
                If clsAdvanceSetup.Window = "0" Then
                    ddlAttemptWindow.SelectedItem = "Unlimited"
                Else
                    ddlAttemptWindow.SelectedItem = clsAdvanceSetup.Window + " Hour"
                End If
            Else
                ddlAttemptWindow.Text = "6 Hour"
            End If

            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Loaded] Backup Set")

            SetClientLocks()

            ' When this is True, btnSAdvanced opens the advanced dialog without asking for the
            ' override password. If the value is absent, GetValue returns Nothing and CBool turns
            ' it into False.
            bOverridePW = CBool(regKey.GetValue("OverrideLocks"))

            ' The patch count starts at 2 and the threshold starts at the first list entry.
            nudPatchNumber.Value = 2
            cmbPatchThreshold.SelectedIndex = 0

        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " + sFuncName + " : " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clean-up shared with FormClosing. Only threads that are still running are aborted, then
    ''' cCrypto is released. frmClient is shown before this form is disposed.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Const sFuncName As String = "QuadaVio.btnCancel_Click"

        Me.Cursor = Cursors.WaitCursor

        Try
            If threadPanel.IsAlive Then
                threadPanel.Abort()
            End If
            If threadCulture.IsAlive Then
                threadCulture.Abort()
            End If
            If threadBackupSet.IsAlive Then
                threadBackupSet.Abort()
            End If
            If threadSetIcons.IsAlive Then
                threadSetIcons.Abort()
            End If
            If threadFileSet.IsAlive Then
                threadFileSet.Abort()
            End If
            If threadIconIndex.IsAlive Then
                threadIconIndex.Abort()
            End If

            cCrypto = Nothing

            frmClient.Show()
            Me.Dispose(True)

            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Unloaded] Backup Set")

        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " + sFuncName + " : " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Next and Back move intStep by exactly one and leave the choice of page to ShowPanel. intStep
    ''' is not limited to a range here.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        intStep = intStep + 1
        ShowPanel()
    End Sub
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        intStep = intStep - 1
        ShowPanel()
    End Sub
    ''' <summary>
    ''' Advances one page in the same way as Next.
    ''' </summary>
    Private Sub btnAdvancedFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        intStep = intStep + 1
        ShowPanel()
    End Sub

    ''' <summary>
    ''' Switches to new-set entry. The name box is emptied and shown, and the buttons used only when
    ''' editing are hidden. The selected paths and the file types are cleared, so nothing from a
    ''' previously edited set is carried into the new one before ClearForms runs.
    ''' </summary>
    Private Sub rbCreateBackupSet_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbCreateBackupSet.CheckedChanged


        If rbCreateBackupSet.Checked = True Then
            Me.Cursor = Cursors.WaitCursor

            txtBSName.Text = ""
            txtBSName.Visible = True
            cmbBSName.Visible = False
            btnRunNow.Visible = False
            btnCopyToDisk.Visible = False
            btnBSDelete.Visible = False
            btnNext.Enabled = False
            arrFileTypes.Clear()
            arrSelectedFilePath.Clear()

            clsBackup.AutoMode = "Add"
            btnRename.Visible = False

            ClearForms()

            Me.Cursor = Cursors.Default
        End If
    End Sub
    ''' <summary>
    ''' Switches to editing an existing set. Run Now, Copy To Disk, Delete and Rename are always
    ''' shown but enabled only when their lock in clsProperty is off. DeleteFilesLOCK is checked
    ''' last, so it disables Delete even when FileMenuLOCK is off.
    ''' </summary>
    Private Sub rbEditBackupSet_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbEditBackupSet.CheckedChanged
        Const sFuncName As String = "QuadaVio.rbEditBackupSet_CheckedChanged"

        Try
            If rbEditBackupSet.Checked = True Then

                Me.Cursor = Cursors.WaitCursor

                GroupBox2.Visible = True
                chkShortcut.Visible = True

                cmbBSName.Visible = True
                txtBSName.Visible = False

                If Not clsProperty.RunNowLOCK Then
                    btnRunNow.Visible = True
                    btnRunNow.Enabled = True
                Else
                    btnRunNow.Visible = True
                    btnRunNow.Enabled = False
                End If
                If Not clsProperty.CopyToDiskLOCK Then
                    btnCopyToDisk.Visible = True
                    btnCopyToDisk.Enabled = True
                Else
                    btnCopyToDisk.Visible = True
                    btnCopyToDisk.Enabled = False
                End If
                If Not clsProperty.FileMenuLOCK Then
                    btnBSDelete.Visible = True
                    btnBSDelete.Enabled = True
                    btnRename.Visible = True
                    btnRename.Enabled = True
                Else
                    btnBSDelete.Visible = True
                    btnBSDelete.Enabled = False
                    btnRename.Visible = True
                    btnRename.Enabled = False
                End If
                If clsProperty.DeleteFilesLOCK Then
                    btnBSDelete.Visible = True
                    btnBSDelete.Enabled = False
                End If

                ' Selecting index 0 raises the combo's selection-change event, and comboPosition
                ' records that index. An empty list leaves both untouched.
                If cmbBSName.Items.Count > 0 Then
                    cmbBSName.SelectedIndex = 0

                    comboPosition = 0

                End If

                Me.Cursor = Cursors.Default
            End If

        Catch exException As Exception
            Dim errDescription As String = ""
            Dim exChild As Exception

            exChild = exException
            ' Follows the InnerException chain so the log line holds every nested message, each
            ' followed by two line breaks.
            Do While Not exChild Is Nothing
                errDescription = errDescription & exChild.Message & Environment.NewLine & Environment.NewLine
                exChild = exChild.InnerException
            Loop

            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " + sFuncName + " : " + errDescription.ToString)
        End Try
    End Sub
    Private Sub btnFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFinish.Click
        Dim backupSetName As String
        Const sFuncName As String = "QuadaVio.btnFinish_Click"
        ' Any runtime error jumps to ErrHand. That handler logs Err.Description and resumes at
        ' CleanUp, so the form stays open.
        On Error GoTo ErrHand

        Me.Cursor = Cursors.WaitCursor

        ' The name comes from the text box for a new set and from the combo when editing. A name
        ' that is blank after Trim shows a message, disables Finish and ends the save.
        If rbCreateBackupSet.Checked = True Then
            If Trim(txtBSName.Text) = "" Then
                MessageBox.Show("Empty Backup Set Name, Not Allowed", "Backup Set", MessageBoxButtons.OK)
                btnFinish.Enabled = False
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        Else
            If Trim(cmbBSName.Text) = "" Then
                MessageBox.Show("Empty Backup Set Name, Not Allowed", "Backup Set", MessageBoxButtons.OK)
                btnFinish.Enabled = False
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        End If

        ' A Windows account password is required only for scheduled runs under a named account.
        ' The check is skipped when On Demand is chosen or chkSystem is checked.
        If Not rbOnDemand.Checked Then
            If Not chkSystem.Checked Then
                If txtPassword.Text = "" Then
                    MessageBox.Show("Enter Windows Account Password, Cannot Be Empty", "Schedule", MessageBoxButtons.OK)
                    Me.Cursor = Cursors.Default
                    Exit Sub
                End If
            End If
        End If


        ' For a new set, RDAL.BUSetID is looked up by name only after SaveSet and SaveSchedule
        ' have run. When editing, the ID keeps whatever value it already held.
        SaveSet()
        SaveSchedule()

        If rbCreateBackupSet.Checked = True Then
            RDAL.BUSetID = RDAL.GetSetID(txtBSName.Text)
            backupSetName = txtBSName.Text
        Else
            backupSetName = cmbBSName.Text
        End If

        ' The selected paths are written under the set's ID and name, then the list is cleared.
        ' The set's extension rows are removed by DeleteFileExt before the SaveFileType calls
        ' below write them again.
        RDAL.IncludeExcludeFile(RDAL.BUSetID, backupSetName, arrSelectedFilePath)
        arrSelectedFilePath.Clear()
        RDAL.DeleteBackupSet(RDAL.BUSetID, 1)
        RDAL.DeleteFileExt(RDAL.BUSetID)

        ' arrFileTypes is saved only while auto-select is checked. arrFileTypes1 is saved in every
        ' case.
        If chkAutoSelect.Checked = True Then
            SaveFileType(arrFileTypes)
        End If

        SaveFileType(arrFileTypes1)
        RDAL.SetAutoSelect(RDAL.BUSetID)

        ' For a new set the desktop link is always written, titled "RBS_ " plus the name. When
        ' editing, a link is written, titled "RBS " plus the name, only if Link.Exists reports no
        ' link to rbclient.exe on the desktop.
        If chkShortcut.Checked = True Then
            If rbCreateBackupSet.Checked Then
                Link.Update(Environment.SpecialFolder.DesktopDirectory, clsProperty.AppFolder + "\\rbclient.exe", "RBS_ " + txtBSName.Text, txtBSName.Text, True)
            Else
                If Not Link.Exists(Environment.SpecialFolder.DesktopDirectory, clsProperty.AppFolder + "\\rbclient.exe") Then
                    Link.Update(Environment.SpecialFolder.DesktopDirectory, clsProperty.AppFolder + "\\rbclient.exe", "RBS " + cmbBSName.Text, cmbBSName.Text, True)
                End If
            End If
        End If

        Me.Cursor = Cursors.Default
        If rbCreateBackupSet.Checked Then
            MsgBox("Backup Set: " & backupSetName & " Saved Successfully", MsgBoxStyle.OkOnly, "Save Set")
        Else
            MsgBox("Backup Set: " & backupSetName & " Updated Successfully", MsgBoxStyle.OkOnly, "Save Set")
        End If

        ' The same hand-back as Cancel, without stopping loader threads.
        cCrypto = Nothing
        frmClient.Show()
        Me.Dispose(True)
CleanUp:
        Exit Sub

ErrHand:

        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " + sFuncName + " : " + Err.Description)
        Resume CleanUp
        Resume

    End Sub

#Region "On Demand"
    ''' <summary>
    ''' Unchecked enables the account fields, refills the user name from CurrentUserName, and turns
    ''' each empty field's label red. Checked empties and disables both fields and turns the labels
    ''' black. An indeterminate state changes nothing.
    ''' </summary>
    Private Sub chkSystem_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkSystem.CheckStateChanged
        If chkSystem.CheckState = CheckState.Unchecked Then
            txtUserName.Enabled = True
            txtPassword.Enabled = True
            txtUserName.Text = clsBackup.CurrentUserName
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
            lblUserName.ForeColor = Color.Black
            lblPassword.ForeColor = Color.Black
        End If
    End Sub

#End Region

#Region "Schedule"
#Region "Daily"
    ''' <summary>
    ''' Unlike the other schedule choices, Daily does not test LoadingSet, so it resets the
    ''' checkboxes whenever it becomes checked.
    ''' </summary>
    Private Sub rbDaily_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbDaily.CheckedChanged
        If rbDaily.Checked = True Then
            UncheckAll(False)
            DisableAll(False, 1)
            clsBackup.bFinish = validateForms()
            enableFinish()
        End If
    End Sub
#End Region

#Region "Weekly"
    ''' <summary>
    ''' Weekly checks and enables chkEvery and enables all seven day boxes after the reset. Finish
    ''' is then recomputed.
    ''' </summary>
    Private Sub rbWeekly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbWeekly.CheckedChanged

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
            Dim bOK As Boolean = ValidateOK()
            clsBackup.bFinish = validateForms()
            enableFinish()
        End If

    End Sub
    ''' <summary>
    ''' Pattern shared by all seven day boxes. Outside loading, checking a day calls IsNormal(False)
    ''' and unchecking calls ValidateOK. The Finish state is recomputed even while loading.
    ''' </summary>
    Private Sub chkSunday_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSunday.CheckedChanged
        If LoadingSet = False And chkSunday.Checked = True Then
            IsNormal(False)
        ElseIf LoadingSet = False And chkSunday.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
    Private Sub chkMonday_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMonday.CheckedChanged
        If LoadingSet = False And chkMonday.Checked = True Then
            IsNormal(False)
        ElseIf LoadingSet = False And chkMonday.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
    Private Sub chkTuesday_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTuesday.CheckedChanged
        If LoadingSet = False And chkTuesday.Checked = True Then
            IsNormal(False)
        ElseIf LoadingSet = False And chkTuesday.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
    Private Sub chkWednesday_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkWednesday.CheckedChanged
        If LoadingSet = False And chkWednesday.Checked = True Then
            IsNormal(False)
        ElseIf LoadingSet = False And chkWednesday.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
    Private Sub chkThursday_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkThursday.CheckedChanged
        If LoadingSet = False And chkThursday.Checked = True Then
            IsNormal(False)
        ElseIf LoadingSet = False And chkThursday.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
    Private Sub chkFriday_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFriday.CheckedChanged
        If LoadingSet = False And chkFriday.Checked = True Then
            IsNormal(False)
        ElseIf LoadingSet = False And chkFriday.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
    Private Sub chkSaturday_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSaturday.CheckedChanged
        If LoadingSet = False And chkSaturday.Checked = True Then
            IsNormal(False)
        ElseIf LoadingSet = False And chkSaturday.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
#End Region

#Region "Monthly"
    ''' <summary>
    ''' Monthly resets with DisableAll(True, 1), then unchecks and disables chkEvery. The
    ''' week-of-month boxes below then govern the schedule.
    ''' </summary>
    Private Sub rbMonthly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbMonthly.CheckedChanged
        If LoadingSet = False And rbMonthly.Checked = True Then
            UncheckAll(False)
            DisableAll(True, 1)
            chkEvery.Checked = False
            chkEvery.Enabled = False
            Dim bRbMonthly As Boolean = ValidateOK()
            clsBackup.bFinish = validateForms()
            enableFinish()
        End If
    End Sub
    ''' <summary>
    ''' Pattern shared by the five week-of-month boxes. Outside loading, checking one calls
    ''' ChangeNormal and unchecking calls ValidateOK. The Finish state is recomputed either way.
    ''' </summary>
    Private Sub chkFirst_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFirst.CheckedChanged
        If LoadingSet = False And chkFirst.Checked = True Then
            ChangeNormal()
        ElseIf LoadingSet = False And chkFirst.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
    Private Sub chkSecond_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSecond.CheckedChanged
        If LoadingSet = False And chkSecond.Checked = True Then
            ChangeNormal()
        ElseIf LoadingSet = False And chkSecond.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
    Private Sub chkThird_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkThird.CheckedChanged
        If LoadingSet = False And chkThird.Checked = True Then
            ChangeNormal()
        ElseIf LoadingSet = False And chkThird.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
    Private Sub chkFourth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFourth.CheckedChanged
        If LoadingSet = False And chkFourth.Checked = True Then
            ChangeNormal()
        ElseIf LoadingSet = False And chkFourth.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
    Private Sub chkFifth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFifth.CheckedChanged
        If LoadingSet = False And chkFifth.Checked = True Then
            ChangeNormal()
        ElseIf LoadingSet = False And chkFifth.Checked = False Then
            ValidateOK()
        End If
        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub
#End Region

#Region "Once Only"
    ''' <summary>
    ''' The start date controls are shown while Once Only is checked and hidden when it is
    ''' unchecked. Finish is enabled at the end in every case, loading included, without calling
    ''' validateForms.
    ''' </summary>
    Private Sub rbOnceOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOnceOnly.CheckedChanged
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
        btnFinish.Enabled = True
    End Sub
#End Region

#Region "On-Demand"
    ''' <summary>
    ''' Checking On Demand outside loading disables the start time, the attempt window and the
    ''' account group, and enables Finish. Every other case, including any call while loading,
    ''' re-enables them and recomputes Finish.
    ''' </summary>
    Private Sub rbOnDemand_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOnDemand.CheckedChanged
        If LoadingSet = False And rbOnDemand.Checked = True Then
            UncheckAll(False)
            DisableAll(False, 1)
            ddlStartTime.Enabled = False
            ddlAttemptWindow.Enabled = False
            gbWinAccount.Enabled = False
            btnFinish.Enabled = True
        Else
            ddlStartTime.Enabled = True
            ddlAttemptWindow.Enabled = True
            gbWinAccount.Enabled = True
            clsBackup.bFinish = validateForms()
            enableFinish()
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Until an override has been granted, the override password is read from Preferences,
    ''' decrypted and shown in txtOverridePW, then passed to frmLogin. With several rows, the last
    ''' one wins; with none, frmLogin receives Nothing. An OK result sets bOverridePW, so later
    ''' clicks on this form open the dialog at once.
    ''' </summary>
    Private Sub btnSAdvanced_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSAdvanced.Click
        Dim crypt As New clsEncrypt

        Try
            If bOverridePW = False Then
                Dim frmLoginPW As frmLogin
                Dim readerRead As IDataReader = Nothing
                Dim sReason As String = Nothing

                readerRead = RDAL.ExecReader("OverridePW", "Preferences", "")
                Do While readerRead.Read
                    txtOverridePW.Text = crypt.DecryptString(CStr(readerRead.Item("OverridePW")))
                    sReason = ""
                    sReason = txtOverridePW.Text()
                Loop

                ' The reader is closed and disposed, and the shared RDAL connection is closed,
                ' before the login dialog opens.
                If Not readerRead Is Nothing Then
                    readerRead.Close()
                    readerRead.Dispose()
                    RDAL.CloseConnection()
                End If

                frmLoginPW = New frmLogin(sReason, "")
                If frmLoginPW.ShowDialog() = DialogResult.OK Then
                    bOverridePW = True
                    fAdvanced = New frmAdvanced
                    fAdvanced.ShowDialog()
                End If
            Else
                fAdvanced = New frmAdvanced
                fAdvanced.ShowDialog()
            End If

        Catch exException As Exception

        End Try
    End Sub
#End Region

#Region "Periodic Control Checking"
    ''' <summary>
    ''' Runs together with chkSystem_CheckStateChanged, so Finish is recomputed after each checkbox
    ''' change.
    ''' </summary>
    Private Sub chkSystem_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
        chkSystem.CheckedChanged

        clsBackup.bFinish = validateForms()
        enableFinish()
    End Sub

    ''' <summary>
    ''' The label turns red while the user name is empty, and Finish is recomputed on each
    ''' keystroke.
    ''' </summary>
    Private Sub txtUserName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
        txtUserName.TextChanged

        clsBackup.bFinish = validateForms()
        If txtUserName.Text = "" Then
            lblUserName.ForeColor = Color.Red
        Else
            lblUserName.ForeColor = Color.Black
        End If
        enableFinish()

    End Sub

    ''' <summary>
    ''' Same rule as the user name: an empty password gives a red label, then Finish is recomputed.
    ''' </summary>
    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
        txtPassword.TextChanged
        clsBackup.bFinish = validateForms()
        If txtPassword.Text = "" Then
            lblPassword.ForeColor = Color.Red
        Else
            lblPassword.ForeColor = Color.Black
        End If
        enableFinish()
    End Sub
#End Region

    ''' <summary>
    ''' The clicked column becomes the sort key and the order flips on every click, even when a
    ''' different column is clicked. If Order is Ascending, the sort runs Descending.
    ''' </summary>
    Private Sub lvFileTypes_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvFileTypes.ColumnClick

        ' Set the column number that is to be sorted.
        lvwColumnSorter.SortColumn = e.Column

        ' Toggle the sort direction and perform the sort.
        If lvwColumnSorter.Order = SortOrder.Ascending Then
            lvwColumnSorter.Order = SortOrder.Descending
        Else
            lvwColumnSorter.Order = SortOrder.Ascending
        End If
        lvFileTypes.ListViewItemSorter = lvwColumnSorter
        lvFileTypes.Sort()
    End Sub


    ''' <summary>
    ''' Add mode opens the entry group and disables Edit and Delete, so only one of the three
    ''' actions is active.
    ''' </summary>
    Private Sub btnAutoAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoAdd.Click
        gbUType.Enabled = True
        btnAutoEdit.Enabled = False
        btnAutoDelete.Enabled = False

        clsBackup.AutoMode = "Add"
        btnAddToList.Text = "Add To List"
    End Sub

    ''' <summary>
    ''' Needs a focused row in lvUserTypes. Its name and extension are copied into the text boxes,
    ''' and its index is kept in intASIndex for btnAddToList to overwrite.
    ''' </summary>
    Private Sub btnAutoEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoEdit.Click
        gbUType.Enabled = True
        btnAutoAdd.Enabled = False
        btnAutoDelete.Enabled = False
        clsBackup.AutoMode = "Edit"
        btnAddToList.Text = "Update List"
        intASIndex = lvUserTypes.FocusedItem.Index
        txtTypeName.Text = lvUserTypes.FocusedItem.SubItems(0).Text
        txtTypeExt.Text = lvUserTypes.FocusedItem.SubItems(1).Text
    End Sub

    ''' <summary>
    ''' A record with status "3" is built from the focused row. An existing match found by
    ''' getTypeIndex is removed first, so arrFileTypes keeps one record for this type. The row is
    ''' then removed from the list view.
    ''' </summary>
    Private Sub btnAutoDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoDelete.Click
        Dim objFileTypes As New clsFileTypes
        With objFileTypes
            .FileTypeName = lvUserTypes.FocusedItem.SubItems(0).Text
            .FileTypeExt = lvUserTypes.FocusedItem.SubItems(1).Text
            .FileTypeStatus = CStr(3)
            .UserDefined = True
        End With

        Dim intTypeIndex As Integer = getTypeIndex(objFileTypes, arrFileTypes)

        If intTypeIndex >= 0 Then
            arrFileTypes.RemoveAt(intTypeIndex)
        End If

        arrFileTypes.Add(objFileTypes)

        lvUserTypes.FocusedItem.Remove()
    End Sub
    ''' <summary>
    ''' Add mode appends a row with the trimmed name and extension and image index 0. Edit mode
    ''' overwrites the row at intASIndex with the text as typed, untrimmed. The entry fields are
    ''' reset either way.
    ''' </summary>
    Private Sub btnAddToList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddToList.Click
        If clsBackup.AutoMode = "Add" Then
            Dim lviUser As ListViewItem = New ListViewItem(Trim(txtTypeName.Text), 0)
            lviUser.SubItems.Add(Trim(txtTypeExt.Text))
            lvUserTypes.Items.Add(lviUser)
        ElseIf clsBackup.AutoMode = "Edit" Then
            lvUserTypes.Items(intASIndex).SubItems(0).Text = txtTypeName.Text
            lvUserTypes.Items(intASIndex).SubItems(1).Text = txtTypeExt.Text
            btnAutoEdit.Enabled = False
        End If
        ClearAutoSelect()
    End Sub

    ''' <summary>
    ''' Empties both entry fields, restores the Add, Edit and Delete buttons, and closes the entry
    ''' group.
    ''' </summary>
    Private Sub btnASClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnASClear.Click
        txtTypeName.Text = ""
        txtTypeExt.Text = ""
        btnEnableAutoSelect()
        gbUType.Enabled = False

    End Sub

    ''' <summary>
    ''' Checking enables the button. The list is filled and the controls enabled only when
    ''' arrFileTypes already has entries. Unchecking clears the included and excluded labels and
    ''' disables the controls.
    ''' </summary>
    Private Sub chkAutoSelect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
        chkAutoSelect.CheckedChanged
        If chkAutoSelect.Checked Then
            btnAutoSelect.Enabled = True
            If arrFileTypes.Count > 0 Then
                AddFileExtToList()
                EnableAutoSelect(True)
            End If
        Else
            btnAutoSelect.Enabled = False
            lblFTypeIncluded.Text = ""
            lblFTypeExcluded.Text = ""
            EnableAutoSelect(False)

        End If
    End Sub

    ''' <summary>
    ''' Jumps to page 5. The first click starts PopulateRegFileType on a new thread and sets
    ''' bFileType. Later clicks call ShowPanel directly.
    ''' </summary>
    Private Sub btnAutoSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAutoSelect.Click
        intStep = 5
        If bFileType = False Then
            bFileType = True
            threadRegFile = New Thread(AddressOf PopulateRegFileType)
            threadRegFile.Start()
        Else
            ShowPanel()

        End If

    End Sub

End Class
End Namespace
