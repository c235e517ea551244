Imports Xunit

Public Class ClientTests
    <Fact>
    Public Sub MainWindowOpensWithTheRecentBackupFromTheCatalogue()
        Dim name As String = NewSet("Recent")
        Dim id As Integer = CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name))
        ' Status 6: a finished backup, as the backup run (010) leaves it.
        Sql.Execute("INSERT INTO BackupAudit (SetNameID, Extension, [Status], DateStamp, Selected, Transferred) VALUES (@p0, '1', 6, @p1, 12, 11)",
                    id, New DateTime(2099, 1, 2, 3, 4, 0))
        Dim f = StartClient()
        f.RefreshDB()
        f.ShowRecentBackup()
        Assert.Equal(name, f.lblLastSet.Text)
        Assert.Equal("11 / 12", f.lblLastFiles.Text)
        Assert.Equal("Successful", f.lblLastStatus.Text)
        Assert.True(f.grpLastBackup.Enabled)
        Assert.True(f.btnBackupSet.Enabled)
        ' The catalogue is shared by all tests, so the rows made here are removed.
        Sql.Execute("DELETE FROM BackupAudit WHERE SetNameID = @p0", id)
        Sql.Execute("DELETE FROM SetNames WHERE ID = @p0", id)
    End Sub
End Class
