' Prunes the backup form's folder tree against the exclusion settings and handles several
' selection and list-view actions. When the tree adds nodes, folderView_NodeAdd reloads the
' exclusions and tests each new node and its later siblings against the drive, file and folder
' wildcard lists and the virtual-folder list, deleting any that match. Those lists are
' semicolon-separated strings on clsAdvanceSetup; SetVirtualExclusions writes the virtual list
' from a flag string, and isVirutalExclusionFolder turns its tokens back into special-folder
' paths. Selecting a custom Exchange or SharePoint node builds a slash path up the tree and passes
' the node to the matching loader, with bInFolderViewSelect blocking re-entry while that runs.
#Region "Imports"

Imports System
Imports System.IO
Imports System.Threading
Imports RBSetting.clsSetting
Imports RBCryptography.Security
Imports System.Data.SqlClient
Imports microsoft.VisualBasic
Imports RBSysLibrary.App
Imports Microsoft.Win32
Imports System.Security
Imports LogicNP.FolderViewControl

#End Region

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

    'variable used objects config values for Language

#Region "variables..."
    ''' <summary>
    ''' Re-entry guard for folderView_AfterSelect: true while a selection is being handled, so an
    ''' AfterSelect raised during that work, for instance while Application.DoEvents pumps messages,
    ''' returns at once. The Finally block clears it on every exit path.
    ''' </summary>
    Private bInFolderViewSelect As Boolean
#End Region

#Region "SimpleLayout"

    ''' <summary>
    ''' Handles selection of custom nodes by climbing to their anchor, the ancestor whose display
    ''' name equals the selected node's UserData, and collecting the names in between. For Exchange
    ''' nodes that path goes to a table loader chosen by bExch2010; SharePoint nodes are handed to
    ''' the SharePoint loader. Nodes that are not custom or have no UserData are ignored.
    ''' </summary>
    Private Sub folderView_AfterSelect(ByVal sender As Object, ByVal e As LogicNP.FolderViewControl.FolderViewEventArgs) Handles folderView.AfterSelect

        Dim strExchange As String = String.Empty
        ' Checked before the flag is set, so a nested call leaves the outer call's guard in place.
        If bInFolderViewSelect Then Exit Sub
        bInFolderViewSelect = True

        Try
            If e.Node.IsCustom() And (e.Node.UserData <> Nothing) Then
                ' Exchange is tested first, so UserData accepted by both checks takes the Exchange
                ' branch. Because And does not short-circuit, checkUserData is still called when
                ' UserData is empty.
                If Not e.Node.UserData.ToString = "" And ExchServer.checkUserData(e.Node.UserData.ToString) = True Then
                    Dim tempNode As FOVTreeNode = e.Node
                    ' Walks up through Parent, prepending each name, until it reaches the anchor;
                    ' the anchor itself is not added. Example: UserData "Store" and tree Store >
                    ' Mailbox > Inbox with Inbox selected gives "Inbox", then "Mailbox/Inbox",
                    ' then stops at Store. Selecting the anchor itself leaves the path empty.
                    Do Until tempNode.DisplayName.ToString.Trim = e.Node.UserData.ToString.Trim
                        cLog.WriteLog(System.DateTime.Now.ToString(), QuadaVio.clsProperty.ProductVersion, "[DEBUG] Displayname: " & tempNode.DisplayName)
                        ' Reaching the "Exchange Server" node means the anchor was not found above
                        ' the selection; the walk gives up instead of climbing further, and
                        ' Finally still clears the guard.
                        If tempNode.DisplayName = "Exchange Server" Then
                            cLog.WriteLog(System.DateTime.Now.ToString(), QuadaVio.clsProperty.ProductVersion, "Error in finding the Selected Node, Restart the client and try again")
                            Exit Sub
                        Else
                            ' The separator is added only once a name is already collected, so the
                            ' path has no leading or trailing slash.
                            strExchange = tempNode.DisplayName.ToString & IIf(strExchange = "", "", "/") & strExchange
                            tempNode = tempNode.Parent
                        End If
                        ' Keeps the form responsive during the walk; any AfterSelect dispatched
                        ' here is turned away by the guard.
                        Application.DoEvents()
                    Loop
                    cLog.WriteLog(System.DateTime.Now.ToString(), QuadaVio.clsProperty.ProductVersion, "Exchpath is " & strExchange)
                    ' bExch2010 picks between the two loaders; both receive the selected node, the
                    ' tree and the built path.
                    If bExch2010 = False Then
                        ExchServer.loadExchTables(e.Node, folderView, strExchange)
                    Else
                        ExchServer.loadExch2010Tables(e.Node, folderView, strExchange)
                    End If
                ElseIf Not e.Node.UserData.ToString = "" And SharePointPlugin.checkSPUserData(e.Node.UserData.ToString) = True Then
                    Dim tempNode As FOVTreeNode = e.Node
                    Dim strSharePoint As String = ""
                    ' Same upward walk as the Exchange branch, bounded by the "SharePoint" root
                    ' node instead of "Exchange Server".
                    Do Until tempNode.DisplayName.ToString.Trim = e.Node.UserData.ToString.Trim
                        If tempNode.DisplayName = "SharePoint" Then
                            cLog.WriteLog(System.DateTime.Now.ToString(), QuadaVio.clsProperty.ProductVersion, "Error in finding the Selected Node, Restart the client and try again")
                            Exit Sub
                        Else
                            strSharePoint = tempNode.DisplayName.ToString & IIf(strSharePoint = "", "", "/") & strSharePoint
                            tempNode = tempNode.Parent
                        End If
                        Application.DoEvents()
                    Loop

                    ' The loader receives the selected node and the tree, with both string
                    ' arguments empty.
                    SharePointPlugin.loadSharePointNodes(e.Node, folderView, "", "")
                End If
            End If
        Catch ex As Exception
            ' Failures are logged and swallowed so that one bad node does not stop tree
            ' navigation.
            cLog.WriteLog(Date.Now.ToString, QuadaVio.clsProperty.ProductVersion, "folderView_AfterSelect : Error : " & ex.Message)
        Finally
            bInFolderViewSelect = False
        End Try
    End Sub

#End Region

#Region "Button and List View Events..."
    ''' <summary>
    ''' Asks for confirmation, then strips the overlay from the selected node, gives it the
    ''' universal symbol icon and clears the stored selections beneath it. Each piece of prompt text
    ''' is looked up through GetLanguageValues by section and key, with the English text passed
    ''' alongside.
    ''' </summary>
    Private Sub btnClearAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearAll.Click

        Dim objNode As FOVTreeNode = folderView.SelectedNode

        If MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "DriveClearMsg1", "This action will clear all individual Files and Folder settings from:") & vbCrLf & vbCrLf & " '" & objNode.DisplayName & "'" & vbCrLf & vbCrLf & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "DriveClearMsg2", "including all subfolders but no Auto-Select Entries.") & vbCrLf & vbCrLf & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Doyouwishtocontinue", "Do you wish to continue?"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Clear", "Clear") & objNode.DisplayName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            Try
                objNode.OverlayIconIndex = OverlayIcons.None
                objNode.OverlayIconIndex = OverlayIcons.None

                changeIcon(objNode, iNodeIcon.UniversalSymbol)

                ' The "My Computer" root clears everything: ClearSelection gets the root name
                ' rather than a path, and the selected-file list and plugin table are emptied too.
                ' Any other node records its path in ClearAllPath before clearing beneath that
                ' path.
                If objNode.DisplayName <> "My Computer" Then
                    ClearAllPath = objNode.Path.ToString
                    ClearSelection(objNode.Path.ToString)
                Else
                    ClearSelection("My Computer")
                    arrSelectedFilePath.Clear()
                    RDAL.dtPlugin.Clear()
                End If
            Catch ex As Exception
                cLog.WriteLog(Date.Now.ToString, QuadaVio.clsProperty.ProductVersion, "[Failure] in Module: btnClearAll_Click : " + ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Resets the file-type selection: the file-type view is emptied, PopulateRegFileType refills
    ''' it on a new thread, arrFileTypes is cleared and every user-defined type is shown unchecked
    ''' through the nochk image.
    ''' </summary>
    Private Sub btnAClearAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAClearAll.Click
        Dim cnt As Integer

        ' Emptied before the thread starts so the refill begins from an empty view.
        lvFileTypes.Clear()

        ' The handler does not wait for this thread; the remaining steps run while it may still be
        ' filling the list.
        threadRegFile = New Threading.Thread(AddressOf PopulateRegFileType)
        threadRegFile.Start()

        arrFileTypes.Clear()

        For cnt = 0 To lvUserTypes.Items.Count - 1
            lvUserTypes.Items(cnt).ImageIndex = bitMap.nochk
        Next
    End Sub

    ''' <summary>
    ''' Sorts by the clicked column, flipping the shared sorter's order on each click. The order
    ''' flips even when a different column is clicked: after an ascending sort on column 0, clicking
    ''' column 1 sorts it descending.
    ''' </summary>
    Private Sub lvUserTypes_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles lvUserTypes.ColumnClick

        lvwColumnSorter.SortColumn = e.Column

        If lvwColumnSorter.Order = SortOrder.Ascending Then
            lvwColumnSorter.Order = SortOrder.Descending
        Else
            lvwColumnSorter.Order = SortOrder.Ascending
        End If

        ' Assigning the sorter and then calling Sort applies the new column and order at once.
        lvUserTypes.ListViewItemSorter() = lvwColumnSorter

        lvUserTypes.Sort()

    End Sub

    ''' <summary>
    ''' ItemSelectionChanged fires on deselection as well, so the edit and delete buttons are
    ''' enabled after any selection change, even when nothing stays selected.
    ''' </summary>
    Private Sub lvUserTypes_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles lvUserTypes.ItemSelectionChanged
        btnAutoEdit.Enabled = True
        btnAutoDelete.Enabled = True
    End Sub

    ''' <summary>
    ''' A right click on an empty list removes the context menu so nothing pops up; otherwise
    ''' cmenuUserSelect is attached.
    ''' </summary>
    Private Sub lvUserTypes_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvUserTypes.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If lvUserTypes.Items.Count = 0 Then
                lvUserTypes.ContextMenu = Nothing
            Else
                lvUserTypes.ContextMenu = cmenuUserSelect
            End If
        End If

    End Sub

    Private Sub lvFileSet_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvFileSet.SelectedIndexChanged


    End Sub

#End Region

#Region "FolderView Event Methods..."

    ''' <summary>
    ''' Runs when the tree adds nodes. It reloads the exclusion settings, then walks from the
    ''' event's node across its later siblings, deleting each one whose drive, file name or folder
    ''' name matches a wildcard filter or whose folder path is a virtual exclusion.
    ''' </summary>
    Private Sub folderView_NodeAdd(ByVal sender As Object, ByVal e As LogicNP.FolderViewControl.FolderViewEventArgs) Handles folderView.NodeAdd

        Try
            ' Reloaded on every add, so the tests below use the current exclusion settings.
            LoadBackupExclusions()

            Dim selectedItem As String = e.Node.Path

            If Not e.Node Is Nothing Then
                While Not e.Node Is Nothing
                    Dim strPath As String = e.Node.Path.ToString

                    ' Empty paths and paths beginning with ":" are not tested and stay in the
                    ' tree.
                    If strPath <> "" AndAlso Not strPath.Substring(0, 1) = ":" Then

                        ' Both info objects are built from the same path; their Exists checks
                        ' decide whether the file tests, the folder tests or neither apply.
                        Dim objFileInfo As New IO.FileInfo(strPath)
                        Dim objFolderInfo As New IO.DirectoryInfo(strPath)
                        ' DriveInfo takes the root of the path, so every node is tested by its
                        ' drive. "C:\Data\a.txt" gives "C:\". A UNC path has no drive letter and
                        ' skips this test.
                        If Not strPath.StartsWith("\\") Then
                            Dim objDriveInfo As New IO.DriveInfo(strPath)

                            If isDriveMatchesWildCard(objDriveInfo.Name) Then
                                e.Node.Delete()
                            End If
                        End If

                        ' File nodes are judged by name and extension against the file wildcard
                        ' list.
                        If objFileInfo.Exists Then
                            If isFileMatchesWildCard(objFileInfo.Name, objFileInfo.Extension) Then
                                e.Node.Delete()
                            End If
                        End If

                        ' Folder nodes are judged by name against the folder wildcard list and by
                        ' full path against the virtual exclusions.
                        If objFolderInfo.Exists Then
                            If isFolderMatchesWildCard(objFolderInfo.Name) Then
                                e.Node.Delete()
                            End If

                            If isVirutalExclusionFolder(objFolderInfo.FullName) Then
                                e.Node.Delete()
                            End If
                        End If
                    End If
                    ' Moving e.Node to the next sibling is what advances the loop; it ends when no
                    ' siblings remain.
                    e.Node = e.Node.NextSibling
                End While
            End If

        Catch ex As Exception
            ' Any exception also removes the node being processed. InStr returns 0 when the text
            ' is absent, so null-reference messages are not logged and all others are.
            e.Node.Delete()
            If (InStr(ex.Message, "Object reference not set to an instance of an object") = 0) Then
                cLog.WriteLog(Date.Now.ToString, QuadaVio.clsProperty.ProductVersion, "[Failure] in Procedure: FolderView_NodeAdd() : " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Tests a drive root name such as "C:\" against the file wildcard list, not a separate drive
    ''' list. Each rule is a case-insensitive substring test, not an anchored pattern, and the first
    ''' rule that holds returns True. A filter made only of asterisks trims to an empty string, and
    ''' InStr finds an empty string at position 1, so "*" matches every drive.
    ''' </summary>
    Private Function isDriveMatchesWildCard(ByVal DriveName As String) As Boolean
        Dim strExclusionFilter As String
        Dim arrFilters() As String
        Dim strBeginWithNameContains As String
        Dim strBeginWithExt As String
        Dim strEndWithNameContains As String

        Try
            If Not clsAdvanceSetup.WildCardFileExclusions = "" Then
                arrFilters = clsAdvanceSetup.WildCardFileExclusions.Split(";")

                For Each strExclusionFilter In arrFilters
                    If Not strExclusionFilter = "" Then

                        ' A filter containing a colon matches when the drive name appears anywhere
                        ' in it: "D:\Backup" contains "d:\" and so excludes drive D.
                        If InStr(strExclusionFilter, ":") > 0 Then
                            If InStr(strExclusionFilter.ToLower, DriveName.ToLower) > 0 Then
                                Return True
                            End If
                        End If

                        If strExclusionFilter.Substring(0, 1) = "*" And strExclusionFilter.Substring(strExclusionFilter.Length - 1, 1) = "*" Then
                            strBeginWithNameContains = strExclusionFilter.TrimStart("*").TrimEnd("*")

                            ' InStr gives a 1-based position, and any nonzero result counts as
                            ' True here.
                            If InStr(DriveName.ToLower, strBeginWithNameContains.ToLower) Then
                                Return True
                            End If
                        End If

                        ' A leading asterisk with no dot also makes the rest of the filter a
                        ' contains test.
                        If strExclusionFilter.Substring(0, 1) = "*" And InStr(strExclusionFilter, ".") <= 0 Then
                            strBeginWithExt = strExclusionFilter.TrimStart("*")
                            If InStr(DriveName.ToLower, strBeginWithExt.ToLower) Then
                                Return True
                            End If
                        End If

                        ' A trailing asterisk tests whether the text before it occurs anywhere in
                        ' the name.
                        If strExclusionFilter.Substring(strExclusionFilter.Length - 1, 1) = "*" Then
                            strEndWithNameContains = strExclusionFilter.TrimEnd("*")
                            If InStr(DriveName.ToLower, strEndWithNameContains.ToLower) Then
                                Return True
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, QuadaVio.clsProperty.ProductVersion, "[Failure] in Procedure isFileMatchesWildCard() : " & ex.Message)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Applies the file wildcard list to a file's name and extension, checking each filter in turn
    ''' and returning True at the first rule that holds. Apart from the extension rule, the rules
    ''' are those of isDriveMatchesWildCard, so they are unanchored, case-insensitive substring
    ''' tests: "rep*" matches "report.doc" and also "old_rep.txt".
    ''' </summary>
    Private Function isFileMatchesWildCard(ByVal FileName As String, ByVal FileExt As String) As Boolean
        Dim strExclusionFilter As String
        Dim arrFilters() As String
        Dim strBeginWithNameContains As String
        Dim strBeginWithExt As String
        Dim strEndWithNameContains As String

        Try
            If Not clsAdvanceSetup.WildCardFileExclusions = "" Then
                arrFilters = clsAdvanceSetup.WildCardFileExclusions.Split(";")

                For Each strExclusionFilter In arrFilters
                    If Not strExclusionFilter = "" Then

                        ' Any filter containing "." matches when the file's extension appears
                        ' anywhere in the filter text. "*.bak" matches ".bak". A file with no
                        ' extension skips this test.
                        If InStr(strExclusionFilter, ".") > 0 And FileExt <> "" Then
                            ' The filter text is searched for the extension, so "*.bak" also
                            ' matches a ".ba" extension.
                            If InStr(strExclusionFilter.ToLower, FileExt.ToLower) > 0 Then
                                Return True
                            End If
                        End If

                        ' Both ends starred: "*temp*" matches any name containing "temp".
                        If strExclusionFilter.Substring(0, 1) = "*" And strExclusionFilter.Substring(strExclusionFilter.Length - 1, 1) = "*" Then
                            strBeginWithNameContains = strExclusionFilter.TrimStart("*").TrimEnd("*")

                            If InStr(FileName.ToLower, strBeginWithNameContains.ToLower) Then
                                Return True
                            End If
                        End If

                        ' Leading asterisk without a dot: "*log" matches any name containing
                        ' "log", not only names ending with it.
                        If strExclusionFilter.Substring(0, 1) = "*" And InStr(strExclusionFilter, ".") <= 0 Then
                            strBeginWithExt = strExclusionFilter.TrimStart("*")
                            If InStr(FileName.ToLower, strBeginWithExt.ToLower) Then
                                Return True
                            End If
                        End If

                        If strExclusionFilter.Substring(strExclusionFilter.Length - 1, 1) = "*" Then
                            strEndWithNameContains = strExclusionFilter.TrimEnd("*")
                            If InStr(FileName.ToLower, strEndWithNameContains.ToLower) Then
                                Return True
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, QuadaVio.clsProperty.ProductVersion, "[Failure] in Procedure isFileMatchesWildCard() : " & ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Applies the folder wildcard list to a folder's name. Unlike the file rules, a filter with no
    ''' asterisk at either end must equal the whole name, ignoring case; starred filters are
    ''' substring tests as in the file matcher. Filters are checked in list order and the first
    ''' match returns True.
    ''' </summary>
    Private Function isFolderMatchesWildCard(ByVal FolderName As String) As Boolean
        Dim strExclusionFilter As String
        Dim arrFilters() As String
        Dim strBeginWithNameContains As String
        Dim strBeginWithExt As String
        Dim strEndWithNameContains As String

        Try
            If Not clsAdvanceSetup.WildCardFolderExclusions = "" Then
                arrFilters = clsAdvanceSetup.WildCardFolderExclusions.Split(";")

                For Each strExclusionFilter In arrFilters

                    If Not strExclusionFilter = "" Then

                        ' Leading and trailing "?" are dropped before the rules apply. A filter
                        ' made only of "?" becomes empty, Substring then throws, and the Catch
                        ' logs it while the function returns False.
                        strExclusionFilter = strExclusionFilter.TrimStart("?").TrimEnd("?")

                        ' Each comparison reads as (character = "*") = False, so this branch runs
                        ' only when neither end is an asterisk.
                        If strExclusionFilter.Substring(0, 1) = "*" = False And strExclusionFilter.Substring(strExclusionFilter.Length - 1, 1) = "*" = False Then

                            If strExclusionFilter.ToLower = FolderName.ToLower Then
                                Return True
                            End If
                        End If

                        If strExclusionFilter.Substring(0, 1) = "*" And strExclusionFilter.Substring(strExclusionFilter.Length - 1, 1) = "*" Then
                            strBeginWithNameContains = strExclusionFilter.TrimStart("*").TrimEnd("*")
                            If InStr(FolderName.ToLower, strBeginWithNameContains.ToLower) Then
                                Return True
                            End If
                        End If


                        ' Any leading asterisk, with or without a dot, makes the rest of the
                        ' filter a contains test.
                        If strExclusionFilter.Substring(0, 1) = "*" Then
                            strBeginWithExt = strExclusionFilter.TrimStart("*")

                            If InStr(FolderName.ToLower, strBeginWithExt.ToLower) Then
                                Return True
                            End If

                        End If

                        If strExclusionFilter.Substring(strExclusionFilter.Length - 1, 1) = "*" Then
                            strEndWithNameContains = strExclusionFilter.TrimEnd("*")
                            If InStr(FolderName.ToLower, strEndWithNameContains.ToLower) Then
                                Return True
                            End If
                        End If
                    End If
                Next
            End If

            Return False
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, QuadaVio.clsProperty.ProductVersion, "[Failure] in Procedure isFolderMatchesWildCard() : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Compares a folder's full path with the special folders named by the virtual exclusion
    ''' tokens. Each recognised token sets the path to compare; the match is exact apart from case,
    ''' so subfolders of an excluded folder are not matched here.
    ''' </summary>
    Private Function isVirutalExclusionFolder(ByVal FolderPath As String) As Boolean
        Dim strFoldername As String
        Dim arrVirtualExclusionPath() As String
        Dim filterFolderPath As String
        Dim filterWindows1 As String
        Dim filterWindows2 As String

        Try
            If Not clsAdvanceSetup.WildCardVirtualExclusions = "" Then
                arrVirtualExclusionPath = clsAdvanceSetup.WildCardVirtualExclusions.Split(";")
                ' Reset only once before the loop, so an unrecognised token compares against
                ' whatever path the previous token set.
                filterFolderPath = ""

                For Each strFoldername In arrVirtualExclusionPath
                    If Not strFoldername = "" Then
                        If strFoldername = "%Windows%" Then
                            ' The first two characters of the Desktop path give that folder's
                            ' drive letter and colon, such as "C:", and both "\Windows" and
                            ' "\Winnt" on that drive are tested. This token does not set
                            ' filterFolderPath.
                            filterWindows1 = GetSpecialFolderPath("Desktop").Substring(0, 2) & "\Windows"
                            filterWindows2 = GetSpecialFolderPath("Desktop").Substring(0, 2) & "\Winnt"

                            If filterWindows1.ToLower = FolderPath.ToLower Or filterWindows2.ToLower = FolderPath.ToLower Then
                                Return True
                            End If
                        End If

                        If strFoldername = "%Temporary%" Then
                            filterFolderPath = GetSpecialFolderPath("Internet Cache")

                            Dim objFolderInfo As New IO.DirectoryInfo(filterFolderPath)
                            ' Temp is taken as a sibling of the Internet Cache folder: a cache at
                            ' "X:\A\B\Cache" gives "X:\A\B\Temp".
                            filterFolderPath = objFolderInfo.Parent.FullName & "\Temp"

                        End If

                        If strFoldername = "%Temporary Internet Files%" Then
                            filterFolderPath = GetSpecialFolderPath("Internet Cache")

                        End If

                        If strFoldername = "%System%" Then
                            filterFolderPath = GetSpecialFolderPath("System")

                        End If

                        If strFoldername = "%Cookies%" Then
                            filterFolderPath = GetSpecialFolderPath("Cookies")

                        End If

                        If strFoldername = "%History%" Then
                            filterFolderPath = GetSpecialFolderPath("History")

                        End If

                        If strFoldername = "%Application Data%" Then
                            filterFolderPath = GetSpecialFolderPath("Local Application Data")

                        End If

                        ' One comparison serves every token other than %Windows%, using the path
                        ' set above.
                        If filterFolderPath.ToLower = FolderPath.ToLower Then
                            Return True
                        End If
                    End If
                Next
            End If

            Return False

        Catch ex As Exception
            ' After a logged failure the function ends without a Return and so yields False.
            cLog.WriteLog(Date.Now.ToString, QuadaVio.clsProperty.ProductVersion, "[Failure] in Procedure isVirutalExclusionFolder() : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the virtual exclusion list from a flag string in which each position stands for one
    ''' folder, in the order Windows, Temporary, Temporary Internet Files, System, Cookies, History,
    ''' Application Data. A position whose character equals 1 adds that token. Example: "1010000"
    ''' gives "%Windows%;%Temporary Internet Files%". The raw string is kept in
    ''' VirtualExclusionsIndex.
    ''' </summary>
    Private Sub SetVirtualExclusions(ByVal VirtualExclusions As String)
        Try
            ' An empty string leaves both stored settings unchanged.
            If VirtualExclusions = "" Then
                Exit Sub
            End If
            clsAdvanceSetup.VirtualExclusionsIndex = VirtualExclusions

            ' Cleared before rebuilding so flags turned off drop out; positions past the string's
            ' end count as off, and characters after the seventh are ignored.
            clsAdvanceSetup.WildCardVirtualExclusions = ""

            If VirtualExclusions.Length >= 1 Then
                ' The one-character string is compared with the number 1 by numeric conversion, so
                ' a non-numeric character throws; the Catch logs it and keeps the tokens added so
                ' far.
                If VirtualExclusions.Substring(0, 1) = 1 Then
                    clsAdvanceSetup.WildCardVirtualExclusions = "%Windows%"
                End If
            End If

            If VirtualExclusions.Length >= 2 Then
                If VirtualExclusions.Substring(1, 1) = 1 Then
                    ' Each later token is joined with ";" only when the list already has an entry,
                    ' so no leading separator appears.
                    If clsAdvanceSetup.WildCardVirtualExclusions = "" Then
                        clsAdvanceSetup.WildCardVirtualExclusions = "%Temporary%"
                    Else
                        clsAdvanceSetup.WildCardVirtualExclusions = clsAdvanceSetup.WildCardVirtualExclusions & ";%Temporary%"
                    End If
                End If
            End If

            If VirtualExclusions.Length >= 3 Then
                If VirtualExclusions.Substring(2, 1) = 1 Then
                    If clsAdvanceSetup.WildCardVirtualExclusions = "" Then
                        clsAdvanceSetup.WildCardVirtualExclusions = "%Temporary Internet Files%"
                    Else
                        clsAdvanceSetup.WildCardVirtualExclusions = clsAdvanceSetup.WildCardVirtualExclusions & ";%Temporary Internet Files%"
                    End If
                End If
            End If

            If VirtualExclusions.Length >= 4 Then
                If VirtualExclusions.Substring(3, 1) = 1 Then
                    If clsAdvanceSetup.WildCardVirtualExclusions = "" Then
                        clsAdvanceSetup.WildCardVirtualExclusions = "%System%"
                    Else
                        clsAdvanceSetup.WildCardVirtualExclusions = clsAdvanceSetup.WildCardVirtualExclusions & ";%System%"
                    End If
                End If
            End If

            If VirtualExclusions.Length >= 5 Then
                If VirtualExclusions.Substring(4, 1) = 1 Then
                    If clsAdvanceSetup.WildCardVirtualExclusions = "" Then
                        clsAdvanceSetup.WildCardVirtualExclusions = "%Cookies%"
                    Else
                        clsAdvanceSetup.WildCardVirtualExclusions = clsAdvanceSetup.WildCardVirtualExclusions & ";%Cookies%"
                    End If
                End If
            End If

            If VirtualExclusions.Length >= 6 Then
                If VirtualExclusions.Substring(5, 1) = 1 Then
                    If clsAdvanceSetup.WildCardVirtualExclusions = "" Then
                        clsAdvanceSetup.WildCardVirtualExclusions = "%History%"
                    Else
                        clsAdvanceSetup.WildCardVirtualExclusions = clsAdvanceSetup.WildCardVirtualExclusions & ";%History%"
                    End If
                End If
            End If

            If VirtualExclusions.Length >= 7 Then
                If VirtualExclusions.Substring(6, 1) = 1 Then
                    If clsAdvanceSetup.WildCardVirtualExclusions = "" Then
                        clsAdvanceSetup.WildCardVirtualExclusions = "%Application Data%"
                    Else
                        clsAdvanceSetup.WildCardVirtualExclusions = clsAdvanceSetup.WildCardVirtualExclusions & ";%Application Data%"
                    End If
                End If
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, QuadaVio.clsProperty.ProductVersion, "[Failure] in Procedure SetVirtualExclusions() " + ex.Message)
        End Try
    End Sub
#End Region
End Class
