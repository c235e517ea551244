' Adds the optional backup sources (Active Directory, System State, SQL Server, Exchange Server,
' SharePoint and the VSS writer entries) to the backup form's folder tree, and decides whether
' such a custom node was already chosen for backup. InitPlugIns must run first: it fills colPlugs
' and the override flags that LoadPlugins reads to decide which custom nodes to add under the
' tree's first node. The Exchange connect routines then expand the "Exchange Server" node that
' LoadPlugins created. isCustomNodeIncluded matches a node's cache file path against rows of a
' cache table, and CreateDtCleared builds a one-column table of file paths.
Imports System.IO
Imports Microsoft.Win32
Imports RBSysLibNet82
Imports LogicNP.FolderViewControl
Imports RemoteExchClient 'to use RemoteExchClient.dll
Imports CalbeZo
Imports QuadaVio.QuadaVio


Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' VSS writer like exchange server and active directory sets bold to node
    ''' </summary>
    ''' <param name="node">FOV node</param>
    ''' <param name="sExt">custom file extension</param>
    ''' <param name="dtRow">file name from cache table</param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Private Function isCustomNodeIncluded(ByVal node As FOVTreeNode, ByVal sExt As String, ByVal dtRow() As DataRow) As Boolean
        ' Only the Exchange (".rbexag") and SharePoint (".rbsp") extensions are handled; any other
        ' extension falls through to End Function, so the function returns the Boolean default,
        ' False.
        If sExt = ".rbexag" Then
            isCustomNodeIncluded = False

            ' The node's UserData must pass the Exchange plugin's own check before any path is
            ' built; otherwise the node counts as not included.
            If Not ExchServer.checkUserData(node.UserData.ToString) Then
                Return False
            End If

            'creating database temp file path
            Dim tmpNode As FOVTreeNode = node
            Dim strNodeExpPath As String = String.Empty
            ' Builds the node's path relative to the "Exchange Server" ancestor by prepending each
            ' display name on the way up. For example, a node "Mailbox1" under "Storage Group 1"
            ' gives "Storage Group 1\Mailbox1". The node must lie below an ancestor with that
            ' exact display name, or the walk runs past the root.
            Do While tmpNode.DisplayName <> "Exchange Server"
                strNodeExpPath = tmpNode.DisplayName & IIf(strNodeExpPath = "", "", "\") & strNodeExpPath
                tmpNode = CType(tmpNode.Parent, FOVTreeNode)
                ' Lets the form process pending window messages while the walk runs.
                Application.DoEvents()
            Loop
            ' Roots the relative path in the temp folder's "Exchange Server" directory, e.g.
            ' "<temp>\Exchange Server\Storage Group 1\Mailbox1", which is the form expected in the
            ' table's FileName column.
            strNodeExpPath = AppendBS(clsProperty.TempPath) & "Exchange Server\" & strNodeExpPath

            ' The first row whose FileName equals the built path marks the node as included. An
            ' empty row array leaves the result False.
            For Each drRow As DataRow In dtRow
                'comparing file name from table
                If drRow.Item("FileName") = strNodeExpPath Then
                    isCustomNodeIncluded = True
                    Exit For
                End If
            Next
            Return isCustomNodeIncluded
        ElseIf sExt = ".rbsp" Then
            isCustomNodeIncluded = False

            ' Same guard as the Exchange branch, but it uses the SharePoint plugin's check on the
            ' node's UserData.
            If Not SharePointPlugin.checkSPUserData(node.UserData.ToString) Then
                Return False
            End If

            'creating database temp file path
            Dim tmpNode As FOVTreeNode = node
            Dim strNodeExpPath As String = String.Empty
            ' Walks up to the "SharePoint" ancestor the same way. The walk's result is kept only
            ' when UserData is neither "Site Collections" nor "Backup Items", because those two
            ' cases replace it just below.
            Do While tmpNode.DisplayName <> "SharePoint"
                strNodeExpPath = tmpNode.DisplayName & IIf(strNodeExpPath = "", "", "\") & strNodeExpPath
                tmpNode = CType(tmpNode.Parent, FOVTreeNode)
                Application.DoEvents()
            Loop

            ' For a site collection the display name goes through ConvertSPWebSite before ".rbsp"
            ' is added, so the stored file name is the converted site name inside the "Site
            ' Collections" temp subfolder. Backup items use the display name unchanged.
            If node.UserData.ToString = "Site Collections" Then
                strNodeExpPath = AppendBS(SharePointPlugin.mstrSPointTempFolder) & AppendBS("Site Collections") & SharePointPlugin.ConvertSPWebSite(node.DisplayName, False) & ".rbsp"
            ElseIf CStr(node.UserData) = "Backup Items" Then
                strNodeExpPath = AppendBS(SharePointPlugin.mstrSPointTempFolder) & AppendBS("Backup Items") & node.DisplayName & ".rbsp"
            End If

            For Each drRow As DataRow In dtRow
                'comparing file name from table
                If drRow.Item("FileName") = strNodeExpPath Then
                    isCustomNodeIncluded = True
                    ' Unlike the Exchange branch, a SharePoint match also marks the node's parents
                    ' through boldParent.
                    boldParent(node, True, False)
                    Exit For
                End If
            Next
            Return isCustomNodeIncluded
        End If

    End Function
#Region "Exchange 2007"

    Private Function ConnectandAddExchangeNodes() As Boolean
        Try
            ' Both flags are cleared first, so a failed or skipped connection never leaves an
            ' earlier connected state behind.
            gExchConnected = False
            ExchServer.IsNodeAdded = False

            'getting exchange server param
            If ExchServer.LoadExchangeParams() Then
                ' All four saved values (FQDN, domain server, user name and password) must be
                ' non-empty before a connection is tried. If any is empty, the method still
                ' returns True without adding nodes.
                If Not ExchServer.FQDN = "" And Not ExchServer.DomainServer = "" And Not ExchServer.Username = "" And Not ExchServer.Password = "" Then
                    'connecting with exchange server
                    If frmExchangeLogin.ExchConnect(ExchServer.FQDN, ExchServer.DomainServer, ExchServer.Username, ExchServer.Password, False, False) Then
                        gExchConnected = True
                        'adding exchange server & information store & information store node
                        folderView.SelectNode(folderView.GetFirstNode.Path, True)
                        ' Selects the tree's first node and then its "Exchange Server" child,
                        ' which LoadPlugins adds. The selected node becomes the parent under which
                        ' loadExchRoot adds the store nodes.
                        folderView.SelectChild("Exchange Server")
                        Dim tmpRoot As FOVTreeNode = folderView.SelectedNode  'node which is being clicked to expand

                        ExchServer.loadExchRoot(tmpRoot, folderView)
                    End If
                End If
            End If
            ' True means only that no exception occurred, not that a connection was made. Callers
            ' should read gExchConnected for that.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

    Private Function ConnectandAddExchange2010Nodes() As Boolean
        Try
            ' The 2010 path keeps its own connected flag, separate from gExchConnected, and it
            ' also clears IsNodeAdded before loading.
            gExch2010Connected = False
            ExchServer.IsNodeAdded = False

            'getting exchange server param
            If ExchServer.LoadExchangeParams() Then
                ' Unlike the older path, this needs only the server name, user name and password.
                ' FQDN and domain server are not used.
                If Not ExchServer.ServerName = "" And Not ExchServer.Username = "" And Not ExchServer.Password = "" Then
                    'connecting with exchange server
                    If frmExch2010Login.Exch2010Connect(ExchServer.ServerName, ExchServer.Username, ExchServer.Password, False, False) Then
                        gExch2010Connected = True
                        'adding exchange server & information store & information store node
                        folderView.SelectNode(folderView.GetFirstNode.Path, True)
                        ' The root is taken the same way as for the older Exchange path, so the
                        ' "Exchange Server" node must already exist under the first tree node.
                        folderView.SelectChild("Exchange Server")
                        Dim tmpRoot As FOVTreeNode = folderView.SelectedNode  'node which is being clicked to expand

                        ExchServer.loadExch2010Root(tmpRoot, folderView)
                    End If
                End If
            End If
            ' As in the older path, True is returned whenever no exception is thrown, whether or
            ' not the connection succeeded.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub InitPlugIns()
        ' Every failing statement below is skipped, so a plugin handler that fails to
        ' initialise leaves colPlugs as it was. That initialisation failure is logged.
        On Error Resume Next
        cPluginHandler = New PluginHandler()
        ' The registry path passed to Init tells the handler where the plugin settings are stored.
        ' Only an error raised here or in the constructor is logged, because Err is checked only
        ' at this point.
        cPluginHandler.Init("Software\FennoVik, Inc.\QuadaVio", False)
        If Err.Number <> 0 Then
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Failed To Initialise The Plugins: " & Err.Description)
            Err.Clear()
        End If
        ' Each plugin's friendly name and description is written to the log, which shows what
        ' LoadPlugins will later iterate.
        mcolPlugIns = cPluginHandler.Plugins
        For Each CurrPlugIn In mcolPlugIns
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "PLUGIN: " & CurrPlugIn.FriendlyName & " " & CurrPlugIn.Description)
        Next
        ' The three override values are kept as strings and compared later against "true" in lower
        ' case, while ServerOS is converted to a Boolean right away. If that conversion fails, On
        ' Error Resume Next leaves gbServerOS unchanged.
        clsProperty.gOverrideAD = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Settings", "OverrideAD")
        clsProperty.gOverrideSQL = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Settings", "OverrideSQL")
        clsProperty.gOverrideExch = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Settings", "OverrideExch")
        clsProperty.gbServerOS = CBool(GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Settings", "ServerOS"))

        ' colPlugs is the collection LoadPlugins iterates, so InitPlugIns must complete before
        ' LoadPlugins is called.
        colPlugs = cPluginHandler.Plugins
    End Sub

    Private Sub LoadPlugins()
        ' The body changes folderView, so a call from another thread is passed to the UI thread
        ' through Invoke, and this thread then returns at once.
        If Me.InvokeRequired Then
            Invoke(New MethodInvoker(AddressOf LoadPlugins))
            Exit Sub
        End If
        Dim rgRSK As RegistryKey = Nothing
        Dim IsADLoaded As Boolean = False
        gstrWinVersion = clsProperty.OSVersion
        Dim driveType As Integer
        ' driveType is 0 for the listed desktop systems and 1 for the rest. Only 1 allows the
        ' Active Directory plugin, so "Windows XP" gives 0 and that branch is skipped.
        If gstrWinVersion = "Windows 95" Or gstrWinVersion = "Windows 98" Or gstrWinVersion = "Windows Millennium" Or gstrWinVersion = "Windows XP" Then
            driveType = 0
        Else
            driveType = 1
        End If

        ' customIconIndex is overwritten by each branch that adds an icon, so it holds only the
        ' index of the icon most recently added.
        For Each CurrPlugIn As PlugIn In colPlugs
            ' A plugin is looked at only if its class name is one of the four built-in names or a
            ' DLL with that class name is in the application folder. The branch tests below then
            ' compare names in lower case.
            If CurrPlugIn.ClassName = "OFA" Or CurrPlugIn.ClassName = "SharePointBackup" Or _
               File.Exists(AppendBS(clsProperty.AppFolder) & CurrPlugIn.ClassName & ".DLL") Or _
                CurrPlugIn.ClassName = "VssLibrary" Or CurrPlugIn.ClassName = "VssLibrary-1" Then

                ' IsADLoaded is shared by this branch and the "active directory(vss)" branch.
                ' Whichever adds an Active Directory node first stops the other, so the order of
                ' plugins in colPlugs decides which one appears.
                If LCase(CurrPlugIn.ClassName) = "addll" And driveType = 1 And clsProperty.ActiveDirectoryLOCK = False Then
                    Try
                        If IsADLoaded = False Then
                            'Check if Active Directory is Installed on Server
                            Dim strOSName As String = GetLocalMachineRegSetting("Microsoft\Windows NT\CurrentVersion", "ProductName")
                            cLog.WriteLog("OS Name:" & strOSName)

                            ' Product names that contain "2008" or "Windows 7" get no Active
                            ' Directory node and no cache folder check.
                            If InStr(strOSName, "2008") <> 0 Or InStr(strOSName, "Windows 7") <> 0 Then
                                'DO Not DISPLAY Active Directory Icon.  This causes a problem.
                            Else
                                Dim strPCName As String = System.Environment.MachineName

                                ' The node is added only if the saved HasAD value converts to True
                                ' or the AD override reads "true". Otherwise only the cache folder
                                ' is checked.
                                Dim bHasAD As Boolean = Convert.ToBoolean(GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Settings", "HasAD"))

                                If bHasAD = True Or clsProperty.gOverrideAD.ToLower = "true" Then
                                    Dim myStream As Stream
                                    myStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.active directory.ico")
                                    ' The icon is read from an embedded resource, and the index
                                    ' returned by AddCustomIcon is used for both image arguments
                                    ' of AddCustomNode.
                                    customIconIndex = folderView.AddCustomIcon(New System.Drawing.Icon(myStream))
                                    myStream.Close()

                                    ' Selecting the first node makes it the SelectedNode, which is
                                    ' the parent of the custom node. Every branch repeats this
                                    ' because a new node may change the selection.
                                    folderView.SelectNode(folderView.GetFirstNode.Path, True)
                                    Dim tmpRoot As FOVTreeNode = folderView.SelectedNode

                                    'this adds the node to the tree and the key to the collection
                                    Dim ChildNode_ADImg As FOVTreeNode = folderView.AddCustomNode(tmpRoot, 6, "Active Directory", customIconIndex, customIconIndex)
                                    ' UserData holds a fixed tag that other code can compare,
                                    ' independent of the display name.
                                    ChildNode_ADImg.UserData = "Active Directory"

                                    CheckADCacheFolder(CurrPlugIn.FriendlyName)
                                    cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Plugin Loaded Successfully:" & CurrPlugIn.FriendlyName)
                                    IsADLoaded = True
                                Else
                                    CheckADCacheFolder(CurrPlugIn.FriendlyName)
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Failed To Load The Plugin:" & CurrPlugIn.FriendlyName)
                    End Try
                ElseIf LCase(CurrPlugIn.ClassName) = "rdll" And clsProperty.SystemStateLOCK = False Then
                    Try
                        Dim myStream As Stream
                        ' System State has no detection step. When the class name matches and the
                        ' lock is off, the node is always added and its cache folder checked.
                        myStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.system state 32.ico")
                        customIconIndex = folderView.AddCustomIcon(New System.Drawing.Icon(myStream))
                        myStream.Close()

                        folderView.SelectNode(folderView.GetFirstNode.Path, True)
                        Dim tmpRoot As FOVTreeNode = folderView.SelectedNode

                        'this adds the node to the tree and the key to the collection
                        Dim ChildNode_SysStImg As FOVTreeNode = folderView.AddCustomNode(tmpRoot, 6, "System State", customIconIndex, customIconIndex)
                        ChildNode_SysStImg.UserData = "System State"

                        CheckSysCacheFolder(CurrPlugIn.FriendlyName)
                        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Plugin Loaded Successfully:" & CurrPlugIn.FriendlyName)

                    Catch ex As Exception
                        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Failed To Load The Plugin:" & CurrPlugIn.FriendlyName)
                    End Try
                ElseIf LCase(CurrPlugIn.ClassName) = "sqlbackupagent" And clsProperty.SQLServerLOCK = False Then
                    Try
                        ' SQL Server counts as installed when the InstalledInstances value is not
                        ' empty. On a 64-bit OS the 64-bit registry reader is tried only if the
                        ' first read returned nothing.
                        Dim strSQLVer As String = GetLocalMachineRegSetting("Microsoft\Microsoft SQL Server", "InstalledInstances")

                        If clsProperty.Is64BitOS = True Then
                            Dim rqValue As RegQueryValue64.RegQueryEx = New RegQueryValue64.RegQueryEx

                            If strSQLVer = "" Then
                                strSQLVer = rqValue.Get64LocalMachineRegSetting("Software\Microsoft\Microsoft SQL Server", "InstalledInstances")
                            End If
                        End If

                        ' The override makes the node appear even when no instances are found.
                        ' CheckSQLCacheFolder below runs in both cases, as long as no exception
                        ' occurred.
                        If strSQLVer <> "" Or LCase(clsProperty.gOverrideSQL) = "true" Then
                            Dim myStream As Stream
                            myStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.sql_16.ico")
                            customIconIndex = folderView.AddCustomIcon(New System.Drawing.Icon(myStream))
                            myStream.Close()

                            folderView.SelectNode(folderView.GetFirstNode.Path, True)
                            Dim tmpRoot As FOVTreeNode = folderView.SelectedNode

                            Dim ChildNode_SQLImg As FOVTreeNode = folderView.AddCustomNode(tmpRoot, 6, "SQL Server", customIconIndex, customIconIndex)
                            ChildNode_SQLImg.UserData = "SQL Server"

                            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Plugin Loaded Successfully:" & CurrPlugIn.FriendlyName)
                        End If
                        CheckSQLCacheFolder(CurrPlugIn.FriendlyName)
                    Catch ex As Exception
                        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Failed To Load The Plugin:" & CurrPlugIn.FriendlyName)
                    End Try
                ElseIf LCase(CurrPlugIn.ClassName) = "rbs exchangebackup" And clsProperty.ExchangeServerLOCK = False Then
                    Try
                        ' On a 64-bit OS the 64-bit read replaces the first result even when that
                        ' result was not empty.
                        Dim strExchVer As String = GetLocalMachineRegSetting("Microsoft\Exchange\Setup", "Services")

                        If clsProperty.Is64BitOS = True Then
                            Dim rqValue As RegQueryValue64.RegQueryEx = New RegQueryValue64.RegQueryEx
                            strExchVer = rqValue.Get64LocalMachineRegSetting("Software\Microsoft\Exchange\Setup", "Services")

                        End If

                        ' If no Setup value is found, the v14 Setup key is tried. A value there
                        ' sets bExch2010 and saves "exch2010" = "True", which marks the 2010
                        ' connect path.
                        If strExchVer = "" Then
                            Dim s As New RegQueryValue64.RegQueryEx
                            strExchVer = s.Get64LocalMachineRegSetting("SOFTWARE\Microsoft\ExchangeServer\v14\Setup", "Services")
                            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "ExchangeServices: " & strExchVer)
                            If strExchVer <> "" Then
                                bExch2010 = True
                                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Exch2010 is True")
                                SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "exch2010", "True")
                            End If
                        End If

                        ' The override adds the node without any detected install. The cache
                        ' folder is checked only when the node is added, unlike in the SQL branch.
                        If strExchVer <> "" Or LCase(clsProperty.gOverrideExch) = "true" Then
                            Dim myStream As Stream
                            myStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.ExcServer.ico")
                            customIconIndex = folderView.AddCustomIcon(New System.Drawing.Icon(myStream))
                            myStream.Close()

                            folderView.SelectNode(folderView.GetFirstNode.Path, True)
                            Dim tmpRoot As FOVTreeNode = folderView.SelectedNode

                            'this adds the node to the tree and the key to the collection
                            Dim ChildNode_ExchServer As FOVTreeNode = folderView.AddCustomNode(tmpRoot, 6, "Exchange Server", customIconIndex, customIconIndex)
                            ChildNode_ExchServer.UserData = "Exchange Server"

                            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Plugin Loaded Successfully:" & CurrPlugIn.FriendlyName)
                            CheckExchCacheFolder(CurrPlugIn.FriendlyName)
                        End If
                    Catch ex As Exception
                        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Failed To Load The Plugin:" & CurrPlugIn.FriendlyName)
                    End Try
                ElseIf LCase(CurrPlugIn.ClassName) = "sharepointbackup" And clsProperty.SharePointLOCK = False Then
                    Try
                        ' Detection depends entirely on isSharePointAvailable. If it returns
                        ' False, nothing is added or logged.
                        If SharePointPlugin.isSharePointAvailable() Then
                            Dim myStream As Stream
                            myStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.SPOffice16.ico")
                            customIconIndex = folderView.AddCustomIcon(New System.Drawing.Icon(myStream))
                            myStream.Close()

                            folderView.SelectNode(folderView.GetFirstNode.Path, True)
                            Dim tmpRoot As FOVTreeNode = folderView.SelectedNode

                            'this adds the node to the tree and the key to the collection
                            Dim ChildNode_SharePoint As FOVTreeNode = folderView.AddCustomNode(tmpRoot, 6, "SharePoint", customIconIndex, customIconIndex)
                            ChildNode_SharePoint.UserData = "SharePoint"

                            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Plugin Loaded Successfully:" & CurrPlugIn.FriendlyName)
                            SharePointPlugin.CheckSPointCacheFolder(CurrPlugIn.FriendlyName)
                            ' The CustomSites value is loaded only after the node is added. The
                            ' SharePoint plugin reads this list from gstrCustomSites.
                            SharePointPlugin.gstrCustomSites = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "CustomSites")
                        End If

                    Catch ex As Exception
                        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "The " & CurrPlugIn.FriendlyName & " Plugin DLL doesnot Loaded")
                    End Try
                ElseIf ((LCase(CurrPlugIn.FriendlyName) = "exchange server(vss)" And clsProperty.gbServerOS = True) Or (LCase(CurrPlugIn.FriendlyName) = "active directory(vss)" And clsProperty.gbServerOS = True)) Then
                    Try
                        ' Each VSS plugin reads its WriterId and WriterAvailable values from a
                        ' registry key named after its friendly name.
                        Dim strWriterId As String = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\" & CurrPlugIn.FriendlyName, "WriterId")
                        Dim strWriterAvail As String = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\" & CurrPlugIn.FriendlyName, "WriterAvailable")

                        folderView.SelectNode(folderView.GetFirstNode.Path, True)
                        Dim tmpRoot As FOVTreeNode = folderView.SelectedNode

                        If strWriterId <> "" Then
                            ' A writer counts as available if the saved flag is "true" in any case
                            ' or HasWriterInstalled confirms the id. Once found, the flag is saved
                            ' as "True", so later runs can skip the installed check.
                            If LCase(strWriterAvail) = "true" Or HasWriterInstalled(strWriterId) = True Then
                                Dim strDispName As String = ""

                                If LCase(CurrPlugIn.FriendlyName) = "exchange server(vss)" Then
                                    Dim myStream As Stream
                                    myStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.exchangevss16.ico")
                                    customIconIndex = folderView.AddCustomIcon(New System.Drawing.Icon(myStream))
                                    myStream.Close()

                                    strDispName = "Exchange Server-Database Level"
                                    ' The writer id is stored in clsProperty for later use by the
                                    ' Exchange VSS backup. The node's display name differs from
                                    ' the plugin's friendly name.
                                    clsProperty.ExchWriterId = strWriterId
                                    Dim ChildNode_ExchVssImg As FOVTreeNode = folderView.AddCustomNode(tmpRoot, 6, strDispName, customIconIndex, customIconIndex)
                                    ChildNode_ExchVssImg.UserData = "VSS"
                                    SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\" & CurrPlugIn.FriendlyName, "WriterAvailable", "True")

                                    CheckVSSCacheFolder(CurrPlugIn.FriendlyName)
                                ElseIf LCase(CurrPlugIn.FriendlyName) = "active directory(vss)" Then
                                    ' This VSS node is added only if the addll branch has not
                                    ' already added "Active Directory". Adding it sets IsADLoaded,
                                    ' which blocks an addll plugin that comes later.
                                    If IsADLoaded = False Then
                                        Dim myStream As Stream
                                        myStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.advss16.ico")
                                        customIconIndex = folderView.AddCustomIcon(New System.Drawing.Icon(myStream))
                                        myStream.Close()

                                        strDispName = CurrPlugIn.FriendlyName
                                        clsProperty.AdWriterId = strWriterId

                                        Dim ChildNode_ADVssImg As FOVTreeNode = folderView.AddCustomNode(tmpRoot, 6, strDispName, customIconIndex, customIconIndex)
                                        ChildNode_ADVssImg.UserData = "VSS"
                                        SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\" & CurrPlugIn.FriendlyName, "WriterAvailable", "True")

                                        CheckVSSCacheFolder(CurrPlugIn.FriendlyName)
                                        IsADLoaded = True
                                    End If
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        ' Failures in the VSS branch are logged with the exception message, unlike
                        ' the other branches, which log only the plugin name.
                        cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "The " & CurrPlugIn.FriendlyName & " : " & ex.Message)
                    End Try
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Replaces dtClearedItems with a new table, so any rows held by the previous table are
    ''' dropped.
    ''' </summary>
    Protected Sub CreateDtCleared()
        dtClearedItems = New DataTable
        ' The table is named "dtCleared", and the instance created on the line above is discarded.
        dtClearedItems = New DataTable("dtCleared")
        Try
            ' FilePath is the table's only column and holds strings. Any exception while adding it
            ' is ignored, which would leave the table with no columns.
            Dim dcFilePath As DataColumn = New DataColumn("FilePath")
            dcFilePath.DataType = System.Type.GetType("System.String")
            dtClearedItems.Columns.Add(dcFilePath)

        Catch ex As Exception
        End Try
    End Sub
End Class
