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
            sql.Execute("INSERT INTO SetNames ([Name]) VALUES ('Documents')");
            int n = 0;
            foreach (string file in new[] { @"C:\Data\report.txt", @"C:\Data\notes.txt", @"C:\Data\budget.xls" })
            {
                string storeName = (++n).ToString("00000000") + ".A1F";
                sql.Execute("INSERT INTO [Catalog] (DateStamp, SetNameID, Extension, [File], [Status], Attributes, [Filename], StoreMethod, " +
                            "StoreName, SubFolder, OrigSize, PrepSize, EncryptMethod, Patch, BackupLocation, [Delete]) VALUES " +
                            "(@p0, 1, 'A1F', @p1, 2, @p2, @p1, 1, @p3, 'A1F', 6, 6, 1, 0, '100', @p4)",
                    DateTime.Today, file, BackupServerStandIn.Encrypt("A"), storeName, file.EndsWith(".xls") ? 1 : 0);
                Directory.CreateDirectory(Path.GetDirectoryName(server.FileOf("/A1F/" + storeName)));
                File.WriteAllText(server.FileOf("/A1F/" + storeName), "stored");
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
