using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.Win32;
using TestSupport;
using Xunit;

namespace ZalroVel.Tests
{
    /// <summary>
    /// A backup run as the client starts it: rbclient.exe with the command that 003 sends, on a set
    /// of the catalogue in the SQL Server stand-in, to the backup server stand-in. The window's scan,
    /// transfer session and status steps run; the Jet-only batch catalogues are not here (see the README).
    /// </summary>
    public class RunTests : IDisposable
    {
        private readonly SqlServerStandIn sql = new SqlServerStandIn();
        private readonly BackupServerStandIn server = new BackupServerStandIn();
        private readonly string data;
        private Process client;

        public RunTests()
        {
            data = Path.Combine(sql.Folder, "data");
            Directory.CreateDirectory(data);
            File.WriteAllText(Path.Combine(data, "a.txt"), "first");
            File.WriteAllText(Path.Combine(data, "b.txt"), "second");
            sql.Execute("INSERT INTO SetNames (Name, BUType, AutoSelect) VALUES (@p0, 1, 0)", "Daily");
            sql.Execute("INSERT INTO BackupSet (SetNameID, FilePath, FileName, Type, Status) VALUES (1, @p0, '', 0, 2)", data + "/");
            sql.Execute("INSERT INTO Schedule (SetNameID, BUType, FileSelection, EncryptMethod, StoreMethod, BackupLocation) VALUES (1, 1, 1, 0, 1, '1000')");
            var prefs = server.PreferencesValues;
            sql.Execute("UPDATE Preferences SET TempPath = @p0, FTPLogin = @p1, FTPPassword = @p2, ServerURL = @p3, FTPPort = @p4, Authentication = @p5",
                Path.Combine(sql.Folder, "temp") + "/", prefs["FTPLogin"], prefs["FTPPassword"], prefs["ServerURL"], prefs["FTPPort"], prefs["Authentication"]);
        }

        public void Dispose()
        {
            if (client != null) KillTree(client.Id);
            sql.Dispose();
            server.Dispose();
        }

        private void Start(string arguments)
        {
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(SqlServerStandIn.FindRoot(), "out", "rbclient.exe") + "\" " + arguments)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            client = Process.Start(start);
            client.OutputDataReceived += (s, e) => { };
            client.ErrorDataReceived += (s, e) => { };
            client.BeginOutputReadLine();
            client.BeginErrorReadLine();
        }

        /// <summary>Waits until the client folder's file holds the text; returns the file's text.</summary>
        private string WaitFor(Func<string> file, string text)
        {
            string content = "";
            for (var deadline = DateTime.UtcNow.AddSeconds(120); DateTime.UtcNow < deadline; Thread.Sleep(500))
            {
                string path = file();
                try { content = path != null && File.Exists(path) ? File.ReadAllText(path) : ""; } catch (IOException) { }
                if (content.Contains(text)) return content;
            }
            throw new TimeoutException("'" + text + "' not in " + file() + ":\n" + content);
        }

        private string BackupLog()
        {
            using (var key = Registry.LocalMachine.OpenSubKey(SqlServerStandIn.SettingsKey))
            {
                string name = key?.GetValue("NP_BackupLog") as string;
                return string.IsNullOrEmpty(name) ? null : Path.Combine(sql.Folder, name);
            }
        }

        private static void KillTree(int pid)
        {
            try
            {
                foreach (string child in Directory.GetFiles("/proc/" + pid + "/task").SelectMany(t => File.ReadAllText(Path.Combine(t, "children")).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)))
                    KillTree(int.Parse(child));
                Process.GetProcessById(pid).Kill();
            }
            catch (Exception) { }
        }

        [Fact]
        public void RunOfASetScansItsFilesAndCompletes()
        {
            using (var key = Registry.LocalMachine.CreateSubKey(SqlServerStandIn.SettingsKey)) key.SetValue("NP_BackupLog", "");
            Start("run Daily");

            string log = WaitFor(BackupLog, "BACKUP * Daily * COMPLETED");

            Assert.Contains("BackupSet Name         : Daily (SetID: 1, Ext: 001)", log);
            Assert.Contains("Backup Locations       : Server", log);
            // Both files of the set's folder were scanned.
            Assert.Matches(@"SCAN: Identified [0-9]+\(2\) files to Transfer\.", File.ReadAllText(Path.Combine(sql.Folder, "SessionLog.txt")));
            // The transfer logged in to the backup server, made the session folder and sent the session info.
            Assert.True(Directory.Exists(server.FileOf("/001")));
            var session = new INIFile(server.FileOf("%session$info.ini"));
            Assert.Equal("Daily", session.IniReadValue("Session", "SetName"));
            Assert.Equal("001", session.IniReadValue("Session", "Ext"));
        }

        [Fact]
        public void ResumeGoesOnWithTheSessionThatWasLeft()
        {
            // The leftover transaction catalogue of session 00A of set 1.
            Directory.CreateDirectory(Path.Combine(sql.Folder, "TempDB"));
            File.WriteAllText(Path.Combine(sql.Folder, "TempDB", "1_00A_backup_1.mdb"), "");
            Start("1 R");

            WaitFor(() => Path.Combine(sql.Folder, "%session$info.ini"), "Ext=");

            var session = new INIFile(Path.Combine(sql.Folder, "%session$info.ini"));
            Assert.Equal("00A", session.IniReadValue("Session", "Ext"));
            Assert.Equal("Daily", session.IniReadValue("Session", "SetName"));
        }

        [Fact]
        public void CopyToDiskRunGoesToThePathGiven()
        {
            string target = Path.Combine(sql.Folder, "disk");
            Directory.CreateDirectory(target);
            using (var key = Registry.LocalMachine.CreateSubKey(SqlServerStandIn.SettingsKey)) key.SetValue("NP_BackupLog", "");
            Start("runc2d$$Daily$$" + target);

            string log = WaitFor(BackupLog, "Copy-to-Disk Path");

            Assert.Contains("Backup Locations       : Copy-to-disk", log);
            Assert.Contains("Copy-to-Disk Path      : " + target, log);
            Assert.False(File.Exists(Path.Combine(sql.Folder, "C2D.ini")));
        }

        [Fact]
        public void RunOfAnUnknownSetOpensNoWindow()
        {
            Start("run Weekly");

            Assert.True(client.WaitForExit(60000));
            Assert.Equal(2, client.ExitCode);
            Assert.False(File.Exists(Path.Combine(sql.Folder, "SessionLog.txt")));
        }
    }
}
