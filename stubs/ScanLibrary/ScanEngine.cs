// Stand-in for the maker's preparation engine (ScanLibrary.ScanEngine). The backup window hands
// it the batch catalogue (DBPath_MDB + DBName_MDB) and the run's settings; StartPreprationThread
// takes up to BatchCount of the set's rows that the scan left in [Catalog] into [Catalog_Temp] at
// ProcessStage '0' (removing them from [Catalog]), then prepares every row at ProcessStage '0': the
// file is zipped (one entry, as the restore engine unzips it) and,
// when the set has an encryption password, encrypted (AES-256, key from SHA-256 of the plain key in SecureKey,
// random IV written first) into <TempPathLocation>\Cache\<SubFolder>\<StoreName>, the row gets its
// PrepSize and ProcessStage '2' (ready for transfer), and the counters move on. The batch
// catalogue is a Jet database, opened through OleDb (stubs/OleDb outside Windows).
// A copy-to-disk run (TempPathLocation_C2D set) prepares into that folder instead of <TempPathLocation>\Cache,
// where the copy is stored: its rows get ProcessStage '4' (stored, nothing to transfer), which the batch copy reads.
using System;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace ScanLibrary
{
    public class ScanEngine
    {
        #region Settings handed in by the backup window
        public int SetID { get; set; }
        public string Extension { get; set; }
        public string Version { get; set; }
        public int schType { get; set; }
        public int FileSelection { get; set; }
        public bool ArchieveBit { get; set; }
        public bool IsDifferential { get; set; }
        public bool BitBackup { get; set; }
        public string BitBackupTemp { get; set; }
        public string BITBACKUP_TEMPPATH { get; set; }
        public int PatchMode { get; set; }
        public int NumOfPatches { get; set; }
        public int ThresholdSize { get; set; }
        public bool SetFirstBackupOverride { get; set; }
        public string SecureKey { get; set; }
        public int EncryptMethod { get; set; }
        public string HexKey { get; set; }
        public string UnsecureKey { get; set; }
        public int StoreNameChars { get; set; }
        public string TempPathLocation { get; set; }
        public string TempPathLocation_C2D { get; set; }
        public string TempLocation_C2D { get; set; }
        public string VssTempPath { get; set; }
        public double TempSpaces { get; set; }
        public bool IsServerTrans { get; set; }
        public bool IsLocalTrans { get; set; }
        public bool IsCloudTrans { get; set; }
        public bool IsC2DTrans { get; set; }
        public bool IsResumeLast { get; set; }
        public bool IsScanCompleted { get; set; }
        public bool CatalogTemp { get; set; }
        public string DBPath_MDB { get; set; }
        public string DBName_MDB { get; set; }
        public string Active_TransDB_Name { get; set; }
        public long BatchCount { get; set; }
        public int PrepBatch { get; set; }
        public int QueueLimit { get; set; }
        public int LogLevel { get; set; }
        public int iLogLevel { get; set; }
        public string sNPLog { get; set; }
        public string BackupLog { get; set; }
        public string SessionLog { get; set; }
        public string BackupProgressStatus { get; set; }
        public bool PausePrepration { get; set; }
        #endregion

        #region State read back by the backup window
        public long FilesPrepared { get; set; }
        public long FilesNotPrepared { get; set; }
        public long WarnCount { get; set; }
        public long BA_BytesPrepared { get; set; }
        public long BA_CBytesPrepared { get; set; }
        public long BA_SkippedBytes { get; set; }
        public long schFilesToProcess { get; set; }
        public string PreprationStatus { get; set; } = "Ready";
        public string PrepareProgress { get; set; } = "";
        public string Err_in_Del_DB { get; set; } = "";
        public bool IsStartScan { get; set; }
        public bool IsDriveMissing { get; set; }
        public bool PrepTmr { get; set; } = true;
        public bool TransTmr { get; set; } = true;
        #endregion

        private Thread thPrep;

        /// <summary>Prepares the batch's waiting rows on a background thread; one run at a time.</summary>
        public void StartPreprationThread()
        {
            if (thPrep != null && thPrep.IsAlive) return;
            PreprationStatus = "Running";
            thPrep = new Thread(PrepareBatch) { IsBackground = true };
            thPrep.Start();
        }

        private void PrepareBatch()
        {
            string connection = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + Path.Combine(DBPath_MDB ?? "", DBName_MDB ?? "") + "; Mode=16";
            try
            {
                DataTable rows = new DataTable();
                using (OleDbConnection con = new OleDbConnection(connection))
                {
                    con.Open();
                    TakeScannedRows(con);
                    using (OleDbDataAdapter da = new OleDbDataAdapter("SELECT * FROM [Catalog_Temp] WHERE ProcessStage = '0' AND SetNameID = " + SetID, con))
                        da.Fill(rows);
                    schFilesToProcess = rows.Rows.Count;
                    foreach (DataRow r in rows.Rows)
                    {
                        while (PausePrepration && BackupProgressStatus != "Cancel") Thread.Sleep(500);
                        if (BackupProgressStatus == "Cancel") break;
                        string source = Convert.ToString(r["FileName"]);
                        string target = Path.Combine(Path.Combine(string.IsNullOrEmpty(TempPathLocation_C2D) ? Path.Combine(TempPathLocation ?? "", "Cache") : TempPathLocation_C2D, Convert.ToString(r["SubFolder"]).Trim('/', '\\')), Convert.ToString(r["StoreName"]));
                        PrepareProgress = "Preparing " + source;
                        string stage = string.IsNullOrEmpty(TempPathLocation_C2D) ? "2" : "4";
                        long prepSize = 0;
                        try
                        {
                            prepSize = PrepareFile(source, target);
                            FilesPrepared++;
                            BA_BytesPrepared += Convert.ToInt64(r["OrigSize"]);
                            BA_CBytesPrepared += prepSize;
                        }
                        catch (Exception)
                        {
                            stage = "3";
                            FilesNotPrepared++;
                            WarnCount++;
                            BA_SkippedBytes += Convert.ToInt64(r["OrigSize"]);
                        }
                        using (OleDbCommand cmd = new OleDbCommand("UPDATE [Catalog_Temp] SET ProcessStage = ?, PrepSize = ? WHERE ID = ?", con))
                        {
                            cmd.Parameters.AddWithValue("ProcessStage", stage);
                            cmd.Parameters.AddWithValue("PrepSize", prepSize);
                            cmd.Parameters.AddWithValue("ID", r["ID"]);
                            cmd.ExecuteNonQuery();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Err_in_Del_DB = DBName_MDB ?? "";
                PrepareProgress = "Preparation failed: " + ex.Message;
            }
            PrepareProgress = "";
            PreprationStatus = "Ready";
        }

        /// <summary>Moves the next BatchCount of the set's scanned rows from [Catalog] into [Catalog_Temp] at ProcessStage '0'.</summary>
        private void TakeScannedRows(OleDbConnection con)
        {
            DataTable scanned = new DataTable();
            using (OleDbCommand select = new OleDbCommand("SELECT " + (BatchCount > 0 ? "TOP " + BatchCount + " " : "") + "* FROM [Catalog] WHERE [SetNameID] = ? ORDER BY [ID]", con))
            {
                select.Parameters.AddWithValue("SetNameID", SetID);
                new OleDbDataAdapter(select).Fill(scanned);
            }
            foreach (DataRow r in scanned.Rows)
            {
                var columns = new StringBuilder();
                using (OleDbCommand insert = new OleDbCommand("", con))
                {
                    foreach (DataColumn c in scanned.Columns)
                    {
                        if (c.ColumnName == "ID" || c.ColumnName == "ProcessStage") continue;
                        columns.Append("[" + c.ColumnName + "], ");
                        insert.Parameters.AddWithValue(c.ColumnName, r[c]);
                    }
                    insert.CommandText = "INSERT INTO [Catalog_Temp] (" + columns + "[ProcessStage]) VALUES (" +
                        string.Concat(Enumerable.Repeat("?, ", insert.Parameters.Count)) + "'0')";
                    insert.ExecuteNonQuery();
                }
                using (OleDbCommand delete = new OleDbCommand("DELETE FROM [Catalog] WHERE [ID] = ?", con))
                {
                    delete.Parameters.AddWithValue("ID", r["ID"]);
                    delete.ExecuteNonQuery();
                }
            }
        }

        /// <summary>Compresses, and with a password encrypts, one file; returns the prepared size.</summary>
        public long PrepareFile(string source, string target)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            using (FileStream input = File.OpenRead(source))
            using (FileStream output = File.Create(target))
            {
                Stream sink = output;
                ICryptoTransform encryptor = null;
                if (EncryptMethod != 0 && !string.IsNullOrEmpty(SecureKey))
                {
                    // SecureKey is the key as the catalogue keeps it (Preferences.EncryptPW, DESBytes hex), which
                    // the backup window hands on as it reads it; the restore reads the plain key back the same way.
                    string key = SecureKey;
                    key = new DESBytes.clsDESBytes().DecryptBYTES(ref key);
                    Aes aes = Aes.Create();
                    using (SHA256 sha = SHA256.Create()) aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key));
                    aes.GenerateIV();
                    output.Write(aes.IV, 0, aes.IV.Length);
                    encryptor = aes.CreateEncryptor();
                    sink = new CryptoStream(output, encryptor, CryptoStreamMode.Write);
                }
                using (ZipArchive zip = new ZipArchive(sink, ZipArchiveMode.Create, true))
                using (Stream entry = zip.CreateEntry(Path.GetFileName(source), CompressionLevel.Optimal).Open())
                    input.CopyTo(entry);
                if (sink is CryptoStream) ((CryptoStream)sink).FlushFinalBlock();
                output.Flush();
                return output.Length;
            }
        }
    }
}
