' Drives a multi-step backup set wizard form. It keeps two in-memory file type collections in step
' with two list views and summarises them in labels. It moves between wizard panels through a
' shared step counter and ShowPanel, and on finish writes the set, schedule, exclusions, file
' types and plugins through the data access object before handing control back to the client form.
' Toolbar buttons forward to the matching context menu handlers, each of which rebuilds an entry
' per selected row, replaces any earlier entry and refreshes the labels. One timer starts the
' background worker once per activation, and another counts ticks before showing the step tooltip.
#Region "Imports"
Imports System.Threading
Imports System.Security.Permissions
Imports LogicNP.FolderViewControl
Imports System.IO
Imports System
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Spinner
Imports Microsoft.Win32
Imports System.Management
Imports RBackupDAL
Imports QuadaVio.QuadaVio
#End Region

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

#Region " *** Generic Step Control Button Events *** "

    ''' <summary>
    ''' Rebuilds both summary labels from scratch on every call, walking arrFileTypes first and
    ''' arrFileTypes1 second, so extensions appear in collection order, joined by commas with no
    ''' spaces. Entries whose status is neither Include nor Exclude, such as the Clear status set by
    ''' the menu handlers, are skipped. It must be called after any change to either collection,
    ''' because nothing else keeps the labels in step.
    ''' </summary>
    Private Sub ListFileTypes()


        Dim ftObj As clsFileTypes
        ' Clearing first matters because the empty-text test below decides whether a comma is
        ' needed, and stale text would carry over the previous list.
        lblFTypeIncluded.Text = ""
        lblFTypeExcluded.Text = ""
        For Each ftObj In arrFileTypes
            If ftObj.FileTypeStatus = FileTypeStatus.Include Then
                If lblFTypeIncluded.Text = "" Then
                    lblFTypeIncluded.Text = ftObj.FileTypeExt
                Else
                    lblFTypeIncluded.Text = lblFTypeIncluded.Text & "," & ftObj.FileTypeExt
                End If
            ElseIf ftObj.FileTypeStatus = FileTypeStatus.Exclude Then
                If lblFTypeExcluded.Text = "" Then
                    lblFTypeExcluded.Text = ftObj.FileTypeExt
                Else
                    lblFTypeExcluded.Text = lblFTypeExcluded.Text & "," & ftObj.FileTypeExt
                End If
            End If
        Next

        For Each ftObj In arrFileTypes1
            If ftObj.FileTypeStatus = FileTypeStatus.Include Then
                If lblFTypeIncluded.Text = "" Then
                    lblFTypeIncluded.Text = ftObj.FileTypeExt
                Else
                    lblFTypeIncluded.Text = lblFTypeIncluded.Text & "," & ftObj.FileTypeExt
                End If
            ElseIf ftObj.FileTypeStatus = FileTypeStatus.Exclude Then
                If lblFTypeExcluded.Text = "" Then
                    lblFTypeExcluded.Text = ftObj.FileTypeExt
                Else
                    lblFTypeExcluded.Text = lblFTypeExcluded.Text & "," & ftObj.FileTypeExt
                End If
            End If
        Next

        ' Text of 120 characters or more is cut to its first 120 and given "...", so a
        ' 130-character list shows as 123 characters. A list of exactly 120 keeps all its text and
        ' still gains the ellipsis.
        If lblFTypeIncluded.Text.Length >= 120 Then
            lblFTypeIncluded.Text = lblFTypeIncluded.Text.Substring(0, 120) & "..."
        End If

        If lblFTypeExcluded.Text.Length >= 120 Then
            lblFTypeExcluded.Text = lblFTypeExcluded.Text.Substring(0, 120) & "..."
        End If

        ' "None" is set only after truncation, so an empty list never gets an ellipsis.
        If lblFTypeIncluded.Text = "" Then
            lblFTypeIncluded.Text = "None"
        End If

        If lblFTypeExcluded.Text = "" Then
            lblFTypeExcluded.Text = "None"
        End If

    End Sub

    Private Sub btnAExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAExclude.Click

        ' The button acts only when the list has items and some item has focus, but the menu
        ' handler it forwards to works on every selected row, not just the focused one.
        If lvFileTypes.Items.Count > 0 Then
            If Not IsNothing(lvFileTypes.FocusedItem) Then
                mnuFExclude_Click(sender, e)
            End If
        End If
    End Sub

    Private Sub btnAInclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAInclude.Click

        If lvFileTypes.Items.Count > 0 Then
            If Not IsNothing(lvFileTypes.FocusedItem) Then
                mnuFInclude_Click(sender, e)
            End If
        End If
    End Sub

    Private Sub btnAClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAClear.Click

        If lvFileTypes.Items.Count > 0 Then
            If Not IsNothing(lvFileTypes.FocusedItem) Then
                mnuFClear_Click(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same guard as the built-in type buttons, applied to the user-defined list.
    ''' </summary>
    Private Sub btnUClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUClear.Click

        If lvUserTypes.Items.Count > 0 Then
            If Not IsNothing(lvUserTypes.FocusedItem) Then
                mnuUClear_Click(sender, e)
            End If
        End If
    End Sub

    Private Sub btnUExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUExclude.Click

        If lvUserTypes.Items.Count > 0 Then
            If Not IsNothing(lvUserTypes.FocusedItem) Then
                mnuUExclude_Click(sender, e)
            End If
        End If
    End Sub

    Private Sub btnUInclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUInclude.Click

        If lvUserTypes.Items.Count > 0 Then
            If Not IsNothing(lvUserTypes.FocusedItem) Then
                mnuUInclude_Click(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each selected built-in row, sets the include icon, builds a fresh entry from the row's
    ''' name and extension columns, removes any entry getTypeIndex finds in either collection, and
    ''' appends the new one to arrFileTypes. After any menu action the type therefore lives only in
    ''' arrFileTypes, which the finish handler saves only when bUserDefined is True. An exception
    ''' stops the loop where it occurs, leaving earlier rows changed and skipping the label refresh.
    ''' </summary>
    Private Sub mnuFInclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFInclude.Click

        Dim ftObj As clsFileTypes

        Dim iCount, fRow, index As Integer
        Try


            For iCount = 0 To lvFileTypes.SelectedItems.Count - 1

                fRow = (lvFileTypes.SelectedItems(iCount).Index)
                lvFileTypes.Items(fRow).ImageIndex = iIconIndex

                ftObj = New clsFileTypes()
                With ftObj
                    .FileTypeName = lvFileTypes.Items(fRow).SubItems(0).Text
                    .FileTypeExt = lvFileTypes.Items(fRow).SubItems(1).Text
                    .FileTypeStatus = FileTypeStatus.Include
                    .UserDefined = False
                End With

                ' Removing from both collections keeps one entry per type, so switching a row from
                ' Exclude to Include replaces the old status rather than listing the extension
                ' under both labels.
                index = getTypeIndex(ftObj, arrFileTypes)
                If index >= 0 Then
                    arrFileTypes.RemoveAt(index)
                End If

                index = getTypeIndex(ftObj, arrFileTypes1)
                If index >= 0 Then
                    arrFileTypes1.RemoveAt(index)
                End If

                arrFileTypes.Add(ftObj)
                ftObj = Nothing

            Next
            ListFileTypes()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of the include handler, using eIconIndex and the Exclude status; the same
    ''' remove-then-append order keeps a single entry per type.
    ''' </summary>
    Private Sub mnuFExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFExclude.Click

        Dim ftObj As clsFileTypes
        Dim iCount, fRow As Integer
        Dim index As Integer
        Try
            For iCount = 0 To lvFileTypes.SelectedItems.Count - 1

                fRow = (lvFileTypes.SelectedItems(iCount).Index)
                lvFileTypes.Items(fRow).ImageIndex = eIconIndex

                ftObj = New clsFileTypes()
                With ftObj
                    .FileTypeName = lvFileTypes.Items(fRow).SubItems(0).Text
                    .FileTypeExt = lvFileTypes.Items(fRow).SubItems(1).Text
                    .FileTypeStatus = FileTypeStatus.Exclude
                    .UserDefined = False
                End With

                index = getTypeIndex(ftObj, arrFileTypes)
                If index >= 0 Then
                    arrFileTypes.RemoveAt(index)
                End If

                index = getTypeIndex(ftObj, arrFileTypes1)
                If index >= 0 Then
                    arrFileTypes1.RemoveAt(index)
                End If

                arrFileTypes.Add(ftObj)
                ftObj = Nothing

            Next
            ListFileTypes()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marks selected built-in rows as Clear. The entry is still appended to arrFileTypes, but
    ''' ListFileTypes skips Clear entries, so the type disappears from both labels.
    ''' </summary>
    Private Sub mnuFClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFClear.Click

        Dim ftObj As clsFileTypes
        Dim iCount, fRow As Integer
        Dim index As Integer
        Try
            For iCount = 0 To lvFileTypes.SelectedItems.Count - 1

                fRow = (lvFileTypes.SelectedItems(iCount).Index)
                lvFileTypes.Items(fRow).ImageIndex = lvFileTypes.Items(fRow).Index

                ftObj = New clsFileTypes()
                With ftObj
                    .FileTypeName = lvFileTypes.Items(fRow).SubItems(0).Text
                    .FileTypeExt = lvFileTypes.Items(fRow).SubItems(1).Text
                    .FileTypeStatus = FileTypeStatus.Clear
                    .UserDefined = False
                End With

                index = getTypeIndex(ftObj, arrFileTypes)
                If index >= 0 Then
                    arrFileTypes.RemoveAt(index)
                End If

                index = getTypeIndex(ftObj, arrFileTypes1)
                If index >= 0 Then
                    arrFileTypes1.RemoveAt(index)
                End If

                arrFileTypes.Add(ftObj)
                ftObj = Nothing

            Next
            ListFileTypes()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' User-defined rows use fixed image slots 1, 2 and 0 for include, exclude and clear, and their
    ''' entries carry UserDefined = True. Only arrFileTypes is searched for an earlier entry before
    ''' the new one is appended.
    ''' </summary>
    Private Sub mnuUInclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUInclude.Click

        Dim ftObj As clsFileTypes
        Dim iCount, fRow, index As Integer
        Try

            For iCount = 0 To lvUserTypes.SelectedItems.Count - 1

                fRow = (lvUserTypes.SelectedItems(iCount).Index)
                lvUserTypes.Items(fRow).ImageIndex = 1

                ftObj = New clsFileTypes()
                With ftObj
                    .FileTypeName = lvUserTypes.Items(fRow).SubItems(0).Text
                    .FileTypeExt = lvUserTypes.Items(fRow).SubItems(1).Text
                    .FileTypeStatus = FileTypeStatus.Include
                    .UserDefined = True
                End With

                index = getTypeIndex(ftObj, arrFileTypes)
                If index >= 0 Then
                    arrFileTypes.RemoveAt(index)
                End If
                arrFileTypes.Add(ftObj)
                ftObj = Nothing

            Next
            ListFileTypes()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the user-defined include handler, with image 2 and the Exclude status.
    ''' </summary>
    Private Sub mnuUExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUExclude.Click

        Dim ftObj As clsFileTypes
        Dim iCount, fRow, index As Integer
        Try
            For iCount = 0 To lvUserTypes.SelectedItems.Count - 1
                fRow = (lvUserTypes.SelectedItems(iCount).Index)
                lvUserTypes.Items(fRow).ImageIndex = 2
                ftObj = New clsFileTypes()
                With ftObj
                    .FileTypeName = lvUserTypes.Items(fRow).SubItems(0).Text
                    .FileTypeExt = lvUserTypes.Items(fRow).SubItems(1).Text
                    .FileTypeStatus = FileTypeStatus.Exclude
                    .UserDefined = True
                End With

                index = getTypeIndex(ftObj, arrFileTypes)
                If index >= 0 Then
                    arrFileTypes.RemoveAt(index)
                End If

                arrFileTypes.Add(ftObj)
                ftObj = Nothing
            Next
            ListFileTypes()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same flow with image 0 and the Clear status, which drops the type from both summary labels.
    ''' </summary>
    Private Sub mnuUClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUClear.Click

        Dim ftObj As clsFileTypes
        Dim iCount, fRow, index As Integer
        Try
            For iCount = 0 To lvUserTypes.SelectedItems.Count - 1
                fRow = (lvUserTypes.SelectedItems(iCount).Index)
                lvUserTypes.Items(fRow).ImageIndex = 0
                ftObj = New clsFileTypes()
                With ftObj
                    .FileTypeName = lvUserTypes.Items(fRow).SubItems(0).Text
                    .FileTypeExt = lvUserTypes.Items(fRow).SubItems(1).Text
                    .FileTypeStatus = FileTypeStatus.Clear
                    .UserDefined = True
                End With

                index = getTypeIndex(ftObj, arrFileTypes)
                If index >= 0 Then
                    arrFileTypes.RemoveAt(index)
                End If

                arrFileTypes.Add(ftObj)
                ftObj = Nothing

            Next
            ListFileTypes()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub folderView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles folderView.Click

    End Sub

    ''' <summary>
    ''' Runs SetIconIndex when the folder view control raises its Initialize event.
    ''' </summary>
    Private Sub folderView_Initialize(ByVal sender As Object, ByVal e As LogicNP.FolderViewControl.InitializeEventArgs) Handles folderView.Initialize
        SetIconIndex()
    End Sub

    ''' <summary>
    ''' Starts the background worker only on the first tick after activation. bActivated blocks a
    ''' second RunWorkerAsync, which would throw while the worker is still busy, and disabling the
    ''' timer stops further ticks. The cancel handler sets bActivated back to False.
    ''' </summary>
    Private Sub MainTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MainTimer.Tick
        If bActivated = False Then
            bgrWorker.WorkerReportsProgress = True
            bgrWorker.WorkerSupportsCancellation = True
            bgrWorker.RunWorkerAsync()
            bActivated = True
            MainTimer.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Writes regValue as the SetSch string under the application's Settings key in
    ''' HKEY_LOCAL_MACHINE, opened writable, so the process needs write access to that hive.
    ''' </summary>
    Private Sub ChangeSetSch(ByVal regValue As String)

        Dim oRegistryKey As Microsoft.Win32.RegistryKey = Nothing
        oRegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings", True)
        oRegistryKey.SetValue("SetSch", regValue)
        oRegistryKey.Close()

    End Sub


    ''' <summary>
    ''' Returns whether the given writer ID is reported available. The helper is late-bound through
    ''' Object, so Checkavailability and getsessionerror are resolved at run time. The remote client
    ''' is used on a 64-bit OS or when the named service is running; otherwise the local session is
    ''' used. Any error is logged and the function returns False, since bStatus becomes True only
    ''' from a successful call.
    ''' </summary>
    Public Function HasWriterInstalled(ByVal strWriterId As String) As Boolean
        On Error GoTo L1
        Dim bStatus As Boolean
        Dim sError As String
        Dim vssDll As Object

        If clsProperty.Is64BitOS Or isServiceRunning("Exchange Backup Agent") Then
            vssDll = New RemoteExchClient.VssClient
        Else
            vssDll = New VssLibrary.Session
        End If
        bStatus = vssDll.Checkavailability(strWriterId)
        If bStatus = False Then
            ' The session error text is logged only when it is non-empty, so an unavailable writer
            ' with no error reported leaves no log entry.
            sError = vssDll.getsessionerror
            If sError <> "" Then
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Error in finding writer. " & "Error: " & sError)
            End If
        End If
L0:
        HasWriterInstalled = bStatus
        Exit Function
L1:
        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "CheckVssWriter: " & Err.Description)
        Resume L0
    End Function

    ''' <summary>
    ''' Stops every background thread that is still alive and resets the shared wizard state. It
    ''' then brings the client form back with refreshed recent backup data and set list, and
    ''' disposes this form. Failures are logged with the method name rather than raised.
    ''' </summary>
    Private Sub lblCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlCancel.Click, lblCancel.Click

        Dim strMethodDetail As String = "QuadaVio.lblCancel_Click"

        Me.Cursor = Cursors.WaitCursor

        Try
            ' threadCulture and threadFileSet are checked only for IsAlive, while the two icon
            ' threads are also checked for Nothing, so either of those may be unassigned when
            ' Cancel is clicked.
            If threadCulture.IsAlive Then
                threadCulture.Abort()
            End If
            If Not threadSetIcons Is Nothing Then
                If threadSetIcons.IsAlive Then
                    threadSetIcons.Abort()
                End If
            End If
            If threadFileSet.IsAlive Then
                threadFileSet.Abort()
            End If
            If Not threadIconIndex Is Nothing Then
                If threadIconIndex.IsAlive Then
                    threadIconIndex.Abort()
                End If
            End If

            ' Resetting intToolTip and bActivated lets the tooltip timer and the worker start
            ' afresh if the wizard is opened again.
            cCrypto = Nothing
            clsProperty.BackupSetSettingsLoaded = False
            intToolTip = 0
            bActivated = False
            frmClient.ShowInTaskbar = True
            frmClient.DisableLastBackupFields()
            frmClient.ShowRecentBackup()
            frmClient.Show()

            clsProperty.dtBackupset = SetNames.GetBackupSets

            Me.Dispose(True)
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Unloaded] Backup Set")
        Catch exp As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & strMethodDetail & " : " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Moves one step back and disposes the schedule tooltip so it does not linger over the
    ''' previous panel. It then reloads the set list and lets ShowPanel display the panel for the
    ''' new step.
    ''' </summary>
    Private Sub lblBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlBack.Click, lblBack.Click

        intStep = intStep - 1

        If Not scheduleToolTip Is Nothing Then
            scheduleToolTip.Dispose()
        End If

        clsProperty.dtBackupset = SetNames.GetBackupSets

        ShowPanel()

    End Sub

    ''' <summary>
    ''' Validates a new set name once, guarded by isBackupSetVerfied, then advances the step and
    ''' redraws. A name is rejected when GetSetID returns a non-zero ID, or when, trimmed and
    ''' lowered, it equals "vmware", "hyper-v" or BMR_SET_NAME; for example " VMware " is refused. A
    ''' rejection hides the Next panel and returns without changing the step.
    ''' </summary>
    Private Sub lblNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlNext.Click, lblNext.Click

        Dim iSetID As Integer
        Dim l As ListViewItem

        If isBackupSetVerfied = False Then

            If Not Trim(txtBSName.Text) = "" Then
                ' The flag is set before the checks, so this block is entered only on the first
                ' click that has a non-empty name.
                isBackupSetVerfied = True
                iSetID = 0

                iSetID = RDAL.GetSetID(Trim(txtBSName.Text))

                If iSetID <> 0 Then
                    MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSetAlreadyExistMsg", "Backup Set Name Already Exist, Duplicates Not Allowed"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                    pnlNext.Visible = False
                    Exit Sub
                Else
                    If txtBSName.Text.Trim.ToLower = "vmware" Then
                        MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Reserved", "Reserved") & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBSName", "Backup Set Name"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                        pnlNext.Visible = False
                        Exit Sub
                    End If
                    'The name "BMR" should not be allowed as a set name.
                    If txtBSName.Text.Trim.ToLower = LCase(BMR_SET_NAME) Then
                        MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Reserved", "Reserved") & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBSName", "Backup Set Name"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                        pnlNext.Visible = False
                        Exit Sub
                    End If
                    If txtBSName.Text.Trim.ToLower = "hyper-v" Then
                        MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Reserved", "Reserved") & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBSName", "Backup Set Name"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                        pnlNext.Visible = False
                        Exit Sub
                    End If
                End If
                ' The header shows the label prefix and the untrimmed name as typed.
                lblHBSName.Text = sBackupSet & " - " & txtBSName.Text
            End If

            ' With auto-select on and a new set being created, every row whose text is
            ' "user-defined file set*", in any letter case, is checked.
            If clsAdvanceSetup.AutoSelect And rbCreateBackupSet.Checked Then

                For Each l In lvFileSet.Items
                    If l.Text.ToLower = "user-defined file set*" Then
                        l.Checked = True
                    End If
                Next

            End If

        End If

        intStep = intStep + 1

        ' On reaching step 3, a suspended set is forced to on-demand and its schedule and backup
        ' type groups are locked; otherwise both groups are enabled.
        If intStep = 3 Then

            If chksuspend.Checked = True Then
                rbOnDemand.Checked = True
                gbSchedule.Enabled = False
                gbBackupType.Enabled = False
            Else
                gbSchedule.Enabled = True
                gbBackupType.Enabled = True
            End If

        End If

        clsProperty.dtBackupset = SetNames.GetBackupSets

        ShowPanel()

    End Sub

    ''' <summary>
    ''' Saves the wizard's choices and returns to the client form. The name must be non-empty: the
    ''' text box for a new set, the combo box for an existing one. A scheduled set that does not use
    ''' the system account also needs a password. val_result records the phase reached, so a logged
    ''' "Phase 5" means the failure happened in DeleteFileExt. On error the log is written, the
    ''' cursor reset, and the method exits with the form still open.
    ''' </summary>
    Private Sub lblFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pnlFinish.Click, lblFinish.Click

        Dim chk As Boolean
        Dim val_result As Integer
        Dim startbs As RegistryKey
        Dim strDesktopPath As String
        Dim strUsername As String
        Dim strBSName As String
        Dim strMethodDetail As String = "QuadaVio.lblFinish_Click"

        val_result = 0
        On Error GoTo L1
        Me.Cursor = Cursors.WaitCursor

        If rbCreateBackupSet.Checked = True Then
            If Trim(txtBSName.Text) = "" Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSetNameEmptyMsg", "Empty Backup Set Name, Not Allowed"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                pnlFinish.Enabled = False
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        Else
            If Trim(cmbBSName.Text) = "" Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSetNameEmptyMsg", "Empty Backup Set Name, Not Allowed"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                pnlFinish.Enabled = False
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        End If
        val_result = 1
        If rbOnDemand.Checked = False Then
            If chkSystem.Checked = False Then
                If txtPassword.Text = "" Then
                    MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "WindowsAccountEmptyMsg", "Enter Windows Account Password, Cannot Be Empty"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Schedule", "Schedule"), MessageBoxButtons.OK)
                    Me.Cursor = Cursors.Default
                    Exit Sub
                End If
            End If
        End If

        ' The set and schedule are saved before GetSetID so that a newly created set already has
        ' an ID for the exclusion, file and type rows written after it.
        SaveSet()
        SaveSchedule()
        val_result = 2
        If rbCreateBackupSet.Checked = True Then
            RDAL.BUSetID = RDAL.GetSetID(Trim(txtBSName.Text))
            strBSName = Trim(txtBSName.Text)
            SaveBackupExclusions(RDAL.BUSetID)
        Else
            strBSName = cmbBSName.Text
        End If
        val_result = 3
        RDAL.IncludeExcludeFile(RDAL.BUSetID, strBSName, arrSelectedFilePath)
        ' The selected paths are cleared once written, so a later save does not write them again.
        arrSelectedFilePath.Clear()
        val_result = 4
        ' Existing set and file extension rows are deleted before SaveFileType runs, so the
        ' collections replace the stored types rather than adding to them.
        RDAL.DeleteBackupSet(RDAL.BUSetID, 1)
        val_result = 5
        RDAL.DeleteFileExt(RDAL.BUSetID)
        val_result = 6
        ' arrFileTypes holds every entry changed through the menus, built-in or user-defined, but
        ' is written only when bUserDefined is True; arrFileTypes1 is always written.
        If bUserDefined = True Then
            SaveFileType(arrFileTypes)
        End If
        val_result = 7
        SaveFileType(arrFileTypes1)
        val_result = 8
        ' Plugins attached to the set are deleted and then reinserted from RDAL.dtPlugin.
        RDAL.DeleteBackupSetAddedPlugins(RDAL.BUSetID)
        val_result = 9
        'Inserts newly added pulgins
        chk = RDAL.InsertPlugins(RDAL.dtPlugin)

        strUsername = System.Environment.UserName
        strDesktopPath = GetSpecialFolderPath("Desktop")

        ' For a new set the desktop shortcut is always created or updated; for an existing set it
        ' is created only if no shortcut to rbclient.exe exists yet.
        If chkShortcut.Checked = True Then
            If rbCreateBackupSet.Checked = True Then
                Link.Update(strDesktopPath, clsProperty.AppFolder & "\\rbclient.exe", clsProperty.ProductName & "_" & txtBSName.Text, txtBSName.Text, True)
            Else
                If Link.Exists(strDesktopPath, clsProperty.AppFolder & "\\rbclient.exe") = False Then
                    Link.Update(strDesktopPath, clsProperty.AppFolder & "\\rbclient.exe", clsProperty.ProductName & "_" & cmbBSName.Text, cmbBSName.Text, True)
                End If
            End If
        End If
        val_result = 10
        Me.Cursor = Cursors.Default
        startbs = Nothing
        startbs = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings", True)
        If rbCreateBackupSet.Checked = True Then
            MsgBox(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "msgBackupSet", "Backup Set") & ":" & strBSName & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "SavedMsg", "Saved Successfully"), MsgBoxStyle.OkOnly, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "SaveSet", "Save Set"))
        Else
            MsgBox(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "msgBackupSet", "Backup Set") & ":" & strBSName & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "UpdatedMsg", "Updated Successfully"), MsgBoxStyle.OkOnly, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "SaveSet", "Save Set"))
        End If
        RDAL.CloseConnection()
        val_result = 11
        ' StartBS is set to "False" only after the success message, so a failure in any earlier
        ' phase leaves its value unchanged.
        startbs.SetValue("StartBS", "False")
        startbs.Close()

        cCrypto = Nothing
        System.Threading.Thread.Sleep(500)

        RDAL.CloseConnection()
        val_result = 12

        frmClient.ShowRecentBackup()
        frmClient.Timer1.Enabled = True

        frmClient.RefreshDB()
        frmClient.Show()
        GC.Collect()
        Me.Dispose(True)
L0:
        Exit Sub
L1:
        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Phase " & val_result & " Module: " & strMethodDetail & " : " & Err.Description)
        Me.Cursor = Cursors.Default
        Resume L0
    End Sub

    ''' <summary>
    ''' Counts ticks in intToolTip. Starting from 0, the counter reaches 3 after three ticks, and
    ''' the fourth tick shows the balloon, resets the counter to 1 and stops the timer. A counter
    ''' above 3 just stops the timer. Any exception is caught, so a failed tooltip does not
    ''' interrupt the form.
    ''' </summary>
    Private Sub timerToolTip_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerToolTip.Tick

        Try
            If intToolTip = 3 Then
                'Show the tooltip and specify the Form-relative location to display at, 
                'along with the duration that  the tooltip will be shown.
                If iToolTipDuration > 0 Then

                    StepToolTip_1.UseFading = True
                    StepToolTip_1.IsBalloon = True
                    StepToolTip_1.Active = True
                    StepToolTip_1.ShowAlways = False
                    ' The balloon appears 150 pixels left of lblToolTip for iToolTipDuration
                    ' seconds; for example, 5 gives 5000 milliseconds.
                    StepToolTip_1.Show(StepOneToolTip, lblToolTip, lblToolTip.Left - 150, lblToolTip.Top, iToolTipDuration * 1000)
                End If
                intToolTip = 1
                timerToolTip.Enabled = False
            ElseIf intToolTip > 3 Then
                timerToolTip.Enabled = False
            Else
                intToolTip = intToolTip + 1
            End If
        Catch
        End Try


    End Sub

#End Region


End Class
