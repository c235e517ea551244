' Drives the backup-set form's file-selection tree and the controls around it. The tree handlers
' build each node's context menu and prune, re-mark and bold nodes as they expand, using the saved
' selection list arrSelectedFilePath together with BoldList, clsNode and the include/exclude
' overlay indices. The Include, Exclude and Clear buttons write one FileSelection per path (status
' 1, 2 or 3), replacing any earlier entry for that path, and then persist the whole list through
' RDAL.IncludeExcludeFile. For SQL Server nodes they add or remove rows in RDAL.dtPlugin instead.
' Other handlers apply the clsProperty lock flags to controls, move buttons into the gaps left by
' locked ones, rename the set and its scheduled task, and toggle patch options.
Imports System.IO
Imports QuadaVio.QuadaVio

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form


#Region "variables"

#End Region

#Region "Folderview Eventhandlers"

    ''' <summary>
    ''' Builds the right-click menu from this control's own entries. Which entries appear depends on
    ''' the node: "My Computer", ordinary file-system nodes, or custom plugin nodes matched by
    ''' display name.
    ''' </summary>
    Private Sub folderView_PopupContextMenu(ByVal sender As Object, ByVal e As LogicNP.FolderViewControl.PopupContextMenuEventArgs) Handles folderView.PopupContextMenu

        ' Clearing the shell's items first means only the entries added below are shown. When
        ' FileSelectionLOCK is set, nothing else is added and the menu stays empty.
        e.ShellMenu.Clear()
        Dim nodeName As String
        If e.Node.DisplayName = "My Computer" Then
            e.ShellMenu.AddItem("Remove from Backup")
            Exit Sub
        End If

        If Not clsProperty.FileSelectionLOCK Then
            If e.Node.IsCustom() = False Then
                e.ShellMenu.AddItem("Include")
                e.ShellMenu.AddItem("Exclude")
                e.ShellMenu.AddItem("Clear")

                ' FileSelection 0 adds the refresh, edit-only and remove entries. 2 adds the
                ' modified date/time entry. Any other value leaves just Include/Exclude/Clear and
                ' Help.
                If ScheduleOptions.FileSelection = 0 Then
                    e.ShellMenu.AddItem("").Separator = True
                    e.ShellMenu.AddItem("Refresh Backup")
                    e.ShellMenu.AddItem("Backup Only when Edited")
                    e.ShellMenu.AddItem("Remove from Backup")
                ElseIf ScheduleOptions.FileSelection = 2 Then
                    e.ShellMenu.AddItem("").Separator = True
                    e.ShellMenu.AddItem("Set Modified Date/Time")
                    e.ShellMenu.AddItem("Remove from Backup")
                End If
                e.ShellMenu.AddItem("Help")
            Else
                ' Custom nodes are plugin entries, so their menus are chosen by display name.
                ' Exclude is never offered for them.
                nodeName = e.Node.DisplayName.ToString
                If nodeName = "System State" Or nodeName = "Active Directory" Then
                    e.ShellMenu.AddItem("Include")
                    e.ShellMenu.AddItem("Clear")

                ElseIf nodeName = "SQL Server" Then
                    ' Include/Clear appear only once a SQL connection has added its node. Until
                    ' then the only extra entry is Connect; afterwards Edit and Disconnect replace
                    ' it.
                    If SQLConn.IsNodeAdded = True Then
                        e.ShellMenu.AddItem("Include")
                        e.ShellMenu.AddItem("Clear")
                    End If

                    If e.Node.DisplayName = "SQL Server" And SQLConn.IsNodeAdded = False Then
                        e.ShellMenu.AddItem("Connect SQL Server")
                    Else
                        e.ShellMenu.AddItem("").Separator = True
                        e.ShellMenu.AddItem("Edit SQL Connection")
                        e.ShellMenu.AddItem("Disconnect")
                    End If
                ElseIf nodeName = "Exchange Server" Then
                    ' Either Exchange connection flag counts as connected. Connect is offered only
                    ' when both are False.
                    If gExchConnected Or gExch2010Connected = True Then
                        e.ShellMenu.AddItem("Include")
                        e.ShellMenu.AddItem("Clear")
                    End If

                    If e.Node.DisplayName = "Exchange Server" And (gExchConnected = False And gExch2010Connected = False) Then
                        e.ShellMenu.AddItem("Connect Exchange Server")
                    Else
                        e.ShellMenu.AddItem("").Separator = True
                        e.ShellMenu.AddItem("Edit Exchange Parameters")
                        e.ShellMenu.AddItem("Disconnect")
                    End If
                ElseIf nodeName = "SharePoint" Then
                    ' Include depends on bWss2, while Add Site and Admin are always listed for
                    ' SharePoint.
                    If SharePointPlugin.bWss2 = True Then
                        e.ShellMenu.AddItem("Include")
                    End If
                    e.ShellMenu.AddItem("Add Site")
                    e.ShellMenu.AddItem("Admin")
                Else
                    e.ShellMenu.AddItem("Include")
                    e.ShellMenu.AddItem("Clear")
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' The pruning and overlay work runs only when selection is unlocked and both the form and the
    ''' backup set are loaded. The auto-select and plugin marking further down run regardless of
    ''' those flags.
    ''' </summary>
    Private Sub folderView_BeforeExpand(ByVal sender As Object, ByVal e As LogicNP.FolderViewControl.FolderViewCancelEventArgs) Handles folderView.BeforeExpand
        If Not clsProperty.FileSelectionLOCK And bFormLoaded And bBSLoaded Then
            ' The first child is taken before anything can delete the node, and is later handed to
            ' clsNode.fNode.
            Dim LastNode As LogicNP.FolderViewControl.FOVTreeNode = e.Node.GetChild(True)
            Try

                Dim sPath As String = e.Node.Path
                If Not e.Node Is Nothing Then

                    Dim sNodePath As String = e.Node.Path.ToString
                    ' Paths starting with ":" are shell namespace items, not disk paths, and are
                    ' skipped. An empty path makes Substring throw, which the empty Catch
                    ' swallows, so processing continues at the overlay step.
                    If ((sNodePath.Substring(0, 1)) <> ":") Then
                        ' Both FileInfo and DirectoryInfo are built because the node may be a file
                        ' or a folder. Only the one that Exists is tested against the wildcard and
                        ' virtual exclusion rules.
                        Dim fileInfo As New System.IO.FileInfo(sNodePath)
                        Dim dInfo As New System.IO.DirectoryInfo(sNodePath)

                        If fileInfo.Exists = True Then
                            If isFileMatchesWildCard(fileInfo.Name, fileInfo.Extension) Then

                                ' A node whose name matches a wildcard exclusion is removed from
                                ' the tree instead of being expanded.
                                e.Node.Delete()
                            End If

                        End If

                        If dInfo.Exists = True Then
                            If isFolderMatchesWildCard(dInfo.Name) Then
                                e.Node.Delete()
                            End If

                            If isVirutalExclusionFolder(dInfo.FullName) Then
                                e.Node.Delete()
                            End If
                        End If

                    End If

                End If

            Catch ex As Exception

            End Try
            ' Records the expanded node's own state for OverlayIcon: 1 for the include overlay, 2
            ' for exclude, 0 otherwise. With no child node, cStatus keeps the value an earlier
            ' expansion left.
            If Not IsNothing(LastNode) Then
                clsNode.fNode = LastNode
                If e.Node.OverlayIconIndex = includeIconIndex Then
                    clsNode.cStatus = 1
                ElseIf e.Node.OverlayIconIndex = excludeIconIndex Then
                    clsNode.cStatus = 2
                Else
                    clsNode.cStatus = 0
                End If

            End If

            '*******defect fix: 3698
            If clsNode.cStatus <> 0 Then
                ' The overlay pass is skipped for nodes that are neither included nor excluded.
                OverlayIcon()
            End If
            '*******end defect fix: 3698
            If Not e.Node.IsCustom Then
                ' Custom plugin nodes have no disk paths, so only file-system nodes have their
                ' children re-marked from the saved selection.
                SelectNodeChilds(e.Node)
            End If

        End If
        If e.Node.IsCustom() = False Then
            ' Extension-based marking needs a non-empty type list: arrFileTypes for auto-select
            ' when bAutoSelect is on, and arrFileTypes1 when a file set is being selected.
            If arrFileTypes.Count <> 0 And bAutoSelect = True Then
                SelectAutoSelectExt(e.Node, Nothing, True)
            End If

            If clsBackup.bSelectFileSet Then
                If arrFileTypes1.Count <> 0 Then
                    SelectFileSetExt(e.Node, Nothing)
                End If
            End If

        Else
            ' Plugin children are marked only while editing an existing set. Exchange nodes, found
            ' by user data or display name, use ".rbexag"; SharePoint nodes use ".rbsp".
            If rbEditBackupSet.Checked Then
                If Not e.Node Is Nothing Then
                    If ExchServer.checkUserData(e.Node.UserData.ToString) Or e.Node.DisplayName = "Exchange Server" Then
                        SelectExchNode(e.Node, ".rbexag")
                    ElseIf SharePointPlugin.checkSPUserData(e.Node.UserData.ToString) Or e.Node.DisplayName = "SharePoint" Then
                        SelectSharePointNode(e.Node, ".rbsp")
                    End If
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Walks only the direct children through GetChild/NextSibling, without recursion. Each child
    ''' that still exists on disk gets its overlay and bold state from arrSelectedFilePath. Children
    ''' of an excluded parent are left as they are. Errors are logged, not rethrown.
    ''' </summary>
    Private Sub SelectNodeChilds(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode)
        Dim currChildNode As LogicNP.FolderViewControl.FOVTreeNode = currNode.GetChild(True)
        Dim IEStatus As Integer
        Dim fDir As clsFileTypes = New clsFileTypes
        Dim sErr As String = "QuadaVio.frmBackup.SelectNodeChilds"
        Dim bBold As Boolean
        Dim strValue As String

        Try

            If Not currChildNode Is Nothing Then

                If currChildNode.Parent.OverlayIconIndex <> excludeIconIndex Then
                    Do While Not currChildNode Is Nothing


                        ' Empty and "::" paths are not file system paths and are skipped.
                        If currChildNode.Path <> "" AndAlso Not currChildNode.Path.StartsWith("::") Then
                            ' Children whose path no longer exists as a file or folder keep their
                            ' current appearance.
                            If File.Exists(currChildNode.Path) = True Or Directory.Exists(currChildNode.Path) = True Then

                                '*******defect fix: 3698
                                IEStatus = getFileSelectionStatus(currChildNode.Path, arrSelectedFilePath)
                                '*******end defect fix: 3698
                                If IEStatus = 1 Then
                                    currChildNode.OverlayIconIndex = includeIconIndex
                                ElseIf IEStatus = 2 Then
                                    currChildNode.OverlayIconIndex = excludeIconIndex
                                Else
                                    ' With no saved entry, a child under an included parent keeps
                                    ' its current overlay. Other children lose any overlay.
                                    If (currChildNode.Parent.OverlayIconIndex <> includeIconIndex) And (currChildNode.Parent.OverlayIconIndex <> includeIconIndex) Then
                                        currChildNode.OverlayIconIndex = OverlayIcons.None
                                    End If
                                End If

                                If IEStatus = 2 Or IEStatus = 1 Then
                                    currChildNode.Bold = True
                                Else
                                    ' A child without its own entry is bold only when its exact
                                    ' path is in BoldList. If BoldList is Nothing, Bold is left
                                    ' unchanged.
                                    bBold = False
                                    If Not BoldList Is Nothing Then
                                        For Each strValue In BoldList
                                            If strValue = currChildNode.Path Then
                                                bBold = True
                                            End If
                                        Next
                                        currChildNode.Bold = bBold
                                    End If

                                End If
                            End If
                        End If

                        currChildNode = currChildNode.NextSibling

                    Loop

                End If
            End If

        Catch Ex As Exception
            ' Failures are logged with the procedure name and message, and the walk simply stops.
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sErr & " : " & Ex.Message)


        End Try

    End Sub

    ''' <summary>
    ''' Climbs parents recursively until it reaches the node whose parent is "My Computer", and
    ''' returns that node. Each node passed on the way, including the returned one, is collapsed.
    ''' For example, Docs under Data under C: collapses all three and returns C:. A node with no
    ''' parent yields Nothing after the failure is logged.
    ''' </summary>
    Private Function GetFolderViewRoot(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode) As LogicNP.FolderViewControl.FOVTreeNode

        Dim rNode As LogicNP.FolderViewControl.FOVTreeNode = Nothing
        Dim parentNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim sErr As String = ""
        Try
            If Not IsNothing(currNode.Parent) Then

                If currNode.Parent.DisplayName = "My Computer" = False Then
                    Dim pNode As String = currNode.Parent.Path.ToString
                    parentNode = currNode.Parent
                    rNode = GetFolderViewRoot(parentNode)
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

        Catch Ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sErr & " : " & Ex.Message)
        End Try

        Return rNode

    End Function

#End Region


#Region "Form Procedure"

    ''' <summary>
    ''' When called from a worker thread, it re-invokes itself on the UI thread before touching
    ''' controls. Locks only disable or hide controls; lvFileSet and folderView are not re-enabled
    ''' here when the lock is off.
    ''' </summary>
    Private Sub SetClientLocks()
        If Me.InvokeRequired = True Then
            Dim d As New MethodInvoker(AddressOf SetClientLocks)
            Me.Invoke(d)
        Else

            If clsProperty.SchedulerLOCK = True Then
                Me.PnlStep3.Enabled = False
            Else
                Me.PnlStep3.Enabled = True
            End If

            If clsProperty.FileSelectionLOCK = True Then
                Me.lvFileSet.Enabled = False
                Me.pnlButtons.Visible = False
                Me.folderView.Enabled = False
            Else
                Me.pnlButtons.Visible = True
                SetButtonImage()
            End If

            ' NewBackupSetLOCK is checked only when FileMenuLOCK is off, because the file-menu
            ' lock already covers create.
            If clsProperty.FileMenuLOCK = True Then

                Me.rbCreateBackupSet.Enabled = False
                Me.btnBSDelete.Enabled = False
                Me.btnRename.Enabled = False
                Me.chkShortcut.Visible = False
            Else
                If clsProperty.NewBackupSetLOCK = True Then
                    Me.rbCreateBackupSet.Enabled = False
                    Me.chkShortcut.Visible = False
                End If

            End If

            If clsProperty.DeleteFilesLOCK = True Then
                Me.btnBSDelete.Enabled = False
            End If

            If clsProperty.CopyToDiskLOCK = True Then
                Me.btnCopyToDisk.Enabled = False
            End If

            If clsProperty.AutoSelectLOCK = True Then
            End If

            If clsProperty.BitBackupLOCK Then
                Me.rbBitbackup.Visible = False
                Me.gbBitBackupOptions.Visible = False
                ' Hiding the bit-backup group moves the Windows account group left and widens it
                ' into the freed space.
                Me.gbWinAccount.Left = 8
                Me.gbWinAccount.Width = 552
            End If

            If clsProperty.RunNowLOCK = True Then
                Me.btnRunNow.Enabled = False
            End If

            ValidateMapNetworkDriveLOCK()

            ' Client edition "0" is applied last, so it disables create, rename, delete and copy
            ' whatever the individual locks say.
            If clsProperty.ClientEdition = "0" Then
                Me.rbCreateBackupSet.Enabled = False
                Me.btnRename.Enabled = False
                Me.btnBSDelete.Enabled = False
                Me.btnCopyToDisk.Enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' When network drives are locked, removes the tree node of each drive that isNetworkDrive
    ''' reports, keyed by the drive name such as "Z:\".
    ''' </summary>
    Private Sub ValidateMapNetworkDriveLOCK()

        If clsProperty.MapNetworkDriveLOCK Then
            Dim drives As DriveInfo() = DriveInfo.GetDrives()
            For Each drive As DriveInfo In drives
                If isNetworkDrive(drive.Name) = True Then
                    RemoveNodeFromFolderview(drive.Name)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Saves the original positions of the buttons in fixed slots: 0 copy, 1 run now, 2 delete.
    ''' ArrangeButton moves buttons into these slots, so this must run first.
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
    ''' Slides buttons left into slots freed by locked ones, with Delete offset 16 pixels further
    ''' left. With both locks, Delete goes to slot 0. With only copy locked, Run Now takes slot 0
    ''' and Delete takes slot 1. With only run locked, Delete takes slot 1, e.g. X 200 becomes 184.
    ''' </summary>
    Private Sub ArrangeButton()

        If clsProperty.RunNowLOCK = True And clsProperty.CopyToDiskLOCK = True Then
            btnBSDelete.Left = btnLocation(0).X - 16
            btnBSDelete.Top = btnLocation(0).Y
            Exit Sub

        ElseIf clsProperty.CopyToDiskLOCK = True Then
            btnRunNow.Left = btnLocation(0).X
            btnRunNow.Top = btnLocation(0).Y

            btnBSDelete.Left = btnLocation(1).X - 16
            btnBSDelete.Top = btnLocation(1).Y

        End If

        If clsProperty.RunNowLOCK = True Then
            btnBSDelete.Left = btnLocation(1).X - 16
            btnBSDelete.Top = btnLocation(1).Y

        End If
    End Sub

#End Region

#Region "File Selection Control"
    ''' <summary>
    ''' Status 1 is include. Nothing happens when the parent is excluded, so nothing inside an
    ''' excluded folder can be included. File-system nodes update the overlay, SyncBackupSource and
    ''' the in-memory list, then persist the whole list. SQL nodes only add rows to dtPlugin. Other
    ''' custom nodes do nothing.
    ''' </summary>
    Private Sub btnInclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInclude.Click

        Const sErr As String = "QuadaVio.btnInclude_Click"
        Dim iStatus As Integer = 1
        Dim pNode As LogicNP.FolderViewControl.FOVTreeNode
        Try

            pNode = folderView.SelectedNode

            If pNode.Parent.OverlayIconIndex <> excludeIconIndex Then

                If pNode.IsCustom = False Then
                    Dim path As String = pNode.Path.ToString

                    Dim fSelect As RBackupDAL.FileSelection = New RBackupDAL.FileSelection
                    ' Re-selecting by path refreshes pNode from the control before the overlay is
                    ' set on it.
                    folderView.SelectNode(path, True)
                    pNode = folderView.SelectedNode
                    pNode.OverlayIconIndex = includeIconIndex


                    SyncBackupSource(path, iStatus)
                    changeIcon(pNode, iStatus)

                    ' DirectoryInfo is used for files too; only its FullName is taken, which gives
                    ' the full path string for the entry.
                    FInfo = New DirectoryInfo(path)

                    With fSelect
                        .FilePath = FInfo.FullName
                        .IEStatus = iStatus
                    End With

                    ' Any existing entry for the path is removed before the new one is appended,
                    ' so each path has at most one entry and the latest action wins.
                    Dim ind As Integer = getArrayIndex(fSelect, arrSelectedFilePath)

                    If ind >= 0 Then
                        arrSelectedFilePath.RemoveAt(ind)
                    End If
                    arrSelectedFilePath.Add(fSelect)

                    pNode.Bold = True

                    ' Also bolds the ancestors so the tree shows where selections sit.
                    boldParent(pNode, True, False)

                    ' The whole list is rewritten for the current set ID and name, not just this
                    ' entry.
                    RDAL.IncludeExcludeFile(RDAL.BUSetID, RDAL.BUSetName, arrSelectedFilePath)


                Else
                    Dim rowPlugin As DataRow = Nothing
                    Dim idx As Integer = -1
                    Dim fpath As String = String.Empty
                    If pNode.DisplayName = "SQL Server" Or pNode.Parent.DisplayName = "SQL Server" Then

                        ' Including the SQL Server root adds a row for the root key and one
                        ' ".rbsql" row per database in SQLConn.SQLDB. Including a single database
                        ' adds only its row and bolds the parent. SearchDataRow stops keys that
                        ' are already present from being added twice.
                        If pNode.DisplayName = "SQL Server" Then
                            fpath = AppendBS(clsProperty.TempPath) & "SQL Server"
                            idx = SearchDataRow(RDAL.dtPlugin, fpath)
                            changeIcon(pNode, iStatus)
                            If idx < 0 Then
                                rowPlugin = RDAL.dtPlugin.NewRow
                                rowPlugin("FilePath") = "ADDED_PLUGINS"
                                rowPlugin("FileName") = fpath
                                rowPlugin("FileExt") = ""
                                rowPlugin("Type") = 2
                                rowPlugin("Status") = 2
                                rowPlugin("Permanent") = "Y"
                                rowPlugin("Temp_Status") = 2
                                RDAL.dtPlugin.Rows.Add(rowPlugin)
                                ' The root is bolded only when its row is newly added.
                                pNode.Bold = True
                            End If
                            Dim strDb As String
                            For Each strDb In SQLConn.SQLDB
                                fpath = AppendBS(clsProperty.TempPath) & "SQL Server\" & strDb & ".rbsql"

                                idx = SearchDataRow(RDAL.dtPlugin, fpath)

                                If idx < 0 Then
                                    rowPlugin = RDAL.dtPlugin.NewRow
                                    rowPlugin("FilePath") = "ADDED_PLUGINS"
                                    rowPlugin("FileName") = fpath
                                    rowPlugin("FileExt") = ".rbsql"
                                    rowPlugin("Type") = 2
                                    rowPlugin("Status") = 2
                                    rowPlugin("Permanent") = "Y"
                                    rowPlugin("Temp_Status") = 2
                                    RDAL.dtPlugin.Rows.Add(rowPlugin)
                                End If

                            Next


                        Else
                            ' The key is AppendBS(TempPath), then "SQL Server\", then the database
                            ' name and ".rbsql", e.g. "...SQL Server\Sales.rbsql".
                            fpath = AppendBS(clsProperty.TempPath) & "SQL Server\" & pNode.DisplayName & ".rbsql"
                            idx = SearchDataRow(RDAL.dtPlugin, fpath)
                            changeIcon(pNode, iStatus)
                            If idx < 0 Then
                                rowPlugin = RDAL.dtPlugin.NewRow
                                rowPlugin("FilePath") = "ADDED_PLUGINS"
                                rowPlugin("FileName") = fpath
                                rowPlugin("FileExt") = ".rbsql"
                                rowPlugin("Type") = 2
                                rowPlugin("Status") = 2
                                rowPlugin("Permanent") = "Y"
                                rowPlugin("Temp_Status") = 2
                                RDAL.dtPlugin.Rows.Add(rowPlugin)
                                pNode.Parent.Bold = True
                            End If


                        End If

                    End If

                End If
            End If
        Catch Ex As Exception

            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & sErr & " : " & Ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Status 2 is exclude. Unlike Include and Clear, there is no custom-node branch, so every node
    ''' goes through the path and list update.
    ''' </summary>
    Private Sub btnExclude_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExclude.Click

        Const sErr As String = "QuadaVio.btnExclude_Click"
        Dim pNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim iStatus As Integer
        Try
            pNode = folderView.SelectedNode

            If pNode.Parent.OverlayIconIndex <> excludeIconIndex Then
                Dim path As String = pNode.Path.ToString

                Dim fSelect As RBackupDAL.FileSelection = New RBackupDAL.FileSelection
                folderView.SelectNode(path, True)
                pNode = folderView.SelectedNode
                pNode.OverlayIconIndex = excludeIconIndex

                iStatus = 2

                ' Excluding "My Computer" also empties the file-set list view.
                If pNode.DisplayName.ToString = "My Computer" Then
                    ClearLVFileSet()
                End If

                SyncBackupSource(path, iStatus)
                changeIcon(pNode, iStatus)

                FInfo = New DirectoryInfo(path)

                With fSelect
                    .FilePath = FInfo.FullName
                    .IEStatus = iStatus
                End With

                ' Replaces any earlier entry for the same path, then the full list is persisted,
                ' as in Include.
                Dim ind As Integer = getArrayIndex(fSelect, arrSelectedFilePath)

                If ind >= 0 Then
                    arrSelectedFilePath.RemoveAt(ind)
                End If
                arrSelectedFilePath.Add(fSelect)

                pNode.Bold = True

                boldParent(pNode, True, False)

                RDAL.IncludeExcludeFile(RDAL.BUSetID, RDAL.BUSetName, arrSelectedFilePath)


            End If
        Catch Ex As Exception

            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & sErr & " : " & Ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Status 3 is recorded as an entry rather than removing the path from the list, so the cleared
    ''' state is saved too. Bold is removed from the node and passed as False to boldParent. SQL
    ''' nodes remove rows from dtPlugin instead.
    ''' </summary>
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click

        Const sErr As String = "QuadaVio.btnClear_Click"
        Dim pNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim iStatus As Integer = 3

        Try

            pNode = folderView.SelectedNode
            If pNode.Parent.OverlayIconIndex <> excludeIconIndex Then

                If pNode.IsCustom = False Then
                    Dim path As String = pNode.Path.ToString

                    Dim fSelect As RBackupDAL.FileSelection = New RBackupDAL.FileSelection
                    folderView.SelectNode(path, True)
                    pNode = folderView.SelectedNode
                    pNode.OverlayIconIndex = OverlayIcons.None

                    If pNode.DisplayName.ToString = "My Computer" Then
                        ClearLVFileSet()
                    End If


                    SyncBackupSource(path, iStatus)
                    changeIcon(pNode, iStatus)


                    FInfo = New DirectoryInfo(path)

                    With fSelect
                        .FilePath = FInfo.FullName
                        .IEStatus = iStatus
                    End With

                    Dim ind As Integer = getArrayIndex(fSelect, arrSelectedFilePath)

                    If ind >= 0 Then
                        arrSelectedFilePath.RemoveAt(ind)
                    End If
                    arrSelectedFilePath.Add(fSelect)

                    pNode.Bold = False

                    boldParent(pNode, False, False)


                    RDAL.IncludeExcludeFile(RDAL.BUSetID, RDAL.BUSetName, arrSelectedFilePath)
                Else
                    Dim rowPlugin As DataRow = Nothing
                    Dim idx As Integer = -1
                    Dim fpath As String = String.Empty
                    If pNode.DisplayName = "SQL Server" Or pNode.Parent.DisplayName = "SQL Server" Then

                        If pNode.DisplayName = "SQL Server" Then
                            fpath = AppendBS(clsProperty.TempPath) & "SQL Server"
                            idx = SearchDataRow(RDAL.dtPlugin, fpath)
                            changeIcon(pNode, iStatus)
                            ' Removes every row whose FileName contains the SQL Server root key,
                            ' which covers the root row and all database rows. The loop runs
                            ' backwards so removals don't shift rows not yet visited.
                            If RDAL.dtPlugin.Rows.Count > 0 Then
                                idx = 0
                                For i As Integer = RDAL.dtPlugin.Rows.Count - 1 To 0 Step -1
                                    If InStr(RDAL.dtPlugin.Rows(i)("FileName"), fpath) > 0 Then
                                        rowPlugin = RDAL.dtPlugin.Rows(i)
                                        RDAL.dtPlugin.Rows.Remove(rowPlugin)
                                    End If
                                Next
                            End If
                            pNode.Bold = False

                        Else
                            fpath = AppendBS(clsProperty.TempPath) & "SQL Server\" & pNode.DisplayName & ".rbsql"
                            idx = SearchDataRow(RDAL.dtPlugin, fpath)
                            changeIcon(pNode, iStatus)
                            ' After removing the database row, it counts the rows still under the
                            ' root key. The parent is unbolded only when none are left, including
                            ' the root's own row.
                            If idx >= 0 Then
                                rowPlugin = RDAL.dtPlugin.Rows(idx)
                                RDAL.dtPlugin.Rows.Remove(rowPlugin)
                                idx = 0
                                fpath = AppendBS(clsProperty.TempPath) & "SQL Server"
                                For i As Integer = RDAL.dtPlugin.Rows.Count - 1 To 0 Step -1
                                    If InStr(RDAL.dtPlugin.Rows(i)("FileName"), fpath) > 0 Then
                                        idx += 1
                                    End If
                                Next

                                If idx = 0 Then
                                    pNode.Parent.Bold = False
                                End If
                            End If
                            pNode.Bold = False

                        End If

                    End If
                End If

            End If
        Catch Ex As Exception

            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & sErr & " : " & Ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' The old name is captured before the dialog can change the combo text, because the scheduled
    ''' task is named "rb-" plus the set name (e.g. "rb-Daily"). After OK, the task under the old
    ''' name is deleted and the schedule is saved and re-created for the renamed set.
    ''' </summary>
    Private Sub btnRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRename.Click

        Dim frmSetName As New QuadaVio.frmEditSetName
        frmSetName.txtSetName.Text = cmbBSName.Text
        frmSetName.BackupSetID = RDAL.BUSetID
        Dim sPrevName As String = cmbBSName.Text


        If frmSetName.ShowDialog() = DialogResult.OK Then
            My.Forms.frmClient.RefreshDB()

            ' Blocks, spinning, until RefreshDB's data load sets bDSLoaded, so PopulateBackupSet
            ' reads the renamed set.
            Do
            Loop While clsProperty.bDSLoaded = False

            Me.PopulateBackupSet()
            Me.cmbBSName.SelectedIndex = comboPosition
            Me.SaveSchedule()
            Dim strTask As String = "rb-" + sPrevName
            deleteTask(strTask)
            ChangeSetSch("True")
        End If


    End Sub

#End Region

#Region "GUI Event Handlers"

    ''' <summary>
    ''' CheckedChanged fires for both radio buttons in the pair, so each handler acts only when its
    ''' own button becomes checked. This one enables the patch count and disables the size
    ''' threshold.
    ''' </summary>
    Private Sub rbRollForwardThreshold_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbRollForwardThreshold.CheckedChanged
        If rbRollForwardThreshold.Checked = True Then
            Me.nudPatchNumber.Enabled = True
            Me.cmbPatchThreshold.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The mirror of the count option: enables the size threshold combo and disables the patch
    ''' count.
    ''' </summary>
    Private Sub rbThresholdSize_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbThresholdSize.CheckedChanged
        If rbThresholdSize.Checked = True Then
            Me.nudPatchNumber.Enabled = False
            Me.cmbPatchThreshold.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The bit-backup options group is enabled exactly while this option is checked.
    ''' </summary>
    Private Sub rbBitbackup_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbBitbackup.CheckedChanged
        If rbBitbackup.Checked Then
            Me.gbBitBackupOptions.Enabled = True
        Else
            Me.gbBitBackupOptions.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' PatchMode is 1 while differential mode is checked and 0 otherwise.
    ''' </summary>
    Private Sub chkDiffMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDiffMode.CheckedChanged
        If chkDiffMode.Checked Then
            ScheduleOptions.PatchMode = 1
        Else
            ScheduleOptions.PatchMode = 0
        End If
    End Sub
#End Region
End Class
