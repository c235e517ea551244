// Example: the COM host's part for the restore window CalbeZo.calbeZo. Its own part first: it starts the SQL Server
// and backup server stand-ins, writes a small catalogue (two backup sets, three files) and puts the files' stored
// copies on the server, as a backup leaves them (prepared by the preparation engine with the key as the catalogue
// keeps it). Then, with no argument, it creates the window and shows it (search, tick and Restore bring the files
// back into the restore folder, by default a "restored" folder beside the example); with "silent <folder>" it marks
// two of the three files, creates the silent form calbeZo(true, folder), calls Start_Restore() and lists what came back.
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CalbeZo;
using Microsoft.Win32;
using TestSupport;

static class Program
{
    // The user's key, as the client's Encryption Key screen keeps it for AES-256 (method 7): padded to 32
    // characters with Chr(219), a character above 125, so the restore unzips it with the maker's library.
    static readonly string Key = "example-key-42".PadRight(32, (char)219);
    // The Mail set's earlier key, of full length, so not padded: its restore unzips with Xceed, whose licence
    // check refuses every key here.
    const string FullLengthKey = "an-earlier-key-of-full-length-32";

    [STAThread]
    static void Main(string[] args)
    {
        bool silent = args.Length > 1 && args[0] == "silent";
        string folder = Path.GetFullPath(silent ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "restored"));
        Directory.CreateDirectory(folder);
        string work = Path.Combine(Path.GetTempPath(), "CalbeZoExample");
        Directory.CreateDirectory(work);
        foreach (string log in Directory.GetFiles(work, "RestoreLog*")) File.Delete(log);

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
            sql.Execute("UPDATE Preferences SET FTPLogin = @p0, FTPPassword = @p1, ServerURL = @p2, FTPPort = @p3, Authentication = @p4, TempPath = @p5, PatchRefPath = @p5, EncryptPW = @p6, EncryptMethod = 7",
                prefs["FTPLogin"], prefs["FTPPassword"], prefs["ServerURL"], prefs["FTPPort"], prefs["Authentication"], work, BackupServerStandIn.Encrypt(Key));
            string originals = Path.Combine(work, "originals");
            Backup(sql, server, originals, Key, "Documents", @"C:\Data\report.txt", "Q0001", "ABC123.rbx", "quarterly figures");
            Backup(sql, server, originals, Key, "Documents", @"C:\Data\budget.txt", "Q0001", "ABC124.rbx", "next year's budget");
            Backup(sql, server, originals, FullLengthKey, "Mail", @"C:\Mail\letter.txt", "Q0002", "DEF200.rbx", "dear customer");

            if (silent)
            {
                sql.Execute("UPDATE [Catalog] SET [Restore] = -1 WHERE [Filename] <> @p0", @"C:\Data\budget.txt");
                foreach (System.Data.DataRow row in sql.Query("SELECT [Filename] FROM [Catalog] WHERE [Restore] <> 0").Rows)
                    Console.WriteLine("Marked: " + row[0]);
                var restore = new calbeZo(true, folder);
                restore.Start_Restore();
                foreach (string file in Directory.GetFiles(folder, "*", SearchOption.AllDirectories))
                {
                    string original = Path.Combine(originals, Path.GetFileName(file));
                    bool same = File.Exists(original) && File.ReadAllBytes(original).SequenceEqual(File.ReadAllBytes(file));
                    Console.WriteLine("Restored: " + file + (same ? " (the same bytes as backed up)" : " (differs from what was backed up)"));
                }
                foreach (string log in Directory.GetFiles(work, "RestoreLog*"))
                    foreach (string line in File.ReadAllLines(log).Where(l => l.Contains("ZipArchive_Decompress")))
                        Console.WriteLine("Restore log: " + line);
            }
            else
            {
                Application.Run(new calbeZo());
            }
        }
    }

    // A backed-up file as the backup leaves it: its stored copy prepared by the preparation engine (handed the key
    // encrypted, as the catalogue keeps it) on the server under /<sub>/<store name>, and its catalogue row (Status 2:
    // on the server; [File] the path in capitals; Attributes the encrypted key; EncryptMethod 7).
    static void Backup(SqlServerStandIn sql, BackupServerStandIn server, string originals, string key, string set, string path, string sub, string storeName, string text)
    {
        string original = Path.Combine(originals, Path.GetFileName(path));
        Directory.CreateDirectory(originals);
        File.WriteAllText(original, text);
        string encryptPW = BackupServerStandIn.Encrypt(key);
        long size = new ScanLibrary.ScanEngine { EncryptMethod = 7, SecureKey = encryptPW }.PrepareFile(original, server.FileOf("/" + sub + "/" + storeName));

        if (sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", set) == null)
            sql.Execute("INSERT INTO SetNames ([Name]) VALUES (@p0)", set);
        object setId = sql.Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", set);
        sql.Execute("INSERT INTO [Catalog] (DateStamp, SetNameID, Extension, [File], [Restore], [Status], Attributes, [Filename], StoreMethod, " +
            "StoreName, LPathID, OrigSize, PrepSize, EncryptMethod, SubFolder, Patch, Plugin, ModifiedDate, BackupLocation, FileIndex) " +
            "VALUES (@p0, @p1, '001', @p2, 0, 2, @p3, @p4, 1, @p5, 0, @p6, @p7, 7, @p8, 0, '', @p0, '', @p9)",
            DateTime.Today, setId, path.ToUpperInvariant(), encryptPW, path, storeName, text.Length, size, sub, path.LastIndexOf('\\'));
    }
}
