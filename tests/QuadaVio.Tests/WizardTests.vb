Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

Public Class WizardTests
    ''' <summary>Clicks a label or panel of the wizard, as a user would.</summary>
    Private Shared Sub Click(ByVal c As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>Opens the wizard from the main window and waits until it has loaded.</summary>
    Private Shared Function OpenWizard(ByVal client As Global.QuadaVio.frmClient) As Global.QuadaVio.frmBackup
        client.btnBackupSet.PerformClick()
        Dim b = Global.QuadaVio.My.MyProject.Forms.frmBackup
        Dim until As DateTime = DateTime.Now.AddSeconds(30)
        Using w As New DialogWatcher(Sub(f) f.Close())
            Do
                ProgramFolder.Pump(200)
            Loop Until (b.folderView.GetFirstNode() IsNot Nothing AndAlso Not b.prgLoading.Visible) OrElse DateTime.Now > until
            ProgramFolder.Pump(500)
        End Using
        Return b
    End Function

    <Fact>
    Public Sub WizardCreatesASetWithItsFolderAndScheduledTask()
        Dim source As String = Path.Combine(Path.GetTempPath(), "qv-src-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(source)
        File.WriteAllText(Path.Combine(source, "a.txt"), "a")
        Dim name As String = "Wizard " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim client = StartClient()
        Dim b = OpenWizard(client)
        Using w As New DialogWatcher()
            b.rbCreateBackupSet.Checked = True
            b.txtBSName.Text = name
            Click(b.lblNext)
            Assert.NotNull(b.folderView.SelectNode(source, True))
            b.btnInclude.PerformClick()
            Click(b.lblNext)
            b.rbDaily.Checked = True
            b.ddlStartTime.Text = "21:30"
            b.ddlAttemptWindow.SelectedItem = "Unlimited"
            b.chkSystem.Checked = True
            Assert.True(b.pnlFinish.Enabled)
            Click(b.lblFinish)
            ProgramFolder.Pump(500)
            Assert.Equal({"Save Set: Backup Set:" & name & " Saved Successfully"}, w.Messages)
        End Using
        Dim id As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name))
        Assert.Equal(0, CInt(Sql.Scalar("SELECT Frequency FROM Schedule WHERE SetNameID = @p0", id)))
        Assert.Equal(2, CInt(Sql.Scalar("SELECT [Status] FROM BackupSet WHERE SetNameID = @p0 AND FilePath = @p1 AND [FileName] = @p2",
                                        id, Path.GetDirectoryName(source), Path.GetFileName(source))))
        Dim task As String = File.ReadAllText(Path.Combine(TaskFolder, "rb-" & name & ".task"))
        Assert.Contains("Application=" & AppFolder & "\rbclient.exe", task)
        Assert.Contains("Parameters=run " & name, task)
        Assert.Contains("Trigger=21:30 freq=0 ", task)
        Assert.True(client.Visible)
    End Sub

    <Fact>
    Public Sub WizardRenamesAndDeletesASet()
        Dim name As String = NewSet("Rename")
        NewSet("Other")
        Dim newName As String = name & " new"
        Dim client = StartClient()
        Dim b = OpenWizard(client)
        b.rbEditBackupSet.Checked = True
        b.cmbBSName.SelectedIndex = b.cmbBSName.FindStringExact(name)
        ProgramFolder.Pump(1000)
        Using w As New DialogWatcher(Sub(f)
                                         Dim d = CType(f, Global.QuadaVio.QuadaVio.frmEditSetName)
                                         d.txtSetName.Text = "VMware"
                                         d.btnApply.PerformClick()
                                         d.txtSetName.Text = newName
                                         d.btnApply.PerformClick()
                                     End Sub)
            b.btnRename.PerformClick()
            Assert.Equal({"Backup Set: Reserved Backup Set Name", "Information: Backupset Renamed Successfully"}, w.Messages)
        End Using
        Dim id As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", newName))
        b.cmbBSName.SelectedIndex = b.cmbBSName.FindStringExact(newName)
        ProgramFolder.Pump(1000)
        Using w As New DialogWatcher() With {.Answer = DialogResult.Yes}
            b.btnBSDelete.PerformClick()
            Assert.Equal(2, w.Messages.Count)
            Assert.StartsWith("Backup Set: Are you sure you want to delete this backup set - " & newName & " ?", w.Messages(0))
            Assert.Equal("Backup Set: Backup Set - " & newName & " deleted", w.Messages(1))
        End Using
        Assert.Equal(0, CInt(Sql.Scalar("SELECT COUNT(*) FROM SetNames WHERE ID = @p0", id)))
        b.Close()
    End Sub

    <Fact>
    Public Sub WizardCopiesASetToDiskThroughTheClient()
        Dim name As String = NewSet("CopyToDisk")
        Dim target As String = Path.Combine(Path.GetTempPath(), "qv-c2d")
        Settings.SetValue("C2DPath", target)
        Dim client = StartClient()
        Dim b = OpenWizard(client)
        Try
            Using w As New DialogWatcher() With {.Answer = DialogResult.Yes}
                b.rbEditBackupSet.Checked = True
                b.cmbBSName.SelectedIndex = b.cmbBSName.FindStringExact(name)
                ProgramFolder.Pump(1000)
                w.Messages.Clear()
                b.btnCopyToDisk.PerformClick()
                Assert.StartsWith("Copy-to-Disk: The Path you have choosen for the local backup is:: " & target, w.Messages.Single())
            End Using
            Assert.Equal("runc2d$$" & name & "$$" & target, RbclientArguments())
        Finally
            Settings.DeleteValue("C2DPath")
            b.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AdvancedSetOptionsNeedTheOverridePasswordAndAreSaved()
        Sql.Execute("UPDATE Preferences SET OverridePW = @p0", Global.QuadaVio.DESBytesNew.EncryptStringNew("adv-pw"))
        Dim name As String = "Advanced " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim client = StartClient()
        Dim b = OpenWizard(client)
        Using w As New DialogWatcher(Sub(f)
                                         If TypeOf f Is Global.QuadaVio.frmLogin Then
                                             Dim login = CType(f, Global.QuadaVio.frmLogin)
                                             login.txtPassword.Text = "adv-pw"
                                             login.btnOK.PerformClick()
                                         ElseIf TypeOf f Is Global.QuadaVio.QuadaVio.frmAdvanced Then
                                             Dim a = CType(f, Global.QuadaVio.QuadaVio.frmAdvanced)
                                             a.rbPurgeDays.Checked = True
                                             a.nudPurgeDays.Value = 45
                                             a.nudCompression.Value = 9
                                             a.btnOK.PerformClick()
                                         End If
                                     End Sub)
            b.rbCreateBackupSet.Checked = True
            b.txtBSName.Text = name
            Click(b.lblNext)
            Click(b.lblNext)
            b.rbOnDemand.Checked = True
            b.ddlStartTime.Text = "12:00"
            b.ddlAttemptWindow.SelectedItem = "Unlimited"
            b.btnSAdvanced.PerformClick()
            Click(b.lblFinish)
            ProgramFolder.Pump(500)
            Assert.Equal({"Save Set: Backup Set:" & name & " Saved Successfully"}, w.Messages)
        End Using
        Dim id As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name))
        Assert.Equal(45, CInt(Sql.Scalar("SELECT PurgeDays FROM Schedule WHERE SetNameID = @p0", id)))
        Assert.Equal(9, CInt(Sql.Scalar("SELECT CompLevel FROM Schedule WHERE SetNameID = @p0", id)))
    End Sub

    <Fact>
    Public Sub SqlServerPluginConnectsAndIsSavedWithTheSet()
        Registry.LocalMachine.CreateSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins").SetValue("SQLBackupAgent", "SQL Server")
        Settings.SetValue("OverrideSQL", "True")
        Dim name As String = "Sql " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim client = StartClient()
        File.WriteAllText(Path.Combine(AppFolder, "SQLBackupAgent.DLL"), "")
        Dim b = OpenWizard(client)
        Using w As New DialogWatcher(Sub(f)
                                         Dim login = CType(f, Global.QuadaVio.frmSQLServerLogin)
                                         login.cmbInstances.Text = Sql.DBServer
                                         login.cmbAuthentication.SelectedIndex = 1
                                         login.txtUsername.Text = TestSupport.SqlServerStandIn.DBUser
                                         login.txtPassword.Text = TestSupport.SqlServerStandIn.DBPass
                                         login.btnConnect.PerformClick()
                                     End Sub)
            b.rbCreateBackupSet.Checked = True
            b.txtBSName.Text = name
            Click(b.lblNext)
            b.folderView.SelectNode(b.folderView.GetFirstNode().Path, True)
            Dim node = b.folderView.SelectChild("SQL Server")
            Assert.NotNull(node)
            GetType(TreeView).GetMethod("OnNodeMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(b.folderView, {New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, 0, 0)})
            ' The stand-in holds no user database, so the server is chosen as a whole.
            Assert.Equal(Sql.DBServer, Global.QuadaVio.SQLConn.SQLInstanceName)
            b.folderView.SelectedNode = node
            b.btnInclude.PerformClick()
            Click(b.lblNext)
            b.rbOnDemand.Checked = True
            b.ddlStartTime.Text = "12:00"
            b.ddlAttemptWindow.SelectedItem = "Unlimited"
            Click(b.lblFinish)
            ProgramFolder.Pump(500)
            Assert.Equal({"Save Set: Backup Set:" & name & " Saved Successfully"}, w.Messages)
        End Using
        Dim id As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name))
        Assert.Equal(Sql.DBServer, Sql.Scalar("SELECT SQLInstance FROM SetNames WHERE ID = @p0", id))
        Assert.EndsWith("SQL Server", CStr(Sql.Scalar("SELECT [FileName] FROM BackupSet WHERE SetNameID = @p0 AND FilePath = 'ADDED_PLUGINS'", id)))
    End Sub

    <Fact>
    Public Sub SystemStateAndExchangePluginsAppearInTheTree()
        Dim plugins = Registry.LocalMachine.CreateSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins")
        plugins.SetValue("RDLL", "System State")
        plugins.SetValue("RBS ExchangeBackup", "Exchange Server")
        Settings.SetValue("OverrideExch", "True")
        Dim client = StartClient()
        File.WriteAllText(Path.Combine(AppFolder, "RDLL.DLL"), "")
        File.WriteAllText(Path.Combine(AppFolder, "RBS ExchangeBackup.DLL"), "")
        Dim b = OpenWizard(client)
        Try
            b.folderView.SelectNode(b.folderView.GetFirstNode().Path, True)
            Assert.NotNull(b.folderView.SelectChild("System State"))
            b.folderView.SelectNode(b.folderView.GetFirstNode().Path, True)
            Assert.NotNull(b.folderView.SelectChild("Exchange Server"))
        Finally
            plugins.DeleteValue("RDLL", False)
            plugins.DeleteValue("RBS ExchangeBackup", False)
            Settings.DeleteValue("OverrideExch", False)
            b.Close()
        End Try
    End Sub
End Class
