' Builds and maintains the folder tree used to define a backup set. LoadBackupExclusions turns the
' set's 'WILDCARDS' rows into file and folder wildcard strings in clsAdvanceSetup, plus a
' seven-flag string for SetVirtualExclusions. Clicking a plugin node fills it on demand (SQL
' Server databases through SQLConn, Exchange through ExchServer, SharePoint through
' SharePointPlugin). Clicking any other node, or SharePoint, removes children that match the
' exclusions. When a set is being edited, SelectPluignsInFolderView, SelectExchNode and
' SelectSharePointNode mark the items already in the set by giving them the include icon and bold
' text. The expected plugin file names are built from clsProperty.TempPath, which GetTempPath
' loads, so marking only matches once that path is set.
#Region "Imports..."

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System
Imports Microsoft.Win32
Imports System.IO
Imports System.EventArgs
Imports Microsoft.VisualBasic.DateAndTime
Imports LogicNP
Imports System.Data
Imports ADODB
Imports System.Drawing
Imports QuadaVio.VssLibrary
Imports QuadaVio.QuadaVio
Imports RBConfig = RBBackupJobConfigurator
#End Region ' Imports...

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

#Region "Constants..."

#Region "Wildcards..."

#End Region '

#End Region 'Constants...

#Region "variables defined for wildcard files/folders"
    'Encryption/Decryption
#End Region

    ''' <summary>
    ''' Rebuilds the exclusions from clsProperty.dtBackupset rows of the set chosen in cmbBSName
    ''' whose FilePath is 'WILDCARDS'. A FileName starting with "%" sets one virtual-folder flag,
    ''' one starting with "?" is a folder wildcard, and any other is a file wildcard. Each list is
    ''' joined with ";".
    ''' </summary>
    Private Sub LoadBackupExclusions()
        'This procedure shall load the Wildcard folders/files from   tblBackupSets datatable
        'The datatable is filtered for the wildcard rows of the selected backupset
        Dim dataread As IDataReader = Nothing
        ' There is one character per virtual folder, in this fixed order: Windows, Temporary,
        ' Temporary Internet Files, System, Cookies, History, Application Data. For example, rows
        ' %Temporary% and %Cookies% turn "0000000" into "0100100". A duplicate row sets the same
        ' flag again.
        Dim sVirtualExclusions As String = "0000000"
        Try
            ' The strings are cleared first so that a previously selected set's exclusions do not
            ' carry over. If anything below throws, they stay as far as they were built and
            ' SetVirtualExclusions is not called.
            clsAdvanceSetup.WildCardFileExclusions = ""
            clsAdvanceSetup.WildCardFolderExclusions = ""
            ' reset the virtual exclusions to none 
            clsAdvanceSetup.WildCardVirtualExclusions = ""
            Dim filterexp As String
            '  filter and retrieve the rows to loop
            filterexp = "SetNameID=" & cmbBSName.SelectedValue & " And FilePath='WILDCARDS'"
            Dim foundRows() As DataRow
            '   Filter Dataset and assign WildCards
            foundRows = clsProperty.dtBackupset.Select(filterexp)
            For Each dr As DataRow In foundRows
                ' A "%" name must equal one of the seven names exactly to set a flag; any other
                ' "%" name is ignored.
                If dr("FileName").ToString.StartsWith("%") Then
                    If dr("FileName") = "%Windows%" Then
                        ' Remove followed by Insert at the same index replaces a single character,
                        ' so the string always stays seven characters long.
                        sVirtualExclusions = sVirtualExclusions.Remove(0, 1)
                        sVirtualExclusions = sVirtualExclusions.Insert(0, "1")

                    ElseIf dr("FileName") = "%Temporary%" Then
                        sVirtualExclusions = sVirtualExclusions.Remove(1, 1)
                        sVirtualExclusions = sVirtualExclusions.Insert(1, "1")

                    ElseIf dr("FileName") = "%Temporary Internet Files%" Then
                        sVirtualExclusions = sVirtualExclusions.Remove(2, 1)
                        sVirtualExclusions = sVirtualExclusions.Insert(2, "1")

                    ElseIf dr("FileName") = "%System%" Then
                        sVirtualExclusions = sVirtualExclusions.Remove(3, 1)
                        sVirtualExclusions = sVirtualExclusions.Insert(3, "1")

                    ElseIf dr("FileName") = "%Cookies%" Then
                        sVirtualExclusions = sVirtualExclusions.Remove(4, 1)
                        sVirtualExclusions = sVirtualExclusions.Insert(4, "1")

                    ElseIf dr("FileName") = "%History%" Then
                        sVirtualExclusions = sVirtualExclusions.Remove(5, 1)
                        sVirtualExclusions = sVirtualExclusions.Insert(5, "1")

                    ElseIf dr("FileName") = "%Application Data%" Then
                        sVirtualExclusions = sVirtualExclusions.Remove(6, 1)
                        sVirtualExclusions = sVirtualExclusions.Insert(6, "1")
                    End If
                ElseIf dr("FileName").ToString.StartsWith("?") Then
                    If clsAdvanceSetup.WildCardFolderExclusions = "" Then
                        clsAdvanceSetup.WildCardFolderExclusions = dr("FileName")
                    Else
                        clsAdvanceSetup.WildCardFolderExclusions = clsAdvanceSetup.WildCardFolderExclusions & ";" & dr("FileName")
                    End If
                Else
                    ' An empty FileName leaves the string empty when it is the first entry, and is
                    ' skipped otherwise, so empty rows never add a segment.
                    If clsAdvanceSetup.WildCardFileExclusions = "" Then
                        clsAdvanceSetup.WildCardFileExclusions = dr("FileName")
                    Else
                        If dr("FileName") <> "" Then clsAdvanceSetup.WildCardFileExclusions = clsAdvanceSetup.WildCardFileExclusions & ";" & dr("FileName")
                    End If
                End If
            Next
            'mark the virtual exclusion folders
            SetVirtualExclusions(sVirtualExclusions)
        Catch ex As Exception
            ' Failures are only logged and not rethrown, so the form carries on with whatever
            ' exclusions were built before the error.
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure SetBackupExclusions()" & " " & ex.Message)

        Finally
        End Try
    End Sub

#Region "folderview actions..."
    ''' <summary>
    ''' Plugin nodes are handled first. The SQL Server and Exchange branches end with Exit Sub,
    ''' while SharePoint and all ordinary nodes go on to the pruning loop, which removes children
    ''' that match the exclusions.
    ''' </summary>
    Private Sub folderView_NodeClick(ByVal sender As Object, ByVal e As LogicNP.FolderViewControl.FolderViewEventArgs) Handles folderView.NodeClick
        Dim bSQLNodeAdded As Boolean = False
        Dim bnodeisdeleted As Boolean
        Try
            'check whether it is the SQL Server plugin node
            If (e.Node.DisplayName = "SQL Server") And (e.Node.IsCustom) Then
                If Not SQLConn.IsNodeAdded Then
                    If rbEditBackupSet.Checked Then
                        ' When editing a set, the node is first rebuilt from the stored instance
                        ' and credentials. If that returns False, or a new set is being created,
                        ' the login dialog is shown instead.
                        bSQLNodeAdded = PopulateSQLServerNodes()
                    End If
                    ' Display the Dialog if there is no Backupset created
                    If rbCreateBackupSet.Checked Or Not bSQLNodeAdded Then
                        ' Only an OK result adds nodes. On OK, SQLConn.SQLDB is read as the list
                        ' of database names to show.
                        If frmSQLServerLogin.ShowDialog = Windows.Forms.DialogResult.OK Then
                            'populate the sql server nodes
                            Dim strarrDBName() As String = SQLConn.SQLDB

                            Dim strdbname As String
                            For Each strdbname In strarrDBName
                                ' The icon resource is reopened and added as a new custom icon for
                                ' each database, so customIconIndex always holds the most recently
                                ' added icon.
                                Dim st As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.dbicon_16.ico")
                                customIconIndex = folderView.AddCustomIcon(New System.Drawing.Icon(st))
                                st.Close()
                                Dim parentnode As LogicNP.FolderViewControl.FOVTreeNode
                                parentnode = e.Node
                                Dim childnode As LogicNP.FolderViewControl.FOVTreeNode
                                childnode = folderView.AddCustomNode(parentnode, LogicNP.FolderViewControl.NodeAddRelationTypes.AddAsLastChild, strdbname, customIconIndex, customIconIndex)
                                ' The database name is kept both as the node's text and as its
                                ' UserData.
                                childnode.UserData = strdbname
                                SQLConn.IsNodeAdded = True
                            Next
                        End If

                        ' The node is expanded whenever this branch runs, even if the login dialog
                        ' was cancelled.
                        e.Node.Expanded = True
                    End If

                    'the selected db to be selected for the backupset exists 
                    If rbEditBackupSet.Checked Then SelectPluignsInFolderView("SQL Server")

                End If
                ' Clicks on the SQL plugin never reach the pruning loop.
                Exit Sub
            ElseIf (e.Node.DisplayName = "Exchange Server") And (e.Node.IsCustom) Then
                ' modRBackup.bExch2010 chooses between the two Exchange connection paths; both
                ' share ExchServer.IsNodeAdded.
                If Not modRBackup.bExch2010 Then
                    If Not gExchConnected Then
                        ' A connection is first tried without a dialog. Whether nodes load
                        ' afterwards depends on gExchConnected, not on the dialog's result.
                        If Not ConnectandAddExchangeNodes() Then
                            If frmExchangeLogin.ShowDialog = Windows.Forms.DialogResult.OK Then
                            End If
                        End If
                    End If

                    ' The Exchange root is loaded only while connected and only if no Exchange
                    ' nodes have been added yet.
                    If Not ExchServer.IsNodeAdded Then
                        'populate exchange server databases
                        If gExchConnected Then
                            ExchServer.loadExchRoot(e.Node, folderView)
                            'the selected db to be selected for the backupset
                            If rbEditBackupSet.Checked Then SelectPluignsInFolderView("Exchange Server")
                        End If
                    End If
                Else
                    ' This is the same sequence as above, using the 2010-specific flag, connect
                    ' routine, login form and root loader.
                    If Not gExch2010Connected Then
                        If Not ConnectandAddExchange2010Nodes() Then
                            If frmExch2010Login.ShowDialog = Windows.Forms.DialogResult.OK Then
                            End If
                        End If
                    End If
                    If Not ExchServer.IsNodeAdded Then
                        If gExch2010Connected Then
                            ExchServer.loadExch2010Root(e.Node, folderView)

                            If rbEditBackupSet.Checked Then
                                SelectPluignsInFolderView("Exchange Server")
                            End If
                        End If
                    End If
                End If
                Exit Sub
            ElseIf e.Node.DisplayName = "SharePoint" Then
                ' With bWss2 set and no custom sites stored, the user is asked for a site address
                ' instead of the nodes being loaded directly.
                If SharePointPlugin.bWss2 And SharePointPlugin.gstrCustomSites = "" Then
                    Dim strmsg As String
                    strmsg = "Please enter the SharePoint URL. " & vbNewLine
                    strmsg = strmsg & "for eg, http://spserver.example"
                    SharePointPlugin.SpAskCustomSite(strmsg, "SharePoint", e.Node, folderView)
                Else
                    ' There is no Exit Sub after this branch, so the SharePoint node's children
                    ' also go through the pruning loop below.
                    SharePointPlugin.loadSharePointNodes(e.Node, folderView, "", "")
                End If

            End If

            'remove child node which matches wildcards        
            'when a folder is clicked find the child node and exclude the wildcard folders by their name or location and delete the node
            Dim clickednode As LogicNP.FolderViewControl.FOVTreeNode = e.Node.GetChild(True)
            Dim prevPath As String
            bnodeisdeleted = False
            ' Only the direct children of the clicked node are walked, and each is collapsed
            ' before it is checked.
            If Not clickednode Is Nothing Then
                Do While Not clickednode Is Nothing

                    ' The flag records whether the current node was deleted, because a deletion
                    ' has already moved clickednode to the next sibling.
                    bnodeisdeleted = False
                    If clickednode.Expanded Then clickednode.Expanded = False
                    prevPath = clickednode.Path.ToString
                    ' Children with no path, or whose path starts with ":", are skipped without
                    ' any file-system checks.
                    If prevPath = "" Then GoTo LOOP_DOWN
                    If prevPath.Substring(0, 1) = ":" Then GoTo LOOP_DOWN
                    ' Both objects are built because the path may be a file or a folder; for an
                    ' existing path only one of the two reports Exists.
                    Dim prevFileInfo As New FileInfo(prevPath)
                    Dim prevFolderInfo As New DirectoryInfo(prevPath)

                    If prevFileInfo.Exists Then
                        If isFileMatchesWildCard(prevFileInfo.Name, prevFileInfo.Extension) Then
                            Dim fileNode As LogicNP.FolderViewControl.FOVTreeNode
                            fileNode = clickednode
                            ' The next sibling is taken before Delete so that the walk continues
                            ' from a node that still exists.
                            clickednode = clickednode.NextSibling
                            fileNode.Delete()
                            bnodeisdeleted = True
                        End If
                    End If

                    ' The folder check still uses the old path, so a node already removed as a
                    ' file cannot match here as well.
                    If prevFolderInfo.Exists Then
                        If isFolderMatchesWildCard(prevFolderInfo.Name) Then
                            Dim delnode As LogicNP.FolderViewControl.FOVTreeNode
                            delnode = clickednode
                            clickednode = clickednode.NextSibling
                            delnode.Delete()
                            bnodeisdeleted = True
                        ElseIf isVirutalExclusionFolder(prevFolderInfo.FullName) Then
                            Dim exclNode As LogicNP.FolderViewControl.FOVTreeNode
                            exclNode = clickednode
                            clickednode = clickednode.NextSibling
                            exclNode.Delete()
                            bnodeisdeleted = True
                        End If

                    End If

' For example, with children A, B and C where B matches: A is kept and the walk advances to B. B
' is deleted and clickednode becomes C with the flag set, so the step below does not skip C.
LOOP_DOWN:
                    If Not bnodeisdeleted Then clickednode = clickednode.NextSibling
                Loop
            End If

        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: frmBackup.folderView_NodeClick : " & ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Selects the root node and collapses each child whose path is exactly three characters long,
    ''' for example "C:\". Children with other paths, such as plugin nodes, are left as they are.
    ''' </summary>
    Private Sub CollapseAllNode()
        Try
            ' Selecting the first node makes it the SelectedNode, whose children are then walked.
            folderView.SelectNode(folderView.GetFirstNode.Path, True)
            Dim clickednode As LogicNP.FolderViewControl.FOVTreeNode = folderView.SelectedNode.GetChild(True)
            Do While Not clickednode Is Nothing
                Dim strPath As String
                strPath = clickednode.Path
                If strPath.Length = 3 Then clickednode.Expanded = False
                clickednode = clickednode.NextSibling
            Loop
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure CollapseAllNode()  " & ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Copies TempPath from the first preferences row. If there are no rows or an error occurs,
    ''' TempPath keeps its previous value.
    ''' </summary>
    Private Sub GetTempPath()
        Dim dataread As IDataReader = Nothing
        Try
            ' temp folder from the preferences
            If clsProperty.dtPreferences.Rows.Count > 0 Then
                clsProperty.TempPath = clsProperty.dtPreferences.Rows(0).Item("TempPath").ToString
            End If
        Catch ex As Exception
        Finally
        End Try

        ' These steps sit outside the Try, so the loaded flag and the InitCompleted event happen
        ' even when reading the preferences failed.
        bTempPathLoaded = True
        RaiseEvent InitCompleted()

    End Sub

#Region "Subs added for Wildcard Implementatio"

    ''' <summary>
    ''' Returns the zero-based index of the first row whose FileName equals the FilePath argument,
    ''' or -1 when there is no match or the table is empty. For example, with rows "a", "b", "c" and
    ''' FilePath "b", the result is 1.
    ''' </summary>
    Private Function SearchDataRow(ByVal dt As DataTable, ByVal FilePath As String) As Int32
        Dim i As Int32 = -1, j As Int32 = -1
        Dim objFilePath As String = String.Empty
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                i = i + 1
                objFilePath = dr("FileName")
                If objFilePath = FilePath Then
                    j = i
                    Exit For
                End If
            Next
            Return j
        End If
        Return -1
    End Function

#End Region
    'the selected db to be selected for the backupset exists 
#Region "Account Information and SQL server commands..."
    ''' <summary>
    ''' For each 'ADDED_PLUGINS' row of set RDAL.BUSetID, compares the row's FileName with the file
    ''' name each plugin is expected to produce, and marks the matching node. nodename limits which
    ''' plugins are checked: "ALL" checks all of them, and Active Directory and System State are
    ''' checked only under "ALL".
    ''' </summary>
    Private Sub SelectPluignsInFolderView(ByVal nodename As String)
        Dim clickednode As LogicNP.FolderViewControl.FOVTreeNode
        Dim foundRows() As DataRow
        Const ordinalFilter As String = "FilePath='ADDED_PLUGINS'"
        Dim whereFilter As String = "SetNameID=" & RDAL.BUSetID & " and " & ordinalFilter
        Dim FilePath As String

        Try
            ' This filter uses RDAL.BUSetID, whereas LoadBackupExclusions filters on the value
            ' selected in cmbBSName.
            foundRows = clsProperty.dtBackupset.Select(whereFilter)
            For Each dr As DataRow In foundRows
                ' Each row has its own Try, so a failure on one row is logged and the remaining
                ' rows are still processed. Errors from the Select itself are swallowed by the
                ' outer Catch.
                Try
                'reset folderview selection
                folderView.SelectNode(folderView.GetFirstNode.Path, True)
                'active directory
                If nodename = "ALL" Then
                    ' The expected name is TempPath joined with a fixed subpath, so it only
                    ' matches after GetTempPath has loaded TempPath.
                    If (dr("FileName")) = modClient.AppendBS(clsProperty.TempPath) & "Active Directory\Active Directory.rbad" Then
                        folderView.SelectChild("Active Directory")
                        clickednode = folderView.SelectedNode
                        ' Nothing is marked while the selected node is the one named My Computer,
                        ' so the root never gets the include icon or bold text.
                        If Not clickednode.DisplayName = "My Computer" Then
                            changeIcon(clickednode, iNodeIcon.Include)
                            clickednode.Bold = True
                        End If
                    End If
                End If
                If nodename = "ALL" Then
                    'systestate
                    If (dr("FileName")) = modClient.AppendBS(clsProperty.TempPath) & "System State\System State.rbss" Then
                        folderView.SelectChild("System State")
                        clickednode = folderView.SelectedNode
                        If Not clickednode.DisplayName = "My Computer" Then
                            changeIcon(clickednode, iNodeIcon.Include)
                            clickednode.Bold = True
                        End If
                    End If
                End If

                If nodename = "ALL" Or nodename = "SQL Server" Then
                    'if folder included in backupset
                    If dr("FileName") = modClient.AppendBS(clsProperty.TempPath) & "SQL Server" Then
                        folderView.SelectChild("SQL Server")
                        clickednode = folderView.SelectedNode
                        If Not IsNothing(clickednode) Then
                            If Not clickednode.DisplayName = "My Computer" Then
                                ' The SQL Server node is marked only after SQLConn.SQLDB has been
                                ' filled with database names.
                                If Not SQLConn.SQLDB Is Nothing Then
                                    changeIcon(clickednode, iNodeIcon.Include)
                                    clickednode.Bold = True
                                End If
                            End If
                        End If
                    End If
                End If
                'to select the sql db included in the backupset
                If nodename = "ALL" Or nodename = "SQL Server" Then
                    'check for the file extension
                    If dr("FileExt") = ".rbsql" Then
                        ' A .rbsql row whose name is not the plugin folder itself points to a
                        ' single database. That database's node and its parent are made bold.
                        If dr("FileName") <> modClient.AppendBS(clsProperty.TempPath) & "SQL Server" Then
                            folderView.SelectChild("SQL Server")
                            clickednode = folderView.SelectedNode
                            If Not clickednode.DisplayName = "My Computer" Then
                                FilePath = modClient.AppendBS(clsProperty.TempPath) & "SQL Server\"
                                ' Example: with a prefix of "C:\Temp\SQL Server\" (19 characters),
                                ' the FileName "C:\Temp\SQL Server\Sales.rbsql" gives
                                ' "Sales.rbsql" and then "Sales". A name with no dot makes
                                ' Substring throw, and only that row is skipped.
                                Dim pos1 As Integer = FilePath.Length
                                Dim strdbname As String = dr("FileName").ToString
                                strdbname = strdbname.Substring(pos1)
                                Dim textlen As Integer = strdbname.LastIndexOf(".")
                                strdbname = strdbname.Substring(0, textlen)
                                folderView.SelectChild(strdbname)
                                clickednode = folderView.SelectedNode
                                ' Nothing is marked if the selection is still on the SQL Server
                                ' node itself.
                                If clickednode.DisplayName <> "SQL Server" Then
                                    changeIcon(clickednode, iNodeIcon.Include)
                                    clickednode.Bold = True
                                    clickednode.Parent.Bold = True
                                End If
                            End If
                        End If
                    End If

                End If

                'exchange server
                'to select exchange and main folder

                If nodename = "ALL" Or nodename = "Exchange Server" Then
                    ' The Exchange node gets the include icon only for a row naming the plugin
                    ' folder itself; rows for items beneath it are handled further down.
                    If (dr("FileName")) = modClient.AppendBS(clsProperty.TempPath) & "Exchange Server" Then

                        folderView.SelectChild("Exchange Server")
                        clickednode = folderView.SelectedNode
                        If Not clickednode.DisplayName = "My Computer" Then
                            changeIcon(clickednode, iNodeIcon.Include)
                            clickednode.Bold = True
                        End If
                    End If
                End If
                ' to select sharepoint
                If nodename = "ALL" Or nodename = "SharePoint" Then
                    ' The SharePoint row is compared with SharePointPlugin.mstrSPointTempFolder
                    ' rather than with a name built from TempPath.
                    If (dr("FileName")) = SharePointPlugin.mstrSPointTempFolder Then
                        folderView.SelectChild("SharePoint")
                        clickednode = folderView.SelectedNode
                        If Not clickednode.DisplayName = "My Computer" Then
                            changeIcon(clickednode, iNodeIcon.Include)
                            clickednode.Bold = True
                        End If
                    End If
                End If

                'active directory(VSS)
                If nodename = "ALL" Or nodename = "Active Directory(VSS)" Then
                    ' The VSS entries compare against a fixed file inside their own TempPath
                    ' subfolder.
                    If (dr("FileName")) = modClient.AppendBS(clsProperty.TempPath) & "Active Directory(VSS)\ADDB.rbadvss" Then
                        folderView.SelectChild("Active Directory(VSS)")
                        clickednode = folderView.SelectedNode
                        If Not clickednode.DisplayName = "My Computer" Then
                            changeIcon(clickednode, iNodeIcon.Include)
                            clickednode.Bold = True
                        End If
                    End If
                End If

                'Exchange Database level(VSS)
                If nodename = "ALL" Or nodename = "Exchange Server-Database Level" Then
                    If (dr("FileName")) = modClient.AppendBS(clsProperty.TempPath) & "Exchange Server(VSS)\ExchangeDB.rbexvss" Then
                        folderView.SelectChild("Exchange Server-Database Level")
                        clickednode = folderView.SelectedNode
                        If Not clickednode.DisplayName = "My Computer" Then
                            changeIcon(clickednode, iNodeIcon.Include)
                            clickednode.Bold = True
                        End If
                    End If
                End If
                'to bold the plian folders which contains the included files in backupset
                If (nodename = "ALL") Or (nodename = "Exchange Server") Then
                    ' InStr greater than zero means the row's name contains the Exchange folder
                    ' path somewhere. Any included item under that path therefore makes the
                    ' Exchange node bold without changing its icon.
                    If InStr(dr("FileName"), modClient.AppendBS(clsProperty.TempPath) & "Exchange Server") > 0 Then
                        folderView.SelectChild("Exchange Server")

                        clickednode = folderView.SelectedNode
                        ' Not applies only to the first comparison, so the test reads: not My
                        ' Computer, and named Exchange Server.
                        If Not (clickednode.DisplayName = "My Computer") And (clickednode.DisplayName = "Exchange Server") Then
                            clickednode.Bold = True
                        End If
                    End If
                End If

                'SharePoint
                If (nodename = "ALL") Or (nodename = "SharePoint") Then
                    ' Any row whose name contains the SharePoint temp folder makes the SharePoint
                    ' node bold.
                    If InStr(dr("FileName"), SharePointPlugin.mstrSPointTempFolder) > 0 Then
                        folderView.SelectChild("SharePoint")

                        clickednode = folderView.SelectedNode
                        If Not (clickednode.DisplayName = "My Computer") And (clickednode.DisplayName = "SharePoint") Then
                            clickednode.Bold = True
                        End If
                    End If
                End If

                Catch rowEx As Exception
                    ' The row is only logged, and the loop continues with the next row.
                    cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure SelectPluignsInFolderView() " & rowEx.Message)
                End Try
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' When editing a set, finds the SetNamesTable row whose Name equals cmbBSName.Text. It loads
    ''' that row's instance and decrypted credentials into SQLConn and asks for the database names,
    ''' then adds one custom child per database under the SQL Server node. It returns False when
    ''' creating a set, when there is no table, or on error.
    ''' </summary>
    Private Function PopulateSQLServerNodes() As Boolean
        Dim bSqlNodeAdded As Boolean = False
        Dim drSqlbackupsets As DataRow = Nothing
        Dim secretKey As String = "<SQL_CREDENTIALS_KEY>"
        Dim bReturn As Boolean
        Try
            ' Clearing first means a previous set's instance, credentials and node flag never
            ' carry over. When nothing is found, SQLConn is left empty.
            ClearSQLConnSettings()
            'check for the backupset with the name exists

            If SetNamesTable Is Nothing Or rbCreateBackupSet.Checked Then
                bReturn = False
                GoTo END1
            Else
                If SetNamesTable.Rows.Count > 0 Then

                    ' Every row with a matching name is processed, so with duplicate names the
                    ' last matching row's settings are the ones kept.
                    For Each drSqlbackupsets In SetNamesTable.Rows
                        If cmbBSName.Text = drSqlbackupsets("Name") Then
                            If Not IsDBNull(drSqlbackupsets("SQLInstance")) Then
                                ' The column has already been checked for DBNull, so the IIf
                                ' always returns the column value.
                                SQLConn.SQLInstanceName = IIf(Not IsDBNull(drSqlbackupsets("SQLInstance")), drSqlbackupsets("SQLInstance"), "")
                                If Not IsDBNull(drSqlbackupsets("SQLUser")) Then
                                    If drSqlbackupsets("SQLUser") <> "" Then
                                        ' The decrypted user name goes to SQLConn, and the
                                        ' encrypted value is kept in clsProperty. A null or empty
                                        ' column leaves the cleared empty value.
                                        SQLConn.SQLUserName = cCrypto.stringDecrypt(drSqlbackupsets("SQLUser"), secretKey)
                                        clsProperty.strEncSQLUser = drSqlbackupsets("SQLUser")
                                    End If
                                End If
                                If Not IsDBNull(drSqlbackupsets("SQLPass")) Then
                                    If drSqlbackupsets("SQLPass") <> "" Then
                                        SQLConn.SQLPassword = cCrypto.stringDecrypt(drSqlbackupsets("SQLPass"), secretKey)
                                        clsProperty.strEncSQLPass = drSqlbackupsets("SQLPass")
                                    End If
                                End If
                                'check sql settings exists then get the database names
                                'by setting the sql settings
                                If SQLConn.SQLInstanceName <> "" Then
                                    ' The result becomes True once an instance is stored and the
                                    ' names have been requested, even if no database names come
                                    ' back.
                                    SQLConn.GetSQLDatabaseName()
                                    bSqlNodeAdded = True

                                End If
                            End If
                        End If
                    Next
                End If
                ' Nodes are added only when both an instance and a database list are present.
                If Not SQLConn.SQLInstanceName = "" And Not SQLConn.SQLDB Is Nothing Then
                    'populate the sql server nodes
                    folderView.SelectNode(folderView.GetFirstNode.Path, True)
                    folderView.SelectChild("SQL Server")
                    Dim selectednode As LogicNP.FolderViewControl.FOVTreeNode
                    selectednode = folderView.SelectedNode()
                    If Not SQLConn.SQLDB Is Nothing Then
                        Dim strarrDBName() As String = SQLConn.SQLDB

                        Dim strdbname As String
                        For Each strdbname In strarrDBName
                            ' As in the click handler, a new custom icon is added for each
                            ' database.
                            Dim st As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.dbicon_16.ico")
                            customIconIndex = folderView.AddCustomIcon(New System.Drawing.Icon(st))
                            st.Close()
                            Dim parentnode As LogicNP.FolderViewControl.FOVTreeNode
                            parentnode = selectednode
                            Dim childnode As LogicNP.FolderViewControl.FOVTreeNode
                            childnode = folderView.AddCustomNode(parentnode, LogicNP.FolderViewControl.NodeAddRelationTypes.AddAsLastChild, strdbname, customIconIndex, customIconIndex)
                            childnode.UserData = strdbname
                            SQLConn.IsNodeAdded = True
                            bSqlNodeAdded = True
                        Next
                        SQLConn.IsNodeAdded = True
                    End If
                End If
            End If


        Catch ex As Exception
            ' Any exception gives False, and the click handler then shows the SQL login dialog.
            bSqlNodeAdded = False
        End Try

        Return bSqlNodeAdded
' This label is reached only through the GoTo, because the Return before it always exits first.
END1:
        Return bReturn
    End Function

    ''' <summary>
    ''' Resets all SQLConn state, including IsNodeAdded, so the SQL node is filled again on its next
    ''' click.
    ''' </summary>
    Private Sub ClearSQLConnSettings()
        SQLConn.SQLDB = Nothing
        SQLConn.SQLInstanceName = ""
        SQLConn.SQLUserName = ""
        SQLConn.SQLPassword = ""
        SQLConn.IsNodeAdded = False
    End Sub
#End Region


#Region "Included nodes in the backupset"

    ''' <summary>
    ''' Unless currnode already shows the include overlay, walks its direct children. A child that
    ''' isCustomNodeIncluded accepts for the rows with extension sExt gets the include icon and bold
    ''' text. A child whose DisplayName appears anywhere in one of those rows' FileName is made
    ''' bold.
    ''' </summary>
    Private Sub SelectExchNode(ByVal currnode As LogicNP.FolderViewControl.FOVTreeNode, ByVal sExt As String)
        Dim clickednode As LogicNP.FolderViewControl.FOVTreeNode
        Dim foundRows() As DataRow
        Dim foundrows1() As DataRow
        If Not currnode.OverlayIconIndex = includeIconIndex Then
            foundRows = RDAL.dtPlugin.Select("FileExt='" & sExt & "'")
            If foundRows Is Nothing Then Exit Sub
            clickednode = currnode.GetChild(True)
            Try
                If Not clickednode Is Nothing Then
                    Do While Not clickednode Is Nothing
                        If Not clickednode Is Nothing Then

                            If isCustomNodeIncluded(clickednode, sExt, foundRows) Then
                                changeIcon(clickednode, iNodeIcon.Include)
                                clickednode.Bold = True
                            End If
                            foundrows1 = RDAL.dtPlugin.Select("FileExt='" & sExt & "'")
                            For Each node As DataRow In foundrows1
                                ' This is a substring test. For example, a child named "Mail"
                                ' becomes bold for a row named "...\Exchange Server\Mailbox Store"
                                ' plus the extension.
                                If InStr(node("FileName"), clickednode.DisplayName) > 0 Then
                                    clickednode.Bold = True
                                    Exit For
                                End If
                            Next
                        End If
                        ' An exception ends the walk silently; children handled before it keep
                        ' their marks.
                        clickednode = clickednode.NextSibling
                    Loop
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub
    ' get the added plugin   
    'to display the details during edit backupset
    Private Sub SelectSharePointNode(ByVal currnode As LogicNP.FolderViewControl.FOVTreeNode, ByVal sExt As String)
        ' Works like SelectExchNode, except that an included child gets only the include icon.
        ' Bold text comes from the substring match alone, which runs for every child.
        Dim clickednode As LogicNP.FolderViewControl.FOVTreeNode
        Dim foundRows() As DataRow
        Dim foundrows1() As DataRow
        If Not currnode.OverlayIconIndex = includeIconIndex Then
            foundRows = RDAL.dtPlugin.Select("FileExt='" & sExt & "'")
            If foundRows Is Nothing Then Exit Sub
            clickednode = currnode.GetChild(True)
            Try
                If Not clickednode Is Nothing Then
                    Do While Not clickednode Is Nothing
                        If Not clickednode Is Nothing Then

                            If isCustomNodeIncluded(clickednode, sExt, foundRows) Then
                                changeIcon(clickednode, iNodeIcon.Include)
                            End If
                        End If
                        foundrows1 = RDAL.dtPlugin.Select("FileExt='" & sExt & "'")
                        For Each node As DataRow In foundrows1
                            ' For example, a child named "Docs" becomes bold for any row whose
                            ' FileName contains "Docs", such as one under a "Docs Archive" site
                            ' folder.
                            If InStr(node("FileName"), clickednode.DisplayName) > 0 Then
                                clickednode.Bold = True
                                Exit For
                            End If
                        Next
                        ' If a child throws, the empty Catch ends the walk and leaves the later
                        ' siblings unmarked.
                        clickednode = clickednode.NextSibling
                    Loop
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub
#End Region

End Class
