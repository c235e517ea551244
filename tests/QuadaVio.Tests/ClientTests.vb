Imports System.Windows.Forms
Imports TestSupport
Imports Xunit

Public Class ClientTests
    Private ReadOnly Sql As SqlServerStandIn = SqlServerStandIn.Shared

    Private Function NewSet(ByVal name As String) As Integer
        Sql.Execute("INSERT INTO SetNames ([Name], BUType, AutoSelect) VALUES (@p0, 3, 0)", name)
        Return CInt(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name))
    End Function

    <Fact>
    Public Sub MainWindowOpensWithTheRecentBackupFromTheCatalogue()
        Dim id As Integer = NewSet("Recent " & Guid.NewGuid().ToString("N").Substring(0, 8))
        Sql.Execute("INSERT INTO BackupAudit (SetNameID, Extension, [Status], DateStamp, Selected, Transferred) VALUES (@p0, '1', 0, @p1, 12, 11)",
                    id, New DateTime(2099, 1, 2, 3, 4, 0))
        Dim name As String = CStr(Sql.Scalar("SELECT [Name] FROM SetNames WHERE ID = @p0", id))

        Using f As New Global.QuadaVio.frmClient
            f.Show()
            Application.DoEvents()
            Assert.Equal(name, f.lblLastSet.Text)
            Assert.Equal("11 / 12", f.lblLastFiles.Text)
            Assert.Equal("Successful", f.lblLastStatus.Text)
            Assert.True(f.grpLastBackup.Enabled)
            Assert.True(f.btnBackupSet.Enabled)
        End Using
    End Sub
End Class
