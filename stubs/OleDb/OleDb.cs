// Stand-in for the Jet engine behind System.Data.OleDb, which Mono lacks (its OleDb throws
// NotImplementedException). The backup run keeps each batch in a Jet database (TempDB\tempDB.mdb
// and its copies); here such a file is a SQLite database, opened through Mono.Data.Sqlite.
// This source is compiled into each assembly that opens a batch database, in builds not made on
// Windows only (stubs/OleDb/OleDb.props): C# takes these types over the framework's, so the
// callers' code is unchanged, and a Windows build keeps the real provider.
// The connection string's Data Source names the file, which must exist, as with Jet. Parameters
// bind by position, as OleDb's do, whatever their names. The Jet SQL the callers send is turned
// into SQLite's where SQLite reads it otherwise (see Jet.Translate).
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace System.Data.OleDb
{
    internal sealed class OleDbConnection : DbConnection
    {
        private string connectionString = "";
        internal readonly SqliteConnection Sqlite = new SqliteConnection();

        public OleDbConnection() { }
        public OleDbConnection(string connectionString) { ConnectionString = connectionString; }

        public override string ConnectionString
        {
            get { return connectionString; }
            set { connectionString = value ?? ""; }
        }

        /// <summary>The database file that the connection string's Data Source names.</summary>
        public override string DataSource
        {
            get
            {
                Match m = Regex.Match(connectionString, @"(?:^|;)\s*Data Source\s*=\s*(?:""([^""]*)""|([^;]*))", RegexOptions.IgnoreCase);
                // Backslashes become slashes here, unlike OleDbConnection.DataSource, which gives
                // the Data Source as written.
                return (m.Groups[1].Success ? m.Groups[1].Value : m.Groups[2].Value).Trim().Replace('\\', '/');
            }
        }

        public override string Database => DataSource;
        /// <summary>
        /// This is a fixed value in this stub, whereas the real property reports the provider's
        /// version.
        /// </summary>
        public override string ServerVersion => "04.00.0000";
        public override ConnectionState State => Sqlite.State;

        public override void Open()
        {
            if (!IO.File.Exists(DataSource))
                throw new OleDbException("Could not find file '" + DataSource + "'.");
            // Jet shares the file among the run's threads: a writer waits for the others.
            Sqlite.ConnectionString = "Data Source=" + DataSource + ";Version=3;FailIfMissing=True;Default Timeout=120";
            Sqlite.Open();
        }

        public override void Close() => Sqlite.Close();
        public override void ChangeDatabase(string databaseName) => throw new NotSupportedException();
        /// <summary>
        /// Transactions are not supported in this stub, whereas the real OleDbConnection begins one
        /// through the provider.
        /// </summary>
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => throw new NotSupportedException();
        public new OleDbCommand CreateCommand() => new OleDbCommand("", this);
        protected override DbCommand CreateDbCommand() => CreateCommand();

        protected override void Dispose(bool disposing)
        {
            if (disposing) Sqlite.Dispose();
            base.Dispose(disposing);
        }
    }

    internal sealed class OleDbCommand : DbCommand
    {
        private readonly OleDbParameterCollection parameters = new OleDbParameterCollection();

        public OleDbCommand() { }
        public OleDbCommand(string cmdText) { CommandText = cmdText; }
        public OleDbCommand(string cmdText, OleDbConnection connection) { CommandText = cmdText; Connection = connection; }

        public override string CommandText { get; set; } = "";
        /// <summary>
        /// The timeout is kept but never passed to SQLite, and CommandType is not read either, so
        /// every command runs as SQL text. OleDb applies the timeout and handles TableDirect and
        /// StoredProcedure.
        /// </summary>
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        public new OleDbConnection Connection { get; set; }
        public new OleDbParameterCollection Parameters => parameters;

        protected override DbConnection DbConnection
        {
            get { return Connection; }
            set { Connection = (OleDbConnection)value; }
        }

        protected override DbTransaction DbTransaction { get; set; }

        protected override DbParameterCollection DbParameterCollection => parameters;
        public new OleDbParameter CreateParameter() => new OleDbParameter();
        protected override DbParameter CreateDbParameter() => CreateParameter();
        /// <summary>
        /// Cancel and Prepare do nothing here, whereas the real command asks the provider to cancel
        /// or prepare.
        /// </summary>
        public override void Cancel() { }
        public override void Prepare() { }

        /// <summary>The command as SQLite runs it: Jet's SQL translated, the parameters bound by position.</summary>
        private SqliteCommand ToSqlite()
        {
            if (Connection == null || Connection.State != ConnectionState.Open)
                throw new InvalidOperationException("ExecuteReader requires an open and available Connection.");
            var names = new List<string>();
            var command = new SqliteCommand(Jet.Translate(CommandText, names), Connection.Sqlite);
            if (names.Count > parameters.Count)
                throw new OleDbException("No value given for one or more required parameters.");
            for (int i = 0; i < names.Count; i++)
                command.Parameters.Add(new SqliteParameter(names[i], parameters[i].Value ?? DBNull.Value));
            return command;
        }

        public override int ExecuteNonQuery()
        {
            using (SqliteCommand command = ToSqlite())
                return Jet.Run(() => command.ExecuteNonQuery());
        }

        public override object ExecuteScalar()
        {
            using (SqliteCommand command = ToSqlite())
                return Jet.Run(() => command.ExecuteScalar());
        }

        public new OleDbDataReader ExecuteReader() => ExecuteReader(CommandBehavior.Default);
        public new OleDbDataReader ExecuteReader(CommandBehavior behavior)
        {
            SqliteCommand command = ToSqlite();
            return new OleDbDataReader(Jet.Run(() => command.ExecuteReader(behavior)), command);
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) => ExecuteReader(behavior);
    }

    internal sealed class OleDbParameter : DbParameter
    {
        public OleDbParameter() { }
        public OleDbParameter(string name, object value) { ParameterName = name; Value = value; }

        public override DbType DbType { get; set; } = DbType.String;
        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; } = "";
        public override int Size { get; set; }
        public override string SourceColumn { get; set; } = "";
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; } = DataRowVersion.Current;
        public override object Value { get; set; }
        public override void ResetDbType() { DbType = DbType.String; }
    }

    internal sealed class OleDbParameterCollection : DbParameterCollection
    {
        private readonly List<OleDbParameter> items = new List<OleDbParameter>();

        public OleDbParameter Add(OleDbParameter value) { items.Add(value); return value; }
        public OleDbParameter AddWithValue(string name, object value) => Add(new OleDbParameter(name, value));
        public new OleDbParameter this[int index] => items[index];
        public new OleDbParameter this[string name] => items[IndexOf(name)];

        public override int Add(object value) { items.Add((OleDbParameter)value); return items.Count - 1; }
        public override void AddRange(Array values) { foreach (object v in values) Add(v); }
        public override void Clear() => items.Clear();
        public override bool Contains(object value) => items.Contains((OleDbParameter)value);
        public override bool Contains(string value) => IndexOf(value) >= 0;
        public override void CopyTo(Array array, int index) => ((ICollection)items).CopyTo(array, index);
        public override int Count => items.Count;
        public override IEnumerator GetEnumerator() => items.GetEnumerator();
        public override int IndexOf(object value) => items.IndexOf((OleDbParameter)value);
        public override int IndexOf(string parameterName) => items.FindIndex(p => string.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase));
        public override void Insert(int index, object value) => items.Insert(index, (OleDbParameter)value);
        public override bool IsFixedSize => false;
        public override bool IsReadOnly => false;
        public override bool IsSynchronized => false;
        public override void Remove(object value) => items.Remove((OleDbParameter)value);
        public override void RemoveAt(int index) => items.RemoveAt(index);
        public override void RemoveAt(string parameterName) => items.RemoveAt(IndexOf(parameterName));
        public override object SyncRoot => items;
        protected override DbParameter GetParameter(int index) => items[index];
        protected override DbParameter GetParameter(string parameterName) => items[IndexOf(parameterName)];
        protected override void SetParameter(int index, DbParameter value) => items[index] = (OleDbParameter)value;
        protected override void SetParameter(string parameterName, DbParameter value) => items[IndexOf(parameterName)] = (OleDbParameter)value;
    }

    internal sealed class OleDbDataReader : DbDataReader
    {
        private readonly SqliteDataReader reader;
        private readonly SqliteCommand command;

        internal OleDbDataReader(SqliteDataReader reader, SqliteCommand command)
        {
            this.reader = reader;
            this.command = command;
        }

        public override object this[int ordinal] => GetValue(ordinal);
        public override object this[string name] => GetValue(GetOrdinal(name));
        public override int Depth => reader.Depth;
        public override int FieldCount => reader.FieldCount;
        public override bool HasRows => reader.HasRows;
        public override bool IsClosed => reader.IsClosed;
        public override int RecordsAffected => reader.RecordsAffected;
        /// <summary>
        /// The typed getters convert the stored value with Convert, so GetInt32 on a SQLite integer
        /// or GetBoolean on 0 or 1 works. The real OleDbDataReader throws InvalidCastException when
        /// the column's type differs.
        /// </summary>
        public override bool GetBoolean(int ordinal) => Convert.ToBoolean(GetValue(ordinal));
        public override byte GetByte(int ordinal) => Convert.ToByte(GetValue(ordinal));
        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) => reader.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
        public override char GetChar(int ordinal) => reader.GetChar(ordinal);
        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) => reader.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
        public override string GetDataTypeName(int ordinal) => reader.GetDataTypeName(ordinal);
        public override DateTime GetDateTime(int ordinal) => Convert.ToDateTime(GetValue(ordinal));
        public override decimal GetDecimal(int ordinal) => Convert.ToDecimal(GetValue(ordinal));
        public override double GetDouble(int ordinal) => Convert.ToDouble(GetValue(ordinal));
        public override Type GetFieldType(int ordinal) => reader.GetFieldType(ordinal);
        public override float GetFloat(int ordinal) => Convert.ToSingle(GetValue(ordinal));
        public override Guid GetGuid(int ordinal) => reader.GetGuid(ordinal);
        public override short GetInt16(int ordinal) => Convert.ToInt16(GetValue(ordinal));
        public override int GetInt32(int ordinal) => Convert.ToInt32(GetValue(ordinal));
        public override long GetInt64(int ordinal) => Convert.ToInt64(GetValue(ordinal));
        public override string GetName(int ordinal) => reader.GetName(ordinal);
        public override int GetOrdinal(string name) => reader.GetOrdinal(name);
        public override DataTable GetSchemaTable() => reader.GetSchemaTable();
        public override string GetString(int ordinal) => Convert.ToString(GetValue(ordinal));
        public override object GetValue(int ordinal) => reader.GetValue(ordinal);
        public override int GetValues(object[] values) => reader.GetValues(values);
        public override bool IsDBNull(int ordinal) => reader.IsDBNull(ordinal);
        public override bool NextResult() => reader.NextResult();
        public override bool Read() => Jet.Run(() => reader.Read());
        public override IEnumerator GetEnumerator() => new DbEnumerator(this);
        public override void Close() { reader.Close(); command.Dispose(); }
    }

    internal sealed class OleDbDataAdapter : DbDataAdapter
    {
        public OleDbDataAdapter() { }
        public OleDbDataAdapter(OleDbCommand selectCommand) { SelectCommand = selectCommand; }
        public OleDbDataAdapter(string selectCommandText, OleDbConnection selectConnection) : this(new OleDbCommand(selectCommandText, selectConnection)) { }
        public OleDbDataAdapter(string selectCommandText, string selectConnectionString) : this(selectCommandText, new OleDbConnection(selectConnectionString)) { }

        public new OleDbCommand SelectCommand
        {
            get { return (OleDbCommand)base.SelectCommand; }
            set { base.SelectCommand = value; }
        }
    }

    internal sealed class OleDbException : DbException
    {
        /// <summary>
        /// This constructor is public here, whereas the real OleDbException has no public
        /// constructor. The real class also carries an Errors collection, which this stub lacks.
        /// </summary>
        public OleDbException(string message) : base(message) { }
        internal OleDbException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>Jet's SQL and values as SQLite reads them.</summary>
    internal static class Jet
    {
        /// <summary>Runs a step of SQLite and gives its failure as Jet's provider would, as an OleDbException.</summary>
        internal static T Run<T>(Func<T> step)
        {
            try { return step(); }
            catch (SqliteException ex) { throw new OleDbException(ex.Message, ex); }
        }

        /// <summary>
        /// Jet's SQL as SQLite reads it: SELECT TOP n … becomes SELECT … LIMIT n, and each parameter
        /// marker (? or a @name, outside strings) becomes @p0, @p1, … in order, its name going to
        /// <paramref name="names"/>.
        /// </summary>
        internal static string Translate(string sql, List<string> names)
        {
            // Only a leading TOP, parameter markers and double-quoted strings are changed. Other
            // Jet forms, such as # date literals, & for joining text, or the * and ? wildcards
            // inside LIKE patterns, pass through unchanged.
            string limit = "";
            Match top = Regex.Match(sql, @"^\s*SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase);
            if (top.Success)
            {
                limit = " LIMIT " + top.Groups[1].Value;
                sql = "SELECT " + sql.Substring(top.Length).TrimEnd().TrimEnd(';');
            }
            var text = new StringBuilder();
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'' || c == '"')
                {
                    int end = sql.IndexOf(c, i + 1);
                    while (end >= 0 && end + 1 < sql.Length && sql[end + 1] == c) end = sql.IndexOf(c, end + 2);
                    if (end < 0) end = sql.Length - 1;
                    text.Append(c == '"' ? "'" + sql.Substring(i + 1, end - i - 1).Replace("'", "''").Replace("\"\"", "\"") + "'" : sql.Substring(i, end - i + 1));
                    i = end;
                }
                else if (c == '[')
                {
                    int end = sql.IndexOf(']', i);
                    if (end < 0) end = sql.Length - 1;
                    text.Append(sql, i, end - i + 1);
                    i = end;
                }
                else if (c == '?' || (c == '@' && i + 1 < sql.Length && (char.IsLetter(sql[i + 1]) || sql[i + 1] == '_')))
                {
                    int end = i + 1;
                    if (c == '@') while (end < sql.Length && (char.IsLetterOrDigit(sql[end]) || sql[end] == '_')) end++;
                    string name = "@p" + names.Count;
                    names.Add(name);
                    text.Append(name);
                    i = end - 1;
                }
                else text.Append(c);
            }
            return text.Append(limit).ToString();
        }
    }
}
