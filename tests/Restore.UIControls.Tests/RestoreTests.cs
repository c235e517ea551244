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

    /// <summary>The missing file fails its download first: the file after it is still restored and the restore ends.</summary>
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
            ui.AddItemToRestore(Host.File(2, @"C:\Data\lost.txt", "Q0001", "LOST02.rbx", size));
            ui.AddItemToRestore(Host.File(1, @"C:\Data\good.txt", "Q0001", "GOOD01.rbx", size));

            Host.RunSilent(ui);

            Assert.True(finished);
            Assert.True(File.Exists(host.Restored("Data/good.txt")));
            Assert.False(File.Exists(host.Restored("Data/lost.txt")));
        }
    }

    [Fact]
    public void CancellingTheSilentRestoreEndsItAndTellsTheHostOnce()
    {
        using (var host = new Host())
        using (var server = new BackupServerStandIn())
        {
            var ui = host.SilentControl(server);
            int cancelled = 0;
            ui.Cancelled += (s, e) => cancelled++;
            ui.AddItemToRestore(Host.File(1, @"C:\Data\good.txt", "Q0001", "GOOD01.rbx", 7));
            Manager.ProcessCancelled = true;
            try
            {
                Host.RunSilent(ui);
            }
            finally
            {
                Manager.ProcessCancelled = false;
            }

            Assert.Equal(1, cancelled);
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

    /// <summary>A zero-length stored copy is restored over the file that stands in its place, as every other file is.</summary>
    [Fact]
    public void AnEmptyFileRestoredOverAnExistingFileReplacesIt()
    {
        using (var host = new Host())
        using (var server = new BackupServerStandIn())
        {
            Directory.CreateDirectory(Path.GetDirectoryName(server.FileOf("/Q0003/EMPTY1.rbx")));
            File.WriteAllBytes(server.FileOf("/Q0003/EMPTY1.rbx"), new byte[0]);
            Directory.CreateDirectory(host.Restored("Data"));
            File.WriteAllText(host.Restored("Data/empty.txt"), "changed since the backup");
            var ui = host.SilentControl(server);
            ui.AddItemToRestore(Host.File(3, @"C:\Data\empty.txt", "Q0003", "EMPTY1.rbx", 0));

            Host.RunSilent(ui);

            Assert.Equal(0, new FileInfo(host.Restored("Data/empty.txt")).Length);
        }
    }

    /// <summary>A file of no plug-in, as a host may hand it (PlugIn null), restores as a plain file.</summary>
    [Fact]
    public void AFileWithNoPlugInNamedRestoresAsAPlainFile()
    {
        using (var host = new Host())
        using (var server = new BackupServerStandIn())
        {
            long size = host.Store(server.FileOf("/Q0004/PLAIN1.rbx"), "plain.txt", "no plug-in");
            var ui = host.SilentControl(server);
            cRestore file = Host.File(4, @"C:\Data\plain.txt", "Q0004", "PLAIN1.rbx", size);
            file.PlugIn = null;
            ui.AddItemToRestore(file);

            Host.RunSilent(ui);

            Assert.Equal("no plug-in", File.ReadAllText(host.Restored("Data/plain.txt")));
            Assert.Equal((int)Manager.RestoreStatus.RS_EXTRACTED, file.Status);
        }
    }
}
