/*
 * Drives the backup form's scan and store-name steps directly, without showing the form. Private
 * fields and methods of frmBackupProgress are reached by reflection. The run's settings sit in
 * static classes (BackupSet_Info, RKey, DBConn) that each test sets before its call and that are
 * left as the last test set them. Each test gets its own temporary folder for the files it scans
 * or names; the constructor creates it and Dispose deletes it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using TestSupport;
using Xunit;

namespace ZalroVel.Tests
{
    /// <summary>The scan's per-file decision of the backup window and the store names it gives.</summary>
    public class ScanTests : IDisposable
    {
        private readonly string work = Path.Combine(Path.GetTempPath(), "zalrovel-" + Guid.NewGuid().ToString("N"));

        public ScanTests()
        {
            Directory.CreateDirectory(work);
        }

        public void Dispose()
        {
            try { Directory.Delete(work, true); } catch (IOException) { }
        }

        /// <summary>
        /// Reads a private instance field of the form by name. GetField returns null for an unknown
        /// name, so a renamed field shows up here as a NullReferenceException.
        /// </summary>
        private static object Field(object o, string name) =>
            typeof(frmBackupProgress).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(o);

        [Fact]
        public void ScanKeepsFilesByFiltersAndTheIncrementalDate()
        {
            using (var form = new frmBackupProgress())
            {
                typeof(frmBackupProgress).GetField("log", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(form, new LogWriter());
                ((Schedule)Field(form, "Sch_Prop")).FileSelection = (int)BPCentral_FileSelection.Intellisense;
                ((ArrayList)Field(form, "arrWildCards")).Add("*temp*");
                ((List<string>)Field(form, "lstFileExclusions")).Add(".bak");
                BackupSet_Info.BackupType = 1;
                BackupSet_Info.FastPickDate = new DateTime(2020, 1, 1);
                MethodInfo filter = typeof(frmBackupProgress).GetMethod("Filter_Data_Delimon", BindingFlags.Instance | BindingFlags.NonPublic);
                var included = (List<Included_Files>)Field(form, "lstIncludedFiles");

                void Scan(string name, DateTime modified)
                {
                    string path = Path.Combine(work, name);
                    File.WriteAllText(path, name);
                    // Passes the file, its path and its extension, the same date for both date
                    // arguments, and a size of 10. A file that passes is appended to
                    // lstIncludedFiles, which Kept reads back by file name.
                    filter.Invoke(form, new object[] { new Delimon.Win32.IO.FileInfo(path), path, Path.GetExtension(path), modified, modified, 10L });
                }
                string[] Kept() => included.Select(f => Path.GetFileName(f.Filepath)).ToArray();

                // A later backup of the set: only what changed since the last session's date.
                BackupSet_Info.Incremental_FirstTime = false;
                Scan("changed.txt", new DateTime(2021, 5, 1));
                Scan("unchanged.txt", new DateTime(2019, 5, 1));
                Scan("changed.bak", new DateTime(2021, 5, 1));
                Scan("mytemp.doc", new DateTime(2021, 5, 1));
                Scan("desktop.lnk", new DateTime(2021, 5, 1));
                // Only changed.txt survives. unchanged.txt is older than the 2020 pick date,
                // changed.bak hits the .bak exclusion and mytemp.doc the *temp* wildcard.
                // desktop.lnk is dropped too, though neither filter added here matches it.
                Assert.Equal(new[] { "changed.txt" }, Kept());

                // The set's first backup takes every file that the filters let through.
                included.Clear();
                // With Incremental_FirstTime set, the 2019 date no longer drops unchanged.txt,
                // while the .bak exclusion still drops changed.bak.
                BackupSet_Info.Incremental_FirstTime = true;
                Scan("unchanged.txt", new DateTime(2019, 5, 1));
                Scan("changed.bak", new DateTime(2019, 5, 1));
                Assert.Equal(new[] { "unchanged.txt" }, Kept());
            }
        }

        [Fact]
        public void SqlPluginDifferentialAtThePercentageLimitForcesAFullBackup()
        {
            using (var sql = new SqlServerStandIn(writeSettings: false))
            using (var form = new frmBackupProgress())
            {
                typeof(frmBackupProgress).GetField("log", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(form, new LogWriter());
                DBConn.DB_Type = (int)DBTypes.SQLDB;
                DBConn.ConnectionString = sql.ConnectionString;
                BackupSet_Info.SetNameID = 1;
                // The full backup of 1000 bytes, then a differential of 600: 60 percent of it.
                sql.Execute("INSERT INTO Catalog (SetNameID, Filename, SubFolder, DependentFolder, DependentSN, OrigSize, TrfResult) VALUES (1, '/SQL/Sales.bak', '/001', 'Full', 'SN1', 1000, 0)");
                sql.Execute("INSERT INTO Catalog (SetNameID, Filename, SubFolder, DependentFolder, DependentSN, OrigSize, TrfResult) VALUES (1, '/SQL/Sales.bak', '/002', '/001', 'SN1', 600, 0)");
                // The differential of 600 bytes on a full backup of 1000 is 60 percent, above
                // SQL_DiffPerct of 50, so the check turns SQL_AllowDifferential off.
                RKey.SQL_DiffMaxCount = 0;
                RKey.SQL_DiffPerct = 50;
                RKey.SQL_AllowDifferential = true;
                // The plug-in's key, as a configured SQL Server plug-in has it.
                Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\" + RKey.QUADAVIO_SQL_SERVER).Close();

                // The path matches both Catalog rows; the nulls fill the remaining arguments. The
                // outcome is read from the static RKey afterwards, not from these.
                var args = new object[] { "/SQL/Sales.bak", null, null, null };
                typeof(frmBackupProgress).GetMethod("get_Plugin_Backup_Type", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(form, args);

                Assert.False(RKey.SQL_AllowDifferential);
            }
        }

        [Fact]
        public void StoreNameCarriesNameDateCrcSizeCountDriveTypeAndSessionFolder()
        {
            // The current directory is process-wide. It is moved into the work folder so the
            // relative "C:/Data" lands there, and it is restored in finally so later tests do not
            // resolve paths in a deleted folder.
            string cwd = Directory.GetCurrentDirectory();
            Directory.SetCurrentDirectory(work);
            try
            {
                // The client's file names carry a drive; here "C:" is a folder below the work folder.
                string source = "C:/Data/Quarter Report.txt";
                Directory.CreateDirectory("C:/Data");
                File.WriteAllBytes(source, new byte[1536]);
                RKey.StoreNameChars = 8;
                RKey.SVERSION = "1";

                string name = new GenerateStoreName().StoreNameCreate(source, "A1F", 12, 3, 0, "");

                string crc = GenerateStoreName.CalculateCRC(source);
                Assert.Equal(8, crc.Length);
                // Twelve free digits stand where the date goes. After the CRC come the 1536-byte
                // size padded to twelve digits, the 12 passed in padded to seven, and the session
                // folder A1F before ".rbx".
                Assert.Matches("^Quarter__[0-9]{12}\\." + crc + "000000001536" + "0000012" + "67" + "F" + "N" + "N" + "A1F\\.rbx$", name);
            }
            finally
            {
                Directory.SetCurrentDirectory(cwd);
            }
        }
    }
}
