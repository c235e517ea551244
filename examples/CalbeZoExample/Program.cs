// Example: the COM host's part for the restore window CalbeZo.calbeZo. Its own part first: it starts the SQL Server
// and backup server stand-ins, writes a small catalogue (two backup sets, three files) and puts the files' stored
// copies on the server, as a backup leaves them. Then, with no argument, it creates the window and shows it (search,
// tick and Restore bring the files back into the restore folder, by default a "restored" folder beside the example);
// with "silent <folder>" it marks the files, creates the silent form calbeZo(true, folder) and calls Start_Restore().
using System;
using System.IO;
using System.Windows.Forms;
using CalbeZo;
using Microsoft.Win32;
using TestSupport;

static class Program
{
    const string Key = "example-key-42";

    [STAThread]
    static void Main(string[] args)
    {
        bool silent = args.Length > 1 && args[0] == "silent";
        string folder = Path.GetFullPath(silent ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "restored"));
        Directory.CreateDirectory(folder);
        string work = Path.Combine(Path.GetTempPath(), "CalbeZoExample");
        Directory.CreateDirectory(work);

        using (var sql = new SqlServerStandIn())
        using (var server = new BackupServerStandIn())
        {
            using (RegistryKey settings = Registry.LocalMachine.CreateSubKey(SqlServerStandIn.SettingsKey))
            {
                settings.SetValue("Culture", "English US");
                settings.SetValue("LogFolder", work);
                settings.SetValue("RestoreFolder", folder);
                settings.SetValue("LocalTransfer", "False");
                settings.SetValue("CS", "False");
            }
            var prefs = server.PreferencesValues;
            sql.Execute("UPDATE Preferences SET FTPLogin = @p0, FTPPassword = @p1, ServerURL = @p2, FTPPort = @p3, Authentication = @p4, TempPath = @p5, PatchRefPath = @p5",
                prefs["FTPLogin"], prefs["FTPPassword"], prefs["ServerURL"], prefs["FTPPort"], prefs["Authentication"], work);
            Backup(sql, server, "Documents", @"C:\Data\report.txt", "Q0001", "ABC123.rbx", "quarterly figures");
            Backup(sql, server, "Documents", @"C:\Data\budget.txt", "Q0001", "ABC124.rbx", "next year's budget");
            Backup(sql, server, "Mail", @"C:\Mail\letter.txt", "Q0002", "DEF200.rbx", "dear customer");

            if (silent)
            {
                sql.Execute("UPDATE [Catalog] SET [Restore] = -1");
                var restore = new calbeZo(true, folder);
                restore.Start_Restore();
                foreach (string file in Directory.GetFiles(folder, "*", SearchOption.AllDirectories))
                    Console.WriteLine("Restored: " + file);
            }
            else
            {
                Application.Run(new calbeZo());
            }
        }
    }

    // A backed-up file: its stored copy (zipped, then encrypted with its key) on the server under /<sub>/<store
    // name>, and its catalogue row (Status 2: on the server; [File] the path in capitals, as the backup writes it),
    // with the key kept encrypted in Attributes.
    static void Backup(SqlServerStandIn sql, BackupServerStandIn server, string set, string path, string sub, string storeName, string text)
    {
        string stored = server.FileOf("/" + sub + "/" + storeName);
        Directory.CreateDirectory(Path.GetDirectoryName(stored));
        using (var zip = new Ionic.Zip.ZipFile())
        {
            zip.AddEntry(Path.GetFileName(path), text);
            zip.Save(stored + ".zip");
        }
        string error = null;
        new RBSysLibNet82.cCryptoSys().EncryptFile(stored + ".zip", stored, Key, ref error);
        File.Delete(stored + ".zip");

        if (sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", set) == null)
            sql.Execute("INSERT INTO SetNames ([Name]) VALUES (@p0)", set);
        object setId = sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", set);
        long size = new FileInfo(stored).Length;
        sql.Execute("INSERT INTO [Catalog] (DateStamp, SetNameID, Extension, [File], [Restore], [Status], Attributes, [Filename], StoreMethod, " +
            "StoreName, LPathID, OrigSize, PrepSize, EncryptMethod, SubFolder, Patch, Plugin, ModifiedDate, BackupLocation, FileIndex) " +
            "VALUES (@p0, @p1, '001', @p2, 0, 2, @p3, @p4, 1, @p5, 0, @p6, @p7, 0, @p8, 0, '', @p0, '', @p9)",
            DateTime.Today, setId, path.ToUpperInvariant(), BackupServerStandIn.Encrypt(Key), path, storeName, text.Length, size, sub, path.LastIndexOf('\\'));
    }
}
