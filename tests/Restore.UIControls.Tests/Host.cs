using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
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
        // The catalogue: the SQL Server stand-in, which also gives this test process its own registry.
        Catalogue = TestSupport.SqlServerStandIn.Shared;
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

    public TestSupport.SqlServerStandIn Catalogue { get; }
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

    /// <summary>The restore screen in a window, as the restore form shows it.</summary>
    public RestoreUIControl ShownControl(TestSupport.BackupServerStandIn server, out Form form)
    {
        var ui = new RestoreUIControl();
        Wire(ui, server);
        form = new Form();
        form.Controls.Add(ui);
        form.Show();
        Application.DoEvents();
        return ui;
    }

    /// <summary>Clicks one of the control's buttons, as the user does.</summary>
    public static void Click(RestoreUIControl ui, string button)
    {
        Control<Button>(ui, button).PerformClick();
    }

    /// <summary>Runs the window's message loop (the restore timers) until done() or a minute has passed.</summary>
    public static void PumpUntil(Func<bool> done)
    {
        var clock = Stopwatch.StartNew();
        while (!done() && clock.Elapsed < TimeSpan.FromSeconds(60))
        {
            Application.DoEvents();
            Thread.Sleep(20);
        }
    }

    public void Wire(RestoreUIControl ui, TestSupport.BackupServerStandIn server)
    {
        ui.RestoreStarted += (s, e) => ui.FTPParameters(server?.User ?? "", server?.Password ?? "", server?.Host ?? "", (server?.Port ?? 21).ToString(),
            server?.Account ?? "", RefPath, RefPath, false, "");
        ui.FileInfoRequested += (s, e) => ui.UpdateFileInformation(e.RestoreList);
    }

    /// <summary>A private control of the screen, as the user sees it.</summary>
    public static T Control<T>(RestoreUIControl ui, string name)
    {
        return (T)typeof(RestoreUIControl).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(ui);
    }

    /// <summary>Runs a silent restore (Restore_Start), failing the test instead of hanging if it does not end.</summary>
    public static void RunSilent(RestoreUIControl ui)
    {
        var run = new Thread(ui.Restore_Start) { IsBackground = true };
        run.Start();
        Assert.True(run.Join(TimeSpan.FromSeconds(60)), "The silent restore did not end.");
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
