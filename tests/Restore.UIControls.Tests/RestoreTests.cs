using System.IO;
using Restore.UIControls;
using TestSupport;
using Xunit;

public class RestoreTests
{
    [Fact]
    public void RestoresAFileFromTheBackupServerToTheRedirectFolder()
    {
        using (var host = new Host())
        using (var server = new BackupServerStandIn())
        {
            long size = host.Store(server.FileOf("/Q0001/ABC123.rbx"), "report.txt", "quarterly figures");
            var ui = host.SilentControl(server);
            ui.AddItemToRestore(Host.File(7, @"C:\Data\report.txt", "Q0001", "ABC123.rbx", size));

            Host.RunSilent(ui);

            Assert.Equal("quarterly figures", File.ReadAllText(host.Restored(@"Data/report.txt")));
        }
    }

    [Fact]
    public void RestoresAFileFromTheLocalStoreWithoutTheServer()
    {
        using (var host = new Host())
        {
            string store = Path.Combine(host.Folder, "localstore");
            long size = host.Store(Path.Combine(store, "Q0002", "DEF456.rbx"), "notes.txt", "kept on the local disk");
            Host.SetSetting("LocalTransfer", "True");
            Host.SetSetting("LocalTransferPath", store);
            var ui = host.SilentControl(null);
            ui.AddItemToRestore(Host.File(8, @"C:\Data\notes.txt", "Q0002", "DEF456.rbx", size));

            Host.RunSilent(ui);

            Assert.Equal("kept on the local disk", File.ReadAllText(host.Restored("Data/notes.txt")));
        }
    }

    [Fact]
    public void AFileMissingOnTheServerEndsTheRestoreWithErrorsAndIsNotReportedRestored()
    {
        using (var host = new Host())
        using (var server = new BackupServerStandIn())
        {
            long size = host.Store(server.FileOf("/Q0001/GOOD01.rbx"), "good.txt", "present");
            var ui = host.SilentControl(server);
            bool finished = false;
            ui.RestoreFinished += (s, e) => finished = true;
            ui.AddItemToRestore(Host.File(1, @"C:\Data\good.txt", "Q0001", "GOOD01.rbx", size));
            ui.AddItemToRestore(Host.File(2, @"C:\Data\lost.txt", "Q0001", "LOST02.rbx", size));

            Host.RunSilent(ui);

            Assert.True(finished);
            Assert.True(File.Exists(host.Restored("Data/good.txt")));
            Assert.False(File.Exists(host.Restored("Data/lost.txt")));
        }
    }

    [Fact]
    public void APlugInFileGoesToItsPlugInRestoreWhichReportsItsOutcomeOnTheFile()
    {
        using (var host = new Host())
        using (var server = new BackupServerStandIn())
        {
            long size = host.Store(server.FileOf("/Q0006/SQL001.rbx"), "Sales.bak", "database backup");
            var ui = host.SilentControl(server);
            cRestore database = Host.File(61, @"C:\SQL\Sales.bak", "Q0006", "SQL001.rbx", size);
            database.PlugIn = "SQL Server";
            database.SQLInstance = "127.0.0.1,1";
            ui.AddItemToRestore(database);

            Host.RunSilent(ui);

            Assert.Equal((int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED, database.Status);
            Assert.StartsWith("SQL Server", database.SubStatus);
        }
    }
}
