Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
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
        Do
            ProgramFolder.Pump(200)
        Loop Until (b.folderView.GetFirstNode() IsNot Nothing AndAlso Not b.prgLoading.Visible) OrElse DateTime.Now > until
        ProgramFolder.Pump(500)
        Return b
    End Function

    <Fact>
    Public Sub WizardCreatesASetWithItsFolderAndSchedule()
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
        Assert.True(client.Visible)
    End Sub
End Class
