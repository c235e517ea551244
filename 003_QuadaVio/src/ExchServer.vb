''' <summary>
''' Builds and fills the Exchange branch of a folder-view tree, using connection settings that are
''' read from the local machine registry into shared fields. A root loader adds category nodes whose
''' UserData holds the category name. When a category is expanded, a table loader passes that name
''' and a path to an Exchange session and merges the returned names into the tree as children. It
''' skips names already shown or listed in ExcludedItems, and shows the session's error strings as
''' error-icon nodes. LoadExchangeParams should run before the table loaders, because they read
''' ExcludedItems from shared state rather than from the registry.
''' </summary>
Public Class ExchServer

    Public Shared isExchSelected As Boolean = False
    Public Shared FQDN As String
    Public Shared DomainServer As String
    Public Shared ServerName As String
    Public Shared Username As String
    Public Shared Password As String
    Public Shared EncryptionMethod As Short
    ''' <summary>
    ''' Colon-separated list of names to hide from the tree, filled by LoadExchangeParams and read
    ''' by chkExchExclude.
    ''' </summary>
    Public Shared ExcludedItems As String
    Public Shared ExchangeConnected As Boolean
    Private Shared clog As New ClientLog
    ''' <summary>
    ''' Set to True by either root loader once its category nodes have been added.
    ''' </summary>
    Public Shared IsNodeAdded As Boolean
    ''' <summary>
    ''' Compared against the literal text "True", not parsed as a Boolean, so any other value counts
    ''' as not being in service mode.
    ''' </summary>
    Public Shared gIsServiceMode As String

    ''' <summary>
    ''' Returns True only for the three category labels that the root loaders store in UserData. Any
    ''' other string falls through to the Boolean default, False.
    ''' </summary>
    Public Shared Function checkUserData(ByVal strUserData As String) As Boolean

        If (strUserData = "MailBoxes") Or (strUserData = "Public Folders") Or (strUserData = "Address Lists") Then
            checkUserData = True
        End If

    End Function

    ''' <summary>
    ''' Reads each setting from the same registry key into the shared fields. Username and password
    ''' are passed through DecryptStr with that key path and then have nulls stripped. Any exception
    ''' is logged and returns False, and fields read before the failure keep their new values.
    ''' </summary>
    Public Shared Function LoadExchangeParams() As Boolean
        Try
            FQDN = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "FQDN")
            DomainServer = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "Domain")
            Username = StripNulls(DecryptStr(GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "Username"), "FennoVik, Inc.\QuadaVio\Plugins\Exchange Server"))
            Password = StripNulls(DecryptStr(GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "Password"), "FennoVik, Inc.\QuadaVio\Plugins\Exchange Server"))
            ExcludedItems = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "ExcludeItems")
            ServerName = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "ServerName")

        Catch ex As Exception
            clog.WriteLog(DateTime.Now.ToString, QuadaVio.clsProperty.ProductVersion, "ExchServer : LoadExchangeParams : " & "Failed To Load Exchange Parameters")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds Public Folders, Address Lists and MailBoxes in that order, each as the last child of
    ''' CurrFVNode. Each node's UserData is its own label, and loadExchTables later reads that label
    ''' back as NodeName.
    ''' </summary>
    Public Shared Sub loadExchRoot(ByVal CurrFVNode As LogicNP.FolderViewControl.FOVTreeNode, ByVal fv As LogicNP.FolderViewControl.FolderView)

        Dim fParentNode As LogicNP.FolderViewControl.FOVTreeNode = CurrFVNode

        Dim tmpFVNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim iIcon As Short

        iIcon = GetPluginIconIndex("Public Folders", fv, "Public Folders")
        tmpFVNode = fv.AddCustomNode(fParentNode, LogicNP.FolderViewControl.NodeAddRelationTypes.LastChild, "Public Folders", iIcon, iIcon)
        tmpFVNode.UserData = "Public Folders"

        iIcon = GetPluginIconIndex("Address Lists", fv, "Address Lists")
        tmpFVNode = fv.AddCustomNode(fParentNode, LogicNP.FolderViewControl.NodeAddRelationTypes.LastChild, "Address Lists", iIcon, iIcon)
        tmpFVNode.UserData = "Address Lists"

        iIcon = GetPluginIconIndex("MailBoxes", fv, "MailBoxes")
        tmpFVNode = fv.AddCustomNode(fParentNode, LogicNP.FolderViewControl.NodeAddRelationTypes.LastChild, "MailBoxes", iIcon, iIcon)
        tmpFVNode.UserData = "MailBoxes"

        IsNodeAdded = True

    End Sub

    ''' <summary>
    ''' Same as loadExchRoot, but adds only the MailBoxes category.
    ''' </summary>
    Public Shared Sub loadExch2010Root(ByVal CurrFVNode As LogicNP.FolderViewControl.FOVTreeNode, ByVal fv As LogicNP.FolderViewControl.FolderView)

        Dim fParentNode As LogicNP.FolderViewControl.FOVTreeNode = CurrFVNode

        Dim tmpFVNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim iIcon As Short

        iIcon = GetPluginIconIndex("MailBoxes", fv, "MailBoxes")
        tmpFVNode = fv.AddCustomNode(fParentNode, LogicNP.FolderViewControl.NodeAddRelationTypes.LastChild, "MailBoxes", iIcon, iIcon)
        tmpFVNode.UserData = "MailBoxes"

        IsNodeAdded = True

    End Sub

#Region "Load Exchange Folders for 2003,2007"

    ''' <summary>
    ''' Expands one category node. It collects the display names of existing children and asks the
    ''' session for child names under strExchPath. Names not yet shown and not excluded are added.
    ''' The view is disabled with a wait cursor for the whole call, and both the normal exit and
    ''' Errorhandler restore it.
    ''' </summary>
    Public Shared Sub loadExchTables(ByVal fExisTree As LogicNP.FolderViewControl.FOVTreeNode, ByVal fv As LogicNP.FolderViewControl.FolderView, ByVal strExchPath As String)
        On Error GoTo Errorhandler
        Dim fTempNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim strTables() As String
        ReDim strTables(0)
        Dim iCount As Integer = 0
        Dim j As Integer
        Dim x As Integer
        Dim iIcon As Short
        Dim tmpFVNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim strResponse As String

        fv.Cursor = Cursors.WaitCursor
        fv.Enabled = False

        Dim tmpExcludedItems As String = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "ExcludeItems")
        fv.Cursor = Cursors.WaitCursor


        Dim i As Integer
        ' Snapshot of current children, used so that expanding the same node again does not add
        ' duplicates. Names added later in this call are not appended to it.
        Dim ClearNodeID As Long = fExisTree.ID
        Dim tNode As LogicNP.FolderViewControl.FOVTreeNode
        tNode = fExisTree.GetChild(True)
        While Not tNode Is Nothing

            If tNode IsNot Nothing Then
                ReDim Preserve strTables(iCount)

                strTables(iCount) = tNode.DisplayName

            End If
            tNode = tNode.NextSibling
            iCount = iCount + 1
        End While

        Dim NodeName As String
        Dim strNames() As String
        Dim strError As String
        NodeName = fExisTree.UserData

        ' Starts the query, after which the loop pumps window messages until the session reports
        ' it is done. getNodeList is read only after that, so reading it earlier could return an
        ' incomplete list.
        gExchSession.GetChildNodes(NodeName, strExchPath)

        While gExchSession.isProcessRunning

            Application.DoEvents()
        End While

        strNames = gExchSession.getNodeList

        For j = 0 To UBound(strNames)
            ' The session reports failures as these two strings inside the name list, so they are
            ' shown as nodes rather than raised as errors.
            If strNames(j) = "No Objects Found" Or strNames(j) = "Error in Opening Object" Then
                clog.WriteLog(DateTime.Now.ToString, QuadaVio.clsProperty.ProductVersion, "ExchServer : LoadExchTables : " & "Error in Opening Object" & " " & gExchSession.sessionerror.ToString)

                Dim blnExist As Boolean = False
                If strTables.Length > 0 Then
                    For Each strNode As String In strTables
                        If strNode = strNames(j) Then
                            blnExist = True
                        End If
                    Next
                End If
                If blnExist = False Then
                    ' Error nodes get the Exchange Error icon and no UserData, so they do not
                    ' carry the category name on to later expansions.
                    iIcon = GetPluginIconIndex("Exchange Error", fv, "")
                    tmpFVNode = fv.AddCustomNode(fExisTree, LogicNP.FolderViewControl.NodeAddRelationTypes.LastChild, strNames(j), iIcon, iIcon)
                End If

                If gExchSession.sessionerror <> "" Then
                    clog.WriteLog(DateTime.Now.ToString, QuadaVio.clsProperty.ProductVersion, "ExchServer : LoadExchTables : " & gExchSession.sessionerror.ToString)

                End If

                If strNames(j) = "Error in Opening Object" Then
                    Dim strMoreInfo As String
                    Dim strPermissionError As String
                    Dim iReply As String

                    strMoreInfo = "Not Enough Permission to access this Object " & vbCrLf & "Click YES for more information on this error."

                    iReply = MessageBox.Show(strMoreInfo, "Exchange Permission Issue", MessageBoxButtons.YesNo, MessageBoxIcon.Information)

                    If iReply = vbYes Then
                        ' From here on, any error in the rest of this call is ignored instead of
                        ' reaching Errorhandler, so a failed help launch does not end the loop.
                        On Error Resume Next
                        If gIsServiceMode = "True" Then
                            MessageBox.Show("Help cannot be displayed in Service Mode." & vbNewLine & "Please view Help at the Start Menu Program Group.", "Help", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            ' The help file is expected beside the executable; AppendBS presumably
                            ' ensures a trailing separator before the file name.
                            strPermissionError = AppendBS(Application.StartupPath) & "exchange.chm"
                            Process.Start(strPermissionError)
                        End If
                    End If

                End If

            Else
                ' Uses the shared ExcludedItems, not the value read into tmpExcludedItems above,
                ' so exclusions depend on LoadExchangeParams having run.
                If (((Not chkExchExclude(ExcludedItems, strNames(j))))) Then

                    ' insert into FV Only If it Doesnt exist
                    Dim blnExist As Boolean = False
                    If strTables.Length > 0 Then
                        For Each strNode As String In strTables
                            If strNode = strNames(j) Then
                                blnExist = True
                            End If
                        Next
                    End If
                    If blnExist = False Then
                        iIcon = GetPluginIconIndex(NodeName, fv, "")
                        fTempNode = fv.AddCustomNode(fExisTree, LogicNP.FolderViewControl.NodeAddRelationTypes.LastChild, strNames(j), iIcon, iIcon)
                        ' The child inherits the category name, so expanding it later passes the
                        ' same NodeName to the session and uses the same icon.
                        fTempNode.UserData = fExisTree.UserData
                        iIcon = GetPluginIconIndex(NodeName, fv, "")
                    End If
                End If
            End If
        Next j

        fv.Cursor = Cursors.Default
        fv.Enabled = True

        ' Expanding happens only on success. The error path re-enables the view but leaves the
        ' node's expanded state as it was.
        fExisTree.Expanded() = True

        Exit Sub
Errorhandler:

        fv.Cursor = Cursors.Default
        fv.Enabled = True
        MsgBox(Err.Number & " " & Err.Description & " " & gExchSession.sessionerror, MsgBoxStyle.Critical, "LoadExchTables")

    End Sub

#End Region

#Region "LoadExch2010Tables"

    ''' <summary>
    ''' Follows the same merge steps as loadExchTables, but gets mailbox names with a single
    ''' blocking call instead of polling a running process. It writes debug log lines for the
    ''' request, the count and each name. An error result is only logged, with no permission prompt.
    ''' </summary>
    Public Shared Sub loadExch2010Tables(ByVal fExisTree As LogicNP.FolderViewControl.FOVTreeNode, ByVal fv As LogicNP.FolderViewControl.FolderView, ByVal strExchPath As String)
        On Error GoTo Errorhandler
        Dim fTempNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim strTables() As String
        ReDim strTables(0)
        Dim iCount As Integer = 0
        Dim j As Integer
        Dim x As Integer
        Dim iIcon As Short
        Dim tmpFVNode As LogicNP.FolderViewControl.FOVTreeNode
        Dim strResponse As String

        fv.Cursor = Cursors.WaitCursor
        fv.Enabled = False

        Dim tmpExcludedItems As String = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "ExcludeItems")
        fv.Cursor = Cursors.WaitCursor

        Dim i As Integer
        Dim ClearNodeID As Long = fExisTree.ID
        Dim tNode As LogicNP.FolderViewControl.FOVTreeNode
        tNode = fExisTree.GetChild(True)
        While Not tNode Is Nothing

            If tNode IsNot Nothing Then
                ReDim Preserve strTables(iCount)

                strTables(iCount) = tNode.DisplayName

            End If
            tNode = tNode.NextSibling
            iCount = iCount + 1
        End While

        Dim NodeName As String
        Dim strNames() As String
        Dim strError As String
        NodeName = fExisTree.UserData

        clog.WriteLog(DateTime.Now.ToString, QuadaVio.clsProperty.ProductVersion, "[DEBUG] ExchObj = " & NodeName & " strExchPath = " & strExchPath)

        strNames = gExch2010Session.getmailboxes(NodeName, strExchPath)

        ' UBound plus one gives the number of names; for example, a three-element array has UBound
        ' 2 and logs 3.
        clog.WriteLog(DateTime.Now.ToString, QuadaVio.clsProperty.ProductVersion, "[DEBUG] Total Mailboxes returned: " & UBound(strNames) + 1)

        For j = 0 To UBound(strNames)
            clog.WriteLog(DateTime.Now.ToString, QuadaVio.clsProperty.ProductVersion, "[DEBUG] Mailbox: " & strNames(j))
            If strNames(j) = "No Objects Found" Or strNames(j) = "Error in Opening Object" Then

                Dim blnExist As Boolean = False
                If strTables.Length > 0 Then
                    For Each strNode As String In strTables
                        If strNode = strNames(j) Then
                            blnExist = True
                        End If
                    Next
                End If
                If blnExist = False Then
                    iIcon = GetPluginIconIndex("Exchange Error", fv, "")
                    tmpFVNode = fv.AddCustomNode(fExisTree, LogicNP.FolderViewControl.NodeAddRelationTypes.LastChild, strNames(j), iIcon, iIcon)
                End If

                ' Messages holds the session's text about the failure and is logged only when
                ' non-empty.
                If gExch2010Session.Messages <> "" Then
                    clog.WriteLog(DateTime.Now.ToString, QuadaVio.clsProperty.ProductVersion, "ExchServer : LoadExch2010Tables : " & gExch2010Session.Messages.ToString)

                End If

                If strNames(j) = "Error in Opening Object" Then
                    clog.WriteLog(DateTime.Now.ToString, QuadaVio.clsProperty.ProductVersion, "ExchServer : LoadExch2010Tables : " & gExch2010Session.Messages.ToString)
                End If


            Else

                If (((Not chkExchExclude(ExcludedItems, strNames(j))))) Then

                    ' insert into FV Only If it Doesnt exist
                    Dim blnExist As Boolean = False
                    If strTables.Length > 0 Then
                        For Each strNode As String In strTables
                            If strNode = strNames(j) Then
                                blnExist = True
                            End If
                        Next
                    End If
                    If blnExist = False Then
                        iIcon = GetPluginIconIndex(NodeName, fv, "")
                        fTempNode = fv.AddCustomNode(fExisTree, LogicNP.FolderViewControl.NodeAddRelationTypes.LastChild, strNames(j), iIcon, iIcon)
                        fTempNode.UserData = fExisTree.UserData
                        iIcon = GetPluginIconIndex(NodeName, fv, "")
                    End If
                End If

            End If
        Next j

        fv.Cursor = Cursors.Default
        fv.Enabled = True

        fExisTree.Expanded() = True

        Exit Sub
Errorhandler:

        fv.Cursor = Cursors.Default
        fv.Enabled = True
        MsgBox(Err.Number & " " & Err.Description & " " & gExch2010Session.Messages, MsgBoxStyle.Critical, "LoadExch2010Tables")

    End Sub

#End Region

    ''' <summary>
    ''' Splits strItems on colons and reports whether any piece equals strName exactly. For example,
    ''' "Sales:HR" with "HR" splits into Sales and HR, and the match at index 1 returns True. With
    ''' no match the loop ends and the function returns the Boolean default, False.
    ''' </summary>
    Public Shared Function chkExchExclude(ByVal strItems As String, ByVal strName As String) As Boolean

        Dim arrKeyword() As String
        Dim t As Integer

        arrKeyword = Split(strItems, ":")

        For t = 0 To UBound(arrKeyword)
            If arrKeyword(t) = strName Then
                Return (True)
            End If

        Next

    End Function
End Class
