using System.IO;
using Restore.UIControls;
using TestSupport;
using Xunit;

public class RestoreTests
{
    /// <summary>A key of full length (the client pads none of it) unzips with Xceed, whose licence check refuses
    /// every key here: the engine logs the refusal as its code does, then unzips with its own fallback, the maker's
    /// library.</summary>
    [Fact]
    public void WithAFullLengthKeyXceedRefusesItsLicenceAndTheEnginesFallbackUnzipsTheFile()
    {
        const string key = "a-full-length-key-for-AES-256-32";
        using (var host = new Host())
        using (var server = new BackupServerStandIn())
        {
            long size = host.Store(server.FileOf("/Q0001/ABC123.rbx"), "report.txt", "quarterly figures", key);
            var ui = host.SilentControl(server);
            ui.AddItemToRestore(Host.File(7, @"C:\Data\report.txt", "Q0001", "ABC123.rbx", size, key));

            Host.RunSilent(ui);

            Assert.Contains("Error in ZipArchive_Decompress(),  File: C:\\Data\\report.txt Error: ", host.Log());
            Assert.Equal("quarterly figures", File.ReadAllText(host.Restored(@"Data/report.txt")));
        }
    }

    /// <summary>The key as the client pads it takes the maker's unzip: the file comes back as it was backed up.</summary>
    [Fact]
    public void RestoresAFileFromTheLocalStoreWithoutTheServer()
    {
        using (var host = new Host())
        {
            string store = Path.Combine(host.Folder, "localstore");
            long size = host.Store(Path.Combine(store, "Q0002", "DEF456.rbx"), "notes.txt", "kept on the local disk: \u00e9\u00fc\u20ac");
            Host.SetSetting("LocalTransfer", "True");
            Host.SetSetting("LocalTransferPath", store);
            var ui = host.SilentControl(null);
            ui.AddItemToRestore(Host.File(8, @"C:\Data\notes.txt", "Q0002", "DEF456.rbx", size));

            Host.RunSilent(ui);

            Assert.Equal(System.Text.Encoding.UTF8.GetBytes("kept on the local disk: \u00e9\u00fc\u20ac"), File.ReadAllBytes(host.Restored("Data/notes.txt")));
            Assert.DoesNotContain("ZipArchive_Decompress", host.Log());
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
