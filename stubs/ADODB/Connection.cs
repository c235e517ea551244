// Stand-in for ADODB.Connection of the ADODB COM library. SQL Server providers (SQLOLEDB, SQLNCLI*,
// MSOLEDBSQL) hand on to System.Data.SqlClient; Jet/ACE and ODBC (MSDASQL) connection strings raise
// the error that ADO gives when the provider or driver is not installed, as on a machine without them.
using System;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace ADODB
{
    public class Connection
    {
        private SqlConnection sqlConnection;

        public string ConnectionString { get; set; } = "";
        public string Provider { get; set; } = "MSDASQL";
        public int ConnectionTimeout { get; set; } = 15;
        public int CommandTimeout { get; set; } = 30;
        public CursorLocationEnum CursorLocation { get; set; } = CursorLocationEnum.adUseServer;

        public int State =>
            sqlConnection != null && sqlConnection.State == System.Data.ConnectionState.Open
                ? (int)ObjectStateEnum.adStateOpen : (int)ObjectStateEnum.adStateClosed;

        internal SqlConnection SqlConnection => sqlConnection ?? throw AdoError.ObjectClosed();

        /// <summary>
        /// Options is ignored, so adAsyncConnect opens synchronously here, whereas ADO returns at
        /// once with State at adStateConnecting until the connection is made.
        /// </summary>
        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1)
        {
            if (State == (int)ObjectStateEnum.adStateOpen) throw AdoError.ObjectOpen();
            if (!string.IsNullOrEmpty(ConnectionString)) this.ConnectionString = ConnectionString;
            var sql = new SqlConnection(ToSqlClient(this.ConnectionString, UserID, Password));
            try
            {
                sql.Open();
            }
            catch (SqlException e)
            {
                sql.Dispose();
                throw AdoError.Provider(e);
            }
            sqlConnection = sql;
        }

        public void Close()
        {
            if (State != (int)ObjectStateEnum.adStateOpen) throw AdoError.ObjectClosed();
            sqlConnection.Close();
            sqlConnection = null;
        }

        public Recordset Execute(string CommandText)
        {
            object recordsAffected;
            return Execute(CommandText, out recordsAffected);
        }

        /// <summary>
        /// Options is ignored, so adExecuteNoRecords still yields a Recordset holding the rows,
        /// whereas ADO discards any rows the command returns.
        /// </summary>
        public Recordset Execute(string CommandText, out object RecordsAffected, int Options = -1)
        {
            var rs = new Recordset();
            RecordsAffected = rs.Fill(this, CommandText, CursorLocation == CursorLocationEnum.adUseClient
                ? CursorTypeEnum.adOpenStatic : CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly);
            return rs;
        }

        // Builds the SqlClient connection string from an OLE DB one; the provider comes from the
        // string or else from the Provider property, as in ADO.
        private string ToSqlClient(string oleDb, string userId, string password)
        {
            var keys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string pair in oleDb.Split(';'))
            {
                int eq = pair.IndexOf('=');
                if (eq > 0) keys[pair.Substring(0, eq).Trim()] = pair.Substring(eq + 1).Trim();
            }
            string provider = keys.TryGetValue("Provider", out var p) ? p : Provider;
            if (provider.StartsWith("MSDASQL", StringComparison.OrdinalIgnoreCase)) throw AdoError.NoOdbcDriver();
            if (!(provider.StartsWith("SQLOLEDB", StringComparison.OrdinalIgnoreCase)
                  || provider.StartsWith("SQLNCLI", StringComparison.OrdinalIgnoreCase)
                  || provider.StartsWith("MSOLEDBSQL", StringComparison.OrdinalIgnoreCase)))
                throw AdoError.ProviderNotFound();
            Provider = provider;

            var sql = new SqlConnectionStringBuilder { ConnectTimeout = ConnectionTimeout };
            // Only the keys named in the switch reach SqlClient, and any other key in the string,
            // such as Encrypt or Application Name, is dropped, whereas ADO hands the whole string
            // to the provider.
            foreach (var kv in keys)
            {
                switch (kv.Key.ToLowerInvariant())
                {
                    case "data source": case "server": case "address": case "addr": case "network address":
                        sql.DataSource = kv.Value; break;
                    case "initial catalog": case "database":
                        sql.InitialCatalog = kv.Value; break;
                    case "user id": case "userid": case "uid": case "user":
                        sql.UserID = kv.Value; break;
                    case "password": case "pwd":
                        sql.Password = kv.Value; break;
                    case "integrated security": case "trusted_connection":
                        string v = kv.Value.ToLowerInvariant();
                        sql.IntegratedSecurity = v == "sspi" || v == "yes" || v == "true";
                        break;
                    case "connect timeout": case "connection timeout":
                        sql.ConnectTimeout = int.Parse(kv.Value); break;
                    case "persist security info":
                        sql.PersistSecurityInfo = kv.Value.Equals("true", StringComparison.OrdinalIgnoreCase); break;
                }
            }
            if (!string.IsNullOrEmpty(userId)) sql.UserID = userId;
            if (!string.IsNullOrEmpty(password)) sql.Password = password;
            return sql.ConnectionString;
        }
    }
}
