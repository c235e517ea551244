/*
 * Supplies the shared pieces of TransferLibrary that the transfer code calls into: log overloads
 * and levels, two pass-through properties, trace handlers for the FTP client, database helpers for
 * the temp catalogue and long-path rows, and a managed ini file reader and writer. The Access
 * helpers all go through ExecuteNonQuery_MDB, which opens a fresh connection for each statement
 * and returns -1 on any exception. The SQL Server helpers build their connection from
 * SQLConnString on every call. INIFile rereads and rewrites the whole file on every call, under
 * one lock shared by all its instances in the process.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using Dart.PowerTCP.Ftp;

namespace VelreVel
{
    public partial class TransferLibrary
    {
        #region Log levels and modes
        /// <summary>Levels handed to WriteLogFile as nLevel; a line is written when LogLevel is at least this.</summary>
        public enum enumLogLevel { Normal = 0, Start = 1 }
        public enum enumLogType { Normal = 0, Critical = 1 }

        /// <summary>
        /// Categories run from 0 to 3 and are passed as nLevel. The one-argument WriteLogFile
        /// overload uses OFF by default, and the FTP event handlers below use DEBUG.
        /// </summary>
        private const int gCATEGORY_OFF = 0;
        private const int gCATEGORY_NORMAL = 1;
        private const int gCATEGORY_VERBOSE = 2;
        private const int gCATEGORY_DEBUG = 3;

        /// <summary>Log modes handed to WriteLogFile as LogType: the backup log or the transfer (debug) log.</summary>
        private const int gLOGMODE_DEFAULT = BACKUP_LOG;
        private const int gLOGMODE_VERBOSE = DEBUG_LOG;

        /// <summary>
        /// These fields are static, so every TransferLibrary instance in the process shares one log
        /// name and one level.
        /// </summary>
        private static string strLog = "Transfer.log";
        private static int intLogLevel = 0;
        #endregion

        public static class clsDBType
        {
            public const int DBTYPE_MDB = 0;
            public const int DBTYPE_SQL = 1;
        }

        /// <summary>
        /// Writes at category OFF to DEBUG_LOG. Use the three-argument overload to reach the backup
        /// log.
        /// </summary>
        private static void WriteLogFile(string strmessage)
        {
            WriteLogFile(strmessage, gCATEGORY_OFF, DEBUG_LOG);
        }

        /// <summary>
        /// The caller picks the level, but the destination stays DEBUG_LOG.
        /// </summary>
        private static void WriteLogFile(string strmessage, int nLevel)
        {
            WriteLogFile(strmessage, nLevel, DEBUG_LOG);
        }

        /// <summary>
        /// The batch catalogue connection (DBTemp) that 010 hands over for the current run.
        /// </summary>
        public string ST_DBTempConnString
        {
            get { return sDBTempConnString; }
            set { sDBTempConnString = value; }
        }

        public int FTPQueueLimit
        {
            get { return mlngFTPQueueLimit; }
            set { mlngFTPQueueLimit = value; }
        }

        private void ftpClnt_Trace(object sender, SegmentEventArgs e)
        {
            // bEnableTrace is checked first, so no message is built for each protocol segment
            // while tracing is off.
            if (bEnableTrace) WriteLogFile("Trace: " + e.Segment.ToString(), gCATEGORY_DEBUG, DEBUG_LOG);
        }

        private void ftpClnt_ConnectedChanged(object sender, EventArgs e)
        {
            WriteLogFile("Ftp connected : " + ftpClnt.Connected.ToString(), gCATEGORY_DEBUG, DEBUG_LOG);
        }

        #region Temp catalogue (DBTemp) and long path helpers
        /// <summary>
        /// Marks the batch catalogue of this transfer as transferred in DBNames of the temp
        /// catalogue. On cancel every batch of the set that is still open is closed with it.
        /// </summary>
        private bool UpdateDBTemp_MDB(string sConnString, bool bCancel)
        {
            // A null or empty connection string returns false without opening anything.
            if (string.IsNullOrEmpty(sConnString)) return false;
            // Both forms set Status '3'. The cancel form ignores DBName and changes only rows of
            // the set still at '0', '1' or '2'.
            string sQuery = bCancel
                ? "UPDATE [DBNames] SET [Status] = '3' WHERE SetNameID = ? AND [Status] In ('0', '1', '2')"
                : "UPDATE [DBNames] SET [Status] = '3' WHERE SetNameID = ? AND DBName = ?";
            // Values bind by position. With two '?', SetID fills the first and SR_TempDBName the
            // second. The cancel query has one '?', so only SetID is bound. Zero changed rows
            // still returns true, and only -1 returns false.
            return ExecuteNonQuery_MDB(sConnString, sQuery, SetID, SR_TempDBName) >= 0;
        }

        private bool DeleteCatalogTempforTranspBatch_MDB(string sConnString, int intID)
        {
            // Deleting a row that is not there changes 0 rows and still returns true.
            return ExecuteNonQuery_MDB(sConnString, "DELETE FROM [Catalog_Temp] WHERE [ID] = ?", intID) >= 0;
        }

        private bool DeleteLongPath256_MDB(string sConnString, long lngPathID)
        {
            return ExecuteNonQuery_MDB(sConnString, "DELETE FROM [LongPaths256] WHERE [LPathID] = ?", lngPathID) >= 0;
        }

        /// <summary>
        /// Returns true whenever the statement runs, even if no row matched. Any exception is
        /// logged and gives false.
        /// </summary>
        private bool DeleteLongPath256_SQL(long lngPathID)
        {
            try
            {
                using (SqlConnection con = new SqlConnection(SQLConnString()))
                using (SqlCommand cmd = new SqlCommand("DELETE FROM LongPaths256 WHERE LPathID = @ID", con))
                {
                    cmd.Parameters.AddWithValue("@ID", lngPathID);
                    // Only the deletes set intCommandTimeOut. The SELECT below keeps the
                    // SqlCommand default.
                    cmd.CommandTimeout = intCommandTimeOut;
                    con.Open();
                    cmd.ExecuteNonQuery();
                }
                return true;
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(DeleteLongPath256_SQL()). Ex -- " + ex.Message);
                return false;
            }
        }

        /// <summary>The source path (folder\file) that a long-path row stands for; empty when not found.</summary>
        private string ST_GetFileName_256_MDB(string sConnString, long lngPathID)
        {
            try
            {
                using (OleDbConnection con = new OleDbConnection(sConnString))
                using (OleDbCommand cmd = new OleDbCommand("SELECT SourceFolder, SourceFile FROM [LongPaths256] WHERE [LPathID] = ?", con))
                {
                    // OleDb binds by position, so the name "ID" is only a label.
                    cmd.Parameters.AddWithValue("ID", lngPathID);
                    con.Open();
                    using (OleDbDataReader r = cmd.ExecuteReader())
                        if (r.Read()) return AppendBS(r[0].ToString()) + r[1].ToString();
                }
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(ST_GetFileName_256_MDB()). Ex -- " + ex.Message);
            }
            return "";
        }

        private string ST_GetFileName_256_SQL(long lngPathID)
        {
            try
            {
                using (SqlConnection con = new SqlConnection(SQLConnString()))
                using (SqlCommand cmd = new SqlCommand("SELECT SourceFolder, SourceFile FROM LongPaths256 WHERE LPathID = @ID", con))
                {
                    cmd.Parameters.AddWithValue("@ID", lngPathID);
                    con.Open();
                    using (SqlDataReader r = cmd.ExecuteReader())
                        if (r.Read()) return AppendBS(r[0].ToString()) + r[1].ToString();
                }
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(ST_GetFileName_256_SQL()). Ex -- " + ex.Message);
            }
            return "";
        }

        private string SQLConnString()
        {
            // An empty or null SQLUserName selects Windows authentication. For example, with
            // database D and server S the result is "Initial Catalog=D;Data Source=S;integrated
            // security=SSPI;persist security info=false;". Otherwise uid and password are used in
            // place of the SSPI part.
            return "Initial Catalog=" + SQLDBName + ";Data Source=" + SQLServerName +
                   (string.IsNullOrEmpty(SQLUserName) ? ";integrated security=SSPI;" : ";uid=" + SQLUserName + ";password=" + SQLPassword + ";") +
                   "persist security info=false;";
        }

        /// <summary>Runs one Jet statement with positional parameters; -1 on failure.</summary>
        private int ExecuteNonQuery_MDB(string sConnString, string sQuery, params object[] values)
        {
            try
            {
                using (OleDbConnection con = new OleDbConnection(sConnString))
                using (OleDbCommand cmd = new OleDbCommand(sQuery, con))
                {
                    // The parameter count is the number of '?' in the text. For example,
                    // "...SetNameID = ? AND DBName = ?" splits into 3 pieces, so n = 2. Extra
                    // values are ignored. Too few values throw, and the exception ends in -1.
                    int n = sQuery.Split('?').Length - 1;
                    // A null value is bound as an empty string.
                    for (int i = 0; i < n; i++) cmd.Parameters.AddWithValue("p" + i, values[i] ?? "");
                    cmd.CommandTimeout = intCommandTimeOut;
                    con.Open();
                    return cmd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(ExecuteNonQuery_MDB()). Ex -- " + ex.Message + " Query : " + sQuery);
                return -1;
            }
        }
        #endregion

        /// <summary>
        /// A Windows ini file (sections, key=value lines), read and written in managed code so it
        /// works where kernel32's profile functions do not. 010 uses the same class.
        /// </summary>
        public class INIFile
        {
            public string path;

            public INIFile(string INIPath)
            {
                path = INIPath;
            }

            public void IniWriteValue(string Section, string Key, string Value)
            {
                // Locking on the type serializes every INIFile in this process, whatever its path.
                // Another process, such as the helper that reads the same file, is not covered.
                lock (typeof(INIFile))
                {
                    List<string> lines = File.Exists(path) ? new List<string>(File.ReadAllLines(path)) : new List<string>();
                    int sectionAt = -1, end = lines.Count;
                    for (int i = 0; i < lines.Count; i++)
                    {
                        string t = lines[i].Trim();
                        if (t.StartsWith("[") && t.EndsWith("]"))
                        {
                            if (sectionAt >= 0) { end = i; break; }
                            // When a section name appears twice, the second header ends the scan,
                            // so writes go to the first occurrence only.
                            if (string.Equals(t.Substring(1, t.Length - 2).Trim(), Section, StringComparison.OrdinalIgnoreCase)) sectionAt = i;
                        }
                        else if (sectionAt >= 0 && KeyOf(t, Key))
                        {
                            // The whole line is replaced with Key=Value. Only the first matching
                            // key in the section changes.
                            lines[i] = Key + "=" + Value;
                            File.WriteAllLines(path, lines.ToArray());
                            return;
                        }
                    }
                    // A missing section is appended at the end of the file. An empty or missing
                    // file ends up as just the header and the key.
                    if (sectionAt < 0)
                    {
                        lines.Add("[" + Section + "]");
                        end = lines.Count;
                    }
                    while (end > sectionAt + 1 && lines[end - 1].Trim() == "") end--;
                    lines.Insert(end, Key + "=" + Value);
                    File.WriteAllLines(path, lines.ToArray());
                }
            }

            /// <summary>Replaces the body of a section with the given lines (separated by '\0').</summary>
            public void WriteSection(string Section, string Lines)
            {
                lock (typeof(INIFile))
                {
                    List<string> lines = File.Exists(path) ? new List<string>(File.ReadAllLines(path)) : new List<string>();
                    int start = -1, end = lines.Count;
                    for (int i = 0; i < lines.Count; i++)
                    {
                        string t = lines[i].Trim();
                        if (!(t.StartsWith("[") && t.EndsWith("]"))) continue;
                        if (start >= 0) { end = i; break; }
                        if (string.Equals(t.Substring(1, t.Length - 2).Trim(), Section, StringComparison.OrdinalIgnoreCase)) start = i;
                    }
                    if (start < 0) { lines.Add("[" + Section + "]"); start = lines.Count - 1; end = lines.Count; }
                    // Everything between the header and the next header is removed, including
                    // blank lines.
                    lines.RemoveRange(start + 1, end - start - 1);
                    // Empty pieces are dropped. For example, "a=1\0b=2\0" gives two lines. A null
                    // Lines leaves only the header.
                    lines.InsertRange(start + 1, (Lines ?? "").Split(new[] { '\0' }, StringSplitOptions.RemoveEmptyEntries));
                    File.WriteAllLines(path, lines.ToArray());
                }
            }

            public string IniReadValue(string Section, string Key)
            {
                lock (typeof(INIFile))
                {
                    if (!File.Exists(path)) return "";
                    bool inSection = false;
                    foreach (string line in File.ReadAllLines(path))
                    {
                        string t = line.Trim();
                        if (t.StartsWith("[") && t.EndsWith("]"))
                            inSection = string.Equals(t.Substring(1, t.Length - 2).Trim(), Section, StringComparison.OrdinalIgnoreCase);
                        else if (inSection && KeyOf(t, Key))
                            return t.Substring(t.IndexOf('=') + 1).Trim();
                    }
                    return "";
                }
            }

            private static bool KeyOf(string line, string Key)
            {
                int eq = line.IndexOf('=');
                // eq > 0 skips lines with no '=' or a leading '='. The key is compared trimmed and
                // case-insensitively, so "Port = 21" matches "port".
                return eq > 0 && string.Equals(line.Substring(0, eq).Trim(), Key, StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
