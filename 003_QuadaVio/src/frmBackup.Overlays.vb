' Marks backup selections in the folder tree with overlay icons and bold text, keeps the file-set
' list view in step with tree choices, and loads scheduling settings from rbackup.ini into the
' form. The tree walkers only visit expanded nodes. EnableAutoSelect selects each stored path in
' folderView, handles that node with SelectAutoSelectExt, and then OverlayAutoSelect repeats that
' pair depth-first down the tree. LoadAdvanceSetup fills clsAdvanceSetup, and SetAdvanceOptions
' then copies those values into ScheduleOptions and the schedule controls. Methods that touch
' controls from other threads re-invoke themselves on the UI thread through Me.Invoke.
#Region "Namespaces"
Imports LogicNP.FolderViewControl
Imports QuadaVio.QuadaVio
#End Region

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Looks only at the direct children of currNode and does not recurse. Each child whose path is
    ''' an existing file is compared by extension with every entry in arrFileTypes1. On a match,
    ''' bAutoSelect decides whether the include overlay and bold are set or cleared, and the same
    ''' on/off flag is passed to boldParent.
    ''' </summary>
    Private Sub EnableFileSetExt(ByVal currNode As FOVTreeNode, ByVal pidl As PIDL, ByVal bAutoSelect As Boolean)
        Dim FuncName As String = "frmBackup.EnableFileSetExt"
        Dim childnode As FOVTreeNode = Nothing
        Dim strFileExt As String
        ' Children are read as a chain: the first child comes from here, and NextSibling at the
        ' bottom of the loop moves on until it returns Nothing.
        childnode = currNode.GetChild(True)
        Dim objFileType As New clsFileTypes

        Try
            If Not childnode Is Nothing Then
                While Not childnode Is Nothing
                    Dim f As String = childnode.Path.ToString
                    ' The empty check must come first, because Substring(0, 1) throws on an empty
                    ' string. Paths starting with ":" are skipped entirely.
                    If Not (f = "") AndAlso Not (f.Substring(0, 1) = ":") Then
                        Dim objDir As New System.IO.FileInfo(f)
                        ' FileInfo.Exists is False for directories and for missing paths, so
                        ' folders never get an overlay from this method.
                        If objDir.Exists Then
                            strFileExt = objDir.Extension
                            ' The loop keeps going after a match, so duplicate extensions in
                            ' arrFileTypes1 only re-apply the same state. Extension keeps its
                            ' leading dot (".PDF" for report.PDF), so FileTypeExt only matches
                            ' when stored in that same form; case is ignored through ToUpper.
                            For Each objFileType In arrFileTypes1
                                If strFileExt.ToUpper = objFileType.FileTypeExt.ToUpper Then
                                    ' autoselect means overlay is set, else trying to clear overlay
                                    If bAutoSelect Then
                                        childnode.OverlayIconIndex = includeIconIndex
                                    ElseIf Not bAutoSelect Then
                                        childnode.OverlayIconIndex = OverlayIcons.None
                                    End If
                                    ' autoselect means bold is set, else trying to clear bold
                                    If bAutoSelect Then
                                        childnode.Bold = True
                                        boldParent(childnode, True, False)
                                    Else
                                        childnode.Bold = False
                                        boldParent(childnode, False, False)
                                    End If
                                End If
                            Next

                        End If
                    End If
                    childnode = childnode.NextSibling
                End While
            End If
        Catch ex As Exception
            ' Any exception ends the whole sibling walk, so children after the failing one keep
            ' their previous overlay and bold state.
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & FuncName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Visits each expanded child of an expanded node, calls SelectFileSetExt on it, and then
    ''' descends through OverlayFileSet. Collapsed nodes, and everything below them, are skipped.
    ''' </summary>
    Private Sub EnableOverlayFileSet(ByVal currNode As FOVTreeNode, ByVal pidl As PIDL)
        Dim FuncName As String = "QuadaVio.frmBackup.OverlayFileSet"

        Try
            Dim childnode As FOVTreeNode
            If currNode.Expanded Then
                childnode = currNode.GetChild(True)
                If Not childnode Is Nothing Then
                    While Not childnode Is Nothing
                        If childnode.Expanded Then
                            SelectFileSetExt(childnode, Nothing)
                            OverlayFileSet(childnode, Nothing)
                        End If
                        childnode = childnode.NextSibling
                    End While
                End If
            End If
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & FuncName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works depth-first and passes bAutoSelect unchanged to every level. Each expanded child is
    ''' handled by SelectAutoSelectExt before its own children are walked. Example: if A is expanded
    ''' and holds an expanded B and a collapsed C, the order is A, then B, and C is never touched.
    ''' currNode itself is not handled here, so the caller handles it first.
    ''' </summary>
    Private Sub OverlayAutoSelect(ByVal currNode As FOVTreeNode, ByVal pidl As PIDL, Optional bAutoSelect As Boolean = True)
        Dim FuncName As String = "QuadaVio.frmBackup.OverlayAutoSelect"

        Try
            Dim childnode As FOVTreeNode

            If currNode.Expanded Then
                childnode = currNode.GetChild(True)
                If Not childnode Is Nothing Then
                    While Not childnode Is Nothing
                        If childnode.Expanded Then
                            SelectAutoSelectExt(childnode, Nothing, bAutoSelect)
                            OverlayAutoSelect(childnode, Nothing, bAutoSelect)
                        End If
                        childnode = childnode.NextSibling
                    End While
                End If
            End If
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & FuncName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same walk as OverlayAutoSelect but applies SelectFileSetExt. Only expanded
    ''' descendants of an expanded currNode are processed; currNode itself is not.
    ''' </summary>
    Private Sub OverlayFileSet(ByVal currNode As FOVTreeNode, ByVal pidl As PIDL)
        Dim FuncName As String = "QuadaVio.frmBackup.OverlayFileSet"

        Try
            Dim childnode As FOVTreeNode
            If currNode.Expanded Then
                childnode = currNode.GetChild(True)
                If Not childnode Is Nothing Then
                    While Not childnode Is Nothing
                        If childnode.Expanded Then
                            SelectFileSetExt(childnode, Nothing)
                            OverlayFileSet(childnode, Nothing)
                        End If
                        childnode = childnode.NextSibling
                    End While
                End If
            End If
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & FuncName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' When called off the UI thread, it re-runs itself synchronously on the UI thread. Each item's
    ''' image is reset to the image whose index equals the item's position (item 3 gets image 3), so
    ''' the image list order must match the item order.
    ''' </summary>
    Private Sub ClearLVFileTypes()
        If Me.InvokeRequired = True Then
            Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf ClearLVFileTypes))
        Else
            For Each item As ListViewItem In lvFileTypes.Items
                item.ImageIndex = item.Index
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uses the same UI-thread marshaling before removing every row from lvUserTypes.
    ''' </summary>
    Private Sub ClearLVUserTypes()
        If Me.InvokeRequired = True Then
            Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf ClearLVUserTypes))
        Else
            lvUserTypes.Items.Clear()
        End If
    End Sub


    ''' <summary>
    ''' Each entry of ChildNodePath is selected in folderView and used as a starting node. That node
    ''' itself is handled by SelectAutoSelectExt, and then OverlayAutoSelect covers its expanded
    ''' descendants; a collapsed starting node is skipped entirely. There is no Try here, so an
    ''' exception from selection or the walk reaches the caller.
    ''' </summary>
    Private Sub EnableAutoSelect(ByVal bAutoSelect As Boolean)
        Dim sPath As String
        For Each sPath In ChildNodePath
            folderView.SelectNode(sPath, True)
            Dim currNode As FOVTreeNode = folderView.SelectedNode
            If currNode.Expanded Then
                SelectAutoSelectExt(currNode, Nothing, bAutoSelect)
                OverlayAutoSelect(currNode, Nothing, bAutoSelect)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every FileSet whose FileSetPath equals strPath is processed, not just the first. The rows in
    ''' lvFileSet whose text equals that set's name are checked when bStatus is 1 and unchecked for
    ''' any other value, such as 0 or -1.
    ''' </summary>
    Private Sub SyncBackupSource(ByVal strPath As String, ByVal bStatus As Integer)
        Dim FuncName As String = "QuadaVio.SyncBackupSource"
        Dim objFileSet As New FileSet
        Dim setIndex As Integer = -1
        Try

            For Each objFileSet In arrFileSet
                If objFileSet.FileSetPath = strPath Then
                    Dim strName As String = objFileSet.FileSetName
                    For Each item As ListViewItem In lvFileSet.Items
                        If item.Text = strName Then
                            If bStatus = 1 Then
                                item.Checked = True
                            Else
                                item.Checked = False
                            End If
                        End If
                    Next
                End If
            Next

        Catch ex As System.Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & FuncName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only the first FileSet whose FileSetExt equals strExt is used, because of Exit For. Later
    ''' sets with the same extension are never looked at.
    ''' </summary>
    Private Sub SyncBackupSourceExt(ByVal strExt As String, ByVal bStatus As Integer)
        Dim FuncName As String = "QuadaVio.SyncBackupSourceExt"
        Dim objFileSet As New FileSet
        Dim setIndex As Integer = -1
        Dim setName As String = ""
        Dim item As ListViewItem = Nothing
        Try
            For Each objFileSet In arrFileSet
                If objFileSet.FileSetExt = strExt Then
                    setName = objFileSet.FileSetName
                    Exit For
                End If
            Next
            ' Every row carrying that set name is toggled, so duplicate names in lvFileSet all
            ' change together.
            For Each item In lvFileSet.Items
                If item.Text = setName Then
                    ' Only 1 checks a row; any other bStatus value unchecks it.
                    If bStatus = 1 Then
                        item.Checked = True
                    Else
                        item.Checked = False
                    End If
                End If
            Next

        Catch ex As System.Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & FuncName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the four button images from the Img folder under the application's startup folder.
    ''' There is no Try, so a missing file raises an exception to the caller, and the buttons after
    ''' it get no image.
    ''' </summary>
    Private Sub SetButtonImage()
        Dim img As Image

        img = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\include.jpg"))
        Me.btnInclude.Image = img
        img = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\exclude.jpg"))
        Me.btnExclude.Image = img
        img = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\clear.jpg"))
        Me.btnClear.Image = img
        img = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\clearall.jpg"))
        Me.btnClearAll.Image = img

    End Sub

    ''' <summary>
    ''' Loads images for the auto-select buttons and the U buttons, with a separate Image object for
    ''' each button. A failure stops the remaining assignments. For example, if clearall.jpg is
    ''' missing, btnAClearAll, btnUInclude, btnUExclude and btnUClear all stay without images.
    ''' </summary>
    Private Sub SetAutoSelectButtonImage()
        Dim img As Image
        Try
            img = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\include.jpg"))
            btnAInclude.Image = img
            img = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\exclude.jpg"))
            btnAExclude.Image = img
            img = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\clear.jpg"))
            btnAClear.Image = img
            img = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\clearall.jpg"))
            btnAClearAll.Image = img
            img = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\include.jpg"))
            Me.btnUInclude.Image = img
            img = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\exclude.jpg"))
            Me.btnUExclude.Image = img
            img = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\clear.jpg"))
            Me.btnUClear.Image = img
        Catch ex As Exception
            ' The error is logged only when DLog is "True" or "DEV-SI"; in every other case it is
            ' swallowed silently.
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in SetAutoSelectButtonImage() method :: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the [Schedule] and [Exclusions] sections of rbackup.ini in AppFolder into the shared
    ''' clsAdvanceSetup values. CBool, CInt and CByte throw InvalidCastException on text they cannot
    ''' convert, such as "yes" for KeepOnline, and with no Try here that exception reaches the
    ''' caller.
    ''' </summary>
    Private Sub LoadAdvanceSetup()
        Dim objINI As New clsINIReadWrite
        Dim sPath As String = clsProperty.AppFolder & "\rbackup.ini"
        clsAdvanceSetup.KeepOnline = CBool(objINI.INIRead(sPath, "Schedule", "KeepOnline", "True"))
        clsAdvanceSetup.PurgeMethod = CInt(objINI.INIRead(sPath, "Schedule", "PurgeMethod", "0"))
        clsAdvanceSetup.PurgeDays = CInt(objINI.INIRead(sPath, "Schedule", "PurgeDays", "365"))
        clsAdvanceSetup.PurgeSets = CInt(objINI.INIRead(sPath, "Schedule", "PurgeSets", "3"))
        clsAdvanceSetup.StartTime = objINI.INIRead(sPath, "Schedule", "StartTime", "12:00")
        ' Window stays a string here. SetAdvanceOptions later shows "0" as "Unlimited" and any
        ' other value n as "n Hour".
        clsAdvanceSetup.Window = objINI.INIRead(sPath, "Schedule", "Window", "6")
        clsAdvanceSetup.AutoSelect = CBool(objINI.INIRead(sPath, "Schedule", "AutoSelect", "False"))
        clsAdvanceSetup.BUType = CInt(objINI.INIRead(sPath, "Schedule", "BUType", "3"))
        clsAdvanceSetup.Frequency = CInt(objINI.INIRead(sPath, "Schedule", "Frequency", "1"))
        ' CompressionLevel is stored in the file under the key CompLevel, not under its own name.
        clsAdvanceSetup.CompressionLevel = CInt(objINI.INIRead(sPath, "Schedule", "CompLevel", "6"))
        clsAdvanceSetup.RollForwardOption = objINI.INIRead(sPath, "Schedule", "RollForwardOption", "0")
        clsAdvanceSetup.RollForwardThreshold = CInt(objINI.INIRead(sPath, "Schedule", "RollForwardThreshold", "2"))
        clsAdvanceSetup.ThresholdSize = CInt(objINI.INIRead(sPath, "Schedule", "ThresholdSize", "25"))
        clsAdvanceSetup.FileSelection = CByte(objINI.INIRead(sPath, "Schedule", "FileSelection", "0"))
        clsAdvanceSetup.SessionQuota = CInt(objINI.INIRead(sPath, "Schedule", "SessionQuota", "0"))
        clsAdvanceSetup.PurgeDeleted = CByte(objINI.INIRead(sPath, "Schedule", "PurgeDeleted", "0"))
        clsAdvanceSetup.WildCardFileExclusions = objINI.INIRead(sPath, "Exclusions", "WildcardFiles", "")
        clsAdvanceSetup.WildCardFolderExclusions = objINI.INIRead(sPath, "Exclusions", "WildcardFolders", "")
        ' The raw virtual folder text is handed unparsed to SetVirtualExclusions.
        Dim sVirtualfolders As String = objINI.INIRead(sPath, "Exclusions", "VirtualFolders", "")
        SetVirtualExclusions(sVirtualfolders)
    End Sub

    ''' <summary>
    ''' Copies clsAdvanceSetup into ScheduleOptions and the schedule controls on the UI thread, so
    ''' LoadAdvanceSetup has to run first for the stored values to show.
    ''' </summary>
    Private Sub SetAdvanceOptions()
        Try
            If Me.InvokeRequired = True Then
                Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf SetAdvanceOptions))
            Else
                If clsAdvanceSetup.KeepOnline = True Then
                    ' The Boolean is turned into an integer flag: -1 for True, matching VB's
                    ' numeric True, and 0 for False.
                    ScheduleOptions.KeepLatestVersionOnline = -1 'Default value as true
                Else
                    ScheduleOptions.KeepLatestVersionOnline = 0
                End If
                ScheduleOptions.PurgeMethod = clsAdvanceSetup.PurgeMethod
                ScheduleOptions.PurgeDays = clsAdvanceSetup.PurgeDays
                ScheduleOptions.NumberOfBackupSetsToKeepOnline = clsAdvanceSetup.PurgeSets
                ScheduleOptions.PurgeIfDeleted = clsAdvanceSetup.PurgeDeleted
                ScheduleOptions.FileSelection = clsAdvanceSetup.FileSelection
                ' LogoffOrShutDown, PowerOptions and the start date are set to fixed values
                ' (today's date for the start) instead of being read from the file.
                ScheduleOptions.LogoffOrShutDown = 0
                ScheduleOptions.CompressionLevel = clsAdvanceSetup.CompressionLevel
                ScheduleOptions.RollForwardThreshold = clsAdvanceSetup.RollForwardThreshold
                ScheduleOptions.RollForwardOption = clsAdvanceSetup.RollForwardOption
                ' NumericUpDown throws ArgumentOutOfRangeException for a value outside its Minimum
                ' to Maximum range. When that happens, the controls after this line are not set.
                nudPatchNumber.Value = clsAdvanceSetup.RollForwardThreshold
                ' A ThresholdSize of 25 is shown as "25%".
                cmbPatchThreshold.Text = clsAdvanceSetup.ThresholdSize & "%"
                ScheduleOptions.ThresholdSize = clsAdvanceSetup.ThresholdSize
                ScheduleOptions.SessionQuota = clsAdvanceSetup.SessionQuota
                ScheduleOptions.PowerOptions = "001"
                dtpStartDate.Text = FormatDateTime(Today, DateFormat.ShortDate)

                ' "True" selects the roll-forward threshold option and "0" selects threshold size.
                ' Any other string leaves both radio buttons as they were.
                If ScheduleOptions.RollForwardOption = "True" Then
                    rbRollForwardThreshold.Checked = True
                ElseIf ScheduleOptions.RollForwardOption = "0" Then
                    rbThresholdSize.Checked = True
                End If

                ' BUType values 1 to 4 select incremental, differential, full and bit backup in
                ' that order. Any other value falls back to full.
                If clsAdvanceSetup.BUType = 1 Then
                    rbIncremental.Checked = True
                ElseIf clsAdvanceSetup.BUType = 2 Then
                    rbDifferential.Checked = True
                ElseIf clsAdvanceSetup.BUType = 3 Then
                    rbFull.Checked = True
                ElseIf clsAdvanceSetup.BUType = 4 Then
                    rbBitbackup.Checked = True
                Else ' default
                    rbFull.Checked = True
                End If
                If clsAdvanceSetup.StartTime <> "" Then
                    ddlStartTime.Text = clsAdvanceSetup.StartTime
                Else
                    ddlStartTime.Text = "12:00"
                End If
                ' Frequency values 1 to 5 select daily, weekly, monthly, once-only and on-demand.
                ' Any other value falls back to daily.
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
                ' Setting SelectedItem only selects an entry whose text matches exactly, such as
                ' "6 Hour". An empty Window sets Text directly instead.
                If clsAdvanceSetup.Window <> "" Then
                    If clsAdvanceSetup.Window = "0" Then
                        ddlAttemptWindow.SelectedItem = "Unlimited"
                    Else
                        ddlAttemptWindow.SelectedItem = clsAdvanceSetup.Window & " Hour"
                    End If
                Else
                    ddlAttemptWindow.Text = "6 Hour"
                End If
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in SetAdvanceOptions() method :: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds sFileTypesIncluded and sFileTypesExcluded as comma-separated lists, reading
    ''' arrFileTypes first and then arrFileTypes1. A status of 2 means included, 1 means excluded,
    ''' and anything else is ignored. The results are shown in two labels and their tooltips.
    ''' </summary>
    Private Sub CheckFileType(ByVal chk As Integer)
        Try
            sFileTypesIncluded = ""
            sFileTypesExcluded = ""
            Dim objType As New clsFileTypes
            Dim bUserType As Boolean = False
            For Each objType In arrFileTypes
                ' CDbl lets a status of "2" match the number 2. A non-numeric status throws, which
                ' ends the rebuild with the lists only partly built.
                If CDbl(objType.FileTypeStatus) = 2 Then
                    If sFileTypesIncluded = "" Then
                        sFileTypesIncluded = objType.FileTypeExt
                    Else
                        ' Wrapping both sides in commas makes the test match whole entries only.
                        ' With "doc,docx", adding "doc" finds ",doc," and is skipped, but "do" is
                        ' not found as ",do," and so is appended.
                        If InStr("," & sFileTypesIncluded & ",", "," & objType.FileTypeExt & ",") <= 0 Then
                            sFileTypesIncluded = sFileTypesIncluded & "," & objType.FileTypeExt
                        End If
                    End If
                    bUserType = True
                ElseIf CDbl(objType.FileTypeStatus) = 1 Then
                    If sFileTypesExcluded = "" Then
                        sFileTypesExcluded = objType.FileTypeExt
                    Else
                        If InStr("," & sFileTypesExcluded & ",", "," & objType.FileTypeExt & ",") <= 0 Then
                            sFileTypesExcluded = sFileTypesExcluded & "," & objType.FileTypeExt
                        End If
                    End If
                End If
            Next
            ' The second array merges into the same strings, so an extension found in both arrays
            ' appears once per list. It can still land in both lists if its two entries carry
            ' different statuses.
            For Each objType In arrFileTypes1
                If CDbl(objType.FileTypeStatus) = 2 Then
                    If sFileTypesIncluded = "" Then
                        sFileTypesIncluded = objType.FileTypeExt
                    Else
                        If InStr("," & sFileTypesIncluded & ",", "," & objType.FileTypeExt & ",") <= 0 Then
                            sFileTypesIncluded = sFileTypesIncluded & "," & objType.FileTypeExt
                        End If
                    End If
                    bUserType = True
                ElseIf CDbl(objType.FileTypeStatus) = 1 Then
                    If sFileTypesExcluded = "" Then
                        sFileTypesExcluded = objType.FileTypeExt
                    Else
                        If InStr("," & sFileTypesExcluded & ",", "," & objType.FileTypeExt & ",") <= 0 Then
                            sFileTypesExcluded = sFileTypesExcluded & "," & objType.FileTypeExt
                        End If
                    End If
                End If
            Next
            ' A list of 150 characters is shown as its first 120 characters followed by "...".
            If sFileTypesIncluded.Length >= 120 Then
                lblFTypeIncluded.Text = sFileTypesIncluded.Substring(0, 120) & "..."
            Else
                lblFTypeIncluded.Text = sFileTypesIncluded
            End If
            If sFileTypesExcluded.Length >= 120 Then
                lblFTypeExcluded.Text = sFileTypesExcluded.Substring(0, 120) & "..."
            Else
                lblFTypeExcluded.Text = sFileTypesExcluded
            End If
            ' An empty list shows sNone, which replaces the text set just above.
            If sFileTypesExcluded = "" Then
                lblFTypeExcluded.Text = sNone
            End If
            If sFileTypesIncluded = "" Then
                lblFTypeIncluded.Text = sNone
            End If
            ' The tooltips always hold the full, untruncated lists.
            ToolTip1.SetToolTip(lblFTypeIncluded, sFileTypesIncluded)
            ToolTip1.SetToolTip(lblFTypeExcluded, sFileTypesExcluded)

        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in CheckFileType() method :: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Selects the node for fPath and then deletes whatever node is selected. Any failure is only
    ''' logged.
    ''' </summary>
    Private Sub RemoveNodeFromFolderview(ByVal fPath As String)
        Dim FuncName As String = "QuadaVio.frmBackup.RemoveNodeFromFolderview"

        Try
            folderView.SelectNode(fPath, True)
            folderView.SelectedNode.Delete()
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & FuncName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and calls SetArchiveFlag with the form's ArchivePath and bArchive
    ''' values. The localized confirmation, with ArchivePath on a new line, appears only when that
    ''' call returns True.
    ''' </summary>
    Private Sub ChangeAttributes()
        Try
            If Me.InvokeRequired = True Then
                Me.Invoke(New System.Windows.Forms.MethodInvoker(AddressOf ChangeAttributes))
            Else
                Dim bSetArchive As Boolean = SetArchiveFlag(ArchivePath, bArchive)
                If bSetArchive Then
                    MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "ArchiveSetMsg", "Archive Flag Changed Successfully For The Folder and its Sub Folders:") & vbCrLf & ArchivePath, clsProperty.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in ChangeAttributes() method :: " & ex.Message)
            End If
        End Try
    End Sub

End Class
