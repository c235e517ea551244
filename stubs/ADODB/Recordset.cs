// Stand-in for ADODB.Recordset of the ADODB COM library. It reads the rows of a SQL text through
// System.Data.SqlClient, moves over them (EOF/BOF, MoveFirst/MoveNext, RecordCount), and writes
// AddNew/Update/Delete back to the one table that the SELECT names, with parameterised SQL: the row
// is found by its key columns where the server flags them, else by the query's WHERE clause and the
// values read, as ADO finds a row it updates.
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;

namespace ADODB
{
    public class Recordset
    {
        private class Row
        {
            public object[] Values;
            public object[] Original;
            public bool Deleted;
        }

        private enum EditMode { None, Edit, Add }

        private Connection connection;
        private bool open;
        private string table;
        private string where;
        private readonly List<string> names = new List<string>();
        private readonly List<Type> types = new List<Type>();
        private readonly List<bool> keys = new List<bool>();
        private readonly List<bool> identities = new List<bool>();
        private List<Row> rows = new List<Row>();
        private int position;
        private EditMode editMode;
        private object[] pending;
        private bool[] changed;

        public Recordset()
        {
            Fields = new Fields(this);
        }

        public CursorTypeEnum CursorType { get; set; } = CursorTypeEnum.adOpenForwardOnly;
        public LockTypeEnum LockType { get; set; } = LockTypeEnum.adLockReadOnly;
        public Fields Fields { get; }
        public int State => open ? (int)ObjectStateEnum.adStateOpen : (int)ObjectStateEnum.adStateClosed;

        public object this[object Index]
        {
            get => Fields[Index].Value;
            set => Fields[Index].Value = value;
        }

        /// <summary>
        /// Options is ignored and Source always runs as SQL text, so a bare table name with
        /// adCmdTable goes to the server as it stands, whereas ADO opens the whole table.
        /// </summary>
        public void Open(object Source, object ActiveConnection, CursorTypeEnum CursorType = CursorTypeEnum.adOpenUnspecified,
            LockTypeEnum LockType = LockTypeEnum.adLockUnspecified, int Options = -1)
        {
            if (open) throw AdoError.ObjectOpen();
            Connection conn = ActiveConnection as Connection;
            if (conn == null && ActiveConnection is string connectionString)
            {
                conn = new Connection();
                conn.Open(connectionString);
            }
            if (conn == null) throw AdoError.ObjectClosed();
            Fill(conn, Convert.ToString(Source),
                CursorType == CursorTypeEnum.adOpenUnspecified ? this.CursorType : CursorType,
                LockType == LockTypeEnum.adLockUnspecified ? (this.LockType == LockTypeEnum.adLockUnspecified ? LockTypeEnum.adLockReadOnly : this.LockType) : LockType);
        }

        // Runs the SQL and keeps the first result set's rows; returns the records affected.
        internal int Fill(Connection conn, string sql, CursorTypeEnum cursorType, LockTypeEnum lockType)
        {
            if (open) throw AdoError.ObjectOpen();
            names.Clear(); types.Clear(); keys.Clear(); identities.Clear();
            rows = new List<Row>();
            int affected;
            try
            {
                using (var cmd = new SqlCommand(sql, conn.SqlConnection) { CommandTimeout = conn.CommandTimeout })
                using (var reader = cmd.ExecuteReader())
                {
                    // Result sets without columns are passed over to the first one that has them,
                    // whereas ADO returns a closed Recordset for a leading statement, such as an
                    // INSERT counted while NOCOUNT is off.
                    while (reader.FieldCount == 0 && reader.NextResult()) { }
                    if (reader.FieldCount > 0)
                    {
                        var schema = reader.GetSchemaTable();
                        for (int i = 0; i < reader.FieldCount; i++)
                        {
                            names.Add(reader.GetName(i));
                            types.Add(reader.GetFieldType(i));
                            keys.Add(Flag(schema, i, "IsKey") || Flag(schema, i, "IsAutoIncrement"));
                            identities.Add(Flag(schema, i, "IsAutoIncrement"));
                        }
                        // Every row is read when the Recordset opens, whatever the cursor type, so
                        // a keyset or dynamic cursor never shows later changes by other users as
                        // ADO's does.
                        while (reader.Read())
                        {
                            var values = new object[reader.FieldCount];
                            reader.GetValues(values);
                            rows.Add(new Row { Values = values, Original = (object[])values.Clone() });
                        }
                        open = true;
                    }
                    // Later result sets are read through and dropped, whereas ADO keeps them for
                    // NextRecordset.
                    while (reader.NextResult()) { }
                    affected = reader.RecordsAffected;
                }
            }
            catch (SqlException e)
            {
                throw AdoError.Provider(e);
            }
            connection = conn;
            CursorType = cursorType;
            LockType = lockType;
            var from = Regex.Match(sql, @"^\s*SELECT\b.*?\bFROM\s+(\[[^\]]+\]|[A-Za-z_#][\w.]*)(.*)$",
                RegexOptions.IgnoreCase | RegexOptions.Singleline);
            table = from.Success ? from.Groups[1].Value : null;
            where = null;
            if (from.Success)
            {
                var w = Regex.Match(from.Groups[2].Value, @"\bWHERE\b(.*?)(?:\bORDER\s+BY\b|\bGROUP\s+BY\b|;|$)",
                    RegexOptions.IgnoreCase | RegexOptions.Singleline);
                if (w.Success) where = w.Groups[1].Value.Trim();
            }
            position = 0;
            editMode = EditMode.None;
            return affected;
        }

        private static bool Flag(System.Data.DataTable schema, int ordinal, string column) =>
            schema != null && schema.Columns.Contains(column) && schema.Rows.Count > ordinal
            && schema.Rows[ordinal][column] is bool b && b;

        public bool EOF
        {
            get
            {
                CheckOpen();
                return editMode != EditMode.Add && position >= rows.Count;
            }
        }

        public bool BOF
        {
            get
            {
                CheckOpen();
                return editMode != EditMode.Add && (position < 0 || rows.All(r => r.Deleted));
            }
        }

        public int RecordCount
        {
            get
            {
                CheckOpen();
                return CursorType == CursorTypeEnum.adOpenForwardOnly ? -1 : rows.Count(r => !r.Deleted);
            }
        }

        public void MoveFirst()
        {
            CheckOpen();
            if (editMode != EditMode.None) Update();
            position = 0;
            SkipDeleted();
        }

        public void MoveNext()
        {
            CheckOpen();
            if (editMode != EditMode.None) Update();
            if (position >= rows.Count) throw AdoError.NoCurrentRecord();
            position++;
            SkipDeleted();
        }

        private void SkipDeleted()
        {
            while (position < rows.Count && rows[position].Deleted) position++;
        }

        public void AddNew()
        {
            CheckUpdatable();
            if (editMode != EditMode.None) Update();
            pending = Enumerable.Repeat((object)DBNull.Value, names.Count).ToArray();
            changed = new bool[names.Count];
            editMode = EditMode.Add;
        }

        /// <summary>
        /// Update writes to the server at once even under adLockBatchOptimistic, whereas ADO holds
        /// the changes until UpdateBatch.
        /// </summary>
        public void Update()
        {
            CheckUpdatable();
            if (editMode == EditMode.Add)
            {
                var cmd = Command();
                var columns = new List<string>();
                var values = new List<string>();
                for (int i = 0; i < names.Count; i++)
                {
                    if (!changed[i]) continue;
                    columns.Add(Quote(names[i]));
                    values.Add(Parameter(cmd, pending[i]));
                }
                cmd.CommandText = columns.Count == 0
                    ? "INSERT INTO " + table + " DEFAULT VALUES"
                    : "INSERT INTO " + table + " (" + string.Join(", ", columns) + ") VALUES (" + string.Join(", ", values) + ")";
                Run(cmd);
                int identity = identities.IndexOf(true);
                if (identity >= 0)
                {
                    using (var id = new SqlCommand("SELECT @@IDENTITY", connection.SqlConnection))
                    {
                        object value = id.ExecuteScalar();
                        if (!(value is DBNull)) pending[identity] = Convert.ChangeType(value, types[identity]);
                    }
                }
                rows.Add(new Row { Values = pending, Original = (object[])pending.Clone() });
                position = rows.Count - 1;
            }
            else if (editMode == EditMode.Edit)
            {
                var row = rows[position];
                var cmd = Command();
                var sets = new List<string>();
                for (int i = 0; i < names.Count; i++)
                    if (changed[i]) sets.Add(Quote(names[i]) + " = " + Parameter(cmd, row.Values[i]));
                cmd.CommandText = "UPDATE " + table + " SET " + string.Join(", ", sets) + Criteria(cmd, row);
                if (Run(cmd) == 0) throw RowNotFound();
                row.Original = (object[])row.Values.Clone();
            }
            editMode = EditMode.None;
        }

        /// <summary>
        /// AffectRecords is ignored and only the current row is deleted, whereas in ADO
        /// adAffectGroup deletes the filtered records.
        /// </summary>
        public void Delete(AffectEnum AffectRecords = AffectEnum.adAffectCurrent)
        {
            CheckUpdatable();
            if (editMode == EditMode.Add)
            {
                editMode = EditMode.None;
                return;
            }
            var row = CurrentRow();
            if (editMode == EditMode.Edit)
            {
                Array.Copy(row.Original, row.Values, row.Values.Length);
                editMode = EditMode.None;
            }
            var cmd = Command();
            cmd.CommandText = "DELETE FROM " + table + Criteria(cmd, row);
            if (Run(cmd) == 0) throw RowNotFound();
            row.Deleted = true;
        }

        /// <summary>
        /// Pending edits are dropped without an error, whereas ADO raises one on Close while an
        /// edit is in progress and needs Update or CancelUpdate first.
        /// </summary>
        public void Close()
        {
            CheckOpen();
            open = false;
            editMode = EditMode.None;
            rows = new List<Row>();
            connection = null;
        }

        internal int Ordinal(object index)
        {
            CheckOpen();
            if (index is string name)
            {
                int i = names.FindIndex(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));
                if (i >= 0) return i;
            }
            else if (index is int || index is short || index is long || index is byte)
            {
                int i = Convert.ToInt32(index);
                if (i >= 0 && i < names.Count) return i;
            }
            throw AdoError.ItemNotFound();
        }

        internal object GetValue(int ordinal) =>
            editMode == EditMode.Add ? pending[ordinal] : CurrentRow().Values[ordinal];

        internal void SetValue(int ordinal, object value)
        {
            CheckUpdatable();
            if (editMode == EditMode.None)
            {
                CurrentRow();
                changed = new bool[names.Count];
                editMode = EditMode.Edit;
            }
            object v = value ?? DBNull.Value;
            // The value is kept as given, with no conversion to the column's type, so a wrong type
            // shows up only as a provider error on Update, whereas ADO converts or refuses it on
            // assignment.
            if (editMode == EditMode.Add) pending[ordinal] = v;
            else rows[position].Values[ordinal] = v;
            changed[ordinal] = true;
        }

        private Row CurrentRow()
        {
            if (position < 0 || position >= rows.Count || rows[position].Deleted) throw AdoError.NoCurrentRecord();
            return rows[position];
        }

        private void CheckOpen()
        {
            if (!open) throw AdoError.ObjectClosed();
        }

        private void CheckUpdatable()
        {
            CheckOpen();
            if (LockType == LockTypeEnum.adLockReadOnly || LockType == LockTypeEnum.adLockUnspecified || table == null)
                throw AdoError.NotUpdatable();
        }

        // The WHERE clause that finds the row as it was read.
        private string Criteria(SqlCommand cmd, Row row)
        {
            var parts = new List<string>();
            bool byKey = keys.Contains(true);
            if (!byKey && where != null) parts.Add("(" + where + ")");
            for (int i = 0; i < names.Count; i++)
            {
                if (byKey ? !keys[i] : !Comparable(types[i])) continue;
                object original = row.Original[i];
                parts.Add(original is DBNull ? Quote(names[i]) + " IS NULL" : Quote(names[i]) + " = " + Parameter(cmd, original));
            }
            return parts.Count == 0 ? "" : " WHERE " + string.Join(" AND ", parts);
        }

        private static bool Comparable(Type t) =>
            t != typeof(DateTime) && t != typeof(double) && t != typeof(float) && t != typeof(byte[]);

        private static string Quote(string name) => "[" + name.Replace("]", "]]") + "]";

        private static string Parameter(SqlCommand cmd, object value)
        {
            string name = "@p" + cmd.Parameters.Count;
            cmd.Parameters.AddWithValue(name, value ?? DBNull.Value);
            return name;
        }

        private SqlCommand Command() =>
            new SqlCommand { Connection = connection.SqlConnection, CommandTimeout = connection.CommandTimeout };

        private static int Run(SqlCommand cmd)
        {
            try
            {
                using (cmd) return cmd.ExecuteNonQuery();
            }
            catch (SqlException e)
            {
                throw AdoError.Provider(e);
            }
        }

        private static COMException RowNotFound() =>
            new COMException("Row cannot be located for updating. Some values may have been changed since it was last read.", unchecked((int)0x80040E38));
    }
}
