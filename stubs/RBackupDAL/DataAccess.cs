// Stands in for the maker's data library RBackupDAL: the client's access to its catalogue database
// (backup sets, their file selections and file types, schedules, preferences, client locks). It opens the
// database named by ConnectionString with the chosen provider: SQL Server through System.Data.SqlClient
// (EnumProviders.SQL), or the Access catalogue through OleDb (EnumProviders.OleDb, Windows only).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Data.SqlClient;

namespace RBackupDAL
{
    public enum EnumProviders { OleDb = 0, SQL = 1 }

    /// <summary>One path of a backup set's selection: IEStatus 1 includes it, 2 excludes it, anything else clears it.</summary>
    public class FileSelection
    {
        public string FilePath { get; set; }
        public string FileName { get; set; }
        public string FileExt { get; set; }
        public int IEStatus { get; set; }
    }

    public class DataAccess
    {
        private readonly List<IDbConnection> open = new List<IDbConnection>();

        public string ConnectionString { get; set; }
        public EnumProviders Provider { get; set; } = EnumProviders.SQL;
        public string RBackupDALVersion { get; set; }
        public int BUSetID { get; set; }
        private string buSetName = "";
        /// <summary>The set being edited: naming another set, or none (""), moves BUSetID with it, so nothing is written for the set left.</summary>
        public string BUSetName { get => buSetName; set { buSetName = value ?? ""; BUSetID = buSetName == "" ? 0 : GetSetID(buSetName); } }

        /// <summary>The plug-in sources (SQL Server, Exchange, ...) chosen for the set: BackupSet rows whose FilePath is ADDED_PLUGINS.</summary>
        public DataTable dtPlugin { get; } = NewBackupSetTable();

        private static DataTable NewBackupSetTable()
        {
            var t = new DataTable("BackupSet");
            t.Columns.Add("SetNameID", typeof(int));
            t.Columns.Add("FilePath", typeof(string));
            t.Columns.Add("FileName", typeof(string));
            t.Columns.Add("FileExt", typeof(string));
            t.Columns.Add("Type", typeof(int));
            t.Columns.Add("Status", typeof(int));
            t.Columns.Add("Permanent", typeof(string));
            t.Columns.Add("Temp_Status", typeof(int));
            return t;
        }

        private IDbConnection Open()
        {
            IDbConnection cn = Provider == EnumProviders.SQL
                ? (IDbConnection)new SqlConnection(ConnectionString)
                : new OleDbConnection(ConnectionString);
            cn.Open();
            lock (open) open.Add(cn);
            return cn;
        }

        private static IDbCommand Command(IDbConnection cn, string sql, params object[] values)
        {
            var cmd = cn.CreateCommand();
            cmd.CommandText = sql;
            for (int i = 0; i < values.Length; i++)
            {
                var p = cmd.CreateParameter();
                p.ParameterName = "@p" + i;
                p.Value = values[i] ?? DBNull.Value;
                cmd.Parameters.Add(p);
            }
            return cmd;
        }

        // OleDb takes positional "?" parameters, SqlClient named ones.
        private string Sql(string sql)
        {
            if (Provider == EnumProviders.SQL) return sql;
            return System.Text.RegularExpressions.Regex.Replace(sql, "@p[0-9]+", "?");
        }

        private IDataReader Reader(string sql, params object[] values)
        {
            var cn = Open();
            return Command(cn, Sql(sql), values).ExecuteReader(CommandBehavior.CloseConnection);
        }

        private int Execute(string sql, params object[] values)
        {
            using (var cn = Open())
                return Command(cn, Sql(sql), values).ExecuteNonQuery();
        }

        private object Scalar(string sql, params object[] values)
        {
            using (var cn = Open())
                return Command(cn, Sql(sql), values).ExecuteScalar();
        }

        public void CloseConnection()
        {
            lock (open)
            {
                foreach (var cn in open) try { cn.Close(); } catch (Exception) { }
                open.Clear();
            }
        }

        // Plain statements that the program builds itself.
        public IDataReader GetReader(string sql) => Reader(sql);
        public int InsertCommand(string sql) => Execute(sql);
        public int UpdateCommand(string sql) => Execute(sql);
        /// <summary>An update whose values are given as parameters @p0, @p1, ...</summary>
        public int UpdateCommand(string sql, params object[] values) => Execute(sql, values);
        public int DeleteCommand(string sql) => Execute(sql);

        /// <summary>SELECT fields FROM table, ordered by orderBy when one is given.</summary>
        public IDataReader ExecReader(string fields, string table, string orderBy)
            => Reader("SELECT " + fields + " FROM " + table + (string.IsNullOrEmpty(orderBy) ? "" : " ORDER BY " + orderBy));

        /// <summary>As ExecReader, leaving out the rows whose first field is empty (the backup set names).</summary>
        public IDataReader ExecReader_BN(string fields, string table, string orderBy)
        {
            var first = fields.Split(',')[0].Trim();
            return Reader("SELECT " + fields + " FROM " + table + " WHERE " + first + " IS NOT NULL AND " + first + " <> ''"
                + (string.IsNullOrEmpty(orderBy) ? "" : " ORDER BY " + orderBy));
        }

        /// <summary>The ID of the backup set of this name, 0 when there is none.</summary>
        public int GetSetID(string name)
        {
            var v = Scalar("SELECT ID FROM SetNames WHERE [Name] = @p0", name);
            return v == null || v is DBNull ? 0 : Convert.ToInt32(v);
        }

        /// <summary>The next free value of an ID field: its largest value plus one.</summary>
        public int GetMaxID(string field, string table)
        {
            var v = Scalar("SELECT MAX(" + field + ") FROM " + table);
            return v == null || v is DBNull ? 1 : Convert.ToInt32(v) + 1;
        }

        public int GetSetCount() => Convert.ToInt32(Scalar("SELECT COUNT(*) FROM SetNames"));

        public void InsertSet(int id, string name, int buType, int autoSelect, string sqlInstance, string sqlUser, string sqlPass)
            => Execute("INSERT INTO SetNames ([Name], BUType, AutoSelect, SQLInstance, SQLUser, SQLPass) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                name, buType, autoSelect != 0, sqlInstance, sqlUser, sqlPass);

        public void UpdateSet(int id, string name, int buType, int autoSelect, string sqlInstance, string sqlUser, string sqlPass)
            => Execute("UPDATE SetNames SET [Name] = @p0, BUType = @p1, AutoSelect = @p2, SQLInstance = @p3, SQLUser = @p4, SQLPass = @p5 WHERE ID = @p6",
                name, buType, autoSelect != 0, sqlInstance, sqlUser, sqlPass, id);

        public void UpdateSetName(int id, string name) => Execute("UPDATE SetNames SET [Name] = @p0 WHERE ID = @p1", name, id);

        public void UpdateSQLDetails(int id, string sqlInstance, string sqlUser, string sqlPass)
            => Execute("UPDATE SetNames SET SQLInstance = @p0, SQLUser = @p1, SQLPass = @p2 WHERE ID = @p3", sqlInstance, sqlUser, sqlPass, id);

        public void DeleteSet(int id) => Execute("DELETE FROM SetNames WHERE ID = @p0", id);
        public void DeleteSchedule(int id) => Execute("DELETE FROM Schedule WHERE SetNameID = @p0", id);
        public void DeleteCatalog(int id) => Execute("DELETE FROM [Catalog] WHERE SetNameID = @p0", id);
        public void DeleteBackupAudit(int id) => Execute("DELETE FROM BackupAudit WHERE SetNameID = @p0", id);

        /// <summary>Mode 0 deletes every row of the set; mode 1 only the paths left neither included (Status 2) nor excluded (Status 3).</summary>
        public void DeleteBackupSet(int id, int mode)
        {
            if (mode == 0) Execute("DELETE FROM BackupSet WHERE SetNameID = @p0", id);
            else Execute("DELETE FROM BackupSet WHERE SetNameID = @p0 AND ([Type] = 2 OR [Type] = 3) AND NOT ([Status] = 2 OR [Status] = 3)", id);
        }

        /// <summary>Writes the set's selected paths as they stand in the list: included (Status 2) or excluded (Status 3); a cleared path loses its row.
        /// Folders are Type 2, files Type 3, drive roots FilePath DISKDRIVE.</summary>
        public void IncludeExcludeFile(int id, string setName, ArrayList selection)
        {
            if (id <= 0) return;
            foreach (FileSelection fs in selection)
            {
                if (string.IsNullOrEmpty(fs.FilePath)) continue;
                string full = fs.FilePath, folder, name;
                int type = System.IO.File.Exists(full) ? 3 : 2;
                string root = System.IO.Path.GetPathRoot(full);
                if (!string.IsNullOrEmpty(root) && string.Equals(root.TrimEnd('\\', '/'), full.TrimEnd('\\', '/'), StringComparison.OrdinalIgnoreCase))
                {
                    folder = "DISKDRIVE"; name = root;
                }
                else
                {
                    var trimmed = full.TrimEnd('\\', '/');
                    int cut = Math.Max(trimmed.LastIndexOf('\\'), trimmed.LastIndexOf('/'));
                    folder = cut >= 0 ? trimmed.Substring(0, cut) : "";
                    name = cut >= 0 ? trimmed.Substring(cut + 1) : trimmed;
                    if (folder.EndsWith(":")) folder += "\\";
                    if (folder == "") folder = "/";
                }
                Execute("DELETE FROM BackupSet WHERE SetNameID = @p0 AND FilePath = @p1 AND [FileName] = @p2 AND ([Type] = 2 OR [Type] = 3)", id, folder, name);
                if (fs.IEStatus == 1 || fs.IEStatus == 2)
                    Execute("INSERT INTO BackupSet (SetNameID, FilePath, [FileName], FileExt, [Type], [Status], Permanent, Temp_Status) SELECT @p0, @p1, @p2, '', @p3, @p4, 'Y', @p4 FROM SetNames WHERE ID = @p0",
                        id, folder, name, type, fs.IEStatus == 1 ? 2 : 3);
            }
        }

        public void DeleteFileExt(int id) => Execute("DELETE FROM BackupSet WHERE SetNameID = @p0 AND [Type] = 1", id);

        /// <summary>One file type of the set (Type 1), one row a type: FilePath HKEY_CLASSES_ROOT for a registered type, else the user's own.</summary>
        public void IncludeExcludeFileExt(int id, string filePath, string fileName, string fileExt, object status)
        {
            if (id <= 0) return;
            Execute("DELETE FROM BackupSet WHERE SetNameID = @p0 AND [Type] = 1 AND FileExt = @p1", id, fileExt);
            Execute("INSERT INTO BackupSet (SetNameID, FilePath, [FileName], FileExt, [Type], [Status], Permanent, Temp_Status) SELECT @p0, @p1, @p2, @p3, 1, @p4, 'Y', @p4 FROM SetNames WHERE ID = @p0",
                id, filePath, fileName, fileExt, Convert.ToInt32(status));
        }

        /// <summary>Auto-select is on for a set that has file types chosen.</summary>
        public void SetAutoSelect(int id)
        {
            var n = Convert.ToInt32(Scalar("SELECT COUNT(*) FROM BackupSet WHERE SetNameID = @p0 AND [Type] = 1", id));
            Execute("UPDATE SetNames SET AutoSelect = @p0 WHERE ID = @p1", n > 0, id);
        }

        public void DeleteBackupSetAddedPlugins(int id) => Execute("DELETE FROM BackupSet WHERE SetNameID = @p0 AND FilePath = 'ADDED_PLUGINS'", id);

        /// <summary>Writes the rows of dtPlugin to the current set; true when there were any.</summary>
        public bool InsertPlugins(DataTable plugins)
        {
            foreach (DataRow r in plugins.Rows)
            {
                if (r.RowState == DataRowState.Deleted) continue;
                Execute("DELETE FROM BackupSet WHERE SetNameID = @p0 AND FilePath = 'ADDED_PLUGINS' AND [FileName] = @p1", BUSetID, r["FileName"]);
                Execute("INSERT INTO BackupSet (SetNameID, FilePath, [FileName], FileExt, [Type], [Status], Permanent, Temp_Status) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                    BUSetID, r["FilePath"], r["FileName"], r["FileExt"], r["Type"], r["Status"], r["Permanent"], r["Temp_Status"]);
            }
            return plugins.Rows.Count > 0;
        }

        /// <summary>Fills dtPlugin with the plug-in rows of the current set.</summary>
        public void PopulateAddedPlugins()
        {
            dtPlugin.Clear();
            using (var r = Reader("SELECT SetNameID, FilePath, [FileName], FileExt, [Type], [Status], Permanent, Temp_Status FROM BackupSet WHERE SetNameID = @p0 AND FilePath = 'ADDED_PLUGINS'", BUSetID))
                while (r.Read())
                {
                    var row = dtPlugin.NewRow();
                    for (int i = 0; i < r.FieldCount; i++) row[i] = r.GetValue(i);
                    dtPlugin.Rows.Add(row);
                }
        }

        /// <summary>Every schedule with its set's name (Name) and ID (SetNames.ID).</summary>
        public IDataReader LoadScheduleValues()
            => Reader("SELECT SetNames.ID AS [SetNames.ID], SetNames.[Name] AS [Name], Schedule.* FROM SetNames INNER JOIN Schedule ON Schedule.SetNameID = SetNames.ID ORDER BY SetNames.ID");

        private const string ScheduleColumns = "BUType, Frequency, StartTime, SetDate, [Window], Suspended, "
            + "[First], [Second], [Third], [Fourth], [Fifth], Mon, Tue, Wed, Thu, Fri, Sat, Sun, "
            + "EncryptMethod, CompLevel, StoreMethod, FileSelection, PatchMode, PatchNumber, PatchThreshold, PurgeDays, PurgeDeleted, "
            + "SetsOnServer, SizeLimit, SchedulerFlags, ShutDown, NETReady, WindowsUserName, WindowsPassword, Permanent";

        private object[] ScheduleValues(int setId, int frequency, int[] day, int[] week, DateTime startDate, string startTime, int window,
            int storeMethod, int keepLatestOnline, int purgeDays, int sessionQuota, int setsOnServer, int compression, int encryption,
            int patchNumber, int patchThreshold, string userName, string password, string powerOptions, int fileSelection,
            int purgeIfDeleted, int patchMode, int logoffOrShutDown, string netReady, string suspended)
        {
            // day: 0 "Every", 1-5 First to Fifth; week: Sunday to Saturday. BUType is the set's backup type, as SaveSet wrote it.
            Func<int[], int, bool> at = (a, i) => a != null && i < a.Length && a[i] != 0;
            return new object[] {
                Scalar("SELECT BUType FROM SetNames WHERE ID = @p0", setId), frequency, startTime, startDate.ToShortDateString(), window, suspended == "True",
                at(day, 1), at(day, 2), at(day, 3), at(day, 4), at(day, 5),
                at(week, 1), at(week, 2), at(week, 3), at(week, 4), at(week, 5), at(week, 6), at(week, 0),
                encryption, compression, storeMethod, fileSelection, patchMode, patchNumber, patchThreshold, purgeDays, purgeIfDeleted != 0,
                setsOnServer, sessionQuota, powerOptions, logoffOrShutDown != 0, netReady, userName, password, keepLatestOnline != 0 };
        }

        public void InsertSchedule(int setId, int frequency, int[] day, int[] week, DateTime startDate, string startTime, DateTime serverTime,
            int window, int storeMethod, int keepLatestOnline, int purgeDays, int sessionQuota, int setsOnServer, int compression,
            int encryption, int patchNumber, int patchThreshold, int useTaskScheduler, string userName, string password,
            string powerOptions, int fileSelection, int purgeIfDeleted, int patchMode, int logoffOrShutDown, string netReady, string suspended)
        {
            var values = new List<object> { setId };
            values.AddRange(ScheduleValues(setId, frequency, day, week, startDate, startTime, window, storeMethod, keepLatestOnline, purgeDays,
                sessionQuota, setsOnServer, compression, encryption, patchNumber, patchThreshold, userName, password, powerOptions,
                fileSelection, purgeIfDeleted, patchMode, logoffOrShutDown, netReady, suspended));
            var names = new List<string>();
            for (int i = 0; i < values.Count; i++) names.Add("@p" + i);
            Execute("INSERT INTO Schedule (SetNameID, " + ScheduleColumns + ") VALUES (" + string.Join(", ", names) + ")", values.ToArray());
        }

        public void UpdateSchedule(int setId, int frequency, int[] day, int[] week, DateTime startDate, string startTime, DateTime serverTime,
            int window, int storeMethod, int keepLatestOnline, int purgeDays, int sessionQuota, int setsOnServer, int compression,
            int encryption, int patchNumber, int patchThreshold, int useTaskScheduler, string userName, string password,
            string powerOptions, int fileSelection, int purgeIfDeleted, int patchMode, int logoffOrShutDown, string netReady, string suspended)
        {
            var values = new List<object>(ScheduleValues(setId, frequency, day, week, startDate, startTime, window, storeMethod, keepLatestOnline,
                purgeDays, sessionQuota, setsOnServer, compression, encryption, patchNumber, patchThreshold, userName, password,
                powerOptions, fileSelection, purgeIfDeleted, patchMode, logoffOrShutDown, netReady, suspended));
            var sets = new List<string>();
            var cols = ScheduleColumns.Split(new[] { ", " }, StringSplitOptions.None);
            for (int i = 0; i < cols.Length; i++) sets.Add(cols[i] + " = @p" + i);
            values.Add(setId);
            int n = Execute("UPDATE Schedule SET " + string.Join(", ", sets) + " WHERE SetNameID = @p" + cols.Length, values.ToArray());
            if (n == 0)
                InsertSchedule(setId, frequency, day, week, startDate, startTime, serverTime, window, storeMethod, keepLatestOnline, purgeDays,
                    sessionQuota, setsOnServer, compression, encryption, patchNumber, patchThreshold, useTaskScheduler, userName, password,
                    powerOptions, fileSelection, purgeIfDeleted, patchMode, logoffOrShutDown, netReady, suspended);
        }

        /// <summary>The preferences row: server login, its port, URL, account group and the override password (all as given, already encrypted).</summary>
        public void UpdatePreferences(string userName, string password, string accountGroup, string port, string serverUrl, string overridePw)
            => Execute("UPDATE Preferences SET FTPLogin = @p0, FTPPassword = @p1, Authentication = @p2, FTPPort = @p3, ServerURL = @p4, OverridePW = @p5",
                userName, password, accountGroup, string.IsNullOrEmpty(port) ? (object)DBNull.Value : port, serverUrl, overridePw);

        /// <summary>The 25-character client lock string of the preferences row, one "1" (locked) or "0" per feature.</summary>
        public string ReadClientLocks()
        {
            var v = Scalar("SELECT ClientLocks FROM Preferences");
            var s = v == null || v is DBNull ? "" : v.ToString();
            return s.PadRight(25, '0');
        }

        public int SaveClientLocks(string locks) => Execute("UPDATE Preferences SET ClientLocks = @p0", locks);
    }
}
