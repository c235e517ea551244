// Stand-in for the maker's SQL backup agent (SQLBackupAgent): backs a database up to a file,
// verifies it and reads its header, by sending BACKUP/RESTORE statements to the SQL Server that
// the ADO connection it is given points at (through System.Data.SqlClient). Restoring a database from its
// backup files needs the agent's own SQL Server, which is not here: it finds no data folder and restores
// nothing, so the restore reports its failure.
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text.RegularExpressions;

namespace SQLBackupAgent
{
    public enum BackupTypes { Full = 0, Differential = 1, Log = 2 }
    public enum BackupFileProperties { sbkLastFullBackupLSN, sbkCheckPointLSN }

    public class SQLBackup
    {
        private string lastError = "";

        /// <summary>The ADODB connection to the instance (its ConnectionString is used).</summary>
        public object ADO_SQLConnection { get; set; }

        public string LastError => lastError;

        public string GetDbDefaultLocation(string sBackupFile)
        {
            lastError = "No SQL Server backup agent on this machine.";
            return "";
        }

        public bool RestoreBackupSet(string sDatabase, string sDataFolder, ref Array arrFiles)
        {
            lastError = "No SQL Server backup agent on this machine; database " + sDatabase + " not restored.";
            return false;
        }

        public bool BackupDatabase(string sDatabase, string sFile, BackupTypes type)
        {
            string sql = (type == BackupTypes.Log ? "BACKUP LOG [" : "BACKUP DATABASE [") + sDatabase.Replace("]", "]]") + "] TO DISK = @file" +
                         (type == BackupTypes.Differential ? " WITH DIFFERENTIAL, INIT" : " WITH INIT");
            return Run(sql, sFile, null);
        }

        public bool VerifyBackup(string sFile)
        {
            return Run("RESTORE VERIFYONLY FROM DISK = @file", sFile, null);
        }

        public string GetBackupFileProperty(string sFile, BackupFileProperties property)
        {
            DataTable header = new DataTable();
            if (!Run("RESTORE HEADERONLY FROM DISK = @file", sFile, header) || header.Rows.Count == 0) return "";
            string column = property == BackupFileProperties.sbkCheckPointLSN ? "CheckpointLSN" : "DatabaseBackupLSN";
            return header.Columns.Contains(column) ? Convert.ToString(header.Rows[0][column]) : "";
        }

        public string GetErrors(bool bClear)
        {
            string s = lastError;
            if (bClear) lastError = "";
            return s;
        }

        private bool Run(string sql, string sFile, DataTable result)
        {
            try
            {
                object cs = ADO_SQLConnection == null ? null : ADO_SQLConnection.GetType().GetProperty("ConnectionString").GetValue(ADO_SQLConnection, null);
                string connection = Regex.Replace(Convert.ToString(cs), @"Provider=[^;]*;?", "", RegexOptions.IgnoreCase);
                using (SqlConnection con = new SqlConnection(connection))
                using (SqlCommand cmd = new SqlCommand(sql, con))
                {
                    cmd.Parameters.AddWithValue("@file", sFile);
                    cmd.CommandTimeout = 0;
                    con.Open();
                    if (result != null) new SqlDataAdapter(cmd).Fill(result);
                    else cmd.ExecuteNonQuery();
                }
                return true;
            }
            catch (Exception ex)
            {
                lastError = ex.Message;
                return false;
            }
        }
    }
}
