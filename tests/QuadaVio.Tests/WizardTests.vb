Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Drives the backup-set wizard through its own controls, then checks what it left in the catalogue
''' database, the registry, the settings and the scheduled-task files. Each test first sets up rows,
''' registry values or settings and starts the client. It then opens the wizard with OpenWizard and
''' steps through the pages by calling Click on the Next and Finish labels, letting the message loop
''' run between steps. Handlers passed to DialogWatcher answer the dialogs the wizard opens, and the
''' text the wizard reports is compared through the watcher's Messages. Most tests put back the
''' registry values, settings or module flags they changed, often in a Finally block, because the
''' program's state outlives a single test.
''' </summary>
Public Class WizardTests
    ''' <summary>Clicks a label or panel of the wizard, as a user would.</summary>
    Private Shared Sub Click(ByVal c As Control)
        ' Labels and panels have no PerformClick, so the protected Control.OnClick is invoked by
        ' reflection. It raises the Click event and runs the same handlers a mouse click would.
        ' This path does not look at the control's Enabled state.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>Opens the wizard from the main window and waits until it has loaded.</summary>
    Private Shared Function OpenWizard(ByVal client As Global.QuadaVio.frmClient) As Global.QuadaVio.frmBackup
        ' While the wizard loads, a control touched off the window's thread throws, as on Windows
        ' under a debugger, so that a loading step that does so stops the load and fails the test.
        Control.CheckForIllegalCrossThreadCalls = True
        client.btnBackupSet.PerformClick()
        ' The wizard is read back as the project's default instance of its form class. In VB that
        ' default instance is created anew once the previous one has been disposed, so each call
        ' after a Close works on a fresh wizard.
        Dim b = Global.QuadaVio.My.MyProject.Forms.frmBackup
        ' Loading counts as finished once the folder tree has a first node and the loading
        ' progress bar is hidden. If that never happens, the 30-second deadline ends the wait, and
        ' the later asserts fail instead of the test hanging.
        Dim until As DateTime = DateTime.Now.AddSeconds(30)
        ' Any form that opens while the wizard loads is closed at once, so a dialog shown at
        ' startup cannot block the wait loop.
        Using w As New DialogWatcher(Sub(f) f.Close())
            Do
                ProgramFolder.Pump(200)
            Loop Until (b.folderView.GetFirstNode() IsNot Nothing AndAlso Not b.prgLoading.Visible) OrElse DateTime.Now > until
            ' An extra half second lets the events queued at the end of the load run before the
            ' test touches any control.
            ProgramFolder.Pump(500)
        End Using
        ' Cross-thread checking is switched off again for the steps that follow, so only the load
        ' runs under it.
        Control.CheckForIllegalCrossThreadCalls = False
        Return b
    End Function

    ''' <summary>Clicks a node of the wizard's folder tree with the left button, as a user would.</summary>
    Private Shared Sub ClickNode(ByVal b As Global.QuadaVio.frmBackup, ByVal node As TreeNode)
        ' Setting SelectedNode does not raise NodeMouseClick, so the protected OnNodeMouseClick is
        ' invoked directly with a single left click at 0,0. Handlers that act on a click, such as
        ' the one that opens a plug-in's login dialog in the tests below, then run as they would
        ' for a user.
        GetType(TreeView).GetMethod("OnNodeMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(b.folderView, {New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, 0, 0)})
    End Sub

    ''' <summary>The plug-in's node under the tree's root, or Nothing.</summary>
    Private Shared Function PluginNode(ByVal b As Global.QuadaVio.frmBackup, ByVal name As String) As LogicNP.FolderViewControl.FOVTreeNode
        ' The root is selected first by its own path, and SelectChild then looks for the named
        ' child from that position.
        b.folderView.SelectNode(b.folderView.GetFirstNode().Path, True)
        Return b.folderView.SelectChild(name)
    End Function

    ''' <summary>A set's selection rows as the catalogue holds them.</summary>
    Private Shared Function SetRows(ByVal id As Integer) As String()
        ' Each row becomes one string, its four columns joined by a bar. For example, a type row
        ' for .jpg with Type 1 and Status 2 becomes HKEY_CLASSES_ROOT|.jpg|1|2. The fixed ORDER BY
        ' lets two snapshots of the same set be compared as arrays.
        Return Sql.Query("SELECT FilePath, FileExt, [Type], [Status] FROM BackupSet WHERE SetNameID = @p0 ORDER BY FilePath, FileExt", id).
            Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    ''' <summary>Opens a set in the wizard and goes to its schedule page.</summary>
    Private Shared Sub EditSchedule(ByVal b As Global.QuadaVio.frmBackup, ByVal name As String)
        ' Edit mode is chosen before the name is picked. The one-second pause gives the wizard
        ' time to load the chosen set's stored choices before the page changes.
        b.rbEditBackupSet.Checked = True
        b.cmbBSName.SelectedIndex = b.cmbBSName.FindStringExact(name)
        ProgramFolder.Pump(1000)
        ' The first Next leads to the folder page and the second to the schedule page, the same
        ' order a new set follows in the tests below.
        Click(b.lblNext)
        Click(b.lblNext)
    End Sub

    <Fact>
    Public Sub WizardCreatesASetWithItsFolderAndScheduledTask()
        ' The source folder gets eight hex digits of a new GUID in its name, so separate runs
        ' never share a folder.
        Dim source As String = Path.Combine(Path.GetTempPath(), "qv-src-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(source)
        File.WriteAllText(Path.Combine(source, "a.txt"), "a")
        ' Another set, with a folder and the Pictures file set, is showing when the new set is made.
        Dim other As String = NewSet("Photos")
        Dim otherId As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", other))
        ' The other set gets one folder row (Type 2) and three file-type rows (Type 1) under
        ' HKEY_CLASSES_ROOT, all with Status 2, written straight into the table.
        Sql.Execute("INSERT INTO BackupSet (SetNameID, FilePath, [FileName], FileExt, [Type], [Status]) VALUES (@p0, @p1, 'Pictures', '', 2, 2)", otherId, Path.GetTempPath())
        For Each ext In {".jpg", ".png", ".gif"}
            Sql.Execute("INSERT INTO BackupSet (SetNameID, FilePath, [FileName], FileExt, [Type], [Status]) VALUES (@p0, 'HKEY_CLASSES_ROOT', @p1, @p1, 1, 2)", otherId, ext)
        Next
        ' This snapshot is compared again after the new set is saved, to show that making a set
        ' while another was loaded left that set's rows unchanged.
        Dim otherRows As String() = SetRows(otherId)
        Dim name As String = "Wizard " & Guid.NewGuid().ToString("N").Substring(0, 6)
        ' A set's scheduled task is looked for as a file named rb-, then the set name, then .task,
        ' inside the task folder.
        Dim taskFile As String = Path.Combine(TaskFolder, "rb-" & name & ".task")
        Dim client = StartClient()
        Dim b = OpenWizard(client)
        Using w As New DialogWatcher()
            ' Loading the other set first means the wizard still holds its selections when create
            ' mode is chosen below.
            b.rbEditBackupSet.Checked = True
            b.cmbBSName.SelectedIndex = b.cmbBSName.FindStringExact(other)
            ProgramFolder.Pump(1000)
            Assert.Equal(other, b.cmbBSName.Text)
            b.rbCreateBackupSet.Checked = True
            b.txtBSName.Text = name
            Click(b.lblNext)
            ' SelectNode gives Nothing for a path missing from the tree, so this also proves the
            ' new folder is listed.
            Assert.NotNull(b.folderView.SelectNode(source, True))
            b.btnInclude.PerformClick()
            Click(b.lblNext)
            b.rbDifferential.Checked = True
            b.rbDaily.Checked = True
            b.ddlStartTime.Text = "21:30"
            b.chkSystem.Checked = True
            ' Click ignores whether the label is enabled, so the Finish panel is checked first;
            ' the test fails if a user could not finish here.
            Assert.True(b.pnlFinish.Enabled)
            Click(b.lblFinish)
            ProgramFolder.Pump(500)
            ' Exactly one message, the save confirmation, is expected; any other dialog makes this
            ' comparison fail.
            Assert.Equal({"Save Set: Backup Set:" & name & " Saved Successfully"}, w.Messages)
        End Using
        Assert.Equal(otherRows, SetRows(otherId))
        Dim id As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name))
        ' The default attempt window, 6 hours.
        Assert.Equal(6, CInt(Sql.Scalar("SELECT [Window] FROM Schedule WHERE SetNameID = @p0 AND Frequency = 0", id)))
        ' The folder is stored as its parent directory in FilePath and its own name in FileName,
        ' with Status 2 after being included.
        Assert.Equal(2, CInt(Sql.Scalar("SELECT [Status] FROM BackupSet WHERE SetNameID = @p0 AND FilePath = @p1 AND [FileName] = @p2",
                                        id, Path.GetDirectoryName(source), Path.GetFileName(source))))
        Dim task As String = File.ReadAllText(taskFile)
        ' The task file names the client executable in the program folder, runs it with the set
        ' name, and has a 21:30 trigger with freq=0, matching Frequency 0 for the daily schedule
        ' in the Schedule table.
        Assert.Contains("Application=" & AppFolder & "\rbclient.exe", task)
        Assert.Contains("Parameters=run " & name, task)
        Assert.Contains("Trigger=21:30 freq=0 ", task)
        ' Saving through the wizard leaves the main window visible.
        Assert.True(client.Visible)

        ' Changed to weekly on Mondays: the set shows its time and backup type as saved.
        b = OpenWizard(client)
        Using w As New DialogWatcher()
            EditSchedule(b, name)
            ' The time and the differential choice from the first save are read back when the set
            ' is reopened, before anything is changed.
            Assert.Equal("21:30", b.ddlStartTime.Text)
            Assert.True(b.rbDifferential.Checked)
            ' Weekly on Monday only is stored as Frequency 1 with Mon set to 1. The trigger line
            ' gets a seven-character days mask with Monday in the second place: 0100000.
            b.rbWeekly.Checked = True
            b.chkMonday.Checked = True
            Click(b.lblFinish)
            ProgramFolder.Pump(500)
            ' A set that already exists is reported as updated, not saved.
            Assert.Equal({"Save Set: Backup Set:" & name & " Updated Successfully"}, w.Messages)
        End Using
        ' BUType 2 is what the differential choice stored, and it survives the change of
        ' frequency.
        Assert.Equal(2, CInt(Sql.Scalar("SELECT BUType FROM Schedule WHERE SetNameID = @p0 AND Frequency = 1 AND Mon = 1", id)))
        Assert.Contains("Trigger=21:30 freq=1 days=0100000 ", File.ReadAllText(taskFile))

        ' On demand removes the task.
        b = OpenWizard(client)
        Using w As New DialogWatcher()
            EditSchedule(b, name)
            ' On demand is stored as Frequency 4, and the set's task file is deleted, as the
            ' asserts below check.
            b.rbOnDemand.Checked = True
            Click(b.lblFinish)
            ProgramFolder.Pump(500)
        End Using
        Assert.Equal(4, CInt(Sql.Scalar("SELECT Frequency FROM Schedule WHERE SetNameID = @p0", id)))
        Assert.False(File.Exists(taskFile))
    End Sub

    <Fact>
    Public Sub WizardSavesANewSetUnderItsNameWithoutOuterSpaces()
        Dim source As String = Path.Combine(Path.GetTempPath(), "qv-trim-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(source)
        Dim name As String = "Spaced " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim client = StartClient()
        Dim b = OpenWizard(client)
        Using w As New DialogWatcher()
            b.rbCreateBackupSet.Checked = True
            ' The name is typed with one space at each end. Every lookup below uses the bare name,
            ' so the set row, the folder row, the schedule and the task file all have to carry the
            ' trimmed name.
            b.txtBSName.Text = " " & name & " "
            Click(b.lblNext)
            Assert.NotNull(b.folderView.SelectNode(source, True))
            b.btnInclude.PerformClick()
            Click(b.lblNext)
            b.rbDaily.Checked = True
            b.chkSystem.Checked = True
            Click(b.lblFinish)
            ProgramFolder.Pump(500)
        End Using
        ' The set, its folder and its schedule are all found under the name the task runs.
        Dim id As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name))
        ' Exactly one folder row exists for the source, found through the set's ID.
        Assert.Equal(1, CInt(Sql.Scalar("SELECT COUNT(*) FROM BackupSet WHERE SetNameID = @p0 AND [FileName] = @p1", id, Path.GetFileName(source))))
        Assert.Equal(0, CInt(Sql.Scalar("SELECT Frequency FROM Schedule WHERE SetNameID = @p0", id)))
        Assert.Contains("Parameters=run " & name, File.ReadAllText(Path.Combine(TaskFolder, "rb-" & name & ".task")))
    End Sub

    <Fact>
    Public Sub WildcardExclusionLeavesFilesWithoutAnExtensionInTheTree()
        Dim source As String = Path.Combine(Path.GetTempPath(), "qv-wild-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(source)
        ' One file has no extension and the other ends in .bak; the *.bak pattern has to hide only
        ' the second.
        File.WriteAllText(Path.Combine(source, "notes"), "n")
        File.WriteAllText(Path.Combine(source, "old.bak"), "o")
        Dim name As String = NewSet("Wildcard")
        Dim id As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name))
        ' A wildcard exclusion is a row whose FilePath is WILDCARDS and whose FileName holds the
        ' pattern. Only the set ID and these two columns are given.
        Sql.Execute("INSERT INTO BackupSet (SetNameID, FilePath, FileName) VALUES (@p0, 'WILDCARDS', '*.bak')", id)
        Dim client = StartClient()
        client.RefreshDB()
        Dim b = OpenWizard(client)
        Try
            b.rbEditBackupSet.Checked = True
            b.cmbBSName.SelectedIndex = b.cmbBSName.FindStringExact(name)
            ProgramFolder.Pump(1000)
            ' Nothing from SelectNode means the tree has no node for old.bak. The file notes has
            ' no extension for the pattern to match, so it stays listed.
            Assert.Null(b.folderView.SelectNode(Path.Combine(source, "old.bak"), True))
            Assert.NotNull(b.folderView.SelectNode(Path.Combine(source, "notes"), True))
        Finally
            ' Closing in Finally keeps a failed assert from leaving the wizard open for the next
            ' test.
            b.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ClearingAFileSetTypeDropsItsStatusAndIncludingItIncludesIt()
        ' Under HKEY_CLASSES_ROOT, .jpg points to a class whose default value is its description,
        ' giving the file-type list a described entry for the extension.
        Registry.ClassesRoot.CreateSubKey(".jpg").SetValue("", "jpegfile")
        Registry.ClassesRoot.CreateSubKey("jpegfile").SetValue("", "JPEG Image")
        Dim name As String = NewSet("Types")
        Dim id As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name))
        ' The set starts with .jpg included as a file type, in the same row shape as the type rows
        ' of the first test.
        Sql.Execute("INSERT INTO BackupSet (SetNameID, FilePath, [FileName], FileExt, [Type], [Status]) VALUES (@p0, 'HKEY_CLASSES_ROOT', '.jpg', '.jpg', 1, 2)", id)
        Dim client = StartClient()
        client.RefreshDB()
        Dim b = OpenWizard(client)
        Try
            b.rbEditBackupSet.Checked = True
            b.cmbBSName.SelectedIndex = b.cmbBSName.FindStringExact(name)
            ProgramFolder.Pump(1000)
            ' Auto-select shows a progress bar while the file-type list fills. The loop waits for
            ' the bar to hide, with a 30-second cap.
            Click(b.btnAutoSelect)
            Dim until As DateTime = DateTime.Now.AddSeconds(30)
            Do
                ProgramFolder.Pump(200)
            Loop Until Not b.prgFileTypes.Visible OrElse DateTime.Now > until
            Assert.Contains(".jpg", b.lblFTypeIncluded.Text)
            ' The list's second column holds the extension. Single fails the test if .jpg is
            ' missing from the list or appears twice.
            b.lvFileTypes.Items.Cast(Of ListViewItem)().Single(Function(i) i.SubItems(1).Text = ".jpg").Selected = True
            b.mnuFClear.PerformClick()
            Assert.DoesNotContain(".jpg", b.lblFTypeIncluded.Text)
            ' The item is selected again before Include, so the menu acts on .jpg whatever Clear
            ' did to the selection.
            b.lvFileTypes.Items.Cast(Of ListViewItem)().Single(Function(i) i.SubItems(1).Text = ".jpg").Selected = True
            b.mnuFInclude.PerformClick()
            Assert.Contains(".jpg", b.lblFTypeIncluded.Text)
        Finally
            b.Close()
        End Try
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
        ' The rename dialog is answered twice. The first name is refused as reserved and the
        ' dialog stays open, so the second Apply with the new name goes through.
        Using w As New DialogWatcher(Sub(f)
                                         Dim d = CType(f, Global.QuadaVio.QuadaVio.frmEditSetName)
                                         d.txtSetName.Text = "VMware"
                                         d.btnApply.PerformClick()
                                         d.txtSetName.Text = newName
                                         d.btnApply.PerformClick()
                                     End Sub)
            b.btnRename.PerformClick()
            ' Both the refusal and the success are reported, in that order.
            Assert.Equal({"Backup Set: Reserved Backup Set Name", "Information: Backupset Renamed Successfully"}, w.Messages)
        End Using
        ' The ID found under the new name is what the delete check at the end uses.
        Dim id As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", newName))
        b.cmbBSName.SelectedIndex = b.cmbBSName.FindStringExact(newName)
        ProgramFolder.Pump(1000)
        ' Yes answers the confirmation. Two messages follow: the question naming the set, then the
        ' report that it was deleted.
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
    Public Sub RunNowLockDisablesTheWizardsRunNowButton()
        ' ClientLocks is a 24-character flag string here. A single 1 in the ninth place is enough
        ' for the run-now button to be disabled when the wizard opens.
        Sql.Execute("UPDATE Preferences SET ClientLocks = '000000001000000000000000'")
        Dim client = StartClient()
        client.SetClientLockValue()
        Dim b = OpenWizard(client)
        Try
            Assert.False(b.btnRunNow.Enabled)
        Finally
            b.Close()
            ' The locks are cleared and both client calls are repeated, so later tests start with
            ' no lock applied.
            Sql.Execute("UPDATE Preferences SET ClientLocks = NULL")
            client.SetClientLockValue()
            client.SetClientLocks()
        End Try
    End Sub

    <Fact>
    Public Sub WizardCopiesASetToDiskThroughTheClient()
        Dim name As String = NewSet("CopyToDisk")
        ' A folder whose name holds spaces reaches the client whole, as one argument.
        Dim target As String = Path.Combine(Path.GetTempPath(), "qv  c2d")
        Settings.SetValue("C2DPath", target)
        Dim client = StartClient()
        ' The program reads its settings when it starts; it may have started in an earlier test.
        Global.QuadaVio.QuadaVio.clsProperty.Load()
        Dim b = OpenWizard(client)
        Try
            Using w As New DialogWatcher() With {.Answer = DialogResult.Yes}
                b.rbEditBackupSet.Checked = True
                b.cmbBSName.SelectedIndex = b.cmbBSName.FindStringExact(name)
                ProgramFolder.Pump(1000)
                ' Messages from selecting the set are dropped, so Single below sees only the
                ' copy-to-disk prompt, which the watcher answers with Yes.
                w.Messages.Clear()
                b.btnCopyToDisk.PerformClick()
                Assert.StartsWith("Copy-to-Disk: The Path you have choosen for the local backup is:: " & target, w.Messages.Single())
            End Using
            ' The client gets one argument string with fields separated by $$: runc2d, the set
            ' name, then the target path with both spaces kept.
            Assert.Equal("runc2d$$" & name & "$$" & target, RbclientArguments())
        Finally
            ' The setting is removed so that later tests do not inherit the copy-to-disk path.
            Settings.DeleteValue("C2DPath")
            b.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AdvancedSetOptionsNeedTheOverridePasswordAndAreSaved()
        ' The override password is stored encrypted the same way the program stores it, so the
        ' login dialog accepts adv-pw.
        Sql.Execute("UPDATE Preferences SET OverridePW = @p0", Global.QuadaVio.DESBytesNew.EncryptStringNew("adv-pw"))
        Dim name As String = "Advanced " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim client = StartClient()
        Dim b = OpenWizard(client)
        ' The advanced options open only after the login accepts the override password. The
        ' handler tells the two forms apart by type and fills each one in turn.
        Using w As New DialogWatcher(Sub(f)
                                         If TypeOf f Is Global.QuadaVio.frmLogin Then
                                             Dim login = CType(f, Global.QuadaVio.frmLogin)
                                             login.txtPassword.Text = "adv-pw"
                                             login.btnOK.PerformClick()
                                         ElseIf TypeOf f Is Global.QuadaVio.QuadaVio.frmAdvanced Then
                                             Dim a = CType(f, Global.QuadaVio.QuadaVio.frmAdvanced)
                                             a.rbPurgeSets.Checked = True
                                             ' Purging by set count is chosen with 5 sets kept,
                                             ' and compression is set to 9.
                                             a.nudPurgeSets.Value = 5
                                             a.nudCompression.Value = 9
                                             a.btnOK.PerformClick()
                                         End If
                                     End Sub)
            b.rbCreateBackupSet.Checked = True
            b.txtBSName.Text = name
            Click(b.lblNext)
            ' The two Next clicks pass the folder page without choosing anything, so the set is
            ' saved with its schedule and options only.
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
        ' Keep 5 sets: no purge days, which the wizard would read back as purge-by-days.
        Assert.Equal(5, CInt(Sql.Scalar("SELECT SetsOnServer FROM Schedule WHERE SetNameID = @p0 AND PurgeDays = 0", id)))
        Assert.Equal(9, CInt(Sql.Scalar("SELECT CompLevel FROM Schedule WHERE SetNameID = @p0", id)))
    End Sub

    <Fact>
    Public Sub SqlServerPluginConnectsAndIsSavedWithTheSet()
        Registry.LocalMachine.CreateSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins").SetValue("SQLBackupAgent", "SQL Server")
        Settings.SetValue("OverrideSQL", "True")
        Dim name As String = "Sql " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim client = StartClient()
        ' The plug-in is found with only what the build put beside the program.
        Settings.SetValue("ApplicationFolder", AppDomain.CurrentDomain.BaseDirectory)
        Global.QuadaVio.QuadaVio.clsProperty.Load()
        Dim b = OpenWizard(client)
        ' The program folder is put back and reloaded as soon as the wizard has loaded, so only
        ' the plug-in lookup uses the build folder.
        Settings.SetValue("ApplicationFolder", AppFolder)
        Global.QuadaVio.QuadaVio.clsProperty.Load()
        ' The login dialog opens when the node is clicked. It is filled with the test database
        ' server and account, uses the second authentication choice, and connects.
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
            Dim node = PluginNode(b, "SQL Server")
            Assert.NotNull(node)
            ClickNode(b, node)
            ' The stand-in holds no user database, so the server is chosen as a whole.
            Assert.Equal(Sql.DBServer, Global.QuadaVio.SQLConn.SQLInstanceName)
            ' The node is made the selected node before Include, so that the plug-in itself is
            ' what gets added to the set.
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
        ' The instance name is saved on the set's own row. The plug-in is saved as a BackupSet row
        ' with FilePath ADDED_PLUGINS whose FileName ends with the plug-in's display name.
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
        ' The DLL files are written empty; this test shows that their presence in the program
        ' folder is enough for both nodes to appear.
        File.WriteAllText(Path.Combine(AppFolder, "RDLL.DLL"), "")
        File.WriteAllText(Path.Combine(AppFolder, "RBS ExchangeBackup.DLL"), "")
        Dim b = OpenWizard(client)
        Try
            Assert.NotNull(PluginNode(b, "System State"))
            Assert.NotNull(PluginNode(b, "Exchange Server"))
        Finally
            ' The plug-in values and the setting are removed so later tests see neither node.
            plugins.DeleteValue("RDLL", False)
            plugins.DeleteValue("RBS ExchangeBackup", False)
            Settings.DeleteValue("OverrideExch", False)
            b.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SharePointPluginAddsASiteAndKeepsTheAdminLogin()
        Dim location As String = Path.Combine(Path.GetTempPath(), "qv-sp-" & Guid.NewGuid().ToString("N").Substring(0, 6))
        ' The site location has a BIN folder, and the shared-tools key points to it. CustomSites
        ' starts empty, so the plug-in has no site to list yet.
        Directory.CreateDirectory(Path.Combine(location, "BIN"))
        Dim wss = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Shared Tools\Web Server Extensions\6.0")
        wss.SetValue("SharePoint", "Installed")
        wss.SetValue("Location", location)
        Dim plugins = Registry.LocalMachine.CreateSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins")
        plugins.SetValue("SharePointBackup", "SharePoint")
        Const spKey As String = "SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\SharePoint"
        Registry.LocalMachine.CreateSubKey(spKey).SetValue("CustomSites", "")
        Dim b = OpenWizard(StartClient())
        Try
            b.rbCreateBackupSet.Checked = True
            b.txtBSName.Text = "SharePoint " & Guid.NewGuid().ToString("N").Substring(0, 6)
            Click(b.lblNext)
            Dim node = PluginNode(b, "SharePoint")
            Assert.NotNull(node)
            ' WSS 2 with no site yet: a click asks for the site's address.
            Using w As New DialogWatcher(Sub(f)
                                             ' The address dialog holds one text box; Single fails
                                             ' the test if there is none or more than one. Its
                                             ' accept button confirms the address.
                                             f.Controls.OfType(Of TextBox)().Single().Text = "http://spserver.test"
                                             f.AcceptButton.PerformClick()
                                         End Sub)
                ClickNode(b, node)
            End Using
            ' The entered address becomes the node's first child, with Site Collections as its
            ' user data, and is written back to CustomSites in the registry.
            Dim site = node.GetChild(True)
            Assert.Equal("http://spserver.test", site.DisplayName)
            Assert.Equal("Site Collections", site.UserData)
            Assert.Equal("http://spserver.test", Registry.LocalMachine.OpenSubKey(spKey).GetValue("CustomSites"))
            ' The node's menu: Admin keeps the account that runs the SharePoint backup.
            Using w As New DialogWatcher(Sub(f)
                                             Dim login = CType(f, Global.QuadaVio.frmSharePointLogin)
                                             login.chkUseLoggedAccount.Checked = False
                                             login.txtUsername.Text = "spadmin"
                                             login.txtPassword.Text = "sp-pw"
                                             login.txtDomain.Text = "CORP"
                                             login.btnSave.PerformClick()
                                         End Sub)
                b.folderView.SelectMenuItem(node, "Admin")
            End Using
            ' The user name entered under Admin is not stored as plain text in the Username value.
            Assert.NotEqual("spadmin", Registry.LocalMachine.OpenSubKey(spKey).GetValue("Username"))
            Dim shown As String = Nothing
            ' Opening Admin again and cancelling shows what was kept: all three fields and the
            ' cleared logged-account box come back as they were entered.
            Using w As New DialogWatcher(Sub(f)
                                             Dim login = CType(f, Global.QuadaVio.frmSharePointLogin)
                                             shown = login.txtUsername.Text & " " & login.txtPassword.Text & " " & login.txtDomain.Text & " " & login.chkUseLoggedAccount.Checked
                                             login.btnCancel.PerformClick()
                                         End Sub)
                b.folderView.SelectMenuItem(node, "Admin")
            End Using
            Assert.Equal("spadmin sp-pw CORP False", shown)
        Finally
            plugins.DeleteValue("SharePointBackup", False)
            wss.DeleteValue("SharePoint", False)
            b.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Exchange2010LoginShowsTheServersAnswerAndKeepsNothing()
        ' A Services value under the v14 setup key is set before the client starts. The assert
        ' below checks that bExch2010 is true once the wizard has loaded.
        Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\ExchangeServer\v14\Setup").SetValue("Services", "C:\Exchange\Bin")
        Dim plugins = Registry.LocalMachine.CreateSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins")
        plugins.SetValue("RBS ExchangeBackup", "Exchange Server")
        Const exchKey As String = "SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server"
        ' Any saved server name is removed first, so the final check proves that the failed
        ' connect saved none.
        Registry.LocalMachine.CreateSubKey(exchKey).DeleteValue("ServerName", False)
        Dim client = StartClient()
        File.WriteAllText(Path.Combine(AppFolder, "RBS ExchangeBackup.DLL"), "")
        Dim b = OpenWizard(client)
        Try
            Assert.True(Global.QuadaVio.modRBackup.bExch2010)
            b.rbCreateBackupSet.Checked = True
            b.txtBSName.Text = "Exchange " & Guid.NewGuid().ToString("N").Substring(0, 6)
            Click(b.lblNext)
            Dim node = PluginNode(b, "Exchange Server")
            Dim stayedOpen As Boolean
            Using w As New DialogWatcher(Sub(f)
                                             Dim login = CType(f, Global.QuadaVio.frmExch2010Login)
                                             login.txtServerName.Text = "exch.test"
                                             login.txtUsername.Text = "CORP\exadmin"
                                             login.txtPassword.Text = "ex-pw"
                                             login.btnConnect.PerformClick()
                                             ' The form stays open after a failed connection, for another try.
                                             stayedOpen = login.Visible
                                             login.btnCancel.PerformClick()
                                         End Sub)
                ' The connect item of the node's menu opens the login dialog. Connecting to
                ' exch.test fails, and the handler records whether the dialog stayed open before
                ' cancelling it.
                b.folderView.SelectMenuItem(node, "Connect Exchange Server")
                ' The session's reason for finding no server is shown.
                Assert.EndsWith(": Error: " & Global.QuadaVio.gExch2010Session.Messages(), w.Messages.Single())
            End Using
            Assert.True(stayedOpen)
            Assert.Null(node.GetChild(True))
            ' The exch2010 flag is written to the plug-in's key, but no server name is.
            Assert.Equal("True", Registry.LocalMachine.OpenSubKey(exchKey).GetValue("exch2010"))
            Assert.Null(Registry.LocalMachine.OpenSubKey(exchKey).GetValue("ServerName"))
        Finally
            plugins.DeleteValue("RBS ExchangeBackup", False)
            Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\ExchangeServer\v14\Setup", True).DeleteValue("Services", False)
            ' bExch2010 is a module-level flag and would carry over into later tests if it were
            ' not reset.
            Global.QuadaVio.modRBackup.bExch2010 = False
            b.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ActiveDirectoryAndVssWriterNodesFollowTheirChecks()
        Dim plugins = Registry.LocalMachine.CreateSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins")
        plugins.SetValue("ADDLL", "Active Directory")
        plugins.SetValue("VssLibrary", "Exchange Server(VSS)")
        Const vssKey As String = "SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server(VSS)"
        Const writer As String = "{76fe1ac4-15f7-4bcd-987e-8e1acb462fb7}"
        Dim vss = Registry.LocalMachine.CreateSubKey(vssKey)
        ' WriterAvailable is removed so that the first load finds no record of an earlier writer.
        vss.DeleteValue("WriterAvailable", False)
        vss.SetValue("WriterId", writer)
        ' Both settings are true before the client starts. With them and the empty ADDLL.DLL in
        ' place, the directory node shows.
        Settings.SetValue("HasAD", "True")
        Settings.SetValue("ServerOS", "True")
        Dim client = StartClient()
        File.WriteAllText(Path.Combine(AppFolder, "ADDLL.DLL"), "")
        Dim b = OpenWizard(client)
        Try
            Assert.NotNull(PluginNode(b, "Active Directory"))
            ' This machine has no VSS writers, so the writer's node is left out.
            Assert.Null(PluginNode(b, "Exchange Server-Database Level"))
            ' The wizard is closed so that the next OpenWizard builds a fresh one, which reads the
            ' changed registry value.
            b.Close()
            ' A writer once found stays available.
            Registry.LocalMachine.OpenSubKey(vssKey, True).SetValue("WriterAvailable", "True")
            b = OpenWizard(client)
            ' The writer's node is looked up by a name different from the plug-in's registry
            ' value. Once the node shows, ExchWriterId holds the WriterId stored under the
            ' plug-in's key.
            Assert.NotNull(PluginNode(b, "Exchange Server-Database Level"))
            Assert.Equal(writer, Global.QuadaVio.QuadaVio.clsProperty.ExchWriterId)
        Finally
            plugins.DeleteValue("ADDLL", False)
            plugins.DeleteValue("VssLibrary", False)
            Settings.DeleteValue("HasAD", False)
            Settings.DeleteValue("ServerOS", False)
            b.Close()
        End Try
    End Sub
End Class
