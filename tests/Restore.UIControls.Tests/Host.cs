using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Restore.UIControls;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Plays the restore form's part (009 calbeZo) around the control: writes the client's settings, answers
/// RestoreStarted with the server's login (FTPParameters) and FileInfoRequested with the file's information,
/// and makes stored copies as the backup makes them (the preparation engine, handed the key as the catalogue keeps it).
/// </summary>
public sealed class Host : IDisposable
{
    public const string SettingsKey = @"SOFTWARE\FennoVik, Inc.\QuadaVio\Settings";
    // The key as the client keeps it for AES-256 (method 7): the user's short key padded to 32 characters with
    // Chr(219), which sends the restore to the maker's unzip.
    public static readonly string Key = "file-key-42".PadRight(32, (char)219);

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

    /// <summary>Backs up text as a file named fileName: its stored copy prepared by the preparation engine, handed
    /// the key encrypted as the catalogue keeps it (Preferences.EncryptPW), with AES-256 (method 7).</summary>
    public long Store(string storedCopy, string fileName, string text, string key = null)
    {
        string original = Path.Combine(Folder, Guid.NewGuid().ToString("N"), fileName);
        Directory.CreateDirectory(Path.GetDirectoryName(original));
        System.IO.File.WriteAllText(original, text);
        var engine = new ScanLibrary.ScanEngine { EncryptMethod = (int)EncryptMethod.AES256, SecureKey = TestSupport.BackupServerStandIn.Encrypt(key ?? Key) };
        return engine.PrepareFile(original, storedCopy);
    }

    /// <summary>A catalogue file as the restore form hands it to the control, its key decrypted.</summary>
    public static cRestore File(long id, string fileName, string subFolder, string storeName, double prepSize, string key = null)
    {
        return new cRestore(id, fileName, "txt", subFolder, 1, DateTime.Now, key ?? Key, fileName, 0, storeName,
            (int)EncryptMethod.AES256, "", fileName, 10, prepSize, 0, "", false, "", 0);
    }

    /// <summary>What the restore wrote into its log.</summary>
    public string Log() => string.Concat(Directory.GetFiles(Folder, "RestoreLog*").Select(System.IO.File.ReadAllText));

    /// <summary>Where a file of the original path C:\Data\... is restored under Destination.</summary>
    public string Restored(string relative) => Path.Combine(Destination, relative);

    public void Dispose()
    {
        try { Directory.Delete(Folder, true); } catch (IOException) { }
    }
}
