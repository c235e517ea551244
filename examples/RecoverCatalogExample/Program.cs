// Example: the recovery of a lost catalogue with CalbeZo's frmEncryptionKey, whose recovery steps have no caller in
// the program (they are private, and are reached here by reflection). Its own part first: it starts the backup
// server stand-in and puts two backup sets' catalogues there, zipped with the user's key, and copies of them in a
// local folder. Then it shows the form, finds the newest catalogue on the server and in the folder, downloads it,
// decrypts and unzips it with the key ("[key]" argument, "secret" by default) and moves it into the client folder.
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using CalbeZo;
using TestSupport;

static class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        string key = args.Length > 0 ? args[0] : "secret";
        string work = Path.Combine(Path.GetTempPath(), "RecoverCatalogExample-" + Guid.NewGuid().ToString("N"));
        string local = Path.Combine(work, "backups");

        using (var server = new BackupServerStandIn())
        {
            string home = Path.Combine(server.Folder, server.User);
            Catalogue(home, "Laptop", "backup!mdb3.Laptop", "secret", DateTime.Now.AddDays(-2));
            Catalogue(home, "Desktop", "backup!mdb9.Desktop", "secret", DateTime.Now.AddHours(-1));
            Catalogue(local, "Laptop", "backup!mdb3.Laptop", "secret", DateTime.Now.AddDays(-2));
            Catalogue(local, "Desktop", "backup!mdb9.Desktop", "secret", DateTime.Now.AddHours(-1));

            // The server form's choice: AES 256-bit keys are 32 characters, and the typed key is filled up to them.
            var method = new frmMyServer();
            method.cmbMethod.SelectedIndex = 6;
            using (var form = new frmEncryptionKey(method))
            {
                form.ftpClnt.Server = server.Host;
                form.ftpClnt.ServerPort = server.Port;
                form.ftpClnt.Username = server.User;
                form.ftpClnt.Password = server.Password;
                form.bsNewSambaDR = true;
                form.Show();

                var found = new object[] { null };
                string folder = (string)Call(form, "GetServerLatestFolder", found);
                Console.WriteLine("Newest catalogue on the server: /" + folder + "/" + found[0]);

                var foundLocal = new object[] { local, null };
                Console.WriteLine("Newest catalogue in " + local + ": " + Call(form, "GetLatestFolder", foundLocal) + " (" + foundLocal[1] + ")");

                string download = Path.Combine(work, (string)found[0]);
                form.ftpClnt.Get("/" + folder + "/" + found[0], download);
                string catalogue = Path.Combine(work, "backup.mdb");
                bool done = (bool)Call(form, "DecompressFile", download, catalogue, key, true, false);
                Console.WriteLine("Decrypted and unzipped with the key: " + done);
                if (done)
                {
                    string client = Path.Combine(work, "client");
                    Directory.CreateDirectory(client);
                    Console.WriteLine("Catalogue in place: " + Call(form, "File_Rename", catalogue, Path.Combine(client, "backup.mdb")));
                }
            }
        }
    }

    // A catalogue of a backup set as the backup leaves it: backup!mdb<n>.<set> in the set's folder, zipped with the key.
    static void Catalogue(string root, string set, string name, string key, DateTime written)
    {
        string file = Path.Combine(root, set, name);
        Directory.CreateDirectory(Path.GetDirectoryName(file));
        using (var zip = new Ionic.Zip.ZipFile())
        {
            zip.Password = key.PadRight(32);
            zip.AddEntry("backup.mdb", "catalogue of " + set);
            zip.Save(file);
        }
        File.SetLastWriteTime(file, written);
    }

    static object Call(object form, string name, params object[] args)
    {
        MethodInfo method = typeof(frmEncryptionKey).GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
        try { return method.Invoke(form, args); }
        catch (TargetInvocationException ex) { throw ex.InnerException; }
    }
}
