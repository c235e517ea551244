Partial Public Class frmBackup

    ''' <summary>The images of the file-type lists: 0 not chosen, 1 chosen.</summary>
    Public Enum bitMap
        nochk = 0
        chk = 1
    End Enum

    ''' <summary>Left-pads a value to a fixed length with the first character of strToPad ("7" to "007").</summary>
    Function padstr(ByVal strValue As String, ByVal strToPad As String,
                    ByVal FixLen As Integer, ByVal HexTxt As Boolean) As String
        If Len(strValue) < FixLen Then
            padstr = strValue.PadLeft(FixLen, CChar(strToPad))
        Else
            padstr = strValue
        End If
    End Function

    ''' <summary>
    ''' Makes "My Computer" with the drives the root of the folder tree, remembers the root for
    ''' the selections that are loaded later, selects it, so that its drives are listed, and adds
    ''' the nodes of the plug-ins registered under the program's Plugins key.
    ''' </summary>
    Private Sub FolderViewSetup()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf FolderViewSetup))
            Exit Sub
        End If
        Me.folderView.SetSpecialFolderAsRoot(LogicNP.FolderViewControl.SpecialFolders.Drives)
        clsBackup.RootNode = folderView.GetFirstNode.ID
        Me.folderView.SelectNode(Me.folderView.GetFirstNode.Path, True)
        InitPlugIns()
        LoadPlugins()
    End Sub

    ''' <summary>
    ''' Carries out the item chosen from the tree's menu (folderView_PopupContextMenu) on the node
    ''' it was opened on, through the wizard's own buttons, plug-in logins and helpers.
    ''' </summary>
    Private Sub folderView_CustomContextMenuItemSelect(ByVal sender As Object, ByVal e As LogicNP.FolderViewControl.FolderViewCustomContextMenuItemSelectEventArgs) Handles folderView.CustomContextMenuItemSelect
        folderView.SelectedNode = e.Node
        Select Case e.Caption
            Case "Include" : btnInclude_Click(sender, e)
            Case "Exclude" : btnExclude_Click(sender, e)
            Case "Clear" : btnClear_Click(sender, e)
            Case "Remove from Backup" : btnClearAll_Click(sender, e)
            Case "Refresh Backup", "Backup Only when Edited"
                ArchivePath = e.Node.Path
                bArchive = (e.Caption = "Refresh Backup")
                ChangeAttributes()
            Case "Set Modified Date/Time"
                frmModifyDateSetting.lblSourcePath.Text = e.Node.Path
                frmModifyDateSetting.ShowDialog(Me)
            Case "Connect SQL Server"
                folderView_NodeClick(sender, e)
            Case "Edit SQL Connection"
                frmSQLServerLogin.ShowDialog(Me)
            Case "Connect Exchange Server", "Edit Exchange Parameters"
                ' A click connects only with the stored parameters; here they are typed in, and
                ' the click then loads the mailbox roots once connected.
                If bExch2010 Then frmExch2010Login.ShowDialog(Me) Else frmExchangeLogin.ShowDialog(Me)
                folderView_NodeClick(sender, e)
            Case "Disconnect"
                If e.Node.DisplayName = "SQL Server" Then
                    ClearSQLConnSettings()
                Else
                    gExchConnected = False
                    gExch2010Connected = False
                    ExchServer.IsNodeAdded = False
                End If
                While e.Node.GetChild(True) IsNot Nothing
                    e.Node.GetChild(True).Delete()
                End While
            Case "Add Site"
                SharePointPlugin.SpAskCustomSite("Please enter the SharePoint URL. " & vbNewLine & "for eg, http://spserver.example", "SharePoint", e.Node, folderView)
            Case "Admin"
                frmSharePointLogin.ShowDialog(Me)
        End Select
    End Sub
End Class
