using System;
using System.IO;
using System.Linq;
using System.Reflection;
using TestSupport;
using VelreVel;
using Xunit;

namespace VelreVel.Tests
{
    /// <summary>
    /// The transfer library against the backup server stand-in, set up the way the backup window
    /// (010) sets it up from the Preferences row.
    /// </summary>
    public class TransferTests : IDisposable
    {
        private readonly BackupServerStandIn server = new BackupServerStandIn();
        private readonly string work = Path.Combine(Path.GetTempPath(), "velrevel-" + Guid.NewGuid().ToString("N"));
        private readonly TransferLibrary transfer = new TransferLibrary();

        public TransferTests()
        {
            Directory.CreateDirectory(work);
            var prefs = server.PreferencesValues;
            transfer.serverURL = transfer.DecryptString(prefs["ServerURL"]);
            transfer.ServerPort = prefs["FTPPort"];
            transfer.Username = transfer.DecryptString(prefs["FTPLogin"]);
            transfer.Password = transfer.DecryptString(prefs["FTPPassword"]);
            transfer.AccountGroup = transfer.DecryptString(prefs["Authentication"]);
            transfer.ST_OverrideHS = true;
            transfer.ST_FileExt = "1";
            transfer.ST_LOGFolder = work;
            transfer.MDBPath = work;
            transfer.BackupLogPath = Path.Combine(work, "BackupLog.log");
            transfer.BackupProgressStatus = "Running";
        }

        public void Dispose()
        {
            transfer.DisConnectFTP();
            server.Dispose();
            try { Directory.Delete(work, true); } catch (IOException) { }
        }

        private object Call(string method, params object[] args) =>
            typeof(TransferLibrary).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(transfer, args);

        [Fact]
        public void PreparedFileIsResumedOnTheServerAndItsSizeVerified()
        {
            Assert.True(transfer.ConnectFTP());
            Assert.True(transfer.DoMakeDirectory("A1F"));

            byte[] prepared = new byte[300000];
            new Random(7).NextBytes(prepared);
            string local = Path.Combine(work, "Cache", "A1F", "doc_201901011200.rbx");
            Directory.CreateDirectory(Path.GetDirectoryName(local));
            File.WriteAllBytes(local, prepared);

            // An earlier session broke off after the first 100000 bytes (marked here, so that a
            // resumed upload keeps them and a fresh one would not). The client sends the name with
            // its NewExt mark ("….rbx1"), which the server keeps without it.
            string stored = server.FileOf("/A1F/doc_201901011200.rbx");
            Directory.CreateDirectory(Path.GetDirectoryName(stored));
            byte[] sent = new byte[100000];
            using (var partial = File.Create(stored)) partial.Write(sent, 0, sent.Length);

            // The steps StartTransfer takes for each prepared row: put with restart, then SIZE.
            Assert.True((bool)Call("FileTransfer", local, "A1F", "doc_201901011200.rbx", "C:\\Data\\doc.txt", (long)prepared.Length, false));
            long size = (long)Call("VerifyServer", "/A1F/doc_201901011200.rbx", 0L);

            Assert.Equal(prepared.Length, size);
            byte[] held = File.ReadAllBytes(stored);
            Assert.Equal(sent, held.Take(sent.Length));
            Assert.Equal(prepared.Skip(sent.Length), held.Skip(sent.Length));
        }

        [Fact]
        public void IntegrityRetryOfACopyWhoseServerSizeKeepsDifferingStopsAtTheRetryLimitAndFails()
        {
            Assert.True(transfer.ConnectFTP());
            Assert.True(transfer.DoMakeDirectory("A1F"));
            string local = Path.Combine(work, "Cache", "A1F", "doc_201901011200.rbx");
            Directory.CreateDirectory(Path.GetDirectoryName(local));
            File.WriteAllBytes(local, new byte[5000]);
            transfer.bOverrideTransfer = true;
            transfer.FTPFileRetry = 3;

            // The catalogue's prepared size is not the prepared copy's, so every upload's size check differs.
            Assert.False((bool)Call("FileTransfer", local, "A1F", "doc_201901011200.rbx", "C:\\Data\\doc.txt", 6000L, true));
            Assert.Equal(5000, new FileInfo(server.FileOf("/A1F/doc_201901011200.rbx")).Length);
        }

        [Fact]
        public void IntegrityRetryThroughTheRetryToolLeavesNoLoginOnDisk()
        {
            Assert.True(transfer.ConnectFTP());
            Assert.True(transfer.DoMakeDirectory("A1F"));
            string local = Path.Combine(work, "Cache", "A1F", "doc_201901011200.rbx");
            Directory.CreateDirectory(Path.GetDirectoryName(local));
            File.WriteAllBytes(local, new byte[5000]);

            // The retry goes to the external tool through BCTransfer.ini, which holds the login;
            // the tool is not here, so it ends with no transfer status.
            Call("FileTransfer", local, "A1F", "doc_201901011200.rbx", "C:\\Data\\doc.txt", 5000L, true);
            Assert.False(File.Exists(Path.Combine(work, "BCTransfer.ini")));
        }

        [Fact]
        public void SessionInfoFileGoesToTheServerAndComesBack()
        {
            Assert.True(transfer.ConnectFTP());
            string local = Path.Combine(work, "%session$info.ini");
            var ini = new TransferLibrary.INIFile(local);
            ini.IniWriteValue("Session", "SetName", "Daily");
            ini.IniWriteValue("Session", "RcdID", "41");

            Assert.True(transfer.SendSessionInfo(local, "%session$info.ini"));
            Assert.True(transfer.CheckSessionInfo("%session$info.ini"));
            Assert.Equal(File.ReadAllText(local), File.ReadAllText(server.FileOf("%session$info.ini")));

            File.Delete(local);
            Assert.True(transfer.DownloadSessionInfo("%session$info.ini", local));
            Assert.Equal("41", ini.IniReadValue("Session", "RcdID"));
        }

        [Fact]
        public void LogoutClosesTheSession()
        {
            Assert.True(transfer.ConnectFTP());
            string local = Path.Combine(work, "%session$info.ini");
            File.WriteAllText(local, "[Session]\r\nSetName=Daily\r\n");

            Assert.True(transfer.Logout());
            Assert.False(transfer.SendSessionInfo(local, "%session$info.ini"));
            Assert.False(File.Exists(server.FileOf("%session$info.ini")));
        }

        [Fact]
        public void SuspendedAccountIsReportedAndStoresNothing()
        {
            server.AddAccount("held", "heldpass", "Default", "suspended");
            transfer.Username = "held";
            transfer.Password = "heldpass";

            // The refused login is no connection, also when the run tries again.
            Assert.False(transfer.ConnectFTP());
            Assert.False(transfer.ConnectFTP());

            // The reason goes to the run's status (BCComplete.ini ServerQuotaError); the server takes nothing.
            Assert.Equal("531 Account Suspended.", transfer.ST_ServerQuotaError);
            transfer.DoMakeDirectory("A1F");
            Assert.False(Directory.Exists(Path.Combine(server.Folder, "held", "A1F")));
        }
    }
}
