using System;
using System.IO;
using Ionic.Zip;
using TestSupport;
using Xunit;

namespace CalbeZo.Tests
{
    /// <summary>The catalogue recovery of frmEncryptionKey: find the newest catalogue, then decrypt and unzip it with the key.</summary>
    [Collection("window")]
    public class RecoveryTests : IDisposable
    {
        private readonly string folder = Path.Combine(Path.GetTempPath(), "calbezo-recovery-" + Guid.NewGuid().ToString("N"));

        public RecoveryTests() => Directory.CreateDirectory(folder);

        public void Dispose() => Directory.Delete(folder, true);

        private static void Catalogue(string root, string set, string name, DateTime written)
        {
            Directory.CreateDirectory(Path.Combine(root, set));
            string file = Path.Combine(root, set, name);
            File.WriteAllText(file, name);
            File.SetLastWriteTime(file, written);
        }

        [Fact]
        public void FindsTheNewestCatalogueInAFolder()
        {
            Catalogue(folder, "Laptop", "backup!mdb1.Laptop", DateTime.Now.AddDays(-2));
            Catalogue(folder, "Desktop", "backup!mdb7.Desktop", DateTime.Now.AddDays(-1));
            Catalogue(folder, "Desktop", "backup!mdb8.Other", DateTime.Now);

            using (var form = new frmEncryptionKey(new frmMyServer()))
            {
                var args = new object[] { folder, null };
                string latest = (string)typeof(frmEncryptionKey).GetMethod("GetLatestFolder", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(form, args);
                Assert.Equal(Path.Combine(folder, "Desktop"), latest);
                Assert.Equal(Path.Combine(folder, "Desktop", "backup!mdb7.Desktop"), args[1]);
            }
        }

        [Fact]
        public void FindsTheNewestCatalogueOnTheBackupServer()
        {
            using (var server = new BackupServerStandIn())
            using (var form = new frmEncryptionKey(new frmMyServer()))
            {
                string home = Path.Combine(server.Folder, server.User);
                Catalogue(home, "Laptop", "backup!mdb1.Laptop", DateTime.Now.AddHours(-3));
                Catalogue(home, "Desktop", "backup!mdb7.Desktop", DateTime.Now.AddHours(-1));
                form.ftpClnt.Server = server.Host;
                form.ftpClnt.ServerPort = server.Port;
                form.ftpClnt.Username = server.User;
                form.ftpClnt.Password = server.Password;
                form.bsNewSambaDR = true;

                var args = new object[] { null };
                string latest = (string)typeof(frmEncryptionKey).GetMethod("GetServerLatestFolder", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(form, args);
                Assert.Equal("Desktop", latest);
                Assert.Equal("backup!mdb7.Desktop", args[0]);
            }
        }

        private bool Decompress(string zip, string catalogue, string key, int method)
        {
            var server = new frmMyServer();
            server.cmbMethod.SelectedIndex = method;
            using (var form = new frmEncryptionKey(server))
                return (bool)Host.Call(form, "DecompressFile", zip, catalogue, key, true, false);
        }

        private string Zip(string password, string content)
        {
            string zip = Path.Combine(folder, "backup!mdb7.Desktop");
            using (var archive = new ZipFile())
            {
                archive.Password = password;
                archive.AddEntry("backup.mdb", content);
                archive.Save(zip);
            }
            return zip;
        }

        [Fact]
        public void DecryptsAndUnzipsTheCatalogueWithTheKeyFittedToTheMethod()
        {
            // AES 128-bit (method 4) takes 16 characters: the typed key is filled up to them.
            string zip = Zip("secret          ", "the catalogue");
            string catalogue = Path.Combine(folder, "backup.mdb");

            Assert.True(Decompress(zip, catalogue, "secret", 4));
            Assert.Equal("the catalogue", File.ReadAllText(catalogue));
            Assert.False(File.Exists(zip));
        }

        [Fact]
        public void AWrongKeyLeavesNoCatalogue()
        {
            string zip = Zip("12345678", "the catalogue");
            string catalogue = Path.Combine(folder, "backup.mdb");

            Assert.False(Decompress(zip, catalogue, "87654321", 0));
            Assert.False(File.Exists(catalogue));
            Assert.True(File.Exists(zip));
        }

        [Fact]
        public void AKeyWithUnicodeCharactersUnzipsByTheOldMethod()
        {
            string zip = Zip("clé-été!", "the catalogue");
            string catalogue = Path.Combine(folder, "backup.mdb");

            Assert.True(Decompress(zip, catalogue, "clé-été!", 0));
            Assert.Equal("the catalogue", File.ReadAllText(catalogue));
        }
    }
}
