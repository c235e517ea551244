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
    /// of the catalogue in the SQL Server stand-in, to the backup server stand-in, with the batch
    /// databases that the build makes (TempDB) in the client folder, as installed.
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
            Directory.CreateDirectory(Path.Combine(data, "sub"));
            File.WriteAllText(Path.Combine(data, "a.txt"), "first");
            File.WriteAllText(Path.Combine(data, "sub", "b.txt"), "second");
            var big = new byte[1200000];
            new Random(5).NextBytes(big);
            File.WriteAllBytes(Path.Combine(data, "big.bin"), big);
            Directory.CreateDirectory(Path.Combine(sql.Folder, "TempDB"));
            foreach (string template in new[] { "tempDB.mdb", "DBTemp.mdb" })
                File.Copy(Path.Combine(SqlServerStandIn.FindRoot(), "out", "TempDB", template), Path.Combine(sql.Folder, "TempDB", template));
            sql.Execute("INSERT INTO SetNames (Name, BUType, AutoSelect) VALUES (@p0, 1, 0)", "Daily");
            // The folder as the wizard keeps it: its parent and its name.
            sql.Execute("INSERT INTO BackupSet (SetNameID, FilePath, FileName, Type, Status) VALUES (1, @p0, 'data', 2, 2)", sql.Folder);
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

        /// <summary>Starts rbclient.exe; a <paramref name="bufferSize"/> (bytes a second) slows the transfer down.</summary>
        private void Start(string arguments, string bufferSize = "6553600", string lang = null, string timeout = null, string clientDB = null)
        {
            // The path as 003 starts it: AppFolder & "\rbclient.exe".
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(SqlServerStandIn.FindRoot(), "out") + "\\rbclient.exe\" " + arguments)
            {
                UseShellExecute = false,
                WorkingDirectory = sql.Folder,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            start.EnvironmentVariables["MONO_REGISTRY_PATH"] = registry;
            if (lang != null) start.EnvironmentVariables["LANG"] = lang;
            // SqlClient's integrated-security login under Mono (see SqlServerStandIn.WriteSettings).
            File.WriteAllText(Path.Combine(sql.Folder, "ntlm-users"), "WORKGROUP:" + SqlServerStandIn.DBUser + ":" + SqlServerStandIn.DBPass + "\n");
            start.EnvironmentVariables["NTLM_USER_FILE"] = Path.Combine(sql.Folder, "ntlm-users");
            var settings = new XElement("values",
                Value("DBType", "1"), Value("DBServer", sql.DBServer), Value("DBName", SqlServerStandIn.DBName),
                Value("DBUser", SqlServerStandIn.DBUser), Value("DBPass", SqlServerStandIn.DBPass),
                Value("ClientDB", clientDB ?? sql.Folder + "/"), Value("OverrideHS", "True"), Value("BufferSize", bufferSize));
            if (timeout != null) settings.Add(Value("Timeout", timeout));
            // The application folder, which the run reads before ClientDB.
            if (clientDB != null) settings.Add(Value("ApplicationFolder", sql.Folder + "/"));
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

        /// <summary>Waits until the set's session is finished (BackupAudit status 6).</summary>
        private void WaitForFinishedSession()
        {
            for (var deadline = DateTime.UtcNow.AddSeconds(120); DateTime.UtcNow < deadline; Thread.Sleep(500))
                if (Convert.ToString(sql.Scalar("SELECT Status FROM BackupAudit WHERE SetNameID = 1")) == "6") return;
            throw new TimeoutException("The session did not finish:\n" + File.ReadAllText(BackupLog() ?? Path.Combine(sql.Folder, "SessionLog.txt")));
        }

        /// <summary>
        /// The set's three files are catalogued under session 001, each with its stored copy, of its
        /// prepared size, in <paramref name="folder"/> (the server's session folder, or the copy-to-disk one).
        /// </summary>
        private void AssertStored(Func<string, string> folder)
        {
            var rows = sql.Query("SELECT Filename, StoreName, SubFolder, PrepSize FROM Catalog WHERE SetNameID = 1 AND Extension = '001' ORDER BY Filename").Rows.Cast<System.Data.DataRow>().ToList();
            Assert.Equal(new[] { "a.txt", "big.bin", "sub/b.txt" }, rows.Select(r => ((string)r["Filename"]).Substring(data.Length + 1)));
            foreach (var r in rows)
            {
                var stored = new FileInfo(Path.Combine(folder((string)r["SubFolder"]), (string)r["StoreName"]));
                Assert.True(stored.Exists, stored.FullName);
                Assert.Equal(Convert.ToInt64(r["PrepSize"]), stored.Length);
            }
            var audit = sql.Query("SELECT Selected, Transferred FROM BackupAudit WHERE SetNameID = 1").Rows[0];
            Assert.Equal(3, Convert.ToInt32(audit["Selected"]));
            Assert.Equal(3, Convert.ToInt32(audit["Transferred"]));
        }

        [Fact]
        public void RunOfASetStoresItsFilesOnTheServerAndCataloguesThem()
        {
            Start("run Daily");

            WaitForFinishedSession();

            AssertStored(sub => server.FileOf(sub));
            Assert.Contains("BackupSet Name         : Daily (SetID: 1, Ext: 001)", File.ReadAllText(BackupLog()));
            Assert.Equal("Daily", new INIFile(server.FileOf("%session$info.ini")).IniReadValue("Session", "SetName"));
        }

        [Fact]
        public void RunWithASessionQuotaOf4096MBStoresEveryFile()
        {
            sql.Execute("UPDATE Schedule SET SizeLimit = 4096 WHERE SetNameID = 1");
            Start("run Daily");

            WaitForFinishedSession();

            AssertStored(sub => server.FileOf(sub));
        }

        [Fact]
        public void RunWithANonNumericTimeoutSettingStoresEveryFile()
        {
            // A timeout that is not a number is taken as the default, as a missing one is.
            Start("run Daily", timeout: "30s");

            WaitForFinishedSession();

            AssertStored(sub => server.FileOf(sub));
        }

        [Fact]
        public void RunUnderAThaiSystemStampsTheSessionWithTodaysDate()
        {
            // The Thai culture counts years in the Buddhist era, 543 years ahead of the server.
            Start("run Daily", lang: "th_TH.UTF-8");

            WaitForFinishedSession();

            AssertStored(sub => server.FileOf(sub));
            var audit = sql.Query("SELECT StartTimeStamp, DateStamp FROM BackupAudit WHERE SetNameID = 1").Rows[0];
            Assert.Equal(DateTime.Now.Year, Convert.ToDateTime(audit["StartTimeStamp"]).Year);
            Assert.Equal(DateTime.Now.Year, Convert.ToDateTime(audit["DateStamp"]).Year);
        }

        [Fact]
        public void ResumeSendsWhatARunEndedDuringTheTransferLeft()
        {
            // At 100 KB a second the large file takes seconds; the run is ended while it is sent.
            Start("run Daily", "100000");
            for (var deadline = DateTime.UtcNow.AddSeconds(120); !Directory.Exists(server.FileOf("/001")) || Directory.GetFiles(server.FileOf("/001")).Length < 2; Thread.Sleep(200))
                if (DateTime.UtcNow > deadline) throw new TimeoutException("Nothing was sent.");
            KillTree(client.Id);
            Assert.NotEqual("6", Convert.ToString(sql.Scalar("SELECT Status FROM BackupAudit WHERE SetNameID = 1")));

            Start("1 R");

            WaitForFinishedSession();
            AssertStored(sub => server.FileOf(sub));
        }

        [Fact]
        public void CopyToDiskRunLeavesThePreparedCopiesInThePathGiven()
        {
            string target = Path.Combine(sql.Folder, "disk");
            Directory.CreateDirectory(target);
            // ClientDB names another folder than the application folder that the run reads.
            Directory.CreateDirectory(Path.Combine(sql.Folder, "client"));
            Start("runc2d$$Daily$$" + target, clientDB: Path.Combine(sql.Folder, "client") + "/");

            WaitForFinishedSession();

            AssertStored(sub => Path.Combine(target, sub.Trim('/')));
            Assert.Contains("Copy-to-Disk Path      : " + target, File.ReadAllText(BackupLog()));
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
