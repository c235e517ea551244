' Handles node selection and display state in the backup wizard form: it marks folder-tree nodes
' with an include, exclude or empty overlay icon and bold text, records chosen paths with their
' status in arrSelectedFilePath, and resets the form. changeIcon and OverlayIcon call each other
' to push a status down through a node's children, passing the child and status through the shared
' clsNode fields. boldParent works the other way, climbing to ancestors to bold or unbold them.
' SelectAutoSelectExt and SelectFileSetExt apply file-type lists to a node's direct children, and
' ClearNode applies dtClearedItems. ShowPanel, ClearForms and the Clear helpers switch wizard
' steps and restore the initial state, using Invoke to move to the UI thread when called from
' another thread.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports Microsoft.Win32
Imports QuadaVio.QuadaVio
#End Region

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form
#Region "Declarations"

    ''' <summary>
    ''' Sets a node's overlay from CheckStatus: 1 gives the include icon and 2 the exclude icon. 3
    ''' and 4 remove the overlay and the bold, and 4 also calls ClearFileSet for the node's path.
    ''' Any other value leaves this node as it is but is still handed on to the children, where 0
    ''' stops OverlayIcon at once.
    ''' </summary>
    Private Sub changeIcon(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode, ByVal CheckStatus As Integer)
        Const PROCNAME As String = "QuadaVio.frmBackup.ChangeIcon"
        Dim fs As New RBackupDAL.FileSelection
        Try
            Dim strNode As String = currNode.Path.ToString
            ' A non-custom node whose path is no longer an existing file or folder is left
            ' untouched, and its children are not visited. Custom nodes skip this test.
            If Not currNode.IsCustom Then
                If Not System.IO.File.Exists(strNode) And Not System.IO.Directory.Exists(strNode) Then
                    Exit Sub
                End If
            End If

            If CheckStatus = 1 Then
                currNode.OverlayIconIndex = includeIconIndex
            ElseIf CheckStatus = 2 Then
                currNode.OverlayIconIndex = excludeIconIndex
            ElseIf CheckStatus = 3 Or CheckStatus = 4 Then
                currNode.OverlayIconIndex = OverlayIcons.None
                currNode.Bold = False
                If CheckStatus = 4 Then
                    ClearFileSet(currNode.Path.ToString)
                End If
            End If
            ' A non-custom node passes the status to its children only when it is expanded, so
            ' collapsed subtrees keep their icons. A custom node always passes it on. The first
            ' child and the status go through clsNode because OverlayIcon takes no parameters.
            If Not currNode.IsCustom Then
                If currNode.Expanded Then
                    Dim childNode As LogicNP.FolderViewControl.FOVTreeNode = CType(currNode.GetChild(True), LogicNP.FolderViewControl.FOVTreeNode)
                    If Not IsNothing(childNode) Then
                        clsNode.fNode = childNode
                        clsNode.cStatus = CheckStatus
                        OverlayIcon()
                    End If
                End If
            Else
                Dim childNode As LogicNP.FolderViewControl.FOVTreeNode = CType(currNode.GetChild(True), LogicNP.FolderViewControl.FOVTreeNode)
                If Not IsNothing(childNode) Then
                    clsNode.fNode = childNode
                    clsNode.cStatus = CheckStatus
                    OverlayIcon()
                End If
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & PROCNAME & " : " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the sibling chain that starts at clsNode.fNode and applies clsNode.cStatus to each
    ''' sibling through changeIcon, which may recurse further down the tree.
    ''' </summary>
    Private Sub OverlayIcon()
        Const PROCNAME As String = "QuadaVio.frmBackup.OverlayIcon"

        ' The start node is copied to a local first because nested changeIcon calls overwrite
        ' clsNode.fNode. cStatus can still be read on each pass because every nested call stores
        ' the same status back.
        Dim childNode As LogicNP.FolderViewControl.FOVTreeNode = clsNode.fNode
        Try
            ' A missing start node or a status of 0 ends the walk before any node is touched.
            If (childNode Is Nothing) Or clsNode.cStatus = 0 Then Exit Sub
            While Not childNode Is Nothing
                If Not childNode Is Nothing Then
                    changeIcon(childNode, clsNode.cStatus)
                End If
                childNode = CType(childNode.NextSibling, LogicNP.FolderViewControl.FOVTreeNode)
            End While
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & PROCNAME & " : " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the panel and navigation buttons for the wizard step in intStep (1, 2, 3 or 5) and
    ''' updates the step label; any other value changes nothing. When called from another thread it
    ''' re-runs itself on the UI thread through Invoke and returns.
    ''' </summary>
    Private Sub ShowPanel()
        Try
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf ShowPanel))
                Exit Sub
            End If
            If intStep = 1 Then
                PnlStep1.Visible = True
                PnlStep2.Visible = False
                PnlStep3.Visible = False
                pnlStep5.Visible = False
                lblStep.Text = clsProperty.strStep & " 1 " & clsProperty.strOf & " 3 "
                pnlBack.Visible = False
                ' On step 1, Next is made visible only once bHasChanged is set; otherwise it keeps
                ' whatever visibility it already had.
                If bHasChanged Then
                    pnlNext.Visible = True
                End If
                pnlFinish.Visible = False

                ' The other steps' tooltips are disposed so that only the current step's balloon
                ' can remain.
                If Not StepToolTip_2 Is Nothing Then
                    StepToolTip_2.Dispose()
                End If
                If Not StepToolTip_3 Is Nothing Then
                    StepToolTip_3.Dispose()
                End If
                ' iToolTipDuration is in seconds and Show takes milliseconds, so a value of 5
                ' keeps the balloon up for 5000 ms. Zero or less shows no tooltip. The position is
                ' lblToolTip's Left minus 150 and its Top, relative to lblToolTip.
                If iToolTipDuration > 0 Then
                    StepToolTip_1 = New ToolTip()
                    ' The default ToolTip has Stripe styling.
                    ' Setting IsBalloon to true changes this to a call out style.
                    StepToolTip_1.UseFading = True
                    StepToolTip_1.IsBalloon = True
                    StepToolTip_1.Active = True
                    StepToolTip_1.ShowAlways = False
                    StepToolTip_1.Show(StepOneToolTip, lblToolTip, lblToolTip.Left - 150, lblToolTip.Top, iToolTipDuration * 1000)
                End If

            ElseIf intStep = 2 Then
                PnlStep1.Visible = False
                PnlStep2.Visible = True
                PnlStep3.Visible = False
                pnlStep5.Visible = False
                lblStep.Text = clsProperty.strStep & " 2 " & clsProperty.strOf & " 3 "
                pnlBack.Visible = True
                pnlNext.Visible = True
                pnlFinish.Visible = False

                If Not StepToolTip_1 Is Nothing Then StepToolTip_1.Dispose()
                If Not StepToolTip_3 Is Nothing Then StepToolTip_3.Dispose()
                If iToolTipDuration > 0 Then
                    StepToolTip_2 = New ToolTip()
                    ' The default ToolTip has Stripe styling. 
                    ' Setting IsBalloon to true changes this to a call out style.
                    StepToolTip_2.UseFading = True
                    StepToolTip_2.IsBalloon = True
                    StepToolTip_2.Active = True
                    StepToolTip_2.ShowAlways = False
                    StepToolTip_2.Show(StepTwoToolTip, lblToolTip, lblToolTip.Left - 150, lblToolTip.Top, iToolTipDuration * 1000)
                End If
                CollapseAllNode()

            ElseIf intStep = 3 Then
                PnlStep1.Visible = False
                PnlStep2.Visible = False
                PnlStep3.Visible = True
                pnlStep5.Visible = False
                pnlBack.Visible = True
                pnlNext.Visible = False
                pnlFinish.Visible = True
                ' Step 3 shows Finish and also enables it, overriding any earlier disable set
                ' through enableFinish.
                pnlFinish.Enabled = True

                If Not StepToolTip_1 Is Nothing Then StepToolTip_1.Dispose()
                If Not StepToolTip_2 Is Nothing Then StepToolTip_2.Dispose()
                If iToolTipDuration > 0 Then
                    StepToolTip_3 = New ToolTip()
                    ' The default ToolTip has Stripe styling.
                    ' Setting IsBalloon to true changes this to a call out style.
                    StepToolTip_3.UseFading = True
                    StepToolTip_3.IsBalloon = True
                    StepToolTip_3.Active = True
                    StepToolTip_3.ShowAlways = False
                    StepToolTip_3.Show(StepThreeToolTip, lblToolTip, lblToolTip.Left - 150, lblToolTip.Top, iToolTipDuration * 1000)
                End If
                lblStep.Text = clsProperty.strStep & " 3 " & clsProperty.strOf & " 3 "

            ElseIf (intStep = 5) Then
                ' Step 5 hides Back, Next and Finish, so the user cannot move on from this panel,
                ' and it labels itself as step 2 of 3.
                PnlStep1.Visible = False
                PnlStep2.Visible = False
                PnlStep3.Visible = False
                pnlStep5.Visible = True
                pnlBack.Visible = False
                pnlNext.Visible = False
                pnlFinish.Visible = False
                lblStep.Text = clsProperty.strStep & " 2 " & clsProperty.strOf & " 3 "
            End If
        Catch ex As Exception
            ' Errors are written to the log only when DLog is "True" or "DEV-SI"; otherwise they
            ' are dropped.
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in ShowPanel() method :: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' IsEnable is written straight to each Enabled property, so False disables the boxes and True
    ''' enables them.
    ''' </summary>
    Private Sub DisableAll(ByVal IsEnable As Boolean, Optional ByVal scope As Integer = 1)
        ' ''Set the sections on the screen so that they are disabled for the screen is loaded.
        '' scope : 1 for Disable all
        '' scope : 2 for Disable only selected.
        On Error Resume Next

        ' Any scope other than 2 sets every check box below. Scope 2 sets only chkFirst to chkFifth
        ' and leaves chkEvery and the day boxes as they are. On Error Resume Next lets the
        ' remaining boxes still be set if one fails.
        If scope <> 2 Then
            chkEvery.Enabled = IsEnable
            chkFirst.Enabled = IsEnable
            chkSecond.Enabled = IsEnable
            chkThird.Enabled = IsEnable
            chkFourth.Enabled = IsEnable
            chkFifth.Enabled = IsEnable
            chkSunday.Enabled = IsEnable
            chkMonday.Enabled = IsEnable
            chkTuesday.Enabled = IsEnable
            chkWednesday.Enabled = IsEnable
            chkThursday.Enabled = IsEnable
            chkFriday.Enabled = IsEnable
            chkSaturday.Enabled = IsEnable

        ElseIf scope = 2 Then
            chkFirst.Enabled = IsEnable
            chkSecond.Enabled = IsEnable
            chkThird.Enabled = IsEnable
            chkFourth.Enabled = IsEnable
            chkFifth.Enabled = IsEnable
        End If
    End Sub
    ''' <summary>
    ''' Enables all seven weekday boxes without touching chkEvery or the week-of-month boxes. On
    ''' Error Resume Next carries on past any box that fails.
    ''' </summary>
    Private Sub enabledays()
        On Error Resume Next
        chkSunday.Enabled = True
        chkMonday.Enabled = True
        chkTuesday.Enabled = True
        chkWednesday.Enabled = True
        chkThursday.Enabled = True
        chkFriday.Enabled = True
        chkSaturday.Enabled = True
    End Sub

    ''' <summary>
    ''' Copies clsBackup.bFinish onto the Finish panel's Enabled state, so callers set the flag
    ''' first and then call this.
    ''' </summary>
    Private Sub enableFinish()
        If clsBackup.bFinish Then
            pnlFinish.Enabled = True
        Else
            pnlFinish.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Resets the wizard to its first-load state. It does nothing until bFormLoaded is set, so
    ''' calls made during form start-up leave the controls alone.
    ''' </summary>
    Private Sub ClearForms()
        Const PROCNAME As String = "QuadaVio.ClearForms"

        ''reset the form to the initial state when the form is first loaded
        On Error GoTo PROC_ERR
        If bFormLoaded = False Then
            Exit Sub
        End If
        ' The file-type lists are emptied, so later passes in SelectAutoSelectExt and
        ' SelectFileSetExt find no types to apply until the lists are filled again.
        arrFileTypes.Clear()
        arrFileTypes1.Clear()
        bAutoSelect = False
        bUserDefined = False
        ClearFolderView()
        ClearLVFileTypes()
        ClearLVUserTypes()
        ClearAutoSelect()
        ClearLVFileSet()
        UncheckAll(False)
        txtUserName.Text = ""
        txtPassword.Text = ""
        dtpStartDate.Text = FormatDateTime(Today, DateFormat.ShortDate)
        SetAdvanceOptions()
        gbWinAccount.Enabled = True
        ' bFinish is cleared before enableFinish runs, so the Finish panel ends up disabled.
        clsBackup.bFinish = False
        enableFinish()
        lblFTypeIncluded.Text = sNone
        lblFTypeExcluded.Text = sNone
        chkSystem.Checked = True
        lblUserName.ForeColor = Color.Black
        lblPassword.ForeColor = Color.Black
        ClearSQLConnSettings()


' Normal flow falls through to this label and exits before reaching the error handler below.
PROC_EXIT:
        Exit Sub
PROC_ERR:
        cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & PROCNAME & " : " & Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Resets the top level of the folder tree. The first node is selected, and each of its direct
    ''' children loses its overlay and bold. Custom children also have all their own children
    ''' deleted. Nodes deeper than that are not visited.
    ''' </summary>
    Private Sub ClearFolderView()
        ''Clear what is shown in the folderview user control.
        Try
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf ClearFolderView))
                Exit Sub
            End If
            Me.folderView.SelectNode(Me.folderView.GetFirstNode.Path, True)
            Dim root As LogicNP.FolderViewControl.FOVTreeNode = CType(Me.folderView.SelectedNode.GetChild(True), LogicNP.FolderViewControl.FOVTreeNode)

            While Not root Is Nothing
                If root.IsCustom Then
                    Dim ci As LogicNP.FolderViewControl.FOVTreeNode = CType(root.GetChild(True), LogicNP.FolderViewControl.FOVTreeNode)
                    While Not ci Is Nothing
                        ' The next sibling is read before Delete so the walk never steps from a
                        ' node that has just been removed.
                        Dim ni As LogicNP.FolderViewControl.FOVTreeNode = ci
                        ci = CType(ci.NextSibling, LogicNP.FolderViewControl.FOVTreeNode)
                        ni.Delete()
                    End While
                End If
                Dim outString As String = root.Path
                root.OverlayIconIndex = OverlayIcons.None
                root.Bold = False
                root = CType(root.NextSibling, LogicNP.FolderViewControl.FOVTreeNode)
            End While
            ' The SQL connection, Exchange connection and Exchange node flags are reset, so the
            ' rest of the form treats those nodes as not added.
            SQLConn.IsNodeAdded = False
            gExchConnected = False
            ExchServer.IsNodeAdded = False
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in ClearFolderView() method :: " & ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Unchecks every checked item in lvFileSet but leaves the items in the list. It runs on the UI
    ''' thread through Invoke when needed.
    ''' </summary>
    Private Sub ClearLVFileSet()
        ''Clear the listview control in the form.
        Try
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf ClearLVFileSet))
                Exit Sub
            End If
            Dim item As ListViewItem
            For Each item In Me.lvFileSet.Items
                If item.Checked Then
                    item.Checked = False
                End If
            Next
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in ClearLVFileSet() method :: " & ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Applies bStatus (1 include, 2 exclude, 3 or 4 clear, as in changeIcon) to the tree node at
    ''' fPath and records the path with that status in arrSelectedFilePath. The wait cursor shows
    ''' meanwhile and is restored in Finally, even when an error is logged.
    ''' </summary>
    Private Sub SelectBackupSource(ByVal fPath As String, ByVal bStatus As Integer)
        Const PROCNAME As String = "QuadaVio.frmBackup.SelectBackupSource"
        Dim fs As New RBackupDAL.FileSelection
        Dim currNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim i As Integer
        Try
            Me.Cursor = Cursors.WaitCursor
            folderView.GetFirstNode.Selected = True
            currNode = folderView.SelectedNode
            Me.folderView.SelectNode(fPath, True)
            currNode = folderView.SelectedNode
            ''changes the icon 
            changeIcon(currNode, bStatus)
            ' DirectoryInfo is used only for FullName, which gives an absolute path and works for
            ' file paths too. A relative fPath is resolved against the current directory.
            FInfo = New System.IO.DirectoryInfo(fPath)
            With fs
                .FilePath = FInfo.FullName
                .IEStatus = bStatus
            End With
            ' When getArrayIndex returns 0 or more, that entry is removed before the new one is
            ' added. Selecting a path again therefore replaces its old status and moves it to the
            ' end of the list.
            i = getArrayIndex(fs, arrSelectedFilePath)
            If i >= 0 Then
                arrSelectedFilePath.RemoveAt(i)
            End If
            ' The list is updated before boldParent runs because the unbolding climb reads it. The
            ' entry just added for a cleared path has status 3 or 4, so it does not keep its own
            ' parents bold.
            arrSelectedFilePath.Add(fs)
            ''changes the font color and makes it bold
            If bStatus = 1 Or bStatus = 2 Then
                ' Include and exclude both make the node and its ancestors bold. Clearing unbolds
                ' it, and boldParent stops unbolding at the first ancestor that still covers
                ' another selected include or exclude.
                currNode.Bold = True
                boldParent(currNode, True, True)
            Else
                currNode.Bold = False
                boldParent(currNode, False, True)
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & PROCNAME & " : " + ex.Message)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Climbs from currNode toward the root, one recursive call per level, setting each ancestor's
    ''' Bold to bBold. The climb ends at a node whose path is not an existing file or folder (that
    ''' node is unbolded), at a node whose parent is shown as "My Computer", or at a node with no
    ''' parent. bSource is only passed along.
    ''' </summary>
    Private Sub boldParent(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode, ByVal bBold As Boolean, Optional ByVal bSource As Boolean = False)
        Const PROCNAME As String = "boldParent"
        Dim fs As New RBackupDAL.FileSelection
        Dim folderViewNode As LogicNP.FolderViewControl.FOVTreeNode

        Try
            ''checks if he is really a backup source.
            If Not System.IO.File.Exists(currNode.Path) And Not System.IO.Directory.Exists(currNode.Path) Then
                currNode.Bold = False
                ''doesnt bold the nodes here.
                Exit Sub
            End If
            If Not IsNothing(currNode.Parent) Then
                If currNode.Parent.DisplayName = "My Computer" Then
                    Exit Sub
                End If
                Dim strPath As String = currNode.Parent.Path.ToString
                If Not bBold Then
                    ' With parent "C:\Data", entry "C:\Data\a.txt" at status 1 and entry
                    ' "C:\Data\b.txt" at status 3, unbolding from b.txt stops here and C:\Data
                    ' stays bold.
                    For Each fs In arrSelectedFilePath
                        If InStr(fs.FilePath & IO.Path.DirectorySeparatorChar, strPath.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar, CompareMethod.Text) = 1 Then
                            ' When unbolding, the climb stops and the parent stays bold if any
                            ' selected entry has a status other than 3 or 4 and its path is the
                            ' parent path or lies under it. InStr is a case-insensitive prefix test
                            ' at a folder boundary, e.g. parent "C:\Data" matches the entry
                            ' "C:\Data\Docs\a.txt" but not "C:\Database\a.txt".
                            If fs.IEStatus <> 3 And fs.IEStatus <> 4 Then
                                Exit Sub
                            End If
                        End If
                    Next fs
                End If
                currNode.Parent.Bold = bBold
                folderViewNode = currNode.Parent
                boldParent(folderViewNode, bBold, bSource)
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & PROCNAME & " : " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Bolds each ancestor of the node at fpath, climbing by path. Each level selects the node,
    ''' bolds its parent, adds the parent path to BoldList and recurses on that path. It stops on
    ''' the same missing-path and "My Computer" rules as the node overload. It also stops once a
    ''' parent path is already in BoldList, so a branch bolded earlier is not climbed again.
    ''' </summary>
    Private Sub boldParent(ByVal fpath As String)
        Const PROCNAME As String = "boldParent"
        ' SelectNode changes the tree's selection, so after the climb the selection rests on the
        ' last node examined.
        Me.folderView.SelectNode(fpath, True)
        Dim currNode As LogicNP.FolderViewControl.FOVTreeNode = folderView.SelectedNode

        Dim tempParentPath As String
        Dim ParentNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim sBoldPath As String
        Try
            ''checks if he is really a backup source.
            If Not System.IO.File.Exists(currNode.Path) And Not System.IO.Directory.Exists(currNode.Path) Then
                currNode.Bold = False
                ''doesnt bold the nodes here.
                Exit Sub
            End If

            If Not IsNothing(currNode.Parent) Then
                If currNode.Parent.DisplayName = "My Computer" Then
                    Exit Sub
                End If
                tempParentPath = currNode.Parent.Path.ToString
                If Not BoldList Is Nothing Then
                    For Each sBoldPath In BoldList
                        ' The comparison is exact and case-sensitive, so a parent path stored with
                        ' different casing does not stop the climb.
                        If sBoldPath = tempParentPath Then
                            Exit Sub
                        End If
                    Next
                End If
                currNode.Parent.Bold = True
                ParentNode = currNode.Parent
                sBoldPath = ParentNode.Path
                BoldList.Add(sBoldPath)
                boldParent(ParentNode.Path)
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & PROCNAME & " : " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the type name and extension boxes, hides gbUType and re-enables the list, panel and
    ''' buttons around it, using Invoke to reach the UI thread when needed.
    ''' </summary>
    Private Sub ClearAutoSelect()
        ''Clear the text fields. And also clear the listview. Which is made invisible.
        If InvokeRequired Then
            Invoke(New MethodInvoker(AddressOf ClearAutoSelect))
            Exit Sub
        End If
        Me.txtTypeName.Text = ""
        Me.txtTypeExt.Text = ""
        Me.gbUType.Visible = False
        lvUserTypes.Enabled = True
        Panel2.Enabled = True
        btnAutoAdd.Enabled = True
        btnOk.Visible = True
        btnAutoCancel.Visible = True
    End Sub
    ''' <summary>
    ''' Applies arrFileTypes to the direct children of currNode that are existing files. Each child
    ''' whose extension matches an entry, ignoring case, takes that entry's overlay and bold state,
    ''' and its ancestors are updated through boldParent. Folders fail FileInfo.Exists and are
    ''' skipped, and deeper levels are not visited. With bAutoSelect False, matching children only
    ''' lose their overlay.
    ''' </summary>
    Private Sub SelectAutoSelectExt(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode, ByVal pidl As LogicNP.FolderViewControl.PIDL, Optional ByVal bAutoSelect As Boolean = True)
        ''Gets the file extensions for the files from the set file types table
        ''loops thru the children of the current node and get the 
        ''file extensions based on the options selected btw include-exclude or select all
        Dim currChildNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim fileInfo As System.IO.FileInfo
        currChildNode = currNode.GetChild(True)
        Dim fileTypes As New clsFileTypes
        Const PROCNAME As String = "QuadaVio.frmBackup.SelectAutoSelectExt"
        Try
            If Not currChildNode Is Nothing Then
                ' An exclude icon on currNode blocks the whole pass, so the children of an
                ' excluded folder keep their current icons.
                If CType(currChildNode.Parent.OverlayIconIndex, Integer) = excludeIconIndex Then
                    ''parent node was excluded. so no use in going thru all the subfolders.
                    Exit Sub
                End If
            Else
                Exit Sub
            End If

            While Not currChildNode Is Nothing

                ' Empty paths and paths starting with "::" are not file system paths and are
                ' skipped.
                If currChildNode.Path <> "" AndAlso Not currChildNode.Path.StartsWith("::") Then
                    fileInfo = New System.IO.FileInfo(currChildNode.Path)
                    If fileInfo.Exists Then
                        ' Extension includes the leading dot, so "C:\Data\Report.TXT" gives
                        ' ".TXT". After both sides are upper-cased it matches a FileTypeExt of
                        ' ".txt", but not one stored as "txt".
                        Dim tempExt As String = fileInfo.Extension
                        For Each fileTypes In arrFileTypes
                            ''loops thru to check if the file's file type matches with the ones in the array or not
                            ''based in selectExcept or select only the ones in the list
                            If tempExt.ToUpper = fileTypes.FileTypeExt.ToUpper Then
                                If bAutoSelect Then
                                    If CType(currChildNode.OverlayIconIndex, Integer) <> excludeIconIndex Then
                                        ' FileTypeStatus 2 (Include) gives the include icon, 1
                                        ' (Exclude) the exclude icon, and 3 (Clear) clears it. A
                                        ' child already showing the exclude icon is skipped,
                                        ' so an exclude from an earlier matching entry stays,
                                        ' while include and clear can be overwritten by later
                                        ' entries.
                                        If fileTypes.FileTypeStatus = FileTypeStatus.Include Then
                                            currChildNode.OverlayIconIndex = includeIconIndex
                                        ElseIf fileTypes.FileTypeStatus = FileTypeStatus.Exclude Then
                                            currChildNode.OverlayIconIndex = excludeIconIndex
                                        ElseIf fileTypes.FileTypeStatus = 3 Then
                                            currChildNode.OverlayIconIndex = OverlayIcons.None
                                        End If
                                        ' Only an Include entry bolds the child and its ancestors.
                                        ' Exclude and Clear unbold the child and let boldParent
                                        ' unbold parents that no longer cover another selection.
                                        If fileTypes.FileTypeStatus = FileTypeStatus.Include Then
                                            currChildNode.Bold = True
                                            boldParent(currChildNode, True)
                                        Else
                                            currChildNode.Bold = False
                                            boldParent(currChildNode, False)
                                        End If
                                    End If
                                Else
                                    ' Without auto-select, each matching child loses its overlay,
                                    ' even an exclude icon, and its bold state is left unchanged.
                                    currChildNode.OverlayIconIndex = OverlayIcons.None
                                End If
                            End If
                        Next
                    End If
                End If
                currChildNode = CType(currChildNode.NextSibling, LogicNP.FolderViewControl.FOVTreeNode)
            End While
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & PROCNAME & " : " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the same pass as SelectAutoSelectExt with auto-select on, but reads arrFileTypes1.
    ''' Direct children of currNode that are existing files and match an entry's extension take its
    ''' overlay and bold state, and a child that already has the exclude icon keeps it.
    ''' </summary>
    Private Sub SelectFileSetExt(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode, ByVal pidl As LogicNP.FolderViewControl.PIDL)
        Const PROCNAME As String = "frmBackup.SelectFileSetExt"
        Dim currChildNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim fileInfo As System.IO.FileInfo
        currChildNode = currNode.GetChild(True)
        Dim fileTypes As New clsFileTypes
        Dim tempExt As String
        Try
            If Not currChildNode Is Nothing Then
                If CType(currChildNode.Parent.OverlayIconIndex, Integer) = excludeIconIndex Then
                    ''parent node was excluded. so no use in going thru all the subfolders.
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
            While Not currChildNode Is Nothing
                Dim nodePath As String = currChildNode.Path.ToString
                ' Any path whose first character is ":" is skipped, a wider test than the "::"
                ' prefix used in SelectAutoSelectExt. AndAlso makes sure Substring is reached only
                ' for non-empty paths.
                If Not nodePath = "" AndAlso Not nodePath.Substring(0, 1) = ":" Then
                    fileInfo = New System.IO.FileInfo(nodePath)
                    If fileInfo.Exists Then
                        tempExt = fileInfo.Extension
                        For Each fileTypes In arrFileTypes1
                            If tempExt.ToUpper = fileTypes.FileTypeExt.ToUpper Then
                                If CType(currChildNode.OverlayIconIndex, Integer) <> excludeIconIndex Then
                                    If fileTypes.FileTypeStatus = FileTypeStatus.Include Then
                                        currChildNode.OverlayIconIndex = includeIconIndex
                                    ElseIf fileTypes.FileTypeStatus = FileTypeStatus.Exclude Then
                                        currChildNode.OverlayIconIndex = excludeIconIndex
                                    ElseIf fileTypes.FileTypeStatus = 3 Then
                                        currChildNode.OverlayIconIndex = OverlayIcons.None
                                    End If

                                    If fileTypes.FileTypeStatus = FileTypeStatus.Include Then
                                        currChildNode.Bold = True
                                        boldParent(currChildNode, True)
                                    Else
                                        currChildNode.Bold = False
                                        boldParent(currChildNode, False)
                                    End If

                                End If
                            End If
                        Next
                    End If
                End If
                currChildNode = CType(currChildNode.NextSibling, LogicNP.FolderViewControl.FOVTreeNode)
            End While
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & PROCNAME & " : " + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Removes the overlay and bold from each direct child of currNode whose full path is listed in
    ''' dtClearedItems. It also unbolds that child's parent directly, without climbing further, and
    ''' deletes the matched row, so each row clears one node at most once.
    ''' </summary>
    Private Sub ClearNode(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode)
        ''Function which checks if he is a folder or a file
        Dim cycles As Integer
        Dim currChildNode As LogicNP.FolderViewControl.FOVTreeNode
        currChildNode = currNode.GetChild(True)
        Dim IsExcept As Boolean = False
        Try
            If currChildNode IsNot Nothing Then
                While currChildNode IsNot Nothing
                    ' Only direct children are checked, and empty and "::" paths are skipped. Each child is
                    ' looked up first as a folder, then as a file, against the first column of
                    ' dtClearedItems with an exact, case-sensitive match.
                    If currChildNode.Path <> "" AndAlso Not currChildNode.Path.StartsWith("::") Then

                        ' A path that names an existing folder is handled here. The file branch
                        ' below runs only when no folder exists at that path.
                        Dim di As New DirectoryInfo(currChildNode.Path)
                        If di.Exists Then
                            Dim filepath As String = di.FullName
                            cycles = 0
                            IsExcept = False

                            For Each dr As DataRow In dtClearedItems.Rows
                                If filepath = dr(0).ToString Then
                                    ''removes this folder from he set list
                                    currChildNode.OverlayIconIndex = OverlayIcons.None
                                    currChildNode.Bold = False
                                    currChildNode.Parent.Bold = False
                                    IsExcept = True
                                    Exit For
                                End If
                                cycles += 1
                            Next
                            If IsExcept Then
                                ' cycles counts the rows passed before the match, so after the
                                ' loop it is the matched row's index. For example, a match in the
                                ' third row leaves cycles at 2, and RemoveAt(2) deletes that row.
                                ' The removal happens after the loop so that For Each never runs
                                ' over a changed collection.
                                dtClearedItems.Rows.RemoveAt(cycles)
                            End If
                        Else
                            Dim fi As New FileInfo(currChildNode.Path)
                            If fi.Exists Then
                                Dim filepath As String = fi.FullName
                                cycles = 0
                                IsExcept = False
                                For Each dr As DataRow In dtClearedItems.Rows
                                    If filepath = dr(0).ToString Then
                                        ''removes this file from he set list
                                        currChildNode.OverlayIconIndex = OverlayIcons.None
                                        currChildNode.Bold = False
                                        currChildNode.Parent.Bold = False
                                        IsExcept = True
                                        Exit For
                                    End If
                                    cycles += 1
                                Next
                                If IsExcept Then
                                    dtClearedItems.Rows.RemoveAt(cycles)
                                End If
                            End If
                        End If
                    End If
                    currChildNode = CType(currChildNode.NextSibling, LogicNP.FolderViewControl.FOVTreeNode)
                End While
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: ClearNode : " & ex.Message)
        End Try
    End Sub
#End Region
End Class
