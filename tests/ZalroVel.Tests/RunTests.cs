using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using TestSupport;
using Xunit;

namespace ZalroVel.Tests
{
    /// <summary>
    /// A backup run as the client starts it: rbclient.exe with the command that 003 sends, on a set
    /// of the catalogue in the SQL Server stand-in, to the backup server stand-in. The window's scan,
    /// transfer session and status steps run; the Jet-only batch catalogues are not here (see the README).
    /// The client's settings go to a registry of the run's own (MONO_REGISTRY_PATH of the started
    /// program), so that test runs beside it do not read or change them.
    /// </summary>
    public class RunTests : IDisposable
    {
        private readonly SqlServerStandIn sql = new SqlServerStandIn(writeSettings: false);
        private readonly BackupServerStandIn server = new BackupServerStandIn();
        private readonly string data;
        private readonly string registry;
        private Process client;

        public RunTests()
        {
            registry = Path.Combine(sql.Folder, "registry");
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
            // The path as 003 starts it: AppFolder & "\rbclient.exe".
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(SqlServerStandIn.FindRoot(), "out") + "\\rbclient.exe\" " + arguments)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            start.EnvironmentVariables["MONO_REGISTRY_PATH"] = registry;
            // SqlClient's integrated-security login under Mono (see SqlServerStandIn.WriteSettings).
            File.WriteAllText(Path.Combine(sql.Folder, "ntlm-users"), "WORKGROUP:" + SqlServerStandIn.DBUser + ":" + SqlServerStandIn.DBPass + "\n");
            start.EnvironmentVariables["NTLM_USER_FILE"] = Path.Combine(sql.Folder, "ntlm-users");
            var settings = new XElement("values",
                Value("DBType", "1"), Value("DBServer", sql.DBServer), Value("DBName", SqlServerStandIn.DBName),
                Value("DBUser", SqlServerStandIn.DBUser), Value("DBPass", SqlServerStandIn.DBPass),
                Value("ClientDB", sql.Folder + "/"), Value("OverrideHS", "True"));
            foreach (string key in new[] { "software/fennovik, inc./quadavio/settings", "software/wow6432node/fennovik, inc./quadavio/settings" })
            {
                Directory.CreateDirectory(Path.Combine(registry, "LocalMachine", key));
                settings.Save(Path.Combine(registry, "LocalMachine", key, "values.xml"));
            }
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

        private static XElement Value(string name, string value) =>
            new XElement("value", new XAttribute("name", name), new XAttribute("type", "string"), value);

        /// <summary>The session's backup log, which the run names in its NP_BackupLog setting.</summary>
        private string BackupLog()
        {
            string values = Path.Combine(registry, "LocalMachine", "software/fennovik, inc./quadavio/settings", "values.xml");
            try
            {
                string name = XDocument.Load(values).Root.Elements("value").Where(v => (string)v.Attribute("name") == "NP_BackupLog").Select(v => v.Value).FirstOrDefault();
                return string.IsNullOrEmpty(name) ? null : Path.Combine(sql.Folder, name);
            }
            catch (Exception) { return null; }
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
