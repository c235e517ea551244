// Example: the COM client's part with the delete window: it creates jalriLin and shows it, or, with "silent",
// creates it with the silent constructor and calls Start_Restore(). Its own part first: it starts the SQL Server
// stand-in and the backup server stand-in, points the client's settings at them and backs up three files (their
// catalogue rows and stored copies), marking budget.xls for delete; at the end it shows what is left.
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using JalriLin;
using Microsoft.Win32;
using TestSupport;

static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        using (var sql = new SqlServerStandIn())
        using (var server = new BackupServerStandIn())
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(SqlServerStandIn.SettingsKey))
            {
                key.SetValue("Culture", "English US");
                key.SetValue("LogFolder", sql.Folder);
                key.SetValue("RestoreFolder", "");
                key.SetValue("LocalTransfer", "False");
            }
            foreach (var field in server.PreferencesValues)
                sql.Execute("UPDATE Preferences SET [" + field.Key + "] = @p0", field.Value);
            // The key as the client keeps it (AES-256, method 7: padded to 32 characters, DES-encrypted), which the
            // backup hands to its preparation engine and writes into each row's Attributes.
            string encryptPW = BackupServerStandIn.Encrypt("example-key-42".PadRight(32, (char)219));
            sql.Execute("UPDATE Preferences SET EncryptPW = @p0, EncryptMethod = 7", encryptPW);
            sql.Execute("INSERT INTO SetNames ([Name]) VALUES ('Documents')");
            int n = 0;
            foreach (string file in new[] { @"C:\Data\report.txt", @"C:\Data\notes.txt", @"C:\Data\budget.xls" })
            {
                string storeName = (++n).ToString("00000000") + ".A1F";
                string original = Path.Combine(sql.Folder, "originals", Path.GetFileName(file));
                Directory.CreateDirectory(Path.GetDirectoryName(original));
                File.WriteAllText(original, "the contents of " + file);
                long size = new ScanLibrary.ScanEngine { EncryptMethod = 7, SecureKey = encryptPW }.PrepareFile(original, server.FileOf("/A1F/" + storeName));
                sql.Execute("INSERT INTO [Catalog] (DateStamp, SetNameID, Extension, [File], [Status], Attributes, [Filename], StoreMethod, " +
                            "StoreName, SubFolder, OrigSize, PrepSize, EncryptMethod, Patch, BackupLocation, [Delete]) VALUES " +
                            "(@p0, 1, 'A1F', @p1, 2, @p2, @p3, 1, @p4, 'A1F', @p5, @p6, 7, 0, '100', @p7)",
                    DateTime.Today, file.ToUpperInvariant(), encryptPW, file, storeName, new FileInfo(original).Length, size, file.EndsWith(".xls") ? 1 : 0);
            }

            if (args.Length > 0 && args[0] == "silent")
            {
                var window = new jalriLin(true, args.Length > 1 ? args[1] : "");
                Console.WriteLine("Marked for delete: " + window.DeleteQuery().Tables[0].Rows.Count + " file(s)");
                window.Start_Restore();
            }
            else
            {
                Application.Run(new jalriLin());
            }

            foreach (System.Data.DataRow row in sql.Query("SELECT [Filename], StoreName FROM [Catalog] ORDER BY ID").Rows)
                Console.WriteLine("Catalogue: " + row[0] + (File.Exists(server.FileOf("/A1F/" + row[1])) ? " (on the server)" : " (not on the server)"));
            Console.WriteLine("On the server: " + string.Join(", ", Directory.GetFiles(Path.Combine(server.Folder, server.User), "*", SearchOption.AllDirectories).Select(Path.GetFileName)));
        }
    }
}
