Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

Public Class SettingsTests
    ''' <summary>
    ''' The override password that OpenUnlockedPreferences stores encrypted and then types into the
    ''' login dialog.
    ''' </summary>
    Private Const OverridePassword As String = "admin-pw"

    ''' <summary>Opens Preferences from the main window and unlocks it with the override password, as a user double-clicking the lock.</summary>
    Private Function OpenUnlockedPreferences(ByVal client As Global.QuadaVio.frmClient) As Global.QuadaVio.QuadaVio.frmSettings
        ' ClientLocks is cleared so that no lock left by an earlier test disables the main
        ' window's buttons.
        Sql.Execute("UPDATE Preferences SET OverridePW = @p0, ClientLocks = NULL", Global.QuadaVio.DESBytesNew.EncryptStringNew(OverridePassword))
        ' The limits an installed client keeps in its settings.
        For Each v In {"QueueLimit=100", "SubfolderLimit=100", "TimeOut=600", "StoreNameChars=20", "RetainLogs=30", "BitBackupFolderLimit=1000"}
            ' Each entry is "name=value" and is written as a string value.
            Settings.SetValue(v.Split("="c)(0), v.Split("="c)(1))
        Next
        ' Preferences opens as frmSettings; pumping lets it finish loading before it is used.
        client.btnSettings.PerformClick()
        ProgramFolder.Pump(200)
        Dim s = Global.QuadaVio.My.MyProject.Forms.frmSettings
        Using w As New DialogWatcher(Sub(f)
                                         Dim login = CType(f, Global.QuadaVio.frmLogin)
                                         login.txtPassword.Text = "wrong"
                                         login.btnOK.PerformClick()
                                         login.txtPassword.Text = OverridePassword
                                         login.btnOK.PerformClick()
                                     End Sub)
            ' OnDoubleClick is protected, so reflection raises the lock's double-click. The login
            ' it opens is answered first with a wrong password, which gives the one message, then
            ' with the right one, which enables gbLoginInfo.
            GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(s.pbUnLock, {EventArgs.Empty})
            Assert.Equal({"Login: Invalid Password"}, w.Messages)
        End Using
        Assert.True(s.gbLoginInfo.Enabled)
        Return s
    End Function

    <Fact>
    Public Sub PreferencesSaveTheLogLevelAndTheEncryptedLogin()
        Dim client = StartClient()
        Dim s = OpenUnlockedPreferences(client)
        Try
        s.txtUserName.Text = "backup-user"
        s.txtPassword.Text = "secret"
        s.txtConfirmPassword.Text = "other"
        s.ddlLogLevel.SelectedIndex = 2
        ' Any modal form that opens is closed, so only message boxes take part.
        Using w As New DialogWatcher(Sub(f) f.Close())
            s.btnSaveSettings.PerformClick()
            s.txtConfirmPassword.Text = "secret"
            s.btnSaveSettings.PerformClick()
            Assert.Equal({"Invalid Password: Password and Confirm Password should be same", "Settings: Preferences Saved Successfully"}, w.Messages)
        End Using
        Assert.Equal("2", Settings.GetValue("LogLevel"))
        Assert.Equal("False", Settings.GetValue("Trace"))
        Assert.Equal("English US", Settings.GetValue("Culture"))
        Dim stored As String = CStr(Sql.Scalar("SELECT FTPLogin FROM Preferences"))
        Assert.NotEqual("backup-user", stored)
        Assert.Equal("backup-user", Global.QuadaVio.DESBytesNew.DecryptStringNew(stored))
        Assert.Equal("secret", Global.QuadaVio.DESBytesNew.DecryptStringNew(Sql.Scalar("SELECT FTPPassword FROM Preferences")))
        ' Saving leaves the main window open.
        Assert.True(client.Visible)
        Finally
            s.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ClientLocksAreSavedAndLockTheMainWindow()
        Dim client = StartClient()
        Assert.True(client.btnRunNow.Enabled)
        Dim s = OpenUnlockedPreferences(client)
        Try
        Using w As New DialogWatcher(Sub(f)
                                         Dim locks = CType(f, Global.QuadaVio.frmClientLocks)
                                         locks.chkLockRunNow.Checked = True
                                         locks.btnOK.PerformClick()
                                     End Sub)
            s.mnuClientLocks.PerformClick()
            Assert.Equal({"Information: Admin Options Updated Successfully"}, w.Messages)
        End Using
        Assert.Equal("000000001000000000000000", Sql.Scalar("SELECT ClientLocks FROM Preferences"))
        Assert.False(client.btnRunNow.Enabled)
        Assert.True(client.btnSettings.Enabled)
        ' Clearing the value and calling both methods gives the shared main window its buttons
        ' back for later tests.
        Sql.Execute("UPDATE Preferences SET ClientLocks = NULL")
        client.SetClientLockValue()
        client.SetClientLocks()
        Finally
            s.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ClientLocksTakeLogDaysTypedDigitByDigitAndRefuseAnOverlongQueueLimit()
        Dim client = StartClient()
        Dim s = OpenUnlockedPreferences(client)
        Dim thrown As Exception = Nothing
        Try
        Using w As New DialogWatcher(Sub(f)
                                         Dim locks = CType(f, Global.QuadaVio.frmClientLocks)
                                         ' An exception inside the callback would not fail the
                                         ' test where it is raised, so it is kept and the dialog
                                         ' closed to let the click return; the test then asserts
                                         ' there was none.
                                         Try
                                             locks.txtRetainLogs.Text = "1"
                                             locks.txtRetainLogs.AppendText("0")
                                             locks.txtQueueLimit.Text = "99999999999"
                                             locks.btnOK.PerformClick()
                                         Catch ex As Exception
                                             thrown = ex
                                             locks.Close()
                                         End Try
                                     End Sub)
            s.mnuClientLocks.PerformClick()
            Assert.Null(thrown)
            Assert.Equal({"Warning: Enter Queue Limit Within The Range Of (1 - 10000)", "Information: Admin Options Updated Successfully"}, w.Messages)
        End Using
        Assert.Equal("10", Settings.GetValue("RetainLogs"))
        ' 100 is the value OpenUnlockedPreferences wrote.
        Assert.Equal("100", Settings.GetValue("QueueLimit"))
        Finally
            s.Close()
        End Try
    End Sub

    <Fact>
    Public Sub EncryptionKeyIsGeneratedAndStoredEncrypted()
        Dim client = StartClient()
        Dim s = OpenUnlockedPreferences(client)
        Dim key As String = Nothing, printed As String = Nothing
        ' The printout goes to the machine's default printer: CI's is a CUPS PDF printer writing into ~/PDF.
        Dim pdfs As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "PDF")
        ' Files already in the folder are counted, so only a new printout ends the wait below.
        Dim before As Integer = If(IO.Directory.Exists(pdfs), IO.Directory.GetFiles(pdfs).Length, 0)
        Try
            Using w As New DialogWatcher(Sub(f)
                                             If TypeOf f Is Global.QuadaVio.frmEncryption Then
                                                 Dim d = CType(f, Global.QuadaVio.frmEncryption)
                                                 d.cmbEncryptionMethod.SelectedIndex = 6
                                                 d.txtEncryptionKey.Text = New String("k"c, 40)
                                                 d.btnApply.PerformClick()
                                                 d.btnGenerateKey.PerformClick()
                                                 key = d.txtEncryptionKey.Text
                                                 d.btnApply.PerformClick()
                                                 d.btnApply.PerformClick()
                                             ElseIf TypeOf f Is Global.QuadaVio.PrintForm Then
                                                 printed = CType(f, Global.QuadaVio.PrintForm).lblEncryptionKey.Text
                                                 CType(f, Global.QuadaVio.PrintForm).btnPrint.PerformClick()
                                             ElseIf f.Text = "Print" Then
                                                 f.DialogResult = DialogResult.OK
                                             Else
                                                 f.Close()
                                             End If
                                         End Sub)
                s.mnuEncryptionKey.PerformClick()
                Assert.Equal("Warning: You must enter a valid  32 character encryption key for the AES 256-bit (Most Secure but slowest)", w.Messages(0))
                ' The second message comes from creating the key file.
                Assert.StartsWith("Create Key File:", w.Messages(1))
            End Using
            Assert.Equal(32, key.Length)
            Assert.Equal(key, printed)
            ' Printing is not finished when the click returns, so the folder is polled for up to
            ' 30 seconds.
            Dim until As DateTime = DateTime.Now.AddSeconds(30)
            While (Not IO.Directory.Exists(pdfs) OrElse IO.Directory.GetFiles(pdfs).Length = before) AndAlso DateTime.Now < until
                Threading.Thread.Sleep(200)
            End While
            Assert.True(IO.Directory.Exists(pdfs) AndAlso IO.Directory.GetFiles(pdfs).Length > before, "nothing was printed")
            Assert.Equal(7, CInt(Sql.Scalar("SELECT EncryptMethod FROM Preferences")))
            Dim stored As String = CStr(Sql.Scalar("SELECT EncryptPW FROM Preferences"))
            Assert.NotEqual(key, stored)
            Assert.Equal(key, Global.QuadaVio.DESBytesNew.DecryptStringNew(stored))
            Assert.Equal("False", Settings.GetValue("NeedsKey"))
        Finally
            s.Close()
        End Try
    End Sub

    <Fact>
    Public Sub CancellingThePrintDialogGivesTheKeyPageItsButtonsBack()
        StartClient()
        Dim shown As Boolean = False
        Using w As New DialogWatcher(Sub(f)
                                         If TypeOf f Is Global.QuadaVio.PrintForm Then
                                             Dim p = CType(f, Global.QuadaVio.PrintForm)
                                             p.btnPrint.PerformClick()
                                             shown = p.btnPrint.Visible AndAlso p.btnClose.Visible AndAlso p.MenuStrip1.Visible
                                             p.Close()
                                         ElseIf f.Text = "Print" Then
                                             f.DialogResult = DialogResult.Cancel
                                         End If
                                     End Sub)
            ' PrintForm opens modally here, which is what lets the watcher's callback drive it.
            Global.QuadaVio.clsEscrow.ShowPrintForm()
        End Using
        Assert.True(shown, "the key page kept its print and close buttons hidden")
    End Sub

    <Fact>
    Public Sub BackupOptionsMoveTheBitBackupFolder()
        Dim root As String = Path.Combine(Path.GetTempPath(), "qv-bit-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Dim oldFolder As String = Path.Combine(root, "old"), newFolder As String = Path.Combine(root, "new")
        Directory.CreateDirectory(Path.Combine(oldFolder, "set1"))
        File.WriteAllText(Path.Combine(oldFolder, "set1", "base.bit"), "patch")
        ' The old folder becomes the current BitBackup folder through PatchRefPath.
        Sql.Execute("UPDATE Preferences SET TempPath = @p0, PatchRefPath = @p1", Path.GetTempPath(), oldFolder)
        Settings.SetValue("Priority", "2")
        Dim client = StartClient()
        Dim s = OpenUnlockedPreferences(client)
        Try
            Using w As New DialogWatcher(Sub(f)
                                             Dim d = CType(f, Global.QuadaVio.frmBackupOptions)
                                             d.chkQuietMode.Checked = True
                                             d.txtBitBackupPath.Text = newFolder
                                             d.btnApply.PerformClick()
                                         End Sub)
                s.mnuBackupOptions.PerformClick()
                ' The expected text joins "To" and the new path with no space, exactly as the
                ' message is built.
                Assert.Equal({"Information: BitBackup Folder Moved Sucessfully From " & oldFolder & " To" & newFolder}, w.Messages)
            End Using
            Assert.Equal("patch", File.ReadAllText(Path.Combine(newFolder, "set1", "base.bit")))
            Assert.False(Directory.Exists(oldFolder))
            Assert.Equal(newFolder, Sql.Scalar("SELECT PatchRefPath FROM Preferences"))
            Assert.Equal("True", Settings.GetValue("QuietMode"))
        Finally
            s.Close()
        End Try
    End Sub
    <Fact>
    Public Sub SwitchingToTheAdvancedInterfaceStartsTheClientAndExits()
        Dim client = StartClient()
        Dim s = OpenUnlockedPreferences(client)
        ' The program's own Application.Exit is seen by the main window closing; cancelling that
        ' close keeps the test host running.
        Dim reasons As New List(Of CloseReason)
        Dim onClosing As FormClosingEventHandler = Sub(sender, e)
                                                       reasons.Add(e.CloseReason)
                                                       e.Cancel = True
                                                   End Sub
        AddHandler client.FormClosing, onClosing
        Try
            s.btnSwitchAdvanced.PerformClick()
        Finally
            RemoveHandler client.FormClosing, onClosing
            s.Close()
        End Try
        Assert.Equal("True", Settings.GetValue("AdvancedMode"))
        ' With no arguments the recording script writes an empty line, which Trim turns into "".
        Assert.Equal("", RbclientArguments())
        Assert.Contains(CloseReason.ApplicationExitCall, reasons)
        Settings.DeleteValue("AdvancedMode")
    End Sub
    <Fact>
    Public Sub ExclusionsTabShowsTheSetsWildcardAndVirtualExclusions()
        Dim name As String = NewSet("Exclusions")
        Dim id As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE Name = @p0", name))
        For Each pattern In {"*.tmp", "?cache?", "%History%", "thumbs.db"}
            ' The rows are inserted without Type or Status.
            Sql.Execute("INSERT INTO BackupSet (SetNameID, FilePath, FileName) VALUES (@p0, 'WILDCARDS', @p1)", id, pattern)
        Next
        Dim client = StartClient()
        Dim s = OpenUnlockedPreferences(client)
        Dim files As String = Nothing, folders As String = Nothing, virtuals As Integer() = Nothing
        Try
            Using w As New DialogWatcher(Sub(f)
                                             Dim locks = CType(f, Global.QuadaVio.frmClientLocks)
                                             ' Selecting the set fills the three lists, which are
                                             ' read before the dialog is closed.
                                             locks.cmbBackupSetName.SelectedItem = name
                                             files = locks.txtFileExclusions.Text
                                             folders = locks.txtFolderExclusions.Text
                                             virtuals = locks.chklistVirtualExclusions.CheckedIndices.Cast(Of Integer)().ToArray()
                                             locks.Close()
                                         End Sub)
                s.mnuBackupExclusions.PerformClick()
            End Using
        Finally
            s.Close()
        End Try
        Assert.Equal("*.tmp;thumbs.db", files)
        Assert.Equal("?cache?", folders)
        Assert.Equal({5}, virtuals)
    End Sub
End Class
