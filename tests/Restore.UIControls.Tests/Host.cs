using System;
using System.IO;
using System.IO.Compression;
using Microsoft.Win32;
using Restore.UIControls;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Plays the restore form's part (009 calbeZo) around the control: writes the client's settings, answers
/// RestoreStarted with the server's login (FTPParameters) and FileInfoRequested with the file's information,
/// and makes stored copies as the backup stores them (the file zipped, then encrypted with its key).
/// </summary>
public sealed class Host : IDisposable
{
    public const string SettingsKey = @"SOFTWARE\FennoVik, Inc.\QuadaVio\Settings";
    public const string Key = "file-key-42";

    public Host()
    {
        Folder = Path.Combine(Path.GetTempPath(), "restore-tests-" + Guid.NewGuid().ToString("N"));
        RefPath = Path.Combine(Folder, "ref");
        Destination = Path.Combine(Folder, "dest");
        Directory.CreateDirectory(RefPath);
        Directory.CreateDirectory(Destination);
        foreach (string key in new[] { SettingsKey, @"SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings" })
        {
            using (RegistryKey settings = Registry.LocalMachine.CreateSubKey(key))
            {
                settings.SetValue("LogFolder", Folder);
                settings.SetValue("LogLevel", "3");
                settings.SetValue("DownloadRetryCount", "1");
                settings.SetValue("RestoreFolder", Destination);
                settings.SetValue("Culture", "English US");
                settings.SetValue("DLog", "False");
                settings.SetValue("LocalTransfer", "False");
                settings.SetValue("CS", "False");
            }
        }
        Manager.ProcessCancelled = false;
        Manager.CanClose = false;
    }

    public string Folder { get; }
    public string RefPath { get; }
    public string Destination { get; }

    /// <summary>The silent control of "restore marked files", its events answered as the restore form does.</summary>
    public RestoreUIControl SilentControl(TestSupport.BackupServerStandIn server)
    {
        var ui = new RestoreUIControl(true, Destination);
        Wire(ui, server);
        return ui;
    }

    public void Wire(RestoreUIControl ui, TestSupport.BackupServerStandIn server)
    {
        ui.RestoreStarted += (s, e) => ui.FTPParameters(server?.User ?? "", server?.Password ?? "", server?.Host ?? "", (server?.Port ?? 21).ToString(),
            server?.Account ?? "", RefPath, RefPath, false, "");
        ui.FileInfoRequested += (s, e) => ui.UpdateFileInformation(e.RestoreList);
    }

    public static void SetSetting(string name, string value)
    {
        using (RegistryKey settings = Registry.LocalMachine.CreateSubKey(SettingsKey))
            settings.SetValue(name, value);
    }

    /// <summary>Writes text as the stored copy of a backed-up file: zipped, then encrypted with Key (catalogue method 0).</summary>
    public long Store(string storedCopy, string fileName, string text)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(storedCopy));
        string zip = Path.Combine(Folder, Guid.NewGuid().ToString("N") + ".zip");
        using (ZipArchive archive = ZipFile.Open(zip, ZipArchiveMode.Create))
        using (var writer = new StreamWriter(archive.CreateEntry(fileName).Open()))
            writer.Write(text);
        string error = null;
        Assert.Equal(0, new RBSysLibNet82.cCryptoSys().EncryptFile(zip, storedCopy, Key, ref error));
        return new FileInfo(storedCopy).Length;
    }

    /// <summary>A catalogue file as the restore form hands it to the control.</summary>
    public static cRestore File(long id, string fileName, string subFolder, string storeName, double prepSize)
    {
        return new cRestore(id, fileName, "txt", subFolder, 1, DateTime.Now, Key, fileName, 0, storeName,
            (int)EncryptMethod.RBSEncryption, "", fileName, 10, prepSize, 0, "", false, "", 0);
    }

    /// <summary>Where a file of the original path C:\Data\... is restored under Destination.</summary>
    public string Restored(string relative) => Path.Combine(Destination, relative);

    public void Dispose()
    {
        try { Directory.Delete(Folder, true); } catch (IOException) { }
    }
}
