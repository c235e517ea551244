// Stands in for SQL Server: one client session over the SQLite database. It runs T-SQL batches statement by
// statement (variables, IF/WHILE, stored procedures kept in the table __procs, dynamic SQL, transactions),
// hands each data statement to SQLite after the Rewriter, and turns SQLite's values into SQL Server's types.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace SqlServerStandIn;

static class Database
{
    public static string File;

    public static void Init(string file)
    {
        File = file;
        using var c = new SqliteConnection("Data Source=" + file + ";Pooling=False");
        c.Open();
        using var cmd = c.CreateCommand();
        cmd.CommandText = "PRAGMA journal_mode=WAL; CREATE TABLE IF NOT EXISTS __procs (name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, body TEXT);";
        cmd.ExecuteNonQuery();
    }
}

// Variables of one batch or procedure call, with their declared types and table variables.
sealed class Scope
{
    readonly Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, string> types = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
    public readonly HashSet<string> Tables = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
    public bool InProc;
    public int? ReturnStatus;
    public bool Returned;

    public Scope() { }

    public Scope(Dictionary<string, object> initial, string declared, bool inProc)
    {
        InProc = inProc;
        foreach (var (name, type, _, _) in Session.ParseParams(declared ?? "")) types[name] = type;
        foreach (var kv in initial) Set(kv.Key.StartsWith("@") ? kv.Key : "@" + kv.Key, Session.Bindable(kv.Value));
    }

    public void Declare(string name, string type) { types[name] = type; values[name] = null; }
    public bool Has(string name) => values.ContainsKey(name);
    public object Get(string name) => values.TryGetValue(name, out var v) ? v : null;
    public void Set(string name, object v) => values[name] = types.TryGetValue(name, out var t) ? Session.Coerce(v, t) : v;
    public bool IsTable(string name) => Tables.Contains(name);
    public bool IsCharacter(string name) => types.TryGetValue(name, out var t) && Regex.IsMatch(t, "char|text|sysname", RegexOptions.IgnoreCase);
}

sealed class RawResult
{
    public string[] Names = new string[0];
    public string[] DeclTypes = new string[0];
    public List<object[]> Rows = new List<object[]>();
    public int Changes;
}

sealed class Session : IDisposable
{
    // SQLSTANDIN_TRACE=1 traces each batch and SQLite statement to stderr; any other value names a file to append to.
    static readonly string TraceTo = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE");
    static readonly bool Trace = !string.IsNullOrEmpty(TraceTo);
    static readonly object traceLock = new object();

    static void TraceLine(string line)
    {
        if (TraceTo == "1") Console.Error.WriteLine(line);
        else lock (traceLock) File.AppendAllText(TraceTo, line + Environment.NewLine);
    }
    static long transactionCounter;

    readonly SqliteConnection connection;
    readonly sqlite3 db;
    int tranCount;
    bool noCount;
    readonly HashSet<string> savepoints = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
    long rowCount;
    public long TransactionId { get; private set; }
    public bool LastEndWasCommit { get; private set; }
    public Scope LastScope;

    public readonly string DatabaseName;

    public Session(string database = "RBBACKUP")
    {
        DatabaseName = string.IsNullOrEmpty(database) || database.Equals("master", StringComparison.OrdinalIgnoreCase) ? "RBBACKUP" : database;
        connection = new SqliteConnection("Data Source=" + Database.File + ";Pooling=False;Default Timeout=60");
        connection.Open();
        Functions.Register(connection);
        db = connection.Handle;
        raw.sqlite3_busy_timeout(db, 30000);
        using var cmd = connection.CreateCommand();
        cmd.CommandText = CatalogViews +
            "CREATE TEMP VIEW sys_databases AS SELECT 'master' AS name, 1 AS database_id UNION ALL SELECT 'tempdb', 2 UNION ALL SELECT 'model', 3 UNION ALL SELECT 'msdb', 4 UNION ALL SELECT " + Rewriter.Quote(DatabaseName) + ", 5;" +
            "CREATE TEMP VIEW sysdatabases AS SELECT name, database_id AS dbid FROM sys_databases;" +
            "CREATE TEMP VIEW sys_master_files AS SELECT 5 AS database_id, " + Rewriter.Quote(DatabaseName) + " AS name, 'ROWS' AS type_desc, 0 AS type UNION ALL SELECT 5, " + Rewriter.Quote(DatabaseName + "_log") + ", 'LOG', 1;";
        cmd.ExecuteNonQuery();
    }

    static string UserObjects(string m = "") => m + "type IN ('table','view') AND " + m + "name NOT LIKE 'sqlite%' AND substr(" + m + "name, 1, 2) <> '__'";
    /// <summary>
    /// crdate is the same fixed value for every object, and TABLE_CATALOG and ROUTINE_CATALOG are a
    /// fixed name rather than DatabaseName; SQL Server records each object's creation time and
    /// names the current database.
    /// </summary>
    static readonly string CatalogViews =
        "CREATE TEMP VIEW sysobjects AS SELECT name, rowid AS id, CASE type WHEN 'table' THEN 'U' ELSE 'V' END AS xtype, CASE type WHEN 'table' THEN 'U' ELSE 'V' END AS type, 1 AS uid, 0 AS parent_obj, '2000-01-01 00:00:00.000' AS crdate FROM main.sqlite_master WHERE " + UserObjects() +
        " UNION ALL SELECT name, 1000000 + rowid, 'P', 'P', 1, 0, '2000-01-01 00:00:00.000' FROM main.__procs;" +
        "CREATE TEMP VIEW sys_objects AS SELECT name, id AS object_id, type, CASE type WHEN 'U' THEN 'USER_TABLE' WHEN 'V' THEN 'VIEW' ELSE 'SQL_STORED_PROCEDURE' END AS type_desc, 1 AS schema_id, 0 AS parent_object_id FROM sysobjects;" +
        "CREATE TEMP VIEW sys_tables AS SELECT * FROM sys_objects WHERE type = 'U';" +
        "CREATE TEMP VIEW sys_views AS SELECT * FROM sys_objects WHERE type = 'V';" +
        "CREATE TEMP VIEW sys_procedures AS SELECT * FROM sys_objects WHERE type = 'P';" +
        "CREATE TEMP VIEW INFORMATION_SCHEMA_TABLES AS SELECT 'RBBACKUP' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, name AS TABLE_NAME, CASE type WHEN 'table' THEN 'BASE TABLE' ELSE 'VIEW' END AS TABLE_TYPE FROM main.sqlite_master WHERE " + UserObjects() + ";" +
        "CREATE TEMP VIEW INFORMATION_SCHEMA_VIEWS AS SELECT TABLE_CATALOG, TABLE_SCHEMA, TABLE_NAME FROM INFORMATION_SCHEMA_TABLES WHERE TABLE_TYPE = 'VIEW';" +
        "CREATE TEMP VIEW INFORMATION_SCHEMA_ROUTINES AS SELECT 'RBBACKUP' AS ROUTINE_CATALOG, 'dbo' AS ROUTINE_SCHEMA, name AS ROUTINE_NAME, name AS SPECIFIC_NAME, 'PROCEDURE' AS ROUTINE_TYPE FROM main.__procs;" +
        "CREATE TEMP VIEW INFORMATION_SCHEMA_COLUMNS AS SELECT 'RBBACKUP' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, m.name AS TABLE_NAME, p.name AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION, p.dflt_value AS COLUMN_DEFAULT," +
        " CASE WHEN p.\"notnull\" THEN 'NO' ELSE 'YES' END AS IS_NULLABLE, lower(CASE WHEN instr(p.type, '(') > 0 THEN substr(p.type, 1, instr(p.type, '(') - 1) ELSE p.type END) AS DATA_TYPE," +
        " CASE WHEN instr(p.type, '(') > 0 THEN CAST(substr(p.type, instr(p.type, '(') + 1) AS INTEGER) END AS CHARACTER_MAXIMUM_LENGTH FROM main.sqlite_master m JOIN pragma_table_info(m.name) p WHERE " + UserObjects("m.") + ";" +
        "CREATE TEMP VIEW syscolumns AS SELECT c.COLUMN_NAME AS name, o.id AS id, c.ORDINAL_POSITION AS colid FROM INFORMATION_SCHEMA_COLUMNS c JOIN sysobjects o ON o.name = c.TABLE_NAME;" +
        "CREATE TEMP VIEW sys_columns AS SELECT name, id AS object_id, colid AS column_id FROM syscolumns;";

    public void Dispose()
    {
        try { if (tranCount > 0) Exec("ROLLBACK"); } catch { }
        connection.Dispose();
    }

    // sp_reset_connection: a pooled connection comes back clean.
    public void Reset()
    {
        // Only the transaction and NOCOUNT are reset; #temp tables made on the connection stay,
        // while SQL Server's sp_reset_connection also frees temporary tables and resets the other
        // SET options.
        if (tranCount > 0) Rollback(null);
        noCount = false;
    }

    // ---- transactions
    public void BeginTransaction()
    {
        if (tranCount == 0)
        {
            // BEGIN IMMEDIATE takes SQLite's write lock on the whole database, so a second
            // session's BEGIN TRANSACTION waits up to the busy timeout even when the two touch
            // different rows; SQL Server locks only what each statement touches.
            Exec("BEGIN IMMEDIATE");
            TransactionId = Interlocked.Increment(ref transactionCounter);
        }
        tranCount++;
    }

    public void Commit()
    {
        if (tranCount == 0) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (--tranCount == 0)
        {
            Exec("COMMIT");
            savepoints.Clear();
            LastEndWasCommit = true;
            TransactionId = 0;
        }
    }

    public void Rollback(string savepoint)
    {
        if (tranCount == 0) throw new SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (savepoint != null) { Exec("ROLLBACK TO [" + savepoint + "]"); return; }
        Exec("ROLLBACK");
        savepoints.Clear();
        tranCount = 0;
        LastEndWasCommit = false;
        TransactionId = 0;
    }

    // ---- batches
    public void ExecuteBatch(string sql, IResultSink sink, Scope scope)
    {
        scope ??= new Scope();
        LastScope = scope;
        if (Trace) TraceLine("[batch] " + sql);
        // Any error ends the rest of the batch here; in SQL Server many errors, such as a key
        // violation, end only the statement and the batch goes on unless XACT_ABORT is ON.
        try
        {
            var statements = new Parser(Lexer.Lex(sql), sql).ParseAll();
            foreach (var s in statements)
            {
                Execute(s, scope, sink);
                if (scope.Returned) break;
            }
        }
        catch (SqlError e) when (!e.Reported) { if (Trace) TraceLine("[error] " + e.Message); e.Reported = true; sink.Fail(e); }
        catch (SqlError) { }
        finally
        {
            foreach (var t in scope.Tables) { try { Exec("DROP TABLE IF EXISTS temp.[" + t + "]"); } catch { } }
            scope.Tables.Clear();
        }
    }

    void Execute(Stmt s, Scope scope, IResultSink sink)
    {
        switch (s)
        {
            case BlockStmt b:
                foreach (var x in b.Body) { Execute(x, scope, sink); if (scope.Returned || breaking) break; }
                break;
            case IfStmt i:
                if (Condition(i.Condition, scope)) Execute(i.Then, scope, sink);
                else if (i.Else != null) Execute(i.Else, scope, sink);
                break;
            case WhileStmt w:
                for (int n = 0; Condition(w.Condition, scope); n++)
                {
                    // SQL Server puts no cap on a WHILE loop; here one that passes ten million
                    // rounds ends with error 50000.
                    if (n > 10_000_000) throw new SqlError(50000, "WHILE loop ran too long.");
                    Execute(w.Body, scope, sink);
                    if (breaking) { breaking = false; break; }
                    continuing = false;
                    if (scope.Returned) break;
                }
                break;
            case TryStmt t:
                try { Execute(t.Try, scope, sink); }
                catch (SqlError) { Execute(t.Catch, scope, sink); }
                break;
            case ProcStmt p:
                StoreProcedure(p);
                sink.Done(null, scope.InProc);
                break;
            case SimpleStmt simple:
                if (!continuing && !breaking) Simple(simple.Tokens, scope, sink);
                break;
        }
    }

    bool breaking, continuing;

    bool Condition(List<Token> tokens, Scope scope)
    {
        var rw = new Rewriter(this, scope);
        var v = Scalar("SELECT CASE WHEN " + rw.Sql(tokens) + " THEN 1 ELSE 0 END", scope);
        return v is long l && l == 1;
    }

    public object Scalar(string sql, Scope scope)
    {
        var r = Run(sql, scope);
        return r.Rows.Count > 0 && r.Rows[0].Length > 0 ? r.Rows[0][0] : null;
    }

    void Simple(List<Token> t, Scope scope, IResultSink sink)
    {
        string kind = t[0].Kind == TK.Word ? t[0].Upper : "";
        var rw = new Rewriter(this, scope);
        switch (kind)
        {
            case "SELECT": Select(t, scope, sink); return;
            case "INSERT": Insert(t, scope, sink); return;
            case "UPDATE": case "DELETE": case "MERGE":
                {
                    // MERGE reaches SQLite as written, and SQLite has no MERGE statement, so it
                    // fails with a syntax error where SQL Server runs it.
                    string sql = kind == "UPDATE" ? UpdateFrom(t, rw) ?? UpdateView(t, rw, scope) : kind == "DELETE" ? DeleteFrom(t, rw) : null;
                    var r = Run(sql ?? (kind == "UPDATE" ? rw.Sql(Unqualified(Rewriter.Tree(t))) : rw.Sql(t)), scope);
                    Count(r.Changes, scope, sink);
                    return;
                }
            case "WITH":
                {
                    // A common table expression before SELECT, INSERT, UPDATE or DELETE.
                    var r = Run(rw.Sql(t), scope);
                    if (r.Names.Length == 0) { Count(r.Changes, scope, sink); return; }
                    rowCount = r.Rows.Count;
                    var columns = Columns(r);
                    sink.ResultSet(columns.Item1, columns.Item2, scope.InProc, !noCount);
                    return;
                }
            case "SET": SetStatement(t, scope); return;
            case "DECLARE": Declare(t, scope); return;
            case "EXEC": case "EXECUTE": ExecStatement(t, scope, sink, null); return;
            case "CREATE": Create(t, scope, sink); return;
            case "ALTER":
                if (t.Count > 2 && t[1].Is("VIEW"))
                {
                    // ALTER VIEW: the view is made anew under the same name.
                    string view = PlainName(t[2].Text);
                    if ((long)Run("SELECT COUNT(*) FROM sqlite_master WHERE type = 'view' AND name = @n COLLATE NOCASE", Values(("@n", view))).Rows[0][0] == 0)
                        throw new SqlError(208, "Invalid object name '" + view + "'.");
                    Run("DROP VIEW [" + view + "]", scope);
                    Create(new List<Token> { new Token(TK.Word, "CREATE", 0) }.Concat(t.Skip(1)).ToList(), scope, sink);
                    return;
                }
                AlterTable(t, scope); sink.Done(null, scope.InProc); return;
            case "DROP": Drop(t, scope); sink.Done(null, scope.InProc); return;
            case "BEGIN":
                BeginTransaction();
                return;
            case "COMMIT": Commit(); return;
            case "ROLLBACK":
                {
                    // ROLLBACK TRAN name undoes to a savepoint of that name, else the whole transaction.
                    string name = t.Count > 2 && !t[1].Is("WORK") ? t[2].Text : null;
                    // A name that is not a savepoint rolls back the whole transaction; SQL Server
                    // does that only for the outer transaction's name and raises an error for a
                    // name it does not know.
                    Rollback(name != null && savepoints.Contains(name) ? name : null);
                    return;
                }
            case "SAVE":
                if (t.Count > 2) { Exec("SAVEPOINT [" + t[2].Text + "]"); savepoints.Add(t[2].Text); }
                return;
            case "PRINT":
                sink.Info(Functions.Text(Scalar("SELECT " + rw.Sql(t.Skip(1).ToList()), scope)) ?? "");
                return;
            case "RAISERROR":
                {
                    var nodes = Rewriter.Tree(t.Skip(1).ToList());
                    var args = Rewriter.SplitCommas(nodes.Count > 0 && nodes[0].IsParen ? nodes[0].Kids : nodes);
                    string message = Functions.Text(Scalar("SELECT " + rw.Sql(args[0]), scope)) ?? "";
                    // %d, %i, %s and %u take the arguments after severity and state.
                    int next = 3;
                    // Flags, width and precision in a placeholder, as in %5d, are dropped and the
                    // argument's text put in as it is; SQL Server pads to the width.
                    message = Regex.Replace(message, "%[-+ 0#]*[0-9]*[disuxX]", m => next < args.Count ? Functions.Text(Scalar("SELECT " + rw.Sql(args[next++]), scope)) ?? "(null)" : m.Value);
                    int severity = args.Count > 1 ? Convert.ToInt32(Scalar("SELECT " + rw.Sql(args[1]), scope)) : 16;
                    // Severity above 16 is sent as 16, so no RAISERROR ends the connection; in SQL
                    // Server severity 20 and above ends it, and 19 and above needs WITH LOG.
                    if (severity >= 11) throw new SqlError(50000, message, (byte)Math.Min(severity, 16));
                    sink.Info(message);
                    return;
                }
            case "RETURN":
                scope.ReturnStatus = t.Count > 1 ? Convert.ToInt32(Scalar("SELECT " + rw.Sql(t.Skip(1).ToList()), scope)) : 0;
                scope.Returned = true;
                return;
            case "BREAK": breaking = true; return;
            case "CONTINUE": continuing = true; return;
            // USE leaves the session in its one database, WAITFOR returns at once, and GRANT,
            // REVOKE and DENY change nothing; SQL Server switches database, waits, and changes
            // permissions.
            case "USE": case "GRANT": case "REVOKE": case "DENY": case "WAITFOR":
                return;
            case "CHECKPOINT":
                if (tranCount == 0) Run("PRAGMA wal_checkpoint(PASSIVE)", scope);
                return;
            case "DBCC": Dbcc(t, scope, sink); return;
            case "BACKUP": Backup(t, scope, sink); return;
            case "RESTORE": Restore(t, scope, sink); return;
            case "TRUNCATE":
                // As a DELETE, TRUNCATE keeps the AUTOINCREMENT counter, so the next identity
                // value follows the old ones; SQL Server's TRUNCATE TABLE resets the identity to
                // its seed.
                Run("DELETE FROM " + rw.Sql(t.Skip(2).ToList()), scope);
                return;
        }
        throw new SqlError(102, "Incorrect syntax near '" + t[0].Text + "'.");
    }

    // DBCC: the log is SQLite's write-ahead file, shrunk by a checkpoint; SQLPERF(LOGSPACE) reports its size.
    void Dbcc(List<Token> t, Scope scope, IResultSink sink)
    {
        string command = t.Count > 1 ? t[1].Upper : "";
        switch (command)
        {
            case "SHRINKFILE": case "SHRINKDATABASE":
                // No result set is sent; SQL Server's DBCC SHRINKFILE and SHRINKDATABASE return a
                // row of file sizes.
                if (tranCount == 0) Run("PRAGMA wal_checkpoint(TRUNCATE)", scope);
                return;
            case "DROPCLEANBUFFERS": case "FREEPROCCACHE": case "FREESYSTEMCACHE": case "CHECKDB": case "UPDATEUSAGE":
                return;
            case "SQLPERF":
                {
                    var wal = new FileInfo(Database.File + "-wal");
                    double size = (wal.Exists ? wal.Length : 0) / 1048576.0;
                    var pages = Run("PRAGMA wal_checkpoint(PASSIVE)", scope).Rows[0];
                    double used = pages[1] is long total && total > 0 ? 100.0 * ((long)pages[1] - (long)pages[2]) / total : 0;
                    var columns = new List<ColumnInfo> { new ColumnInfo("Database Name", ColKind.NVarChar), new ColumnInfo("Log Size (MB)", ColKind.Real), new ColumnInfo("Log Space Used (%)", ColKind.Real), new ColumnInfo("Status", ColKind.Int) };
                    // One row for this database only; SQL Server's SQLPERF(LOGSPACE) lists every
                    // database.
                    sink.ResultSet(columns, new List<object[]> { new object[] { DatabaseName, size, used, 0L } }, scope.InProc, !noCount);
                    return;
                }
        }
        throw new SqlError(2526, "Incorrect DBCC statement. Check the documentation for the correct DBCC syntax and options.");
    }

    // BACKUP DATABASE/LOG name TO DISK = file: a copy of the SQLite database (VACUUM INTO) that carries its
    // backup header; log sequence numbers count the backups, so a differential names its full backup's.
    void Backup(List<Token> t, Scope scope, IResultSink sink)
    {
        var nodes = Rewriter.Tree(t);
        int to = nodes.FindIndex(n => n.Is("TO"));
        if (nodes.Count < 4 || !(nodes[1].Is("DATABASE") || nodes[1].Is("LOG")) || to < 0 || to + 3 >= nodes.Count || !nodes[to + 1].Is("DISK"))
            throw new SqlError(102, "Incorrect syntax near 'BACKUP'.");
        string database = PlainName(nodes[2].Tok.Kind == TK.Var ? Functions.Text(scope.Get(nodes[2].Tok.Text)) : nodes[2].Tok.Text);
        if (!database.Equals(DatabaseName, StringComparison.OrdinalIgnoreCase))
            throw new SqlError(911, "Database '" + database + "' does not exist. Make sure that the name is entered correctly.");
        if (tranCount > 0) throw new SqlError(3021, "Cannot perform a backup or restore operation within a transaction.");
        int with = nodes.FindIndex(to, n => n.Is("WITH"));
        var rw = new Rewriter(this, scope);
        string file = Functions.Text(Scalar("SELECT " + rw.Sql(nodes.Skip(to + 3).Take((with < 0 ? nodes.Count : with) - to - 3).ToList()), scope));
        bool differential = with > 0 && nodes.Skip(with).Any(n => n.Is("DIFFERENTIAL"));
        // A LOG backup is the same whole-database copy as a full one, marked type 2; SQL Server's
        // log backup holds only the log records since the last one and needs the full recovery
        // model.
        int type = nodes[1].Is("LOG") ? 2 : differential ? 5 : 1;
        var started = DateTime.Now;
        Run("CREATE TABLE IF NOT EXISTS main.__backups (lsn INTEGER PRIMARY KEY AUTOINCREMENT, type INTEGER, file TEXT, date TEXT)", scope);
        var lastFull = Run("SELECT MAX(lsn) FROM main.__backups WHERE type = 1", scope).Rows[0][0];
        Run("INSERT INTO main.__backups (type, file, date) VALUES (@t, @f, @d)", Values(("@t", (long)type), ("@f", file), ("@d", Functions.Iso(started))));
        long lsn = raw.sqlite3_last_insert_rowid(db);
        // An existing file is replaced; SQL Server by default appends the new backup set to the
        // media and keeps the earlier ones.
        if (File.Exists(file)) File.Delete(file);
        Run("VACUUM INTO @f", Values(("@f", file)));
        using (var copy = new SqliteConnection("Data Source=" + file + ";Pooling=False"))
        {
            copy.Open();
            using var cmd = copy.CreateCommand();
            cmd.CommandText = "DROP TABLE IF EXISTS __backup_header; CREATE TABLE __backup_header (BackupType INTEGER, DatabaseName TEXT, BackupStartDate TEXT, BackupFinishDate TEXT, FirstLSN INTEGER, LastLSN INTEGER, CheckpointLSN INTEGER, DatabaseBackupLSN INTEGER);" +
                "INSERT INTO __backup_header VALUES (@t, @n, @s, @e, @l, @l + 1, @l, @b)";
            cmd.Parameters.AddWithValue("@t", type);
            cmd.Parameters.AddWithValue("@n", DatabaseName);
            cmd.Parameters.AddWithValue("@s", Functions.Iso(started));
            cmd.Parameters.AddWithValue("@e", Functions.Iso(DateTime.Now));
            cmd.Parameters.AddWithValue("@l", lsn * 1000);
            cmd.Parameters.AddWithValue("@b", lastFull is long full ? full * 1000 : 0L);
            cmd.ExecuteNonQuery();
        }
        // Counts 4096-byte blocks of the copy, where SQL Server counts its own 8 KB pages.
        long pages = new FileInfo(file).Length / 4096;
        sink.Info("Processed " + pages + " pages for database '" + DatabaseName + "', file '" + DatabaseName + "' on file 1.");
    }

    // RESTORE VERIFYONLY / HEADERONLY / FILELISTONLY FROM DISK = file read a backup that BACKUP wrote.
    void Restore(List<Token> t, Scope scope, IResultSink sink)
    {
        var nodes = Rewriter.Tree(t);
        int from = nodes.FindIndex(n => n.Is("FROM"));
        if (nodes.Count < 2 || from < 0 || from + 3 >= nodes.Count || !nodes[from + 1].Is("DISK")) throw new SqlError(102, "Incorrect syntax near 'RESTORE'.");
        string what = nodes[1].Tok.Upper;
        // RESTORE DATABASE and RESTORE LOG always fail with 3101; SQL Server restores once it has
        // exclusive access.
        if (what == "DATABASE" || what == "LOG") throw new SqlError(3101, "Exclusive access could not be obtained because the database is in use.");
        int with = nodes.FindIndex(from, n => n.Is("WITH"));
        var rw = new Rewriter(this, scope);
        string file = Functions.Text(Scalar("SELECT " + rw.Sql(nodes.Skip(from + 3).Take((with < 0 ? nodes.Count : with) - from - 3).ToList()), scope));
        var header = new List<object[]>();
        try
        {
            if (!File.Exists(file)) throw new IOException();
            using var copy = new SqliteConnection("Data Source=" + file + ";Mode=ReadOnly;Pooling=False");
            copy.Open();
            using var cmd = copy.CreateCommand();
            cmd.CommandText = "PRAGMA integrity_check";
            if (!"ok".Equals(cmd.ExecuteScalar())) throw new IOException();
            cmd.CommandText = "SELECT BackupType, DatabaseName, BackupStartDate, BackupFinishDate, FirstLSN, LastLSN, CheckpointLSN, DatabaseBackupLSN FROM __backup_header";
            using var reader = cmd.ExecuteReader();
            while (reader.Read())
            {
                var row = new object[8];
                reader.GetValues(row);
                header.Add(row);
            }
        }
        catch (Exception e) when (e is IOException || e is SqliteException || e is UnauthorizedAccessException)
        {
            // Every failure to read the file, including a failed integrity check or a missing
            // __backup_header table, is reported as the file not being found.
            throw new SqlError(3201, "Cannot open backup device '" + file + "'. Operating system error 2(The system cannot find the file specified.).");
        }
        if (header.Count == 0) throw new SqlError(3241, "The media family on device '" + file + "' is incorrectly formed. SQL Server cannot process this media family.");
        switch (what)
        {
            case "VERIFYONLY":
                sink.Info("The backup set on file 1 is valid.");
                return;
            case "HEADERONLY":
                {
                    // Ten columns, BackupName always NULL and Position always 1; SQL Server's
                    // HEADERONLY returns many more columns.
                    var columns = new List<ColumnInfo>
                    {
                        new ColumnInfo("BackupName", ColKind.NVarChar), new ColumnInfo("BackupType", ColKind.SmallInt), new ColumnInfo("DatabaseName", ColKind.NVarChar),
                        new ColumnInfo("BackupStartDate", ColKind.DateTime), new ColumnInfo("BackupFinishDate", ColKind.DateTime),
                        new ColumnInfo("FirstLSN", ColKind.Decimal) { Precision = 25 }, new ColumnInfo("LastLSN", ColKind.Decimal) { Precision = 25 },
                        new ColumnInfo("CheckpointLSN", ColKind.Decimal) { Precision = 25 }, new ColumnInfo("DatabaseBackupLSN", ColKind.Decimal) { Precision = 25 },
                        new ColumnInfo("Position", ColKind.SmallInt),
                    };
                    var rows = header.Select(h => new object[] { null, h[0], h[1], Functions.ParseDate(h[2]), Functions.ParseDate(h[3]), h[4], h[5], h[6], h[7], 1L }).ToList();
                    sink.ResultSet(columns, rows, scope.InProc, !noCount);
                    return;
                }
            case "FILELISTONLY":
                {
                    // One row, the data file only, with Size the backup file's length; SQL Server
                    // lists the database's data and log files with many more columns.
                    var columns = new List<ColumnInfo> { new ColumnInfo("LogicalName", ColKind.NVarChar), new ColumnInfo("PhysicalName", ColKind.NVarChar), new ColumnInfo("Type", ColKind.NVarChar), new ColumnInfo("Size", ColKind.BigInt) };
                    sink.ResultSet(columns, new List<object[]> { new object[] { (string)header[0][1], file, "D", new FileInfo(file).Length } }, scope.InProc, !noCount);
                    return;
                }
        }
        throw new SqlError(102, "Incorrect syntax near '" + what + "'.");
    }

    void Count(long changes, Scope scope, IResultSink sink)
    {
        rowCount = changes;
        sink.Done(noCount ? null : changes, scope.InProc);
    }

    public string GlobalVariable(string name)
    {
        switch (name.ToUpperInvariant())
        {
            case "@@IDENTITY": return "last_insert_rowid()";
            case "@@ROWCOUNT": return rowCount.ToString(CultureInfo.InvariantCulture);
            case "@@TRANCOUNT": return tranCount.ToString(CultureInfo.InvariantCulture);
            // @@ERROR is always 0; SQL Server gives the error number of the statement just run.
            case "@@ERROR": return "0";
            // Every session reports the same id; SQL Server gives each connection its own.
            case "@@SPID": return "51";
            case "@@FETCH_STATUS": return "-1";
            case "@@VERSION": return "'Microsoft SQL Server 2012 (SQL Server stand-in over SQLite)'";
            case "@@SERVERNAME": return "'SQLSTANDIN'";
            case "@@DATEFIRST": return "7";
        }
        throw new SqlError(137, "Must declare the scalar variable \"" + name + "\".");
    }

    // ---- SELECT, with variable assignment and SELECT … INTO
    void Select(List<Token> t, Scope scope, IResultSink sink)
    {
        var rw = new Rewriter(this, scope);
        var nodes = Rewriter.Tree(t);
        int into = nodes.FindIndex(n => n.Is("INTO"));
        int from = nodes.FindIndex(n => n.Is("FROM"));
        if (into > 0 && (from < 0 || into < from) && into + 1 < nodes.Count)
        {
            var target = nodes[into + 1];
            var rest = nodes.Take(into).Concat(nodes.Skip(into + 2)).ToList();
            bool temp = target.Tok.Text.StartsWith("#");
            // SQLite's CREATE TABLE … AS gives the new columns only the affinity of each
            // expression, BINARY collation and no constraints, so lengths, NOCASE, the date and
            // bit triggers and IDENTITY are lost; SQL Server's SELECT INTO copies column types and
            // the identity property.
            Run("CREATE " + (temp ? "TEMP " : "") + "TABLE " + Rewriter.EmitToken(target.Tok) + " AS " + rw.Sql(rest), scope);
            var counted = Run("SELECT COUNT(*) FROM " + Rewriter.EmitToken(target.Tok), scope);
            Count((long)counted.Rows[0][0], scope, sink);
            return;
        }
        // SELECT @a = x, @b = y …: the last row sets the variables.
        int listStart = 1;
        while (listStart < nodes.Count && (nodes[listStart].Is("DISTINCT") || nodes[listStart].Is("ALL"))) listStart++;
        if (listStart < nodes.Count && nodes[listStart].Is("TOP")) listStart += nodes.Count > listStart + 2 && nodes[listStart + 2].Is("PERCENT") ? 3 : 2;
        if (listStart + 1 < nodes.Count && nodes[listStart].Tok?.Kind == TK.Var && nodes[listStart + 1].IsOp("="))
        {
            var assigned = new List<string>();
            var rebuilt = nodes.Take(listStart).ToList();
            int end = from < 0 ? nodes.Count : from;
            var items = Rewriter.SplitCommas(nodes.Skip(listStart).Take(end - listStart).ToList());
            for (int i = 0; i < items.Count; i++)
            {
                var item = items[i];
                if (item.Count < 3 || item[0].Tok?.Kind != TK.Var || !item[1].IsOp("=")) throw new SqlError(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.");
                if (!scope.Has(item[0].Tok.Text)) throw new SqlError(137, "Must declare the scalar variable \"" + item[0].Tok.Text + "\".");
                assigned.Add(item[0].Tok.Text);
                if (i > 0) rebuilt.Add(new Node { Tok = new Token(TK.Op, ",", 0) });
                rebuilt.AddRange(item.Skip(2));
            }
            rebuilt.AddRange(nodes.Skip(end));
            var r = Run(rw.Sql(rebuilt), scope);
            if (r.Rows.Count > 0)
            {
                var last = r.Rows[r.Rows.Count - 1];
                for (int i = 0; i < assigned.Count; i++) scope.Set(assigned[i], last[i]);
            }
            rowCount = r.Rows.Count;
            return;
        }
        var result = Run(rw.Sql(nodes), scope);
        rowCount = result.Rows.Count;
        AggregateTypes(nodes, listStart, from, rw, result);
        var columns = Columns(result);
        sink.ResultSet(columns.Item1, columns.Item2, scope.InProc, !noCount);
    }

    // SUM, MAX and MIN of a column answer in the column's type, as in SQL Server (SQLite declares no type for them).
    void AggregateTypes(List<Node> nodes, int listStart, int from, Rewriter rw, RawResult result)
    {
        if (from < 0) return;
        var items = Rewriter.SplitCommas(nodes.Skip(listStart).Take(from - listStart).ToList());
        if (items.Count != result.DeclTypes.Length) return;
        for (int i = 0; i < items.Count; i++)
        {
            var item = items[i];
            if (result.DeclTypes[i] != null || item.Count < 2 || !(item[0].Is("SUM") || item[0].Is("MAX") || item[0].Is("MIN")) || !item[1].IsParen) continue;
            var arg = item[1].Kids;
            bool column = arg.Count == 1 && arg[0].Tok != null && arg[0].Tok.IsName || arg.Count == 3 && arg[1].IsOp(".");
            if (!column) continue;
            string probe = rw.Sql(new List<Node> { new Node { Tok = new Token(TK.Word, "SELECT", 0) } }.Concat(arg).Concat(nodes.Skip(from)).ToList());
            if (raw.sqlite3_prepare_v2(db, probe, out sqlite3_stmt stmt) != raw.SQLITE_OK) continue;
            using (stmt)
            {
                string decl = raw.sqlite3_column_decltype(stmt, 0).utf8_to_string();
                if (decl != null && item[0].Is("SUM") && Regex.IsMatch(decl, "^(tiny|small)int", RegexOptions.IgnoreCase)) decl = "int";
                result.DeclTypes[i] = decl == "INTEGER" ? "int" : decl;
            }
        }
    }

    // INSERT … VALUES / SELECT, and INSERT … EXEC (the procedure's first result set is inserted).
    void Insert(List<Token> t, Scope scope, IResultSink sink)
    {
        var rw = new Rewriter(this, scope);
        int exec = t.FindIndex(k => k.Is("EXEC") || k.Is("EXECUTE"));
        var list = new List<Token>(t);
        if (list.Count > 1 && !list[1].Is("INTO")) list.Insert(1, new Token(TK.Word, "INTO", 0));
        if (exec > 0)
        {
            var capture = new CaptureSink();
            ExecStatement(t.Skip(exec).ToList(), scope, capture, null);
            if (capture.Error != null) throw capture.Error;
            var head = rw.Sql(list.Take(exec + (list.Count - t.Count)).ToList());
            long total = 0;
            foreach (var row in capture.Rows)
            {
                var values = new Scope();
                var names = new List<string>();
                for (int i = 0; i < row.Length; i++) { values.Set("@__v" + i, Bindable(row[i])); names.Add("@__v" + i); }
                total += Run(head + " VALUES (" + string.Join(", ", names) + ")", values).Changes;
            }
            Count(total, scope, sink);
            return;
        }
        var r = Run(rw.Sql(list), scope);
        Count(r.Changes, scope, sink);
    }

    sealed class CaptureSink : IResultSink
    {
        public List<object[]> Rows = new List<object[]>();
        public SqlError Error;
        bool first = true;
        public void ResultSet(List<ColumnInfo> columns, List<object[]> rows, bool inProc, bool count) { if (first) Rows.AddRange(rows); first = false; }
        public void Done(long? rows, bool inProc) { }
        public void Info(string message) { }
        public void Fail(SqlError error) { Error ??= error; }
    }

    // UPDATE a SET … FROM a JOIN b …: each SET value and the row choice become subqueries over the FROM clause.
    string UpdateFrom(List<Token> t, Rewriter rw)
    {
        var nodes = Rewriter.Tree(t);
        int set = nodes.FindIndex(n => n.Is("SET"));
        int from = nodes.FindIndex(n => n.Is("FROM"));
        if (set < 0 || from < set) return null;
        int where = nodes.FindIndex(from, n => n.Is("WHERE"));
        var target = nodes[1].Tok;
        var fromNodes = nodes.Skip(from + 1).Take((where < 0 ? nodes.Count : where) - from - 1).ToList();
        var whereNodes = where < 0 ? new List<Node>() : nodes.Skip(where + 1).ToList();
        string table = TableOf(fromNodes, target.Text) ?? target.Text;
        string source = rw.Sql(fromNodes);
        string filter = whereNodes.Count > 0 ? " AND (" + rw.Sql(whereNodes) + ")" : "";
        var sets = new List<string>();
        foreach (var item in Rewriter.SplitCommas(nodes.Skip(set + 1).Take(from - set - 1).ToList()))
        {
            int eq = item.FindIndex(n => n.IsOp("="));
            var column = item[eq - 1].Tok;
            sets.Add("[" + column.Text + "] = (SELECT " + rw.Sql(item.Skip(eq + 1).ToList()) + " FROM " + source + " WHERE " + Rewriter.EmitToken(target) + ".rowid = __t.rowid" + filter + " LIMIT 1)");
        }
        return "UPDATE [" + table + "] AS __t SET " + string.Join(", ", sets) + " WHERE __t.rowid IN (SELECT " + Rewriter.EmitToken(target) + ".rowid FROM " + source + (whereNodes.Count > 0 ? " WHERE " + rw.Sql(whereNodes) : "") + ")";
    }

    // UPDATE view SET col = … WHERE …: as SQL Server does for a view over one table, the change goes to the
    // table that the columns come from, for the rows whose key the view shows.
    string UpdateView(List<Token> t, Rewriter rw, Scope scope)
    {
        if (t.Count < 4 || !t[1].IsName) return null;
        string view = PlainName(t[1].Text);
        if ((long)Run("SELECT COUNT(*) FROM sqlite_master WHERE type = 'view' AND name = @n COLLATE NOCASE", Values(("@n", view))).Rows[0][0] == 0) return null;
        var nodes = Unqualified(Rewriter.Tree(t));
        int set = nodes.FindIndex(n => n.Is("SET"));
        int where = nodes.FindIndex(n => n.Is("WHERE"));
        if (set != 2) return null;
        var origins = Origins(view);
        string table = null;
        var sets = new List<string>();
        foreach (var item in Rewriter.SplitCommas(nodes.Skip(3).Take((where < 0 ? nodes.Count : where) - 3).ToList()))
        {
            if (item.Count < 3 || !item[1].IsOp("=") || !origins.TryGetValue(item[0].Tok.Text, out var origin))
                throw new SqlError(4406, "Update or insert of view or function '" + view + "' failed because it contains a derived or constant field.");
            if (table != null && !table.Equals(origin.Item1, StringComparison.OrdinalIgnoreCase))
                throw new SqlError(4405, "View or function '" + view + "' is not updatable because the modification affects multiple base tables.");
            table = origin.Item1;
            sets.Add("[" + origin.Item2 + "] = " + rw.Sql(item.Skip(2).ToList()));
        }
        var key = Run("SELECT name FROM pragma_table_info(@t) WHERE pk = 1", Values(("@t", table)));
        string keyColumn = key.Rows.Count == 1 ? (string)key.Rows[0][0] : null;
        string shown = keyColumn == null ? null : origins.FirstOrDefault(o => o.Value.Item1.Equals(table, StringComparison.OrdinalIgnoreCase) && o.Value.Item2.Equals(keyColumn, StringComparison.OrdinalIgnoreCase)).Key;
        if (shown == null) throw new SqlError(4405, "View or function '" + view + "' is not updatable because it does not show the key of '" + table + "'.");
        return "UPDATE [" + table + "] SET " + string.Join(", ", sets) + " WHERE [" + keyColumn + "] IN (SELECT [" + shown + "] FROM [" + view + "]" + (where < 0 ? "" : " WHERE " + rw.Sql(nodes.Skip(where + 1).ToList())) + ")";
    }

    // The table and column that each column of a view comes from.
    Dictionary<string, (string, string)> Origins(string view)
    {
        var map = new Dictionary<string, (string, string)>(StringComparer.OrdinalIgnoreCase);
        if (raw.sqlite3_prepare_v2(db, "SELECT * FROM [" + view + "]", out sqlite3_stmt stmt) != raw.SQLITE_OK) throw Map(raw.sqlite3_errmsg(db).utf8_to_string(), view);
        using (stmt)
        {
            for (int i = 0; i < raw.sqlite3_column_count(stmt); i++)
            {
                string table = raw.sqlite3_column_table_name(stmt, i).utf8_to_string(), column = raw.sqlite3_column_origin_name(stmt, i).utf8_to_string();
                string name = raw.sqlite3_column_name(stmt, i).utf8_to_string();
                if (table != null && column != null && !map.ContainsKey(name)) map[name] = (table, column);
            }
        }
        return map;
    }

    // UPDATE t SET t.col = …: SQLite names the column alone.
    static List<Node> Unqualified(List<Node> nodes)
    {
        var r = new List<Node>();
        bool inSet = false, itemStart = false;
        for (int i = 0; i < nodes.Count; i++)
        {
            var n = nodes[i];
            if (n.Is("SET")) { inSet = true; itemStart = true; r.Add(n); continue; }
            if (n.Is("WHERE")) inSet = false;
            if (inSet && itemStart && n.Tok != null && n.Tok.IsName && i + 2 < nodes.Count && nodes[i + 1].IsOp(".") && nodes[i + 2].Tok != null && nodes[i + 2].Tok.IsName)
            {
                i++;
                continue;
            }
            itemStart = inSet && n.IsOp(",");
            r.Add(n);
        }
        return r;
    }

    // DELETE a FROM a JOIN b … / DELETE FROM a FROM a JOIN b …
    string DeleteFrom(List<Token> t, Rewriter rw)
    {
        var nodes = Rewriter.Tree(t);
        int first = 1;
        if (first < nodes.Count && nodes[first].Is("FROM")) first++;
        if (first >= nodes.Count) return null;
        int from = nodes.FindIndex(first, n => n.Is("FROM"));
        if (from < 0) return first == 1 ? "DELETE FROM " + rw.Sql(nodes.Skip(1).ToList()) : null;
        int where = nodes.FindIndex(from, n => n.Is("WHERE"));
        var target = nodes[first].Tok;
        var fromNodes = nodes.Skip(from + 1).Take((where < 0 ? nodes.Count : where) - from - 1).ToList();
        string table = TableOf(fromNodes, target.Text) ?? target.Text;
        return "DELETE FROM [" + table + "] WHERE rowid IN (SELECT " + Rewriter.EmitToken(target) + ".rowid FROM " + rw.Sql(fromNodes) + (where < 0 ? "" : " WHERE " + rw.Sql(nodes.Skip(where + 1).ToList())) + ")";
    }

    // The table that an alias names in a FROM clause.
    static string TableOf(List<Node> from, string alias)
    {
        for (int i = 0; i < from.Count; i++)
        {
            if (from[i].Tok == null || !from[i].Tok.IsName) continue;
            int a = i + 1;
            if (a < from.Count && from[a].Is("AS")) a++;
            if (a < from.Count && from[a].Tok != null && from[a].Tok.IsName && from[a].Tok.Text.Equals(alias, StringComparison.OrdinalIgnoreCase)) return from[i].Tok.Text;
        }
        return null;
    }

    // ---- SET and DECLARE
    void SetStatement(List<Token> t, Scope scope)
    {
        if (t.Count >= 3 && t[1].Kind == TK.Var)
        {
            string name = t[1].Text;
            if (!scope.Has(name)) throw new SqlError(137, "Must declare the scalar variable \"" + name + "\".");
            var rw = new Rewriter(this, scope);
            var expr = t.Skip(3).ToList();
            // Of SQL Server's compound assignment operators only += and -= combine with the
            // variable's old value here.
            string op = t[2].Text;
            object v = Scalar("SELECT " + rw.Sql(expr), scope);
            if (op == "+=") v = Functions.Add(scope.Get(name), v);
            else if (op == "-=") v = Convert.ToDouble(scope.Get(name)) - Convert.ToDouble(v);
            scope.Set(name, v is DBNull ? null : v);
            return;
        }
        // SET ROWCOUNT and SET IDENTITY_INSERT also end here, so no row limit applies and explicit
        // values go into an identity column at any time; SQL Server limits rows and rejects such
        // values while IDENTITY_INSERT is OFF.
        if (t.Count >= 3 && t[1].Is("NOCOUNT")) { noCount = t[2].Is("ON"); return; }
        // SET DATEFORMAT, ANSI_NULLS, QUOTED_IDENTIFIER, XACT_ABORT and the like: nothing to change here.
    }

    void Declare(List<Token> t, Scope scope)
    {
        var nodes = Rewriter.Tree(t.Skip(1).ToList());
        foreach (var item in Rewriter.SplitCommas(nodes))
        {
            if (item.Count == 0 || item[0].Tok?.Kind != TK.Var) throw new SqlError(102, "Incorrect syntax near 'DECLARE'.");
            string name = item[0].Tok.Text;
            int k = 1;
            if (k < item.Count && item[k].Is("AS")) k++;
            if (k < item.Count && item[k].Is("TABLE"))
            {
                // As a SQLite temp table, a table variable loses its rows on ROLLBACK; SQL Server
                // keeps table variable rows through a rollback.
                scope.Tables.Add(name);
                Run("DROP TABLE IF EXISTS temp.[" + name + "]", scope);
                CreateTable("[" + name + "]", item[k + 1].Kids, true, scope);
                continue;
            }
            if (k < item.Count && item[k].Is("CURSOR")) throw new SqlError(50000, "Cursors are not supported by the SQL Server stand-in.");
            int eq = item.FindIndex(n => n.IsOp("="));
            string type = Rewriter.Emit(item.Skip(k).Take((eq < 0 ? item.Count : eq) - k).ToList()).Replace(" ", "");
            scope.Declare(name, type);
            if (eq > 0) scope.Set(name, Scalar("SELECT " + new Rewriter(this, scope).Sql(item.Skip(eq + 1).ToList()), scope));
        }
    }

    // ---- EXEC
    void ExecStatement(List<Token> t, Scope scope, IResultSink sink, string unused)
    {
        var rw = new Rewriter(this, scope);
        var nodes = Rewriter.Tree(t.Skip(1).ToList());
        if (nodes.Count == 0) throw new SqlError(102, "Incorrect syntax near 'EXEC'.");
        if (nodes[0].IsParen)
        {
            string text = Functions.Text(Scalar("SELECT " + rw.Sql(nodes[0].Kids), scope)) ?? "";
            Dynamic(text, null, null, scope, sink);
            return;
        }
        string returnVar = null;
        if (nodes.Count > 2 && nodes[0].Tok?.Kind == TK.Var && nodes[1].IsOp("=")) { returnVar = nodes[0].Tok.Text; nodes = nodes.Skip(2).ToList(); }
        int nameEnd = 0;
        var name = new StringBuilder();
        while (nameEnd < nodes.Count && nodes[nameEnd].Tok != null && (nodes[nameEnd].Tok.IsName || nodes[nameEnd].IsOp("."))) name.Append(nodes[nameEnd++].Tok.Text);
        if (name.Length == 0 && nameEnd < nodes.Count && nodes[nameEnd].Tok?.Kind == TK.Var)
        {
            // EXEC @procName: the variable holds the procedure name.
            name.Append(Functions.Text(scope.Get(nodes[nameEnd++].Tok.Text)));
        }
        var parameters = new List<RpcParam>();
        var outputs = new List<(RpcParam, string)>();
        var rest = nodes.Skip(nameEnd).ToList();
        if (rest.Count > 0)
        {
            foreach (var item in Rewriter.SplitCommas(rest))
            {
                var prm = new RpcParam();
                var expr = item;
                if (item.Count > 2 && item[0].Tok?.Kind == TK.Var && item[1].IsOp("=")) { prm.Name = item[0].Tok.Text; expr = item.Skip(2).ToList(); }
                if (expr.Count > 0 && (expr[expr.Count - 1].Is("OUTPUT") || expr[expr.Count - 1].Is("OUT")))
                {
                    prm.Output = true;
                    expr = expr.Take(expr.Count - 1).ToList();
                    if (expr.Count == 1 && expr[0].Tok?.Kind == TK.Var) outputs.Add((prm, expr[0].Tok.Text));
                }
                if (expr.Count == 1 && expr[0].Is("DEFAULT")) continue;
                prm.Value = expr.Count == 1 && expr[0].Tok?.Kind == TK.Word ? expr[0].Tok.Text : Scalar("SELECT " + rw.Sql(expr), scope);
                if (prm.Value is DBNull) prm.Value = null;
                parameters.Add(prm);
            }
        }
        string proc = PlainName(name.ToString());
        int status;
        if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            string stmt = parameters.Count > 0 ? Functions.Text(parameters[0].Value) : "";
            string declared = parameters.Count > 1 && parameters[1].Name == null ? Functions.Text(parameters[1].Value) : "";
            var values = parameters.Where(x => x.Name != null).ToDictionary(x => x.Name, x => x.Value, StringComparer.OrdinalIgnoreCase);
            Dynamic(stmt, declared, values, scope, sink);
            status = 0;
        }
        else status = CallProcedure(proc, parameters, sink);
        foreach (var (prm, variable) in outputs) scope.Set(variable, prm.Value);
        if (returnVar != null) scope.Set(returnVar, (long)status);
    }

    void Dynamic(string text, string declared, Dictionary<string, object> values, Scope outer, IResultSink sink)
    {
        bool savedNoCount = noCount;
        var inner = new Scope(values ?? new Dictionary<string, object>(), declared, outer.InProc);
        var capture = new ErrorSink(sink);
        ExecuteBatch(text, capture, inner);
        noCount = savedNoCount;
        if (capture.Error != null) { capture.Error.Reported = true; throw capture.Error; }
    }

    sealed class ErrorSink : IResultSink
    {
        readonly IResultSink inner;
        public SqlError Error;
        public ErrorSink(IResultSink inner) { this.inner = inner; }
        public void ResultSet(List<ColumnInfo> columns, List<object[]> rows, bool inProc, bool count) => inner.ResultSet(columns, rows, inProc, count);
        public void Done(long? rows, bool inProc) => inner.Done(rows, inProc);
        public void Info(string message) => inner.Info(message);
        public void Fail(SqlError error) { Error ??= error; inner.Fail(error); }
    }

    // ---- stored procedures
    void StoreProcedure(ProcStmt p)
    {
        var exists = Run("SELECT COUNT(*) FROM main.__procs WHERE name = @n", Values(("@n", p.Name)));
        bool found = (long)exists.Rows[0][0] > 0;
        if (found && !p.Alter) throw new SqlError(2714, "There is already an object named '" + p.Name + "' in the database.");
        if (!found && p.Alter) throw new SqlError(208, "Invalid object name '" + p.Name + "'.");
        Run("INSERT OR REPLACE INTO main.__procs (name, params, body) VALUES (@n, @p, @b)", Values(("@n", p.Name), ("@p", p.Params), ("@b", p.Body)));
    }

    static Scope Values(params (string, object)[] values)
    {
        var s = new Scope();
        foreach (var (k, v) in values) s.Set(k, v);
        return s;
    }

    public int CallProcedure(string name, List<RpcParam> parameters, IResultSink sink)
    {
        name = PlainName(name);
        var found = Run("SELECT params, body FROM main.__procs WHERE name = @n", Values(("@n", name)));
        if (found.Rows.Count == 0) throw new SqlError(2812, "Could not find stored procedure '" + name + "'.");
        string declared = (string)found.Rows[0][0], body = (string)found.Rows[0][1];
        var scope = new Scope { InProc = true };
        var formal = ParseParams(declared);
        var rw = new Rewriter(this, scope);
        for (int i = 0; i < formal.Count; i++)
        {
            var (pname, type, defaultValue, _) = formal[i];
            scope.Declare(pname, type);
            // A named argument that matches no declared parameter, or a positional one past the
            // last, is ignored; SQL Server raises an error for either.
            var given = parameters.FirstOrDefault(x => x.Name != null && x.Name.Equals(pname, StringComparison.OrdinalIgnoreCase))
                        ?? (i < parameters.Count && string.IsNullOrEmpty(parameters[i].Name) ? parameters[i] : null);
            if (given != null) scope.Set(pname, Bindable(given.Value));
            else if (defaultValue != null) scope.Set(pname, Scalar("SELECT " + rw.Sql(Lexer.Lex(defaultValue)), scope));
            else throw new SqlError(201, "Procedure or function '" + name + "' expects parameter '" + pname + "', which was not supplied.");
        }
        bool savedNoCount = noCount;
        var errors = new ErrorSink(sink);
        ExecuteBatch(body, errors, scope);
        noCount = savedNoCount;
        foreach (var prm in parameters.Where(x => x.Output))
        {
            string pname = prm.Name ?? (parameters.IndexOf(prm) < formal.Count ? formal[parameters.IndexOf(prm)].Item1 : null);
            if (pname != null) prm.Value = scope.Get(pname);
        }
        if (errors.Error != null) { errors.Error.Reported = true; throw errors.Error; }
        return scope.ReturnStatus ?? 0;
    }

    // "@a int, @b varchar(10) = 'x' OUTPUT" → (name, type, default, output)
    public static List<(string, string, string, bool)> ParseParams(string text)
    {
        var list = new List<(string, string, string, bool)>();
        if (string.IsNullOrWhiteSpace(text)) return list;
        foreach (var item in Rewriter.SplitCommas(Rewriter.Tree(Lexer.Lex(text))))
        {
            if (item.Count == 0 || item[0].Tok?.Kind != TK.Var) continue;
            bool output = item.Count > 1 && (item[item.Count - 1].Is("OUTPUT") || item[item.Count - 1].Is("OUT"));
            var rest = output ? item.Take(item.Count - 1).ToList() : item;
            int eq = rest.FindIndex(n => n.IsOp("="));
            int k = rest.Count > 1 && rest[1].Is("AS") ? 2 : 1;
            string type = Rewriter.Emit(rest.Skip(k).Take((eq < 0 ? rest.Count : eq) - k).ToList()).Replace(" ", "");
            string def = eq < 0 ? null : Rewriter.Emit(rest.Skip(eq + 1).ToList());
            list.Add((item[0].Tok.Text, type, def, output));
        }
        return list;
    }

    // "[dbo].[name]", "RBBACKUP.dbo.name" → "name"
    public static string PlainName(string name)
    {
        if (name == null) return null;
        var parts = name.Split('.');
        return parts[parts.Length - 1].Trim().Trim('[', ']', '"');
    }

    // ---- CREATE, ALTER, DROP
    void Create(List<Token> t, Scope scope, IResultSink sink)
    {
        var rw = new Rewriter(this, scope);
        var nodes = Rewriter.Tree(t);
        int k = 1;
        if (k < nodes.Count && (nodes[k].Is("UNIQUE"))) k++;
        if (k < nodes.Count && (nodes[k].Is("CLUSTERED") || nodes[k].Is("NONCLUSTERED"))) { nodes.RemoveAt(k); }
        string what = k < nodes.Count ? nodes[k].Tok?.Upper : null;
        switch (what)
        {
            case "TABLE":
                {
                    var nameToken = nodes[k + 1].Tok;
                    if (nodes[k + 2].Tok != null && nodes[k + 2].IsOp(".")) { nameToken = nodes[k + 3].Tok; nodes.RemoveRange(k + 1, 2); }
                    // A #name table becomes a SQLite TEMP table that lasts until the connection
                    // closes; SQL Server drops one made inside a procedure or dynamic SQL when
                    // that ends.
                    bool temp = nameToken.Text.StartsWith("#");
                    var group = nodes.Skip(k + 2).FirstOrDefault(n => n.IsParen);
                    if (group == null) throw new SqlError(102, "Incorrect syntax near '" + nameToken.Text + "'.");
                    CreateTable("[" + PlainName(nameToken.Text) + "]", group.Kids, temp, scope);
                    break;
                }
            case "VIEW":
                {
                    int asAt = nodes.FindIndex(k, n => n.Is("AS"));
                    var name = Rewriter.Emit(rw.Process(nodes.Skip(k + 1).Take(asAt - k - 1).ToList(), false));
                    Run("CREATE VIEW " + name + " AS " + rw.Sql(nodes.Skip(asAt + 1).ToList()), scope);
                    // SQL Server checks a view's tables and columns when it is made; SQLite only when it is read.
                    if (raw.sqlite3_prepare_v2(db, "SELECT * FROM " + name, out sqlite3_stmt check) != raw.SQLITE_OK)
                    {
                        var error = Map(raw.sqlite3_errmsg(db).utf8_to_string(), name);
                        check?.Dispose();
                        Run("DROP VIEW " + name, scope);
                        throw error;
                    }
                    check.Dispose();
                    break;
                }
            case "INDEX":
                {
                    var list = nodes.Where(n => !(n.Is("CLUSTERED") || n.Is("NONCLUSTERED"))).ToList();
                    int on = list.FindIndex(n => n.Is("ON"));
                    int group = list.FindIndex(on, n => n.IsParen);
                    // Anything after the column list, such as INCLUDE, WITH options or a filter
                    // WHERE, is left out, so a filtered unique index applies to every row here;
                    // SQL Server applies the filter.
                    var kept = list.Take(group + 1).ToList();
                    if (!Run("SELECT COUNT(*) FROM sqlite_master WHERE type = 'index' AND name = @n", Values(("@n", PlainName(list[on - 1].Tok.Text)))).Rows[0][0].Equals(0L))
                        throw new SqlError(1913, "The operation failed because an index or statistics with name '" + list[on - 1].Tok.Text + "' already exists.");
                    Run(rw.Sql(kept), scope);
                    break;
                }
            // These succeed and create nothing, so no trigger ever fires here; SQL Server creates
            // the object.
            case "DATABASE": case "TRIGGER": case "STATISTICS": case "LOGIN": case "USER": case "SCHEMA":
                break;
            default:
                throw new SqlError(102, "Incorrect syntax near 'CREATE'.");
        }
        sink.Done(null, scope.InProc);
    }

    static readonly Regex CharType = new Regex("^(n?(var)?char|n?text|sysname|xml|uniqueidentifier)", RegexOptions.IgnoreCase);

    // CREATE TABLE: IDENTITY becomes INTEGER PRIMARY KEY AUTOINCREMENT, text columns compare case-insensitively
    // (COLLATE NOCASE) as SQL Server's default collation does, and storage options are dropped.
    void CreateTable(string name, List<Node> body, bool temp, Scope scope)
    {
        var rw = new Rewriter(this, scope);
        var defs = new List<string>();
        string identity = null;
        var items = Rewriter.SplitCommas(body);
        foreach (var item in items)
        {
            if (item.Count > 1 && item.Any(n => n.Is("IDENTITY")) && !(item[0].Is("CONSTRAINT"))) identity = item[0].Tok.Text;
        }
        foreach (var raw in items)
        {
            var item = Strip(raw);
            if (item.Count == 0) continue;
            if (item[0].Is("CONSTRAINT") || item[0].Is("PRIMARY") || item[0].Is("UNIQUE") || item[0].Is("FOREIGN") || item[0].Is("CHECK") || item[0].Is("INDEX"))
            {
                int pk = item.FindIndex(n => n.Is("PRIMARY"));
                if (pk >= 0 && identity != null)
                {
                    var cols = item.FirstOrDefault(n => n.IsParen);
                    bool onIdentity = cols != null && cols.Kids.Count(n => n.Tok != null && n.Tok.IsName && !n.Is("ASC") && !n.Is("DESC")) == 1 && cols.Kids.Any(n => n.Tok != null && n.Tok.Text.Equals(identity, StringComparison.OrdinalIgnoreCase));
                    if (onIdentity) continue;
                    // As UNIQUE the key no longer implies NOT NULL, and SQLite lets many rows hold
                    // NULL in it; SQL Server's primary key takes no NULL.
                    item[pk] = new Node { Tok = new Token(TK.Word, "UNIQUE", 0) };
                    item.RemoveAt(pk + 1);
                }
                if (item[0].Is("INDEX")) continue;
                defs.Add(rw.Sql(item));
                continue;
            }
            string column = Rewriter.EmitToken(item[0].Tok);
            if (item[0].Tok.Text.Equals(identity ?? "\0", StringComparison.OrdinalIgnoreCase))
            {
                // The seed and increment of IDENTITY(seed, increment) are not used: values start
                // at 1 and rise by 1.
                defs.Add(column + " INTEGER PRIMARY KEY AUTOINCREMENT");
                continue;
            }
            // type: a word and an optional (n[, m]); "max" becomes a large number.
            string type = item.Count > 1 ? item[1].Tok.Text : "";
            int k = 2;
            if (item.Count > 2 && item[2].IsParen)
            {
                // SQLite does not enforce the length, so a longer value is stored whole; SQL
                // Server rejects it as truncated.
                type += "(" + Rewriter.Emit(item[2].Kids).Replace(" ", "").Replace("max", "1073741823", StringComparison.OrdinalIgnoreCase) + ")";
                k = 3;
            }
            var rest = Defaults(item.Skip(k).ToList());
            int collate = rest.FindIndex(n => n.Is("COLLATE"));
            // The column's own COLLATE is removed, so a text column compares case-insensitively
            // even where SQL Server's collation is case-sensitive.
            if (collate >= 0) rest.RemoveRange(collate, 2);
            string def = column + " " + type + (rest.Count > 0 ? " " + rw.Sql(rest) : "");
            // SQLite's NOCASE folds only the ASCII letters, so accented capitals and small letters
            // differ here; SQL Server's case-insensitive collations treat them as equal.
            if (CharType.IsMatch(type)) def += " COLLATE NOCASE";
            defs.Add(def);
        }
        Run("CREATE " + (temp ? "TEMP " : "") + "TABLE " + name + " (" + string.Join(", ", defs) + ")", scope);
        Normalizers(name.Trim('[', ']'), temp);
    }

    // DEFAULT GETDATE(): SQLite takes a function as a default only in parentheses.
    static List<Node> Defaults(List<Node> item)
    {
        var r = new List<Node>(item);
        for (int i = 0; i + 2 < r.Count; i++)
        {
            if (!r[i].Is("DEFAULT") || r[i + 1].Tok == null || r[i + 1].Tok.Kind != TK.Word || !r[i + 2].IsParen) continue;
            r[i + 1] = new Node { Kids = new List<Node> { r[i + 1], r[i + 2] }, Open = "(", Close = ")" };
            r.RemoveAt(i + 2);
        }
        return r;
    }

    // Leaves out what SQLite does not read: CLUSTERED, ASC/DESC in keys, WITH (options), ON [filegroup], ROWGUIDCOL.
    static List<Node> Strip(List<Node> item)
    {
        var r = new List<Node>();
        for (int i = 0; i < item.Count; i++)
        {
            var n = item[i];
            if (n.Is("CLUSTERED") || n.Is("NONCLUSTERED") || n.Is("ROWGUIDCOL") || n.Is("SPARSE")) continue;
            if (n.Is("WITH") && i + 1 < item.Count && item[i + 1].IsParen) { i++; continue; }
            if (n.Is("ON") && i + 1 < item.Count && item[i + 1].Tok != null && item[i + 1].Tok.IsName && r.Count > 0 && r[r.Count - 1].IsParen) { i++; continue; }
            if (n.IsParen && r.Count > 0 && (r[r.Count - 1].Is("KEY") || r[r.Count - 1].Is("UNIQUE")))
            {
                r.Add(new Node { Kids = n.Kids.Where(k => !(k.Is("ASC") || k.Is("DESC"))).ToList(), Open = "(", Close = ")" });
                continue;
            }
            if (n.Is("NOT") && i + 2 < item.Count && item[i + 1].Is("FOR") && item[i + 2].Is("REPLICATION")) { i += 2; continue; }
            r.Add(n);
        }
        return r;
    }

    // Triggers that keep datetime columns in the stored date form and bit columns at 0/1, however a value arrives.
    void Normalizers(string table, bool temp)
    {
        var info = Run("SELECT name, type FROM pragma_table_info(@t)", Values(("@t", table)));
        var sets = new List<string>();
        foreach (var row in info.Rows)
        {
            string col = (string)row[0], type = ((string)row[1]).ToLowerInvariant();
            if (Regex.IsMatch(type, "^(datetime|smalldatetime|date|datetime2)")) sets.Add("[" + col + "] = tsql_date(NEW.[" + col + "])");
            else if (Regex.IsMatch(type, "^bit")) sets.Add("[" + col + "] = tsql_bit(NEW.[" + col + "])");
        }
        string prefix = "__norm_" + table.Replace("]", "").Replace("[", "");
        Run("DROP TRIGGER IF EXISTS [" + prefix + "_i]", new Scope());
        Run("DROP TRIGGER IF EXISTS [" + prefix + "_u]", new Scope());
        if (sets.Count == 0) return;
        string body = " BEGIN UPDATE [" + table + "] SET " + string.Join(", ", sets) + " WHERE rowid = NEW.rowid; END";
        string kind = temp ? "TEMP " : "";
        Run("CREATE " + kind + "TRIGGER [" + prefix + "_i] AFTER INSERT ON [" + table + "]" + body, new Scope());
        Run("CREATE " + kind + "TRIGGER [" + prefix + "_u] AFTER UPDATE ON [" + table + "]" + body, new Scope());
    }

    void AlterTable(List<Token> t, Scope scope)
    {
        var nodes = Rewriter.Tree(t);
        if (nodes.Count < 4 || !nodes[1].Is("TABLE")) { if (nodes.Count > 1 && (nodes[1].Is("DATABASE") || nodes[1].Is("INDEX"))) return; throw new SqlError(102, "Incorrect syntax near 'ALTER'."); }
        var rw = new Rewriter(this, scope);
        int k = 2;
        var nameNodes = new List<Node>();
        while (k < nodes.Count && nodes[k].Tok != null && (nodes[k].Tok.IsName || nodes[k].IsOp(".")) && !nodes[k].Is("ADD") && !nodes[k].Is("ALTER") && !nodes[k].Is("DROP")) nameNodes.Add(nodes[k++]);
        string table = PlainName(Rewriter.Emit(nameNodes).Replace(" ", ""));
        if (k >= nodes.Count) throw new SqlError(102, "Incorrect syntax near '" + table + "'.");
        if (nodes[k].Is("ADD"))
        {
            foreach (var item in Rewriter.SplitCommas(nodes.Skip(k + 1).ToList()))
            {
                var list = item;
                if (list.Count > 0 && list[0].Is("COLUMN")) list = list.Skip(1).ToList();
                // Constraints added by ALTER TABLE are skipped and not enforced; SQL Server adds
                // them.
                if (list.Count == 0 || list[0].Is("CONSTRAINT")) continue;
                string type = list.Count > 1 ? list[1].Tok.Text : "";
                int j = 2;
                if (list.Count > 2 && list[2].IsParen) { type += "(" + Rewriter.Emit(list[2].Kids).Replace(" ", "").Replace("max", "1073741823", StringComparison.OrdinalIgnoreCase) + ")"; j = 3; }
                var rest = Defaults(list.Skip(j).ToList());
                string def = Rewriter.EmitToken(list[0].Tok) + " " + type + (rest.Count > 0 ? " " + rw.Sql(rest) : "") + (CharType.IsMatch(type) ? " COLLATE NOCASE" : "");
                try { Run("ALTER TABLE [" + table + "] ADD COLUMN " + def, scope); }
                catch (SqlError e) when (e.Number == 2705) { throw new SqlError(2705, "Column names in each table must be unique. Column name '" + list[0].Tok.Text + "' in table '" + table + "' is specified more than once."); }
            }
            Normalizers(table, false);
            return;
        }
        if (nodes[k].Is("DROP"))
        {
            int c = k + 1;
            if (c < nodes.Count && nodes[c].Is("COLUMN")) c++;
            // DROP CONSTRAINT does nothing, so the constraint stays in force; SQL Server removes
            // it.
            if (c < nodes.Count && nodes[c].Is("CONSTRAINT")) return;
            foreach (var item in Rewriter.SplitCommas(nodes.Skip(c).ToList()))
                Run("ALTER TABLE [" + table + "] DROP COLUMN " + Rewriter.EmitToken(item[0].Tok), scope);
            return;
        }
        // ALTER COLUMN: SQLite keeps any value in any column; the declared type stays as it was.
    }

    void Drop(List<Token> t, Scope scope)
    {
        if (t.Count < 3) throw new SqlError(102, "Incorrect syntax near 'DROP'.");
        string what = t[1].Upper;
        bool ifExists = t.Count > 3 && t[2].Is("IF") && t[3].Is("EXISTS");
        var names = Rewriter.SplitCommas(Rewriter.Tree(t.Skip(ifExists ? 4 : 2).ToList()));
        foreach (var n in names)
        {
            string name = PlainName(string.Concat(n.Select(x => x.Tok.Text == "." ? "." : x.Tok.Text)));
            if (what == "PROC" || what == "PROCEDURE")
            {
                var r = Run("DELETE FROM main.__procs WHERE name = @n", Values(("@n", name)));
                if (r.Changes == 0 && !ifExists) throw new SqlError(3701, "Cannot drop the procedure '" + name + "', because it does not exist or you do not have permission.");
                continue;
            }
            if (what == "INDEX" && n.Count >= 3 && n[1].IsOp(".")) name = PlainName(n[n.Count - 1].Tok.Text);
            string kind = what switch { "TABLE" => "table", "VIEW" => "view", "INDEX" => "index", _ => null };
            // DROP of other objects, such as FUNCTION or TRIGGER, returns without error or effect;
            // SQL Server drops the object or reports that it does not exist.
            if (kind == null) return;
            bool temp = name.StartsWith("#");
            var exists = Run("SELECT COUNT(*) FROM " + (temp ? "temp." : "main.") + "sqlite_master WHERE type = @k AND name = @n COLLATE NOCASE", Values(("@k", kind), ("@n", name)));
            if ((long)exists.Rows[0][0] == 0)
            {
                if (ifExists) continue;
                throw new SqlError(3701, "Cannot drop the " + kind + " '" + name + "', because it does not exist or you do not have permission.");
            }
            Run("DROP " + what + " [" + name + "]", scope);
        }
    }

    // ---- SQLite
    void Exec(string sql) => Run(sql, new Scope());

    public RawResult Run(string sql, Scope scope)
    {
        if (Trace) TraceLine("[sqlite] " + sql);
        int rc = raw.sqlite3_prepare_v2(db, sql, out sqlite3_stmt stmt);
        if (rc != raw.SQLITE_OK) throw Map(raw.sqlite3_errmsg(db).utf8_to_string(), sql);
        using (stmt)
        {
            int count = raw.sqlite3_bind_parameter_count(stmt);
            for (int i = 1; i <= count; i++)
            {
                string name = raw.sqlite3_bind_parameter_name(stmt, i).utf8_to_string();
                if (name == null || !scope.Has(name)) throw new SqlError(137, "Must declare the scalar variable \"" + name + "\".");
                Bind(stmt, i, scope.Get(name));
            }
            var result = new RawResult();
            int columns = raw.sqlite3_column_count(stmt);
            result.Names = new string[columns];
            result.DeclTypes = new string[columns];
            for (int i = 0; i < columns; i++)
            {
                result.Names[i] = raw.sqlite3_column_name(stmt, i).utf8_to_string();
                result.DeclTypes[i] = raw.sqlite3_column_decltype(stmt, i).utf8_to_string();
            }
            while ((rc = raw.sqlite3_step(stmt)) == raw.SQLITE_ROW)
            {
                var row = new object[columns];
                for (int i = 0; i < columns; i++)
                {
                    switch (raw.sqlite3_column_type(stmt, i))
                    {
                        case raw.SQLITE_INTEGER: row[i] = raw.sqlite3_column_int64(stmt, i); break;
                        case raw.SQLITE_FLOAT: row[i] = raw.sqlite3_column_double(stmt, i); break;
                        case raw.SQLITE_TEXT: row[i] = raw.sqlite3_column_text(stmt, i).utf8_to_string(); break;
                        case raw.SQLITE_BLOB: row[i] = raw.sqlite3_column_blob(stmt, i).ToArray(); break;
                        default: row[i] = null; break;
                    }
                }
                result.Rows.Add(row);
            }
            if (rc != raw.SQLITE_DONE) throw Map(raw.sqlite3_errmsg(db).utf8_to_string(), sql);
            result.Changes = columns == 0 ? raw.sqlite3_changes(db) : 0;
            return result;
        }
    }

    static void Bind(sqlite3_stmt stmt, int i, object v)
    {
        switch (Bindable(v))
        {
            case null: raw.sqlite3_bind_null(stmt, i); break;
            case long l: raw.sqlite3_bind_int64(stmt, i, l); break;
            case double d: raw.sqlite3_bind_double(stmt, i, d); break;
            case byte[] b: raw.sqlite3_bind_blob(stmt, i, b); break;
            case string s: raw.sqlite3_bind_text(stmt, i, s); break;
        }
    }

    // A value in the form SQLite stores: long, double, string (dates as yyyy-MM-dd HH:mm:ss.fff), byte[] or null.
    public static object Bindable(object v)
    {
        switch (v)
        {
            case null: case DBNull: return null;
            case long or double or string or byte[]: return v;
            case bool b: return b ? 1L : 0L;
            case int or short or byte or sbyte or ushort or uint: return Convert.ToInt64(v);
            case ulong u: return (long)u;
            case float f: return (double)f;
            // A decimal becomes a double, which keeps about 15 to 17 significant digits; SQL
            // Server's decimal keeps up to 38 exactly.
            case decimal m: return (double)m;
            case DateTime d: return Functions.Iso(d);
            case Guid g: return g.ToString().ToUpperInvariant();
        }
        return Convert.ToString(v, CultureInfo.InvariantCulture);
    }

    // A value given to a variable of a declared T-SQL type.
    public static object Coerce(object v, string type)
    {
        v = Bindable(v);
        if (v == null || string.IsNullOrEmpty(type)) return v;
        try { var r = Functions.ConvertTo(type, v, null); return r is DBNull ? null : Bindable(r); }
        catch (SqlError) { throw; }
        catch (Exception) { throw new SqlError(245, "Conversion failed when converting the value '" + v + "' to data type " + type + "."); }
    }

    static SqlError Map(string message, string sql)
    {
        if (Trace) TraceLine("[sqlite error] " + message);
        Match m;
        if ((m = Regex.Match(message, @"no such table: (?:\w+\.)?(.+)$")).Success) return new SqlError(208, "Invalid object name '" + m.Groups[1].Value + "'.");
        if ((m = Regex.Match(message, @"no such column: (?:.*\.)?(.+)$")).Success) return new SqlError(207, "Invalid column name '" + m.Groups[1].Value + "'.");
        if ((m = Regex.Match(message, @"(?:table|view|index|trigger) (?:\[)?(.+?)(?:\])? already exists")).Success) return new SqlError(2714, "There is already an object named '" + m.Groups[1].Value + "' in the database.");
        // Every UNIQUE failure, from a primary key, a UNIQUE constraint or a unique index, is
        // reported as a PRIMARY KEY violation named PK_ and the table; SQL Server names the real
        // constraint and gives 2601 for a unique index.
        if ((m = Regex.Match(message, @"UNIQUE constraint failed: (\w+)\.")).Success) return new SqlError(2627, "Violation of PRIMARY KEY constraint 'PK_" + m.Groups[1].Value + "'. Cannot insert duplicate key in object 'dbo." + m.Groups[1].Value + "'.");
        if ((m = Regex.Match(message, @"NOT NULL constraint failed: (\w+)\.(\w+)")).Success) return new SqlError(515, "Cannot insert the value NULL into column '" + m.Groups[2].Value + "', table 'dbo." + m.Groups[1].Value + "'; column does not allow nulls. INSERT fails.");
        if ((m = Regex.Match(message, "near \"(.*)\": syntax error")).Success) return new SqlError(102, "Incorrect syntax near '" + m.Groups[1].Value + "'.");
        if ((m = Regex.Match(message, @"no such function: (\w+)")).Success) return new SqlError(195, "'" + m.Groups[1].Value + "' is not a recognized built-in function name.");
        if (message.StartsWith("Conversion failed when converting date")) return new SqlError(241, message);
        if (message.StartsWith("Conversion failed")) return new SqlError(245, message);
        if (message.StartsWith("Invalid length parameter")) return new SqlError(536, message);
        if (message.Contains("duplicate column name")) return new SqlError(2705, message);
        if (message.Contains("database is locked") || message.Contains("busy")) return new SqlError(1222, "Lock request time out period exceeded.");
        return new SqlError(50000, message);
    }

    // ---- result columns in SQL Server's types
    static readonly Regex IsoDate = new Regex(@"^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{3}$");

    static (List<ColumnInfo>, List<object[]>) Columns(RawResult r)
    {
        var columns = new List<ColumnInfo>();
        for (int i = 0; i < r.Names.Length; i++)
        {
            string name = r.Names[i] ?? "";
            if (Regex.IsMatch(name, @"[()'+*/,]|^\s*$|^-?\d")) name = ""; // an expression without alias has no name
            var col = new ColumnInfo(name, Kind(r.DeclTypes[i], r.Rows, i, out byte scale));
            col.Scale = scale;
            col.Identity = r.DeclTypes[i] == "INTEGER"; // the stand-in writes IDENTITY columns as INTEGER PRIMARY KEY AUTOINCREMENT
            columns.Add(col);
        }
        var rows = new List<object[]>(r.Rows.Count);
        foreach (var row in r.Rows)
        {
            var converted = new object[row.Length];
            for (int i = 0; i < row.Length; i++) converted[i] = ToKind(row[i], columns[i]);
            rows.Add(converted);
        }
        return (columns, rows);
    }

    static ColKind Kind(string decl, List<object[]> rows, int i, out byte scale)
    {
        scale = 0;
        string d = (decl ?? "").ToLowerInvariant().Trim();
        string bare = d.Contains('(') ? d.Substring(0, d.IndexOf('(')).Trim() : d;
        int length = 0;
        if (d.Contains('(')) int.TryParse(d.Substring(d.IndexOf('(') + 1).Split(',', ')')[0], out length);
        switch (bare)
        {
            case "int": case "integer": return Fits(rows, i) ? ColKind.Int : ColKind.BigInt;
            case "bigint": return ColKind.BigInt;
            case "smallint": return ColKind.SmallInt;
            case "tinyint": return ColKind.TinyInt;
            case "bit": return ColKind.Bit;
            case "float": case "double": case "double precision": return ColKind.Float;
            case "real": return ColKind.Real;
            case "money": case "smallmoney": return ColKind.Money;
            case "decimal": case "numeric":
                {
                    var parts = d.Contains(',') ? d.Substring(d.IndexOf(',') + 1).TrimEnd(')').Trim() : "0";
                    byte.TryParse(parts, out scale);
                    return ColKind.Decimal;
                }
            // date, datetime2 and datetimeoffset columns are all sent as datetime; SQL Server
            // sends each as its own type.
            case "datetime": case "smalldatetime": case "date": case "datetime2": case "datetimeoffset": return ColKind.DateTime;
            case "uniqueidentifier": return ColKind.Guid;
            case "text": case "ntext": case "xml": return ColKind.NVarCharMax;
            case "binary": case "varbinary": case "timestamp": case "rowversion": case "blob":
                return length > 8000 || rows.Any(x => x[i] is byte[] b && b.Length > 8000) ? ColKind.VarBinaryMax : ColKind.VarBinary;
            case "image": return ColKind.VarBinaryMax;
        }
        // varchar and char columns are sent as nvarchar; SQL Server sends non-Unicode columns as
        // varchar or char.
        if (bare.Contains("char") || bare == "sysname" || bare.Contains("text") || bare.Contains("clob"))
            return length > 4000 || rows.Any(x => x[i] is string s && s.Length > 4000) ? ColKind.NVarCharMax : ColKind.NVarChar;
        // No declared type (an expression): decide by the values.
        bool anyText = false, anyReal = false, anyBlob = false, anyInt = false, allDates = true;
        foreach (var row in rows)
        {
            switch (row[i])
            {
                case string s: anyText = true; if (!IsoDate.IsMatch(s)) allDates = false; break;
                case double: anyReal = true; break;
                case long: anyInt = true; break;
                case byte[]: anyBlob = true; break;
            }
        }
        if (anyText)
        {
            if (allDates && !anyReal && !anyInt && !anyBlob) return ColKind.DateTime;
            return rows.Any(x => Functions.Text(x[i])?.Length > 4000) ? ColKind.NVarCharMax : ColKind.NVarChar;
        }
        if (anyBlob) return ColKind.VarBinaryMax;
        if (anyReal) return ColKind.Float;
        if (anyInt) return Fits(rows, i) ? ColKind.Int : ColKind.BigInt;
        return ColKind.NVarChar;
    }

    static bool Fits(List<object[]> rows, int i) => rows.All(x => !(x[i] is long l) || (l >= int.MinValue && l <= int.MaxValue));

    static object ToKind(object v, ColumnInfo c)
    {
        if (v == null) return null;
        try
        {
            switch (c.Kind)
            {
                case ColKind.Int: case ColKind.BigInt: case ColKind.SmallInt: case ColKind.TinyInt:
                    if (v is string s) return long.TryParse(s.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out long l) ? l
                        : double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out double dd) ? (long)dd : null;
                    if (v is double d) return (long)d;
                    return v is long ? v : null;
                case ColKind.Bit: return v is string bs ? (bs.Equals("true", StringComparison.OrdinalIgnoreCase) || bs == "1" ? 1L : 0L) : v is byte[] ? null : v;
                case ColKind.Float: case ColKind.Real: case ColKind.Money: case ColKind.Decimal:
                    {
                        double f = v is string fs ? (double.TryParse(fs, NumberStyles.Float, CultureInfo.InvariantCulture, out double parsed) ? parsed : double.NaN)
                                 : v is byte[] ? double.NaN : Convert.ToDouble(v, CultureInfo.InvariantCulture);
                        if (double.IsNaN(f) || double.IsInfinity(f)) return null;
                        if ((c.Kind == ColKind.Money || c.Kind == ColKind.Decimal) && Math.Abs(f) > 7.9e27) return null;
                        return v is long ? v : f;
                    }
                case ColKind.DateTime: return Functions.ParseDate(v);
                case ColKind.Guid: return Guid.TryParse(Functions.Text(v), out var g) ? g : null;
                case ColKind.VarBinary: case ColKind.VarBinaryMax: return v as byte[] ?? Encoding.Unicode.GetBytes(Functions.Text(v));
                default: return Functions.Text(v);
            }
        }
        catch (Exception) { return null; }
    }

    public static ColumnInfo ColumnFor(object v)
    {
        switch (Bindable(v))
        {
            case long l: return new ColumnInfo("", l >= int.MinValue && l <= int.MaxValue ? ColKind.Int : ColKind.BigInt);
            case double: return new ColumnInfo("", ColKind.Float);
            case byte[]: return new ColumnInfo("", ColKind.VarBinaryMax);
            default: return new ColumnInfo("", ColKind.NVarChar);
        }
    }
}
