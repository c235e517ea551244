' Handles the backup-set form's list, tree and button events: toggling a predefined file set,
' picking, loading or deleting a backup set, starting a backup or copy-to-disk run through
' rbclient.exe, and marking folders Include, Exclude or Clear. Every folder mark follows one path:
' set the node overlay, call SyncBackupSource and changeIcon, replace that path's entry in
' arrSelectedFilePath, then bold or un-bold the node and its ancestors. Shared flags link the
' handlers: isFolderViewChecked lets a folder-view menu action skip one lvFileSet ItemCheck,
' bSelectFileSet makes BeforeExpand apply file-set extensions, and the LOCK flags hide or disable
' controls. The include and exclude overlay indexes that the handlers compare come from
' SetIconIndex.
Imports System.Threading


Namespace QuadaVio
Partial Public Class frmBackupSet
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs before a predefined file-set row changes check state; e.CurrentValue is the state
    ''' before the click, so Unchecked means the row is being checked. Each entry of the set is
    ''' either a folder path, passed to SelectBackupSource, or a file extension, marked by the path
    ''' HKEY_CLASSES_ROOT and stored in arrFileTypes1.
    ''' </summary>
    Private Sub lvFileSet_ItemCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lvFileSet.ItemCheck
        Dim StrProcName As String
        StrProcName = "QuadaVio.lvFileSet_ItemCheck"
        ' isFolderViewChecked is set by the folder-view menu handler; when it is set, this event
        ' only clears it, so exactly one ItemCheck after a folder-view action does no work.
        If Not isFolderViewChecked Then
            Dim ArrFSet As ArrayList
            Dim objFileTypes As clsFileTypes
            Dim fSet As New FileSet
            Dim intPos As Integer
            Dim strChildPath As String
            Dim chNode As LogicNP.FolderViewControl.FOVTreeNode
            Try
                ArrFSet = GetFileSet(lvFileSet.Items(e.Index).Text)
                ' Once any set has been toggled, BeforeExpand also applies file-set extensions to
                ' each folder opened afterwards.
                bSelectFileSet = True
                ' Row being checked: folders go to SelectBackupSource with state 1, the value the
                ' folder-view menu uses for Include, and extensions are stored with FileTypeStatus
                ' 2.
                If e.CurrentValue = CheckState.Unchecked Then
                    For Each fSet In ArrFSet
                        If Not fSet.FileSetPath = "HKEY_CLASSES_ROOT" Then
                            clsBackup.SyncBackupSource = False
                            SelectBackupSource(fSet.FileSetPath.ToString, 1)
                        Else
                            objFileTypes = New clsFileTypes
                            With objFileTypes
                                .FileTypeName = clsFileIcon.GetFileDescription(fSet.FileSetExt)
                                .FileTypeExt = fSet.FileSetExt
                                .FileTypeStatus = 2
                                .UserDefined = False
                            End With
                            ' getTypeIndex finds an existing entry for the same type; removing it
                            ' before the Add keeps one entry per type, holding the latest status
                            ' at the end of the list.
                            intPos = getTypeIndex(objFileTypes, arrFileTypes1)
                            If intPos >= 0 Then
                                arrFileTypes1.RemoveAt(intPos)
                            End If
                            arrFileTypes1.Add(objFileTypes)
                        End If
                    Next
                    objFileTypes = Nothing
                ElseIf e.CurrentValue = CheckState.Checked Then
                    For Each fSet In ArrFSet
                        If Not fSet.FileSetPath = "HKEY_CLASSES_ROOT" Then
                            clsBackup.SyncBackupSource = False
                            SelectBackupSource(fSet.FileSetPath.ToString, 3)
                        Else
                            objFileTypes = New clsFileTypes
                            With objFileTypes
                                .FileTypeName = clsFileIcon.GetFileDescription(fSet.FileSetExt)
                                .FileTypeExt = fSet.FileSetExt
                                .FileTypeStatus = 3
                                .UserDefined = False
                            End With
                            intPos = getTypeIndex(objFileTypes, arrFileTypes1)
                            If intPos >= 0 Then
                                arrFileTypes1.RemoveAt(intPos)
                            End If
                            arrFileTypes1.Add(objFileTypes)
                        End If
                    Next
                    objFileTypes = Nothing
                End If
                ' fSet still holds the last entry visited by whichever loop ran, so this refresh
                ' depends on that last entry being an extension.
                If fSet.FileSetPath = "HKEY_CLASSES_ROOT" Then
                    ' Each path in ChildNodePath is reselected, and only nodes that are already
                    ' expanded get their extension marks and overlays redrawn.
                    For Each strChildPath In ChildNodePath
                        folderView.SelectNode(strChildPath, True)
                        If folderView.SelectedNode.Expanded Then
                            chNode = folderView.SelectedNode
                            SelectFileSetExt(chNode, Nothing)
                            OverlayFileSet(chNode, Nothing)
                        End If
                    Next
                End If
            Catch e1 As Exception
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & StrProcName & " : " & e1.Message)
            End Try
        Else
            isFolderViewChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Rejects a name already in the database: GetSetID returns a nonzero id for an existing set,
    ''' which VB reads as True, and Next is then disabled. A blank name is ignored; otherwise the
    ''' header label shows the new name.
    ''' </summary>
    Private Sub txtBSName_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBSName.LostFocus
        If Trim(txtBSName.Text) = "" Then Exit Sub
        Dim iSetID As Int32 = 0
        iSetID = RDAL.GetSetID(Trim(txtBSName.Text))
        If iSetID Then
            MessageBox.Show("Backup Set Name Already Exist, Duplicates Not Allowed", "Backup Set", MessageBoxButtons.OK)
            btnNext.Enabled = False
        Else
            lblHBSName.Text = sBackupSet & " - " & txtBSName.Text
        End If
    End Sub
    Private Sub btnBSDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBSDelete.Click
        Dim StrProcName As String
        StrProcName = "QuadaVio.btnBSDelete_Click"
        ' A BUSetID of 0 means no set is loaded, so there is nothing to delete.
        If RDAL.BUSetID = 0 Then Exit Sub
        Try
            ' The scheduled task for a set is named rb- plus the trimmed set name, for example
            ' rb-Docs; it is deleted only when TaskStatus reports a nonzero state.
            Dim schedName As String = "rb-" & Trim(cmbBSName.Text)
            Dim schedState As Integer = TaskStatus(schedName)
            If Not schedState = 0 Then
                Dim schedName1 As String = "rb-" & Trim(cmbBSName.Text)
                deleteTask(schedName1)
            End If
            Link.Update(Environment.SpecialFolder.DesktopDirectory, AppFolder & "\\rbclient.exe", "RBS_ " & cmbBSName.Text, cmbBSName.Text, False)
            ' All three deletes use BUSetID, so they must run before PopulateBackupSet and the
            ' selection change below, which can load another set and replace BUSetID.
            RDAL.DeleteSet(RDAL.BUSetID)
            RDAL.DeleteSchedule(RDAL.BUSetID)
            RDAL.DeleteBackupSet(RDAL.BUSetID, 0)
            PopulateBackupSet()
            ' This raises SelectedIndexChanged, which loads the new first set. If the list is
            ' empty the stored set is cleared and the form is emptied.
            If cmbBSName.Items.Count > 0 Then
                cmbBSName.SelectedIndex = 0
            Else
                RDAL.BUSetID = 0
                RDAL.BUSetName = ""
                ClearForms()
            End If
        Catch e1 As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & StrProcName & " : " & e1.Message)
        End Try

    End Sub

    Private Sub cmbBSName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbBSName.SelectedIndexChanged
        Dim StrProcName As String
        StrProcName = "QuadaVio.cmbBSName_SelectedIndexChanged"
        Try
            ' Reloads only when the chosen name differs from the loaded set's name, so reselecting
            ' the current set does nothing; after a delete BUSetName still holds the deleted name,
            ' so selecting the first remaining set does reload.
            If Not RDAL.BUSetName = cmbBSName.Text Then
                LoadSettings()
            End If
        Catch e1 As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & StrProcName & " : " & e1.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the form, then for a non-blank combo name stores the name, its index and its id in
    ''' RDAL before calling the schedule, file-set and backup-set loaders, and applies auto-select
    ''' when the stored flag is set. The wait cursor and spinner cover the whole load, and intStep
    ''' returns to 1 whether or not a set was loaded.
    ''' </summary>
    Private Sub LoadSettings()
        Cursor = Cursors.WaitCursor
        Dim StrProcName As String = "Load Settings"
        SpinProgress1.Visible = True
        SpinProgress1.Enabled = True
        ClearForms()
        If Trim(cmbBSName.Text) <> "" Then
            comboPosition = cmbBSName.SelectedIndex
            RDAL.BUSetName = cmbBSName.Text
            RDAL.BUSetID = RDAL.GetSetID(RDAL.BUSetName)
            populateSchedule()
            LoadFileSetExt()
            LoadBackupSet()
            Dim readAutoSelect As IDataReader
            ' LoadAutoSelect runs once for each returned row whose AutoSelect column is True;
            ' afterwards the reader is closed and disposed and the RDAL connection closed.
            readAutoSelect = RDAL.ReadSetName(RDAL.BUSetID, "AutoSelect")
            Do While readAutoSelect.Read
                If readAutoSelect("AutoSelect") = True Then
                    LoadAutoSelect()
                End If
            Loop
            readAutoSelect.Close()
            readAutoSelect.Dispose()
            RDAL.CloseConnection()
            lblHBSName.Text = sBackupSet & " - " & RDAL.BUSetName
            btnNext.Enabled = True
        End If

        Cursor = Cursors.Default
        SpinProgress1.Enabled = False
        SpinProgress1.Visible = False
        intStep = 1
    End Sub

    ''' <summary>
    ''' Logs the start, then launches rbclient.exe on a worker thread; the Try covers only starting
    ''' that thread, since Process.Start runs inside StartBackupNow on the new thread.
    ''' </summary>
    Private Sub btnRunNow_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRunNow.Click
        Dim StrProcName As String = "QuadaVio.btnRunNow_Click"
        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Backup Started] : BackupSet : " & RDAL.BUSetName.ToString)
        Dim thRunNow As New Thread(AddressOf StartBackupNow)
        Try
            thRunNow.Start()
        Catch e1 As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & StrProcName & " : " & e1.Message)
        End Try
    End Sub

    Private Sub StartBackupNow()
        ' The command line is run followed by the set name, so set Docs gives run Docs.
        Dim runNow As String = "run " & RDAL.BUSetName.ToString
        System.Diagnostics.Process.Start(AppFolder & "\rbclient.exe", runNow)
    End Sub

    Private Sub btnCopyToDisk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCopyToDisk.Click
        Dim StrProcName As String
        StrProcName = "QuadaVio.btnCopyToDisk_Click"
        Dim outPath As String
        Try
            ' After the first Yes, the folder browser repeats until a path is confirmed: No on the
            ' confirmation jumps back to analyzePath, and Reset clears the earlier choice so a
            ' cancelled browser leaves an empty path, which ends the handler.
            Dim dResult As DialogResult = MessageBox.Show("Do you wish to do a Copy-To-Disk Backup?", "Copy to Disk", MessageBoxButtons.YesNo)
            If dResult = DialogResult.Yes Then
analyzePath:
                dlgFolderBrowser.Reset()
                dlgFolderBrowser.ShowDialog()
                outPath = dlgFolderBrowser.SelectedPath
                If Trim(outPath) = "" Then
                    Exit Sub
                Else
                    dResult = MessageBox.Show("The path you have chosen for the Local backup is: " & outPath.ToString() & ".  Click Yes to Confirm, No to Change", "Copy to Disk", MessageBoxButtons.YesNo)
                    ' The trailing backslash is doubled because Windows command-line parsing reads
                    ' a backslash right before a quote as an escaped quote, so a root such as E:\
                    ' would otherwise swallow the closing quote.
                    If dResult = DialogResult.Yes Then
                        ' Example: set Docs and path E:\Backup give "runc2d$$Docs$$E:\Backup", quoted
                        ' as one argument (a trailing backslash doubled). The set name and the path
                        ' are split on "$$".
                        System.Diagnostics.Process.Start(AppFolder & "\rbclient.exe", """runc2d$$" & Trim(RDAL.BUSetName) & "$$" & outPath & If(outPath.EndsWith("\"), "\", "") & """")
                    Else
                        outPath = ""
                        GoTo analyzePath
                    End If
                End If
            End If
        Catch e1 As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & StrProcName & " : " & e1.Message)
        End Try
    End Sub


    ''' <summary>
    ''' On close, the two worker threads are aborted if still running, and a new frmClient is shown.
    ''' </summary>
    Private Sub frmBackup_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        If threadPanel.IsAlive Then
            threadPanel.Abort()
        End If
        If threadCulture.IsAlive Then
            threadCulture.Abort()
        End If
        Dim objFrmClient As New frmClient
        With objFrmClient
            .Show()
        End With

    End Sub

    ''' <summary>
    ''' Adds a leading dot only when the text has no dot anywhere: doc becomes .doc, a.b stays as it
    ''' is, and an empty box becomes a lone dot.
    ''' </summary>
    Private Sub txtTypeExt_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTypeExt.LostFocus
        If InStr(txtTypeExt.Text, ".", CompareMethod.Text) = 0 Then
            txtTypeExt.Text = "." & txtTypeExt.Text
        End If

    End Sub

    ''' <summary>
    ''' Called from a worker thread, it re-invokes itself on the UI thread through Invoke, since the
    ''' tree and list controls may only be changed there.
    ''' </summary>
    Private Sub SetIconIndex()
        Dim StrProcName As String = "QuadaVio.SetIconIndex"

        If Me.InvokeRequired Then
            Dim del As New MethodInvoker(AddressOf SetIconIndex)
            Me.Invoke(del)
        Else
            Try

                Dim inStream As System.IO.Stream
                Dim fileIcon As Icon
                Dim uIconPath As String
                inStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.checkg3216.ico")
                ' AddCustomIcon returns the icon's index, and SetOverlayIcon turns that into the
                ' overlay index kept in includeIconIndex and excludeIconIndex, the values the
                ' handlers here compare node overlays against.
                includeIconIndex = folderView.AddCustomIcon(New Icon(inStream))
                inStream.Close()
                includeIconIndex = folderView.SetOverlayIcon(includeIconIndex)
                inStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.redx3216.ico")
                excludeIconIndex = folderView.AddCustomIcon(New Icon(inStream))
                inStream.Close()
                excludeIconIndex = folderView.SetOverlayIcon(excludeIconIndex)
                ' The three user file-type icons go into imgUserIconList at indexes 0, 1 and 2, in
                ' the order UFileType, iFileType, eFileType.
                uIconPath = Application.StartupPath & "\Img\UFileType.ico"
                fileIcon = New Icon(uIconPath)
                imgUserIconList.Images.Add(fileIcon)
                fileIcon = New Icon(Application.StartupPath & "\Img\iFileType.ico")
                imgUserIconList.Images.Add(fileIcon)
                fileIcon = New Icon(Application.StartupPath & "\Img\eFileType.ico")
                imgUserIconList.Images.Add(fileIcon)
                lvUserTypes.SmallImageList = imgUserIconList
                lvUserTypes.LargeImageList = imgUserIconList
                lvUserTypes.View = View.Details
                lvUserTypes.Columns.Add("File Type", 300, HorizontalAlignment.Left)
                lvUserTypes.Columns.Add("Extension", 150, HorizontalAlignment.Left)
            Catch e1 As Exception
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & StrProcName & " : " & e1.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handles Include, Exclude and Clear from the tree's custom menu; the captions tested here
    ''' must match those added in folderView_PopupContextMenu. Setting isFolderViewChecked makes the
    ''' next lvFileSet ItemCheck do nothing.
    ''' </summary>
    Private Sub folderView_CustomContextMenuItemSelect(ByVal sender As Object, ByVal e As LogicNP.FolderViewControl.FolderViewCustomContextMenuItemSelectEventArgs) Handles folderView.CustomContextMenuItemSelect
        Dim chnCheckState As Integer
        Dim strSFilePath As String
        Dim StrProcName As String
        StrProcName = "QuadaVio.folderView_CustomContextMenuItemSelect"

        Try
            Dim Node1 As LogicNP.FolderViewControl.FOVTreeNode
            isFolderViewChecked = True
            ' A node whose parent carries the exclude overlay cannot be re-marked from this menu.
            If e.Node.Parent.OverlayIconIndex <> excludeIconIndex Then
                strSFilePath = e.Node.Path.ToString
                ' A path of three characters or fewer, such as C:\, is a drive root; only Include
                ' on it raises the warning, and No leaves the node untouched.
                If strSFilePath.Length <= 3 And e.Caption = "Include" Then
                    If MessageBox.Show("We do not recommend selecting the entire drive.  Scanning and backup will take too long." & vbCrLf & _
                     "Instead, select only critical files and folders." & vbCrLf & vbCrLf & _
                     "Select Yes to continue anyway.  Select No to cancel", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then
                        Return
                    End If
                End If

                Dim objFileInfo As RBackupDAL.FileSelection = New RBackupDAL.FileSelection
                folderView.SelectNode(strSFilePath, True)
                Node1 = folderView.SelectedNode
                ' State codes are Include 1, Exclude 2 and Clear 3; Exclude or Clear on My
                ' Computer also empties the file-set list.
                If e.Caption = "Include" Then
                    e.Node.OverlayIconIndex = includeIconIndex
                    chnCheckState = 1
                ElseIf e.Caption = "Exclude" Then
                    e.Node.OverlayIconIndex = excludeIconIndex
                    chnCheckState = 2
                    If e.Node.DisplayName.ToString = "My Computer" Then
                        ClearLVFileSet()
                    End If
                ElseIf e.Caption = "Clear" Then
                    e.Node.OverlayIconIndex = OverlayIcons.None
                    chnCheckState = 3
                    If e.Node.DisplayName.ToString = "My Computer" Then
                        ClearLVFileSet()
                    End If
                End If
                SyncBackupSource(strSFilePath, chnCheckState)
                changeIcon(e.Node, chnCheckState)
                ' Records the full path with its state; getArrayIndex finds any earlier record for
                ' the same path, which is removed so arrSelectedFilePath keeps one entry per path
                ' carrying its latest state.
                FInfo = New IO.DirectoryInfo(strSFilePath)
                With objFileInfo
                    .FilePath = FInfo.FullName
                    .IEStatus = chnCheckState
                End With
                Dim intPos As Integer
                intPos = getArrayIndex(objFileInfo, arrSelectedFilePath)
                If intPos >= 0 Then
                    arrSelectedFilePath.RemoveAt(intPos)
                End If
                arrSelectedFilePath.Add(objFileInfo)
                ' Included and excluded nodes are bold and boldParent marks their ancestors; Clear
                ' removes the bold again.
                If chnCheckState = 1 Or chnCheckState = 2 Then
                    e.Node.Bold = True
                    boldParent(e.Node, True, False)
                Else
                    e.Node.Bold = False
                    boldParent(e.Node, False, False)
                End If
            End If
        Catch e1 As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & StrProcName & " : " & e1.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The shell's own menu items are always removed; when FileSelectionLOCK is set the menu stays
    ''' empty, so no selection can be changed from it.
    ''' </summary>
    Private Sub folderView_PopupContextMenu(ByVal sender As Object, ByVal e As LogicNP.FolderViewControl.PopupContextMenuEventArgs) Handles folderView.PopupContextMenu
        e.ShellMenu.Clear()
        If Not FileSelectionLOCK Then
            e.ShellMenu.AddItem("Include")
            e.ShellMenu.AddItem("Exclude")
            e.ShellMenu.AddItem("Clear")
        End If
    End Sub

    ''' <summary>
    ''' Before a folder opens, its first child and the folder's overlay state (1 include, 2 exclude,
    ''' 0 none) are put in fNode and cStatus, which OverlayIcon reads since it takes no arguments.
    ''' </summary>
    Private Sub folderView_BeforeExpand(ByVal sender As Object, ByVal e As LogicNP.FolderViewControl.FolderViewCancelEventArgs) Handles folderView.BeforeExpand
        If Not FileSelectionLOCK Then
            Dim chNode As LogicNP.FolderViewControl.FOVTreeNode

            chNode = e.Node.GetChild(True)
            If Not IsNothing(chNode) Then
                fNode = chNode
                If e.Node.OverlayIconIndex = includeIconIndex Then
                    cStatus = 1
                ElseIf e.Node.OverlayIconIndex = excludeIconIndex Then
                    cStatus = 2
                Else
                    cStatus = 0
                End If
                OverlayIcon()
            End If
        End If
        ' The auto-select and file-set extension marks are applied even while file selection is
        ' locked.
        If chkAutoSelect.Checked Then
            SelectAutoSelectExt(e.Node, Nothing, True)
        End If
        If bSelectFileSet Then
            SelectFileSetExt(e.Node, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' When currNode's parent is displayed as My Computer, currNode is collapsed and returned;
    ''' otherwise the walk recurses on the parent and then collapses currNode.
    ''' </summary>
    Private Function GetFolderViewRoot(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode) As LogicNP.FolderViewControl.FOVTreeNode
        Dim rNode As LogicNP.FolderViewControl.FOVTreeNode
        rNode = Nothing

        Dim StrProcName As String = ""
        Try
            If Not IsNothing(currNode.Parent) Then
                If currNode.Parent.DisplayName <> "My Computer" Then
                    Dim nPath As String
                    nPath = currNode.Parent.Path.ToString
                    GetFolderViewRoot(currNode.Parent)
                    currNode.Expanded = False
                Else
                    currNode.Expanded = False
                    rNode = currNode
                End If

            Else
                If currNode.Parent.DisplayName.ToString = "My Computer" Then
                    rNode = currNode
                End If
            End If
        Catch e1 As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & StrProcName & " : " & e1.Message)
        End Try
        Return rNode
    End Function


    ''' <summary>
    ''' Applies the client lock flags, each one set disabling or hiding its controls. FileMenuLOCK
    ''' is tested before NewBackupSetLOCK, so when both are set the FileMenuLOCK branch also
    ''' disables delete and rename.
    ''' </summary>
    Private Sub SetClientLocks()
        If SchedulerLOCK Then
            Me.PnlStep3.Enabled = False
        Else
            Me.PnlStep3.Enabled = True
        End If
        If FileSelectionLOCK Then
            lvFileSet.Enabled = False
            pnlButtons.Visible = False
        Else
            pnlButtons.Visible = True
            SetButtonImage()
        End If
        If FileMenuLOCK Then
            rbCreateBackupSet.Enabled = False
            btnBSDelete.Enabled = False
            btnRename.Enabled = False
            GroupBox2.Visible = False
            chkShortcut.Visible = False
        ElseIf NewBackupSetLOCK Then
            rbCreateBackupSet.Enabled = False
            GroupBox2.Visible = False
            chkShortcut.Visible = False
        End If
        If DeleteFilesLOCK Then
            btnBSDelete.Visible = False
        End If
        If CopyToDiskLOCK Then
            btnCopyToDisk.Enabled = False
        End If
        ' With the auto-select controls hidden, the file-set list and folder tree are both set to
        ' a height of 315.
        If AutoSelectLOCK Then
            chkAutoSelect.Visible = False
            btnAutoSelect.Visible = False
            gbAutoSelect.Visible = False
            lvFileSet.Height = 315
            folderView.Height = 315
        End If
    End Sub

    ''' <summary>
    ''' Stores the original positions of the copy-to-disk, run-now and delete buttons in slots 0, 1
    ''' and 2; it has to run before ArrangeButton moves any of them.
    ''' </summary>
    Private Sub GetLocation()
        btnLocation(0).X = btnCopyToDisk.Left
        btnLocation(0).Y = btnCopyToDisk.Top
        btnLocation(1).X = btnRunNow.Left
        btnLocation(1).Y = btnRunNow.Top
        btnLocation(2).X = btnBSDelete.Left
        btnLocation(2).Y = btnBSDelete.Top
    End Sub

    ''' <summary>
    ''' Fills gaps left by locked buttons by moving later buttons into earlier slots, the delete
    ''' button going 16 pixels left of its slot. Example: slot 0 at X 100 with copy and run both
    ''' locked puts delete at X 84; only copy locked moves run to slot 0 and delete to slot 1; only
    ''' run locked moves delete to slot 1.
    ''' </summary>
    Private Sub ArrangeButton()
        If RunNowLOCK And CopyToDiskLOCK Then
            btnBSDelete.Left = btnLocation(0).X - 16
            btnBSDelete.Top = btnLocation(0).Y
            Exit Sub
        ElseIf CopyToDiskLOCK Then
            btnRunNow.Left = btnLocation(0).X
            btnRunNow.Top = btnLocation(0).Y
            btnBSDelete.Left = btnLocation(1).X - 16
            btnBSDelete.Top = btnLocation(1).Y
        End If
        If RunNowLOCK Then
            btnBSDelete.Left = btnLocation(1).X - 16
            btnBSDelete.Top = btnLocation(1).Y
        End If

    End Sub

    ''' <summary>
    ''' Marks the tree's selected node as included, with the same steps as the context menu's
    ''' Include but without the drive-root warning.
    ''' </summary>
    Private Sub btnInclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInclude.Click
        Dim chNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim strSFilePath As String
        Dim StrProcName As String
        StrProcName = "QuadaVio.btnInclude_Click"
        Try
            chNode = folderView.SelectedNode
            If chNode.Parent.OverlayIconIndex <> excludeIconIndex Then
                Dim chnCheckState As Integer
                strSFilePath = chNode.Path.ToString
                Dim objFileInfo As RBackupDAL.FileSelection = New RBackupDAL.FileSelection
                folderView.SelectNode(strSFilePath, True)
                chNode = folderView.SelectedNode
                chNode.OverlayIconIndex = includeIconIndex
                chnCheckState = 1
                SyncBackupSource(strSFilePath, chnCheckState)
                changeIcon(chNode, chnCheckState)
                FInfo = New IO.DirectoryInfo(strSFilePath)
                With objFileInfo
                    .FilePath = FInfo.FullName
                    .IEStatus = chnCheckState
                End With
                Dim intPos As Integer
                intPos = getArrayIndex(objFileInfo, arrSelectedFilePath)
                If intPos >= 0 Then
                    arrSelectedFilePath.RemoveAt(intPos)
                End If
                arrSelectedFilePath.Add(objFileInfo)
                chNode.Bold = True
                boldParent(chNode, True, False)
            End If
        Catch e1 As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & StrProcName & " : " & e1.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same steps as Include with state 2 and the exclude overlay; excluding My Computer also
    ''' empties the file-set list.
    ''' </summary>
    Private Sub btnExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExclude.Click
        Dim chNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim strSFilePath As String
        Dim StrProcName As String
        StrProcName = "QuadaVio.btnExclude_Click"
        Try
            chNode = folderView.SelectedNode
            If chNode.Parent.OverlayIconIndex <> excludeIconIndex Then
                Dim chnCheckState As Integer
                strSFilePath = chNode.Path.ToString
                Dim objFileInfo As RBackupDAL.FileSelection = New RBackupDAL.FileSelection
                folderView.SelectNode(strSFilePath, True)
                chNode = folderView.SelectedNode
                chNode.OverlayIconIndex = excludeIconIndex
                chnCheckState = 2
                If chNode.DisplayName.ToString = "My Computer" Then
                    ClearLVFileSet()
                End If

                SyncBackupSource(strSFilePath, chnCheckState)
                changeIcon(chNode, chnCheckState)
                FInfo = New IO.DirectoryInfo(strSFilePath)
                With objFileInfo
                    .FilePath = FInfo.FullName
                    .IEStatus = chnCheckState
                End With
                Dim intPos As Integer
                intPos = getArrayIndex(objFileInfo, arrSelectedFilePath)
                If intPos >= 0 Then
                    arrSelectedFilePath.RemoveAt(intPos)
                End If
                arrSelectedFilePath.Add(objFileInfo)
                chNode.Bold = True
                boldParent(chNode, True, False)
            End If
        Catch e1 As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & StrProcName & " : " & e1.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps with state 3: the overlay is removed, My Computer also empties the file-set list,
    ''' and the node and its ancestors lose their bold.
    ''' </summary>
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Dim chNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim strSFilePath As String
        Dim StrProcName As String
        StrProcName = "QuadaVio.btnClear_Click"
        Try
            chNode = folderView.SelectedNode
            If chNode.Parent.OverlayIconIndex <> excludeIconIndex Then
                Dim chnCheckState As Integer
                strSFilePath = chNode.Path.ToString
                Dim objFileInfo As RBackupDAL.FileSelection = New RBackupDAL.FileSelection
                folderView.SelectNode(strSFilePath, True)
                chNode = folderView.SelectedNode
                chNode.OverlayIconIndex = OverlayIcons.None
                chnCheckState = 3
                If chNode.DisplayName.ToString = "My Computer" Then
                    ClearLVFileSet()
                End If
                SyncBackupSource(strSFilePath, chnCheckState)
                changeIcon(chNode, chnCheckState)
                FInfo = New IO.DirectoryInfo(strSFilePath)
                With objFileInfo
                    .FilePath = FInfo.FullName
                    .IEStatus = chnCheckState
                End With
                Dim intPos As Integer
                intPos = getArrayIndex(objFileInfo, arrSelectedFilePath)
                If intPos >= 0 Then
                    arrSelectedFilePath.RemoveAt(intPos)
                End If
                arrSelectedFilePath.Add(objFileInfo)
                chNode.Bold = False
                boldParent(chNode, False, False)
            End If
        Catch e1 As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & StrProcName & " : " & e1.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The hover handlers only set each button's tool tip text.
    ''' </summary>
    Private Sub btnInclude_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInclude.MouseHover
        ToolTip1.SetToolTip(btnInclude, "Include")
    End Sub

    Private Sub btnExclude_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExclude.MouseHover
        ToolTip1.SetToolTip(btnExclude, "Exclude")
    End Sub

    Private Sub btnClear_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClear.MouseHover
        ToolTip1.SetToolTip(btnClear, "Clear")
    End Sub

    ''' <summary>
    ''' The file-type buttons forward to the matching menu handlers only when the list has items and
    ''' one of them has focus, so the handlers are never reached through these buttons without a
    ''' focused item.
    ''' </summary>
    Private Sub btnAExclude_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAExclude.Click
        If lvFileTypes.Items.Count > 0 Then
            If Not IsNothing(lvFileTypes.FocusedItem) Then
                mnuFExclude_Click(sender, e)
            End If
        End If
    End Sub

    Private Sub btnAInclude_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAInclude.Click
        If lvFileTypes.Items.Count > 0 Then
            If Not IsNothing(lvFileTypes.FocusedItem) Then
                mnuFInclude_Click(sender, e)
            End If
        End If
    End Sub

    Private Sub btnAClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAClear.Click
        If lvFileTypes.Items.Count > 0 Then
            If Not IsNothing(lvFileTypes.FocusedItem) Then
                mnuFClear_Click(sender, e)
            End If
        End If
    End Sub

    Private Sub btnAClear_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAClear.MouseHover
        ToolTip1.SetToolTip(btnAClear, "Clear")
    End Sub

    Private Sub btnAExclude_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAExclude.MouseHover
        ToolTip1.SetToolTip(btnAExclude, "Exclude")
    End Sub

    Private Sub btnAInclude_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAInclude.MouseHover
        ToolTip1.SetToolTip(btnAInclude, "Include")
    End Sub

    ''' <summary>
    ''' The user-type list has only Clear and Exclude buttons, guarded the same way and forwarding
    ''' to mnuUClear_Click and mnuUExclude_Click.
    ''' </summary>
    Private Sub btnUClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUClear.Click
        If lvUserTypes.Items.Count > 0 Then
            If Not IsNothing(lvUserTypes.FocusedItem) Then
                mnuUClear_Click(sender, e)
            End If
        End If
    End Sub

    Private Sub btnUExclude_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUExclude.Click
        If lvUserTypes.Items.Count > 0 Then
            If Not IsNothing(lvUserTypes.FocusedItem) Then
                mnuUExclude_Click(sender, e)
            End If
        End If
    End Sub

    Private Sub btnUClear_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUClear.MouseHover
        ToolTip1.SetToolTip(btnUClear, "Clear")
    End Sub

End Class
End Namespace
