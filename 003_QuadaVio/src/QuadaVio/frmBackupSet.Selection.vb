' Marks the files shown in a folder tree as included or excluded from a backup by their extension.
' It also builds the file-type icon list and the include/exclude labels, ticks file-set list
' items, loads button images, reads the schedule settings from an INI file, and checks the
' schedule and logon inputs. The tree tagging works in pairs. EnableAutoSelect selects each path
' in ChildNodePath. SelectAutoSelectExt then tags that node's direct children, and
' OverlayAutoSelect walks down through the expanded subfolders, repeating the tagging at each
' level. SelectFileSetExt and OverlayFileSet form the same pair but read arrFileTypes1 instead of
' arrFileTypes. Status 2 means include, 1 exclude and 3 neutral, and most methods log exceptions
' through cLog.WriteLog instead of passing them on.
Imports RBackupDAL
Imports RBSysLibNet82.RBSysLibNet82

Namespace QuadaVio
Partial Public Class frmBackupSet
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Tags only the direct children of currNode and does not recurse; OverlayAutoSelect handles
    ''' deeper levels. The pidl argument is never read. When bAutoSelect is False, a matching node
    ''' only loses its overlay, and its Bold state and boldParent are left untouched.
    ''' </summary>
    Private Sub SelectAutoSelectExt(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode, ByVal pidl As LogicNP.FolderViewControl.PIDL, Optional ByVal bAutoSelect As Boolean = True)
        'pidl is the parent folder of currNode
        'load currNode's children, and tag their file types according to backup source set-up

        Dim cNode As LogicNP.FolderViewControl.FOVTreeNode = currNode.GetChild(True)
        Dim FTypes As New clsFileTypes
        Dim fInfo As System.IO.FileInfo
        Dim strExt As String
        Dim strMethodName As String = "QuadaVio.frmBackupSet.SelectAutoSelectExt"

        Try

            If cNode Is Nothing Then Exit Sub 'no children

            Do Until cNode Is Nothing
                'if child is a folder, continue
                If cNode.Path = "" OrElse cNode.Path.StartsWith("::") Then
                    cNode = cNode.NextSibling()
                    Continue Do
                End If

                ' FileInfo.Exists is False for directories, so folder nodes that do have real
                ' paths also fall through without being tagged.
                fInfo = New System.IO.FileInfo(cNode.Path)
                If fInfo.Exists = True Then

                    ' Extension keeps the leading dot, so "C:\a\Report.DOC" gives ".DOC". A type
                    ' entry matches only if its FileTypeExt equals ".doc" once both sides are
                    ' upper-cased.
                    strExt = fInfo.Extension

                    ' The loop has no Exit For after a match, so if arrFileTypes lists the same
                    ' extension twice, the last matching entry decides the overlay and bold state.
                    For Each FTypes In arrFileTypes
                        If strExt.ToUpper = FTypes.FileTypeExt.ToUpper Then

                            If bAutoSelect Then
                                'get filetype status: include, exclude, neutral
                                If FTypes.FileTypeStatus = 2 Then
                                    cNode.OverlayIconIndex = includeIconIndex
                                ElseIf FTypes.FileTypeStatus = 1 Then
                                    cNode.OverlayIconIndex = excludeIconIndex
                                ElseIf FTypes.FileTypeStatus = 3 Then
                                    cNode.OverlayIconIndex = OverlayIcons.None
                                End If

                                'change node's font to bold when its filetype is backup
                                If FTypes.FileTypeStatus = 2 Then 'include
                                    cNode.Bold = True
                                    boldParent(cNode, True, False)
                                Else
                                    cNode.Bold = False
                                    boldParent(cNode, False, False)
                                End If
                            Else 'turning off autoselect; clear the overlay icon
                                cNode.OverlayIconIndex = OverlayIcons.None
                            End If 'bAutoSelect
                        End If 'strExt.ToUpper = filetype.ext.ToUpper
                    Next
                End If 'fInfo.Exists

                cNode = cNode.NextSibling()
            Loop
        Catch Ex As Exception
            ' Any exception stops the walk, so siblings after the failing node are left untagged.
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strMethodName & " : " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same per-child tagging as SelectAutoSelectExt but reads arrFileTypes1, and it
    ''' always applies overlays because it has no switch to turn them off.
    ''' </summary>
    Private Sub SelectFileSetExt(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode, ByVal pidl As LogicNP.FolderViewControl.PIDL)
        'pidl is the parent folder of currNode
        'load currNode's children, and tag their file types according to backup source set-up
        Const strMethod As String = "frmBackupSet.SelectFileSetExt"
        Dim cNode As LogicNP.FolderViewControl.FOVTreeNode = currNode.GetChild(True)
        Dim FTypes As New clsFileTypes
        Dim fInfo As System.IO.FileInfo
        Dim strExt As String
        Dim strFPath As String

        Try

            If cNode Is Nothing Then Exit Sub 'no children

            Do Until cNode Is Nothing
                strFPath = cNode.Path.ToString
                ' Because OrElse short-circuits, Substring runs only on a non-empty path and
                ' cannot fail on "". This check skips any path starting with a single colon, which
                ' is broader than the "::" test in SelectAutoSelectExt.
                If strFPath = "" OrElse strFPath.Substring(0, 1) = ":" Then
                    cNode = cNode.NextSibling()
                    Continue Do
                End If
                fInfo = New System.IO.FileInfo(strFPath)
                If fInfo.Exists = True Then

                    strExt = fInfo.Extension

                    For Each FTypes In arrFileTypes1
                        If strExt.ToUpper = FTypes.FileTypeExt.ToUpper Then
                            'get filetype status: include, exclude, neutral
                            If FTypes.FileTypeStatus = 2 Then
                                cNode.OverlayIconIndex = includeIconIndex
                            ElseIf FTypes.FileTypeStatus = 1 Then
                                cNode.OverlayIconIndex = excludeIconIndex
                            ElseIf FTypes.FileTypeStatus = 3 Then
                                cNode.OverlayIconIndex = OverlayIcons.None
                            End If

                            'change node's font to bold when its filetype is backup
                            If FTypes.FileTypeStatus = 2 Then 'include
                                cNode.Bold = True
                                boldParent(cNode, True, False)
                            Else
                                cNode.Bold = False
                                boldParent(cNode, False, False)
                            End If
                        End If 'strExt.ToUpper = filetype.ext.ToUpper
                    Next
                End If 'fInfo.Exists

                cNode = cNode.NextSibling()
            Loop
        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strMethod & " : " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Depth-first walk that visits only expanded descendants. For each expanded child, it tags
    ''' that child's own children and then recurses into it. It never tags currNode's direct
    ''' children, so the caller must call SelectAutoSelectExt on currNode first, as EnableAutoSelect
    ''' does. Example: if child A is expanded and holds x.doc while child B is collapsed, x.doc is
    ''' tagged and everything under B is skipped.
    ''' </summary>
    Private Sub OverlayAutoSelect(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode, ByVal pidl As LogicNP.FolderViewControl.PIDL, Optional ByVal bAutoSelect As Boolean = True)
        Const strMethod As String = "QuadaVio.frmBackupSet.OverlayAutoSelect"
        Try
            'tag the child nodes
            If currNode.Expanded Then
                Dim cNode As LogicNP.FolderViewControl.FOVTreeNode = currNode.GetChild(True)
                If cNode Is Nothing Then Exit Sub
                Do Until cNode Is Nothing
                    If cNode.Expanded = True Then
                        SelectAutoSelectExt(cNode, Nothing, bAutoSelect)
                        OverlayAutoSelect(cNode, Nothing, bAutoSelect) 'recursive
                    End If
                    cNode = cNode.NextSibling()
                Loop
            End If

        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strMethod & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of OverlayAutoSelect for the file-set tagging. It also expects the caller to run
    ''' SelectFileSetExt on currNode itself first.
    ''' </summary>
    Private Sub OverlayFileSet(ByVal currNode As LogicNP.FolderViewControl.FOVTreeNode, ByVal pidl As LogicNP.FolderViewControl.PIDL)
        Const strMethod As String = "QuadaVio.frmBackupSet.OverlayFileSet"
        Try
            'tag the child nodes
            If currNode.Expanded Then
                Dim cNode As LogicNP.FolderViewControl.FOVTreeNode = currNode.GetChild(True)
                If cNode Is Nothing Then Exit Sub
                Do Until cNode Is Nothing
                    If cNode.Expanded = True Then
                        SelectFileSetExt(cNode, Nothing)
                        OverlayFileSet(cNode, Nothing) 'recursive
                    End If
                    cNode = cNode.NextSibling()
                Loop
            End If

        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strMethod & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets each item's ImageIndex to its own position, so item n shows image n. This pairs items
    ''' and icons correctly only if both were built in the same order.
    ''' </summary>
    Private Sub ClearLVFileTypes()
        Dim lItem As ListViewItem
        For Each lItem In lvFileTypes.Items()
            lItem.ImageIndex = lItem.Index
        Next
    End Sub

    ''' <summary>
    ''' Every user-type item is reset to the first image, index 0.
    ''' </summary>
    Private Sub ClearLVUserTypes()
        Dim lItem As ListViewItem
        For Each lItem In lvUserTypes.Items()
            lItem.ImageIndex = 0
        Next
    End Sub

    ''' <summary>
    ''' SelectNode changes the tree's visible selection as a side effect, and SelectedNode is then
    ''' read back as the node to process. Collapsed nodes are skipped. There is no Try block, so
    ''' exceptions reach the caller.
    ''' </summary>
    Private Sub EnableAutoSelect(ByVal bAutoSelect As Boolean)
        Dim strNodePath As String
        Dim currNode As LogicNP.FolderViewControl.FOVTreeNode
        For Each strNodePath In ChildNodePath
            'select the node
            folderView.SelectNode(strNodePath, True)
            currNode = folderView.SelectedNode
            If currNode.Expanded Then
                SelectAutoSelectExt(currNode, Nothing, bAutoSelect)
                OverlayAutoSelect(currNode, Nothing, bAutoSelect)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets intStep to 3 and clears both image lists, but adds icons only to imgIconList, one per
    ''' arrFileTypes entry in order, so icon n belongs to entry n. It also joins the extensions into
    ''' two comma-separated labels. Example: ".doc" with status 2, ".txt" with status 2 and ".tmp"
    ''' with status 1 give the labels ".doc, .txt" and ".tmp". Status 3 entries appear in neither
    ''' label.
    ''' </summary>
    Private Sub AddFileExtToList()
        Dim FTypes As New clsFileTypes
        Dim iconImage As System.Drawing.Icon
        Dim lCount As Integer

        Const strMethodName As String = "QuadaVio.AddFileExtToList"
        lCount = 0
        Try
            intStep = 3           'step 3 - selecting File Types
            lblFTypeExcluded.Text = ""
            lblFTypeIncluded.Text = ""

            imgIconList1.Images.Clear()
            imgIconList.Images.Clear()
            For Each FTypes In arrFileTypes
                iconImage = clsFileIcon.GetDefaultIcon(FTypes.FileTypeExt, clsFileIcon.IconSize.LargeIcon, "")
                imgIconList.Images.Add(iconImage)

                If FTypes.FileTypeStatus = 2 Then
                    ' The first extension is written bare so that no separator comes before it;
                    ' later ones are added after ", ".
                    If lblFTypeIncluded.Text = "" Then
                        lblFTypeIncluded.Text = FTypes.FileTypeExt
                    Else
                        lblFTypeIncluded.Text = lblFTypeIncluded.Text & ", " & FTypes.FileTypeExt
                    End If
                ElseIf FTypes.FileTypeStatus = 1 Then
                    If lblFTypeExcluded.Text = "" Then
                        lblFTypeExcluded.Text = FTypes.FileTypeExt
                    Else
                        lblFTypeExcluded.Text = lblFTypeExcluded.Text & ", " & FTypes.FileTypeExt
                    End If
                End If
            Next
        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strMethodName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For every file set whose FileSetPath equals strPath exactly (case-sensitive), it finds the
    ''' list items whose text equals that set's name. It ticks them when bStatus is 1 and unticks
    ''' them for any other value. If several sets share the path, each one is applied.
    ''' </summary>
    Private Sub SyncBackupSource(ByVal strPath As String, ByVal bStatus As Integer)
        Dim FSet As New FileSet
        Dim lCount As Integer = -1
        Dim lItem As ListViewItem
        Dim FSetName As String
        Const strMethodName As String = "QuadaVio.SyncBackupSource"
        Try
            For Each FSet In arrFileSet
                If FSet.FileSetPath = strPath Then

                    FSetName = FSet.FileSetName

                    For Each lItem In lvFileSet.Items()
                        If lItem.Text = FSetName Then
                            If bStatus = 1 Then
                                lItem.Checked = True
                            Else
                                lItem.Checked = False
                            End If
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strMethodName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike SyncBackupSource, only the first set whose FileSetExt equals strExt is used, because
    ''' Exit For stops the search. The list pass then runs once with that name.
    ''' </summary>
    Private Sub SyncBackupSourceExt(ByVal strExt As String, ByVal bStatus As Integer)
        Dim FSet As New FileSet
        Dim lCount As Integer = -1
        Dim FSetName As String = ""
        Dim lItem As ListViewItem = Nothing
        Const strMethodName As String = "QuadaVio.SyncBackupSourceExt"
        Try
            For Each FSet In arrFileSet
                If FSet.FileSetExt = strExt Then
                    FSetName = FSet.FileSetName
                    Exit For
                End If
            Next
            For Each lItem In lvFileSet.Items()
                If lItem.Text = FSetName Then
                    If bStatus = 1 Then
                        lItem.Checked = True
                    Else
                        lItem.Checked = False
                    End If
                End If

            Next

        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strMethodName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Image.FromFile throws if a file under the Img folder is missing, and nothing here catches
    ''' it. The file also stays locked while the Image is in use.
    ''' </summary>
    Private Sub SetButtonImage()
        Dim img As Image
        img = Image.FromFile(Application.StartupPath + "\Img\include.jpg")
        btnInclude.Image = img
        img = Image.FromFile(Application.StartupPath + "\Img\exclude.jpg")
        btnExclude.Image = img
        img = Image.FromFile(Application.StartupPath + "\Img\clear.jpg")
        btnClear.Image = img
    End Sub

    ''' <summary>
    ''' Loads a separate Image instance for each button, even where two buttons use the same file,
    ''' so the buttons never share one Image object.
    ''' </summary>
    Private Sub SetAutoSelectButtonImage()
        Dim img As Image
        'Auto-Select Tab
        img = Image.FromFile(Application.StartupPath + "\Img\include.jpg")
        btnAInclude.Image = img
        img = Image.FromFile(Application.StartupPath + "\Img\exclude.jpg")
        btnAExclude.Image = img
        img = Image.FromFile(Application.StartupPath + "\Img\clear.jpg")
        btnAClear.Image = img

        'User Types
        img = Image.FromFile(Application.StartupPath + "\Img\include.jpg")
        btnUInclude.Image = img
        img = Image.FromFile(Application.StartupPath + "\Img\exclude.jpg")
        btnUExclude.Image = img
        img = Image.FromFile(Application.StartupPath + "\Img\clear.jpg")
        btnUClear.Image = img
    End Sub

    ''' <summary>
    ''' Reads nine keys from the [Schedule] section of rbackup.ini in the application folder. The
    ''' fourth argument is the fallback value: keep online True, purge method 0, 365 purge days, 3
    ''' purge sets, start 12:00, window 6, auto-select False, backup type 3 and frequency 1. The
    ''' results are converted by assignment into Boolean and Integer locals, and Window is kept as a
    ''' string. There is no Try, so a value that cannot be converted raises to the caller.
    ''' </summary>
    Private Sub LoadAdvanceSetup()
        Dim iniReadWrite As New clsINIReadWrite
        Dim strINIFileName As String
        Dim bKeepOnline As Boolean
        Dim iPurgeMethod As Integer
        Dim iPurgeDays As Integer
        Dim iPurgeSets As Integer
        Dim strStartTime As String
        Dim strWindow As String
        Dim bAutoSelect As Boolean
        Dim iBUType As Integer
        Dim iFrequency As Integer

        strINIFileName = clsProperty.AppFolder & "\rbackup.ini"


        bKeepOnline = iniReadWrite.INIRead(strINIFileName, "Schedule", "KeepOnline", "True")
        iPurgeMethod = iniReadWrite.INIRead(strINIFileName, "Schedule", "PurgeMethod", "0")
        iPurgeDays = iniReadWrite.INIRead(strINIFileName, "Schedule", "PurgeDays", "365")
        iPurgeSets = iniReadWrite.INIRead(strINIFileName, "Schedule", "PurgeSets", "3")
        strStartTime = iniReadWrite.INIRead(strINIFileName, "Schedule", "StartTime", "12:00")
        strWindow = iniReadWrite.INIRead(strINIFileName, "Schedule", "Window", "6")
        bAutoSelect = iniReadWrite.INIRead(strINIFileName, "Schedule", "AutoSelect", "False")
        iBUType = iniReadWrite.INIRead(strINIFileName, "Schedule", "BUType", "3")
        iFrequency = iniReadWrite.INIRead(strINIFileName, "Schedule", "Frequency", "1")

        ' The values are copied onto clsAdvanceSetup only after all nine reads, so a failed read
        ' leaves its settings unchanged.
        clsAdvanceSetup.KeepOnline = bKeepOnline
        clsAdvanceSetup.PurgeMethod = iPurgeMethod
        clsAdvanceSetup.PurgeDays = iPurgeDays
        clsAdvanceSetup.PurgeSets = iPurgeSets
        clsAdvanceSetup.StartTime = strStartTime
        clsAdvanceSetup.Window = strWindow
        clsAdvanceSetup.AutoSelect = bAutoSelect
        clsAdvanceSetup.BUType = iBUType
        clsAdvanceSetup.Frequency = iFrequency

    End Sub


    'Left padding string to a fixed length
    Function padstr(ByVal strValue As String, ByVal strToPad As String, _
                   ByVal FixLen As Integer, ByVal HexTxt As Boolean) As String

        ' Left-pads with the first character of strToPad; HexTxt is never read. Example:
        ' padstr("7", "0", 3, False) gives "007", and a value already 3 or more characters long
        ' comes back unchanged.
        If Len(strValue) < FixLen Then
            padstr = strValue.PadLeft(FixLen, CChar(strToPad))
        Else
            padstr = strValue
        End If

    End Function

    ''' <summary>
    ''' Linear search by exact FilePath that returns the zero-based index of the first match, or -1
    ''' when nothing matches. Example: for paths A, B, C, searching for B returns 1. If an exception
    ''' is logged, the function was never assigned and returns 0.
    ''' </summary>
    Public Function getArrayIndex(ByVal clsFile As RBackupDAL.FileSelection, ByVal arrList As ArrayList) As Integer
        Const strMethodName As String = "QuadaVio.getArrayIndex"
        Dim FSelection As New FileSelection
        Dim iCount As Integer = -1
        Dim intReturn As Integer = -1
        Try
            ' The typed loop variable casts each element, so an element that is not a
            ' FileSelection throws and the call ends in the Catch block.
            For Each FSelection In arrList
                iCount = iCount + 1
                If FSelection.FilePath = clsFile.FilePath Then
                    intReturn = iCount
                    Exit For
                End If
            Next

            getArrayIndex = intReturn
        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strMethodName & " : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same search as getArrayIndex but keyed on FileTypeExt. The comparison is case-sensitive, so
    ''' ".DOC" and ".doc" do not match.
    ''' </summary>
    Public Function getTypeIndex(ByVal clsFType As clsFileTypes, ByVal arrList As ArrayList) As Integer
        Const strMethodName As String = "QuadaVio.getTypeIndex"
        Dim FType As New clsFileTypes
        Dim iCount As Integer = -1
        Dim intReturn As Integer = -1
        Try
            For Each FType In arrList
                iCount = iCount + 1
                If FType.FileTypeExt = clsFType.FileTypeExt Then
                    intReturn = iCount
                    Exit For
                End If
            Next

            getTypeIndex = intReturn
        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & strMethodName & " : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Despite its name, it sets every ordinal and weekday box to bChecked, so passing True ticks
    ''' them all. On Error Resume Next skips any assignment that fails.
    ''' </summary>
    Private Sub UncheckAll(ByVal bChecked As Boolean)
        On Error Resume Next

        chkEvery.Checked = bChecked
        chkFirst.Checked = bChecked
        chkSecond.Checked = bChecked
        chkThird.Checked = bChecked
        chkFourth.Checked = bChecked
        chkFifth.Checked = bChecked

        chkSunday.Checked = bChecked
        chkMonday.Checked = bChecked
        chkTuesday.Checked = bChecked
        chkWednesday.Checked = bChecked
        chkThursday.Checked = bChecked
        chkFriday.Checked = bChecked
        chkSaturday.Checked = bChecked
    End Sub

    ''' <summary>
    ''' Weekly needs at least one weekday; monthly needs at least one ordinal (first to fifth) and
    ''' at least one weekday. Each group that fails is painted red, and one that passes is reset
    ''' through IsNormal. If neither radio button is checked, it returns False with no colour
    ''' change. Example: monthly with Second and Tuesday ticked returns True; monthly with Second
    ''' but no weekday returns False with only the weekdays red.
    ''' </summary>
    Private Function ValidateOK() As Boolean
        On Error Resume Next

        Dim bReturn As Boolean = False

        If rbWeekly.Checked Then
            If chkSunday.Checked = True Or chkMonday.Checked = True Or chkTuesday.Checked = True Or _
                chkWednesday.Checked = True Or chkThursday.Checked = True Or chkFriday.Checked = True Or _
                chkSaturday.Checked = True Then

                bReturn = True

                ' IsNormal(False) resets only the weekday colours, since weekly mode does not use
                ' the ordinal boxes.
                IsNormal(False)
            Else
                chkSunday.ForeColor = Color.Red
                chkMonday.ForeColor = Color.Red
                chkTuesday.ForeColor = Color.Red
                chkWednesday.ForeColor = Color.Red
                chkThursday.ForeColor = Color.Red
                chkFriday.ForeColor = Color.Red
                chkSaturday.ForeColor = Color.Red
                bReturn = False
            End If
        ElseIf rbMonthly.Checked Then
            If chkFirst.Checked = True Or chkSecond.Checked = True Or chkThird.Checked = True Or _
                chkFourth.Checked = True Or chkFifth.Checked = True Then

                bReturn = True

                ' This resets the weekday colours too, and the weekday check below may paint them
                ' red again.
                IsNormal(True)
            Else
                chkFirst.ForeColor = Color.Red
                chkSecond.ForeColor = Color.Red
                chkThird.ForeColor = Color.Red
                chkFourth.ForeColor = Color.Red
                chkFifth.ForeColor = Color.Red
                bReturn = False
            End If

            ' This check can only clear bReturn and never sets it, so monthly passes only when
            ' both groups pass.
            If chkSunday.Checked = True Or chkMonday.Checked = True Or chkTuesday.Checked = True Or _
                chkWednesday.Checked = True Or chkThursday.Checked = True Or chkFriday.Checked = True Or _
                chkSaturday.Checked = True Then

                IsNormal(False)
            Else
                chkSunday.ForeColor = Color.Red
                chkMonday.ForeColor = Color.Red
                chkTuesday.ForeColor = Color.Red
                chkWednesday.ForeColor = Color.Red
                chkThursday.ForeColor = Color.Red
                chkFriday.ForeColor = Color.Red
                chkSaturday.ForeColor = Color.Red
                bReturn = False
            End If

        End If

        ValidateOK = bReturn
    End Function

    ''' <summary>
    ''' Applies the same schedule rules as ValidateOK without touching colours. It also requires a
    ''' user name and password when chkSystem is unticked. Unlike ValidateOK, it returns True when
    ''' neither weekly nor monthly is selected.
    ''' </summary>
    Private Function validateForms() As Boolean
        Dim bReturn As Boolean = True

        If chkSystem.Checked = False Then
            ' Trim and CDbl only round-trip the number TextLength already gives. Spaces count
            ' toward that length, so a field of blanks passes.
            If CDbl(Trim(txtUserName.TextLength)) = 0 Then
                bReturn = False
            End If

            If CDbl(Trim(txtPassword.TextLength)) = 0 Then
                bReturn = False
            End If
        End If

        If rbWeekly.Checked = True Or rbMonthly.Checked = True Then
            'if weekly is checked, then check if one of the weekly is  checked
            If rbWeekly.Checked Then
                If chkSunday.Checked = False And chkMonday.Checked = False And _
                    chkTuesday.Checked = False And chkWednesday.Checked = False And _
                    chkThursday.Checked = False And chkFriday.Checked = False And _
                    chkSaturday.Checked = False Then
                    bReturn = False
                End If
            ElseIf rbMonthly.Checked Then
                If chkFirst.Checked = False And chkSecond.Checked = False And _
                    chkThird.Checked = False And chkFourth.Checked = False And _
                    chkFifth.Checked = False Then
                    bReturn = False
                End If

                If chkSunday.Checked = False And chkMonday.Checked = False And _
                    chkTuesday.Checked = False And chkWednesday.Checked = False And _
                    chkThursday.Checked = False And chkFriday.Checked = False And _
                    chkSaturday.Checked = False Then
                    bReturn = False
                End If
            End If
        End If

        validateForms = bReturn

    End Function

    ''' <summary>
    ''' Weekday colours are always reset to black; the ordinal colours are reset only when gFlag is
    ''' True.
    ''' </summary>
    Private Sub IsNormal(ByVal gFlag As Boolean)
        chkSunday.ForeColor = Color.Black
        chkMonday.ForeColor = Color.Black
        chkTuesday.ForeColor = Color.Black
        chkWednesday.ForeColor = Color.Black
        chkThursday.ForeColor = Color.Black
        chkFriday.ForeColor = Color.Black
        chkSaturday.ForeColor = Color.Black
        If gFlag Then
            chkFirst.ForeColor = Color.Black
            chkSecond.ForeColor = Color.Black
            chkThird.ForeColor = Color.Black
            chkFourth.ForeColor = Color.Black
            chkFifth.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Resets only the ordinal boxes and leaves the weekday colours as they are.
    ''' </summary>
    Private Sub ChangeNormal()
        chkFirst.ForeColor = Color.Black
        chkSecond.ForeColor = Color.Black
        chkThird.ForeColor = Color.Black
        chkFourth.ForeColor = Color.Black
        chkFifth.ForeColor = Color.Black
    End Sub

    ''' <summary>
    ''' Matches against the second column, SubItems(1), and returns the first matching item's index.
    ''' When nothing matches it returns 0, which cannot be told apart from a match at index 0. An
    ''' item with fewer than two columns throws, and nothing here catches it.
    ''' </summary>
    Private Function GetLVItemIndex(ByVal strTexttoSearch As String, ByVal LView As ListView) As Integer
        Dim lItem As ListViewItem
        For Each lItem In LView.Items()
            If lItem.SubItems(1).Text = strTexttoSearch Then
                GetLVItemIndex = lItem.Index
                Exit For
            End If
        Next
    End Function

    'Edit string length - determine if user can input more key
    Function fnLenCheck(ByVal c As Integer, ByVal totlen As Integer, ByVal clen As Integer) As Integer
        ' Codes 8, 13, 46 and 32 pass through unchanged. For any other key, 0 is returned once
        ' clen exceeds totlen; the test is strictly greater, so clen equal to totlen is still
        ' allowed. Otherwise lowercase letters are shifted to uppercase, so 98 ("b") becomes 66
        ' ("B").
        If Not (c = 8 Or c = 13 Or c = 46 Or c = 32) Then
            If clen > totlen Then
                fnLenCheck = 0
            Else
                If c >= 97 And c <= 122 Then
                    c = c - 32
                End If
                fnLenCheck = c
            End If
        Else
            fnLenCheck = c
        End If
    End Function

    ''' <summary>
    ''' Returns a new ArrayList of every set whose name matches exactly, or an empty list when none
    ''' do; it never returns Nothing.
    ''' </summary>
    Public Function GetFileSet(ByVal FileSetName As String) As ArrayList
        Dim FSet As New FileSet
        Dim arrTmp As New ArrayList
        For Each FSet In arrFileSet
            If FSet.FileSetName = FileSetName Then
                arrTmp.Add(FSet)
            End If
        Next
        GetFileSet = arrTmp
    End Function

    ''' <summary>
    ''' Lets only letters, digits, backspace, enter and space reach the box. Setting Handled to True
    ''' suppresses any other key, so 45 ("-") is dropped. The three pass-through codes leave Handled
    ''' at its default.
    ''' </summary>
    Private Sub txtBSName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtBSName.KeyPress
        Dim iKeyCode As Integer = Asc(e.KeyChar)
        If Not (iKeyCode = 8 Or iKeyCode = 13 Or iKeyCode = 32) Then
            'capital letter = 65 - 90
            'small case = 97 - 122
            'numeric  48 -57
            If Not ((iKeyCode >= 65 And iKeyCode <= 90) Or _
                        (iKeyCode >= 97 And iKeyCode <= 122) Or _
                        (iKeyCode >= 48 And iKeyCode <= 57)) Then
                e.Handled = True
            Else
                e.Handled = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Next is enabled whenever the name has any length, so a name of only spaces still enables it.
    ''' </summary>
    Private Sub txtBSName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBSName.TextChanged
        If txtBSName.Text.Length <> 0 Then
            btnNext.Enabled = True
        Else
            btnNext.Enabled = False
        End If
    End Sub

End Class
End Namespace
