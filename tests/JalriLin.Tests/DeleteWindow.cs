using System;
using System.IO;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using TestSupport;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// What a test of the delete window stands on: the catalogue in the SQL Server stand-in and the backup server
/// stand-in, both pointed at by the client's settings, and the window's thread, as its COM client runs it.
/// </summary>
sealed class DeleteWindow : IDisposable
{
    public readonly SqlServerStandIn Sql = SqlServerStandIn.Shared;
    public readonly BackupServerStandIn Server = new BackupServerStandIn();
    public int SetID;
    string localStore;

    public DeleteWindow()
    {
        Sql.WriteSettings();
        foreach (string path in new[] { SqlServerStandIn.SettingsKey, @"SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings" })
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(path))
            {
                key.SetValue("Culture", "English US");
                key.SetValue("LogFolder", Sql.Folder);
                key.SetValue("LogLevel", "0");
                key.SetValue("RestoreFolder", "");
                key.SetValue("DLog", "False");
                key.SetValue("LocalTransfer", "False");
            }
        foreach (string table in new[] { "Catalog", "SetNames", "LongPaths256", "Patch" })
            Sql.Execute("DELETE FROM [" + table + "]");
        foreach (var field in Server.PreferencesValues)
            Sql.Execute("UPDATE Preferences SET [" + field.Key + "] = @p0", field.Value);
        Sql.Execute("INSERT INTO SetNames ([Name]) VALUES ('Documents')");
        SetID = Convert.ToInt32(Sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = 'Documents'"));
    }

    /// <summary>A backed-up file: its stored copy on the server, prepared by the preparation engine with the key as the
    /// catalogue keeps it, and its catalogue row (Status 2, on the server) with that key in Attributes.</summary>
    public int AddFile(string path, string storeName, bool marked = false)
    {
        string original = Path.Combine(Sql.Folder, "originals", Path.GetFileName(path));
        Directory.CreateDirectory(Path.GetDirectoryName(original));
        File.WriteAllText(original, "the contents of " + path);
        string encryptPW = BackupServerStandIn.Encrypt("file-key-42".PadRight(32, (char)219));
        long size = new ScanLibrary.ScanEngine { EncryptMethod = 7, SecureKey = encryptPW }.PrepareFile(original, Server.FileOf("/A1F/" + storeName));
        Sql.Execute("INSERT INTO [Catalog] (DateStamp, SetNameID, Extension, [File], [Status], Attributes, [Filename], StoreMethod, StoreName, " +
                    "SubFolder, OrigSize, PrepSize, EncryptMethod, Patch, BackupLocation, [Delete]) " +
                    "VALUES (@p0, @p1, 'A1F', @p2, 2, @p3, @p2, 1, @p4, 'A1F', @p5, @p6, 7, 0, '100', @p7)",
            DateTime.Today.AddHours(9), SetID, path, encryptPW, storeName, new FileInfo(original).Length, size, marked ? -1 : 0);
        return Convert.ToInt32(Sql.Scalar("SELECT ID FROM [Catalog] WHERE StoreName = @p0", storeName));
    }

    /// <summary>Points the client's local transfer at a folder of its own, with a copy of the stored file there.</summary>
    public string UseLocalStore(string storeName)
    {
        localStore = Path.Combine(Path.GetTempPath(), "jalrilin-local-" + Guid.NewGuid().ToString("N"));
        string copy = Path.Combine(localStore, "A1F", storeName);
        Directory.CreateDirectory(Path.GetDirectoryName(copy));
        File.Copy(Server.FileOf("/A1F/" + storeName), copy);
        using (RegistryKey key = Registry.LocalMachine.CreateSubKey(SqlServerStandIn.SettingsKey))
        {
            key.SetValue("LocalTransfer", "True");
            key.SetValue("LocalTransferPath", localStore);
        }
        return copy;
    }

    public bool Marked(int id) => Convert.ToInt32(Sql.Scalar("SELECT [Delete] FROM [Catalog] WHERE ID = @p0", id)) != 0;
    public bool InCatalogue(int id) => Convert.ToInt32(Sql.Scalar("SELECT COUNT(*) FROM [Catalog] WHERE ID = @p0", id)) == 1;
    public bool OnServer(string storeName) => File.Exists(Server.FileOf("/A1F/" + storeName));

    public void Dispose()
    {
        Server.Dispose();
        if (localStore != null) Directory.Delete(localStore, true);
    }

    /// <summary>Runs body on a window thread of its own; the next message box (the resume question) gets answer.</summary>
    public static void OnWindowThread(Action body, DialogResult answer = DialogResult.No)
    {
        Exception error = null;
        var thread = new Thread(() =>
        {
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().FullName.Contains("MessageBox"));
                if (box != null) box.DialogResult = answer;
            };
            timer.Start();
            try { body(); }
            catch (Exception ex) { error = ex; }
            timer.Dispose();
        });
        thread.SetApartmentState(ApartmentState.STA);
        thread.Start();
        if (!thread.Join(TimeSpan.FromMinutes(2))) throw new TimeoutException("The delete window did not finish.");
        if (error != null) ExceptionDispatchInfo.Capture(error).Throw();
    }

    public static T Find<T>(Control parent, string name) where T : Control => (T)parent.Controls.Find(name, true).Single();

    /// <summary>The tree node of a listed file ("report.txt - &lt;date&gt;") or folder ("C:\Data").</summary>
    public static TreeNode Node(Control window, string name)
        => All(Find<TreeView>(window, "tvwSelection").Nodes).FirstOrDefault(n => n.FullPath == name || n.Text.StartsWith(name + " - "));

    static System.Collections.Generic.IEnumerable<TreeNode> All(TreeNodeCollection nodes)
        => nodes.Cast<TreeNode>().SelectMany(n => new[] { n }.Concat(All(n.Nodes)));
}
