/*
 * Reads and updates the restore database for the form through OLE DB when
 * Restore.UIControls.Manager.DBType is MDB and through SqlClient when it is MSSQL, checking that
 * type again on each call. InitiateConnection copies the Manager settings into fields, builds
 * _ConnString and opens the shared oleDB or sqlConn connection. The restore-start handler,
 * getBRefPath and ResetMarkedFiles work on that shared connection, while most other helpers open a
 * short-lived connection of their own from _ConnString. That means _ConnString must already be
 * set, by InitiateConnection, getConnection or getSQLConnection, before those helpers run.
 * Failures are logged through Manager.WriteLog and turned into a fallback result such as 0, false,
 * an empty list, DateTime.Now or a fixed path, instead of being thrown.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using System.Windows.Forms;
using System.Data.OleDb;
namespace CalbeZo
{
    public partial class calbeZo : System.Windows.Forms.Form
    {
        /// <summary>
        /// Handler for the restore-start event. It reads the single Preferences row, decrypts the
        /// transfer settings and passes them, with the working paths, to GarleVikUI.FTPParameters.
        /// If Preferences has no row, FTPParameters is never called.
        /// </summary>
        private void GarleVikUI_RestoreStarted(object sender, EventArgs e)
        {
            Restore.UIControls.Manager.WriteLog("CALLING GarleVikUI_RestoreStarted()...");
            string sFTPUser, sFTPPass, sFTPServerURL, sFTPPort, sAuth, sPatchRefPath, sTempPath;
            bool bLocalTransfer = true;
            string sBackupPath = "";
            string sCSBackupPath = "";

            // Check if we're using local transfer, if so we need to remove ftp phase.
            bLocalTransfer = GetLocalBackupPath(ref sBackupPath, "LocalTransfer");

            // The result of this lookup is discarded. Only the LocalTransfer result above is
            // passed on, as bLocalTransfer, and sCSBackupPath is not used afterwards in this method.
            GetLocalBackupPath(ref sCSBackupPath, "CS");

            // The column order here fixes the reader indexes below: 0 login, 1 password, 2 server
            // URL, 3 port, 4 authentication.
            string sQuery = "SELECT FTPLogin, FTPPassword, ServerURL, FTPPort, Authentication FROM Preferences";
            Restore.UIControls.Manager.WriteLog("QUERY - " + sQuery);

            // Only MDB and MSSQL are handled, so any other DBType value leaves the handler with
            // nothing read and FTPParameters not called.
            if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
            {
                // The command gets its connection and text only after the shared connection has
                // been checked and, if needed, reopened.
                OleDbCommand oleDBGetPrefs = new OleDbCommand();
                try
                {
                    // The null test comes first so State is never read on a null field.
                    // InitiateConnection assigns a new connection object to oleDB and tries to
                    // open it.
                    if (oleDB == null)
                        InitiateConnection();
                    // A connection that is closed, for example after the Close at the end of an
                    // earlier run, is replaced with a fresh one rather than reopened.
                    if (oleDB.State != ConnectionState.Open)
                        InitiateConnection();
                    oleDBGetPrefs.Connection = oleDB;
                    oleDBGetPrefs.CommandText = sQuery;
                    // The reader is not closed on its own. Closing the shared connection at the
                    // end of this block also ends it.
                    OleDbDataReader dr = oleDBGetPrefs.ExecuteReader();

                    // Only the first row is used, and any further rows in Preferences are ignored.
                    if (dr.Read())
                    {
                        // Login, password, server URL and authentication are stored encrypted and
                        // are decrypted one by one. GetString throws on a NULL or non-text column,
                        // which sends control to the catch, so no transfer settings are passed on.
                        sFTPUser = GarleVikUI.DecryptString(dr.GetString(0));
                        sFTPPass = GarleVikUI.DecryptString(dr.GetString(1));
                        sFTPServerURL = GarleVikUI.DecryptString(dr.GetString(2));
                        // The port is the only value read as stored, with no decryption.
                        sFTPPort = dr.GetString(3);
                        sAuth = GarleVikUI.DecryptString(dr.GetString(4));
                        sPatchRefPath = getPatchRefPath();

                        //Path the location where the patches are located for restore
                        sTempPath = getRefPath();
                        
                        // The temp path goes before the patch reference path in the argument list,
                        // and the local-transfer flag and backup path from GetLocalBackupPath come
                        // last.
                        GarleVikUI.FTPParameters(sFTPUser, sFTPPass, sFTPServerURL, sFTPPort, sAuth, sTempPath, sPatchRefPath,bLocalTransfer, sBackupPath);
                    }
                    // This leaves oleDB closed but not null. The next user that checks State, such
                    // as ResetMarkedFiles, opens a new one through InitiateConnection.
                    oleDB.Close();
                }
                catch (Exception ex)
                {
                    // Errors are logged and not rethrown, so the restore-start event finishes
                    // without transfer settings.
                    Restore.UIControls.Manager.WriteLog("Error in GarleVikUI_RestoreStarted() - " + ex.Message);
                    // Once disposed, the connection no longer reports Open, so the next State
                    // check leads to a new connection through InitiateConnection.
                    oleDB.Dispose();
                    oleDBGetPrefs = null;
                }
            }
            else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
            {
                // Same steps as the MDB branch, but on SqlClient types and the shared sqlConn
                // field.
                SqlCommand sqlDBGetPrefs = new SqlCommand();
                try
                {
                    // The null test comes before the State test for the same reason as in the MDB
                    // branch.
                    if (sqlConn == null)
                        InitiateConnection();
                    if (sqlConn.State != ConnectionState.Open)
                        InitiateConnection();
                    sqlDBGetPrefs.Connection = sqlConn;
                    sqlDBGetPrefs.CommandText = sQuery;
                    // Like the MDB reader, this one is ended by closing sqlConn below.
                    SqlDataReader dr = sqlDBGetPrefs.ExecuteReader();

                    if (dr.Read())
                    {
                        sFTPUser = GarleVikUI.DecryptString(dr.GetString(0));
                        sFTPPass = GarleVikUI.DecryptString(dr.GetString(1));
                        sFTPServerURL = GarleVikUI.DecryptString(dr.GetString(2));
                        // As in the MDB branch, the port is taken as stored and is not decrypted.
                        sFTPPort = dr.GetString(3);
                        sAuth = GarleVikUI.DecryptString(dr.GetString(4));
                        sPatchRefPath = getPatchRefPath();

                        //Path the location where the patches are located for restore
                        sTempPath = getRefPath();
                        
                        GarleVikUI.FTPParameters(sFTPUser, sFTPPass, sFTPServerURL, sFTPPort, sAuth, sTempPath, sPatchRefPath, bLocalTransfer, sBackupPath);
                    }
                    // sqlConn is left closed, so later shared-connection users must reopen it
                    // first.
                    sqlConn.Close();
                }
                catch (Exception ex)
                {
                    Restore.UIControls.Manager.WriteLog("Error in GarleVikUI_RestoreStarted() - " + ex.Message);
                    // A disposed SqlConnection no longer reports Open, so the next caller's State
                    // check leads to a new connection.
                    sqlConn.Dispose();
                    sqlDBGetPrefs = null;
                }
            }
         }

        /// <summary>
        /// Selects every Catalog row whose Restore flag is -1 and hands the live reader to
        /// get_Million_Data. A SqlConnection built from _ConnString is used whatever DBType is set,
        /// so _ConnString must hold a SqlClient-style string.
        /// </summary>
        private void Try_Restore()
        {
            try
            {
                // Only rows flagged -1 match. MarkedForRestore tests for 1 on MSSQL, so rows
                // flagged 1 are not returned here.
                string sQuery = "SELECT * FROM [Catalog] WHERE [Restore] = -1";
                Restore.UIControls.Manager.WriteLog("qry - " + sQuery);
                try
                {
                    // Leaving the using block disposes the connection, which also ends the reader.
                    // get_Million_Data must therefore finish reading before it returns.
                    using (SqlConnection conn = new SqlConnection(_ConnString))
                    {
                        SqlCommand cmdSQL = new SqlCommand(sQuery, conn);
                        conn.Open();
                        SqlDataReader dr = cmdSQL.ExecuteReader();
                        get_Million_Data(dr);
                        dr = null;
                    }
                }
                catch (Exception ex)
                {
                    // A failure to connect or read is logged, and get_Million_Data is not called
                    // when the query itself fails.
                    Restore.UIControls.Manager.WriteLog("Error in Try_Restore() - " + ex.Message);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Copies the database settings from Restore.UIControls.Manager into the form's fields,
        /// builds _ConnString for the current DBType, and then opens a new shared connection in
        /// oleDB or sqlConn. Failures are reported, not thrown, so callers find out only through
        /// the connection's State or a later exception.
        /// </summary>
        private void InitiateConnection()
        {
            try
            {
                Restore.UIControls.Manager.WriteLog("CALLING InitiateConnection(Ctrl)...");
                try
                {
                    // These fields are cached so that getConnection and getSQLConnection can later
                    // build a connection string from them when _ConnString is null.
                    intDBType = Restore.UIControls.Manager.DBType;
                    sDBServer = Restore.UIControls.Manager.DBServer;
                    sDBDatabase = Restore.UIControls.Manager.DBName;
                    sDBUser = Restore.UIControls.Manager.DBUser;
                    sDBPass = Restore.UIControls.Manager.DBPass;
                    _DBPath = Restore.UIControls.Manager.DBPath;

                    if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                    {
                        Restore.UIControls.Manager.WriteLog("STEP 1");
                        Restore.UIControls.Manager.WriteLog("sDBServer - " + sDBServer);
                        Restore.UIControls.Manager.WriteLog("sDBDatabase - " + sDBDatabase);
                                            
                        // User and masked password are logged only when a SQL login is configured.
                        if (!(Restore.UIControls.Manager.DBUser == ""))
                        {
                            Restore.UIControls.Manager.WriteLog("sDBUser - " + sDBUser);
                            Restore.UIControls.Manager.WriteLog("sDBPass - ********");
                        }

                        // The integrated-security form is the default. With server "srv" and
                        // database "db" it becomes "Data Source=srv;Initial Catalog=db;Integrated
                        // Security=SSPI;...". Connection Timeout=0 means opening waits with no
                        // time limit.
                        _ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;MultipleActiveResultSets=true;Connection Timeout=0;";                            
                        
                        // A non-empty user name replaces the default with a SQL login string that
                        // carries the user id and password.
                        if (!string.IsNullOrEmpty(sDBUser))
                        {
                            _ConnString = "Data Source=" + sDBServer + ";user id=" + sDBUser + ";password=" + sDBPass + ";Initial Catalog=" + sDBDatabase + ";MultipleActiveResultSets=true;Connection Timeout=0;";                            
                        }
                    }
                    else
                    {
                        // Every non-MSSQL type comes here. A null path falls back to a fixed
                        // default, but a string is built only for MDB, so other types leave
                        // _ConnString as it was.
                        Restore.UIControls.Manager.WriteLog("STEP 2 - (DBPath) - " + _DBPath);
                        if (_DBPath == null)
                            _DBPath = @"C:\Program Files\QuadaVio\backup.mdb";
                        if (intDBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                            _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    }
                }
                catch (Exception ex)
                {
                    // Errors while reading the settings or building the string are logged, and the
                    // method carries on to the fallback below.
                    Restore.UIControls.Manager.WriteLog("STEP 3");
                    Restore.UIControls.Manager.WriteLog("Error - " + ex.Message);
                }

                Restore.UIControls.Manager.WriteLog("STEP 4 - (DBType) - " + Restore.UIControls.Manager.DBType.ToString());
                // This second fallback covers the case where the block above threw before setting
                // _ConnString. It can still fill the string only for MDB.
                if (_ConnString == null)
                {
                    if (_DBPath == null)
                        _DBPath = @"C:\Program Files\QuadaVio\backup.mdb";
                    if (intDBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                        _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                }
                // Every occurrence of the password text is masked before logging, so
                // "password=pw;" is written as "password=********;". If _ConnString is still null,
                // ToString throws and the outer handler reports a connection error.
                Restore.UIControls.Manager.WriteLog("STEP 4 - (ConnString) - " + (string.IsNullOrEmpty(sDBPass) ? _ConnString.ToString() : _ConnString.ToString().Replace(sDBPass, "********")));

                // Each call assigns a new connection object to the shared field, whatever that
                // field held before.
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                        // If Open throws, oleDB keeps the unopened object. Later State checks then
                        // see it as not open.
                        oleDB = new OleDbConnection(_ConnString);
                        oleDB.Open();
                        Restore.UIControls.Manager.WriteLog("STEP 5 - OLEDB opened.");
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                        sqlConn = new SqlConnection(_ConnString);
                        sqlConn.Open();
                        Restore.UIControls.Manager.WriteLog("STEP 5 - SQLDB opened.");
                }
            }
            catch (Exception err)
            {
                // A failed open is always logged. It also raises a message box unless
                // bSilentInterface is set, in which case it is logged a second time instead.
                Restore.UIControls.Manager.WriteLog("Error --- " + err.Message);
                if (bSilentInterface == true)
                {
                    Restore.UIControls.Manager.WriteLog("Error in establishing connection to the database " + err.Message, 0);
                }
                else
                {
                    MessageBox.Show("Error in establishing connection to the database " + err.Message);
                }
            }
        }
        /// <summary>
        /// Returns a newly opened OleDbConnection that the caller owns and must close, or null on
        /// failure. Callers must check for null before use.
        /// </summary>
        private OleDbConnection getConnection()
        {
            try
            {
                // An existing _ConnString is reused as it stands, whichever routine built it. A
                // new string is built only when none is set.
                if (_ConnString == null)
                {
                    // A null database path falls back to the same fixed default that
                    // InitiateConnection uses.
                    if (_DBPath == null)
                        _DBPath = @"C:\Program Files\QuadaVio\backup.mdb";
                    if (intDBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                        _ConnString = @"Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    else if (intDBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                    {
                        if (sDBUser == null || sDBUser == "")
                            _ConnString = @"Provider=SQLOLEDB;Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";UserId=" + sDBUser + ";Password=" + sDBPass + ";";
                        else
                            _ConnString = @"Provider=SQLOLEDB;Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;MultipleActiveResultSets=true;Connection Timeout=0;";
                    }
                }
                // This local variable shadows the shared oleDB field, so the connection returned
                // here is separate from the shared one.
                OleDbConnection oleDB = new OleDbConnection(_ConnString);
                oleDB.Open();
                return oleDB;
            }
            catch (Exception err)
            {
                // Error reporting follows the same silent-or-message-box rule as
                // InitiateConnection.
                if (bSilentInterface == true)
                {
                    Restore.UIControls.Manager.WriteLog("Error in establishing connection to the database " + err.Message, 0);
                }
                else
                {
                    MessageBox.Show("Error in establishing connection to the database " + err.Message);
                }
                // null tells the caller that no connection could be opened.
                return null;
            }
        }
        /// <summary>
        /// SqlClient counterpart of getConnection. It returns a newly opened connection for the
        /// caller to close, or null after reporting the error.
        /// </summary>
        private SqlConnection getSQLConnection()
        {
            try
            {
                if (_ConnString == null)
                {
                    // The same rule as InitiateConnection: no user name means integrated security,
                    // otherwise a user id and password login.
                    if (sDBUser == null || sDBUser == "")
                        _ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;MultipleActiveResultSets=true;Connection Timeout=0;";
                    else
                        _ConnString = "Data Source=" + sDBServer + ";user id=" + sDBUser + ";password=" + sDBPass + ";Initial Catalog=" + sDBDatabase + ";MultipleActiveResultSets=true;Connection Timeout=0;";
                }

                // The connection is opened here, so the returned object is already usable.
                SqlConnection sqlDB = new SqlConnection(_ConnString);
                sqlDB.Open();

                return sqlDB;
            }
            catch (Exception err)
            {
                if (bSilentInterface == true)
                {
                    Restore.UIControls.Manager.WriteLog("Error in establishing connection to the database " + err.Message, 0);
                }
                else
                {
                    MessageBox.Show("Error in establishing connection to the database " + err.Message);
                }
                return null;
            }
        }

        /// <summary>
        /// Drops the database view whose name is passed in. The parameter holds only the name, and
        /// the DROP VIEW prefix is added here.
        /// </summary>
        private void DeleteQuery(string sQuery)
        {
            
            try
            {
                Restore.UIControls.Manager.WriteLog("CALLING DeleteQuery()...");
                
                // The name is inserted as written, so "vwFiles" gives "DROP VIEW vwFiles". It must
                // already be a valid object name for the current database.
                sQuery = "DROP VIEW " + sQuery;
                Restore.UIControls.Manager.WriteLog("QUERY - " + sQuery);

                // Two separate if blocks are used rather than else-if, but DBType holds one value,
                // so at most one of them runs.
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmdOleDB = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            // Any failure here, such as a view that does not exist, is swallowed
                            // by the empty handler below and is not logged.
                            cmdOleDB.ExecuteNonQuery();
                            conn.Close();
                            cmdOleDB = null;
                        }
                    }
                    catch (Exception)
                    {

                    }
                }

                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    SqlCommand cmdSQL = new SqlCommand();
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            // As in the MDB branch, failures on this statement are discarded
                            // without a log entry.
                            cmd.ExecuteNonQuery();
                            conn.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception)
                    {
                    }
                }

            }
            catch (Exception ex)
            {
                // Only exceptions outside the two inner handlers, such as from WriteLog, reach
                // this log entry.
                Restore.UIControls.Manager.WriteLog("Error in DeleteQuery() - " + ex.Message);
            }
        }
        /// <summary>
        /// Looks up the ID of the SetNames row whose Name equals strBackupSet. It returns 0 when no
        /// row matches or when any error occurs, so 0 cannot be told apart from a failure.
        /// </summary>
        private int getBackupSetID(string strBackupSet)
        {

            Restore.UIControls.Manager.WriteLog("CALLING getBackupSetID()...");
            
            int retVal = 0;
            string sQuery = "";
            // The name is passed as a parameter rather than pasted into the SQL text.
            sQuery = "Select [ID] FROM SetNames WHERE Name=@Name";
            Restore.UIControls.Manager.WriteLog("QUERY - " + sQuery);
            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmdOleDB = new OleDbCommand(sQuery, conn);
                            // A null set name is sent as an empty string, which matches only a set
                            // with an empty name. OleDb binds parameters by position, so this
                            // single parameter fills the single placeholder.
                            cmdOleDB.Parameters.AddWithValue("@Name", strBackupSet ?? "");
                            conn.Open();
                            OleDbDataReader drOleDB = cmdOleDB.ExecuteReader();
                            // If several sets share the name, the ID from the last row read is
                            // returned.
                            while (drOleDB.Read())
                            {
                                // GetInt32 needs an integer ID column. Any other type throws, is
                                // logged, and leaves the result at 0 or at an earlier row's value.
                                retVal = drOleDB.GetInt32(0);
                            }
                            drOleDB.Close();
                            conn.Close();
                            drOleDB = null;
                            cmdOleDB = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in getBackupSetID() - " + ex.Message);
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmdSQL = new SqlCommand(sQuery, conn);
                            // Same null-to-empty rule as the MDB branch. SqlClient binds the value
                            // by the @Name name.
                            cmdSQL.Parameters.AddWithValue("@Name", strBackupSet ?? "");
                            conn.Open();
                            SqlDataReader dr = cmdSQL.ExecuteReader();
                            while (dr.Read())
                            {
                                retVal = dr.GetInt32(0);
                            }
                            dr.Close();
                            conn.Close();
                            dr = null;
                            cmdSQL = null;
                        }

                    }
                    catch (Exception ex)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in getBackupSetID() - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Restore.UIControls.Manager.WriteLog("Error in getBackupSetID() - " + ex.Message);
            }
            return retVal;
        }

        /// <summary>
        /// Reads PatchRefPath from Preferences over the shared connection, without checking whether
        /// that connection is open. It returns the last row's value, null when the table is empty,
        /// or a fixed fallback path when the read fails.
        /// </summary>
        private string getBRefPath()
        {
            Restore.UIControls.Manager.WriteLog("CALLING getBRefPath()...");
            string retVal = null;
            string sQuery = "";
            sQuery = "Select PatchRefPath FROM Preferences";
            Restore.UIControls.Manager.WriteLog("QUERY - " + sQuery);
            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    OleDbCommand cmdOleDB = new OleDbCommand();
                    try
                    {
                        // Uses the shared oleDB as it is. If it is closed, for example after the
                        // restore-start handler has closed it, ExecuteReader throws and the
                        // fallback path is returned.
                        cmdOleDB.Connection = oleDB;
                        cmdOleDB.CommandText = sQuery;
                        OleDbDataReader drOleDB = cmdOleDB.ExecuteReader();
                        while (drOleDB.Read())
                        {
                            // GetString throws on a NULL column, and that error also leads to the
                            // fallback path.
                            retVal = drOleDB.GetString(0);
                        }
                        drOleDB.Close();
                    }
                    catch (Exception ex)
                    {
                        // On failure the fallback is set and the shared connection is closed. If
                        // oleDB is null, Close throws, and the outer handler sets the same
                        // fallback.
                        retVal = @"C:\Temp\Rbackup\BitBackup";
                        cmdOleDB = null;
                        oleDB.Close();
                        Restore.UIControls.Manager.WriteLog("Error in getBRefPath() - " + ex.Message);
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    SqlCommand cmdSQL = new SqlCommand();
                    try
                    {
                        // Depends on sqlConn being open in the same way the MDB branch depends on
                        // oleDB.
                        cmdSQL.Connection = sqlConn;
                        cmdSQL.CommandText = sQuery;
                        SqlDataReader drSQL = cmdSQL.ExecuteReader();
                        while (drSQL.Read())
                        {
                            retVal = drSQL.GetString(0);
                        }
                        drSQL.Close();
                    }
                    catch (Exception ex)
                    {
                        retVal = @"C:\Temp\Rbackup\BitBackup";
                        cmdSQL = null;
                        // Closing here leaves sqlConn not open, so later State checks lead to a
                        // reconnect.
                        sqlConn.Close();
                        Restore.UIControls.Manager.WriteLog("Error in getBRefPath() - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                 // Both the inner and outer failure paths return the same fallback, so the caller
                 // always gets a path on error, but null when no row exists.
                 Restore.UIControls.Manager.WriteLog("Error in getBRefPath() - " + ex.Message);
                 retVal = @"C:\Temp\Rbackup\BitBackup";
            }
            return retVal;
        }
        /// <summary>
        /// Reads BackupLoc from Schedules on its own connection. It returns the last row's value,
        /// null when Schedules is empty, or a fixed fallback location on any error, including a
        /// NULL column.
        /// </summary>
        private string getBackupLoc()
        {
            Restore.UIControls.Manager.WriteLog("CALLING getBackupLoc()...");
            string retVal = null;
            string sQuery = "";
            // The query has no filter, so with several schedules only the location from the last
            // row read survives.
            sQuery = "Select BackupLoc FROM Schedules ";
            Restore.UIControls.Manager.WriteLog("QUERY - " + sQuery);
            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmdOleDB = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataReader drOleDB = cmdOleDB.ExecuteReader();
                            while (drOleDB.Read())
                            {
                                retVal = drOleDB.GetString(0);
                            }
                            drOleDB.Close();
                            conn.Close();
                            drOleDB = null;
                            cmdOleDB = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Both DB branches and the outer handler use this same fallback.
                        retVal = @"C:\RBS\";
                        Restore.UIControls.Manager.WriteLog("Error in getBackupLoc() - " + ex.Message);
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmdSQL = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataReader drSQL = cmdSQL.ExecuteReader();
                            while (drSQL.Read())
                            {
                                retVal = drSQL.GetString(0);
                            }
                            drSQL.Close();
                            conn.Close();
                            drSQL = null;
                            cmdSQL = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        retVal = @"C:\RBS\";
                        Restore.UIControls.Manager.WriteLog("Error in getBackupLoc() - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                retVal = @"C:\RBS\";
                Restore.UIControls.Manager.WriteLog("Error in getBackupLoc() - " + ex.Message);
            }
            return retVal;
        }

        /// <summary>
        /// Reads TempPath from Preferences on its own connection, which the restore-start handler
        /// passes on as its temp path. It returns the last row's value, null when Preferences is
        /// empty, or a fixed fallback on any error, including a NULL column.
        /// </summary>
        private string getRefPath()
        {
            Restore.UIControls.Manager.WriteLog("CALLING getRefPath()...");
            string retVal = null;
            string sQuery = "";
            sQuery = "Select TempPath FROM Preferences";
            Restore.UIControls.Manager.WriteLog("QUERY - " + sQuery);
            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmdOleDB = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataReader drOleDB = cmdOleDB.ExecuteReader();
                            while (drOleDB.Read())
                            {
                                retVal = drOleDB.GetString(0);
                            }
                            drOleDB.Close();
                            conn.Close();
                            drOleDB = null;
                            cmdOleDB = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        // The same fallback is used in both branches and in the outer handler.
                        retVal = @"C:\Temp\Rbackup";
                        Restore.UIControls.Manager.WriteLog("Error in getRefPath() - " + ex.Message);
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmdSQL = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataReader drSQL = cmdSQL.ExecuteReader();
                            while (drSQL.Read())
                            {
                                retVal = drSQL.GetString(0);
                            }
                            drSQL.Close();
                            conn.Close();
                            drSQL = null;
                            cmdSQL = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        retVal = @"C:\Temp\Rbackup";
                        Restore.UIControls.Manager.WriteLog("Error in getRefPath() - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                retVal = @"C:\Temp\Rbackup";
                Restore.UIControls.Manager.WriteLog("Error in getRefPath() - " + ex.Message);
            }
            return retVal;
        }

        /// <summary>
        /// Returns a date from BackupAudit. bLeast true gives the earliest StartTimeStamp, and
        /// false gives the latest DateStamp, so the two modes read different columns.
        /// </summary>
        private DateTime getBackupDate(bool bLeast)
        {
            Restore.UIControls.Manager.WriteLog("CALLING getBackupDate()...");
            // An aggregate query always returns one row, so this default survives only if Read
            // finds nothing.
            DateTime retVal = new DateTime();
            string sQuery = "";

            // bLeast chooses both the aggregate and the column, Min over StartTimeStamp or Max
            // over DateStamp.
            if (bLeast == true)
                sQuery = "Select Min(StartTimeStamp) FROM BackupAudit";
            else
                sQuery = "Select Max(DateStamp) FROM BackupAudit";

            Restore.UIControls.Manager.WriteLog("QUERY - " + sQuery);
            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmdOleDB = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataReader drOleDB = cmdOleDB.ExecuteReader();
                            while (drOleDB.Read())
                            {
                                // On an empty BackupAudit table the aggregate returns NULL,
                                // GetDateTime throws, and the handler returns DateTime.Now
                                // instead.
                                retVal = drOleDB.GetDateTime(0);
                            }
                            drOleDB.Close();
                            conn.Close();
                            drOleDB = null;
                            cmdOleDB = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in getBackupDate() - " + ex.Message);
                        // The current time stands in for any failure, so a caller cannot tell it
                        // apart from a real audit date.
                        retVal = DateTime.Now;
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmdSQL = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataReader drSQL = cmdSQL.ExecuteReader();
                            while (drSQL.Read())
                            {
                                retVal = drSQL.GetDateTime(0);
                            }
                            drSQL.Close();
                            conn.Close();
                            drSQL = null;
                            cmdSQL = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in getBackupDate() - " + ex.Message);
                        retVal = DateTime.Now;
                    }
                }
            }
            catch (Exception ex)
            {
                Restore.UIControls.Manager.WriteLog("Error in getBackupDate() - " + ex.Message);
                retVal = DateTime.Now;
            }
            return retVal;
        }
        /// <summary>
        /// Reports whether any Catalog row is flagged for restore. It returns false on an error as
        /// well as when no rows are flagged.
        /// </summary>
        private bool MarkedForRestore()
        {
            Restore.UIControls.Manager.WriteLog("CALLING MarkedForRestore()...");
            bool retVal = false;
            string sQuery = string.Empty;

            try
            {
                Restore.UIControls.Manager.WriteLog("QUERY - " + sQuery);

                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    // In MDB the flag value tested is -1, while the MSSQL branch tests 1.
                    sQuery = "SELECT [Filename] From [Catalog] Where [Restore]=-1";

                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmdOleDB = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            // CommandTimeout 0 removes the time limit on the query. It is set
                            // after Open but before ExecuteReader, where it takes effect.
                            cmdOleDB.CommandTimeout = 0;
                            OleDbDataReader drOleDB = cmdOleDB.ExecuteReader();
                            // HasRows is enough for the answer, so no row is actually read.
                            if (drOleDB.HasRows)
                                retVal = true;
                            drOleDB.Close();
                            conn.Close();
                            drOleDB = null;
                            cmdOleDB = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        retVal = false;
                        Restore.UIControls.Manager.WriteLog("Error in MarkedForRestore() - " + ex.Message);
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    // In MSSQL the flag value tested is 1.
                    sQuery = "SELECT [Filename] From [Catalog] Where [Restore]= 1";

                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmdSQL = new SqlCommand(sQuery, conn);
                            conn.Open();
                         
                            cmdSQL.CommandTimeout = 0;
                            SqlDataReader drSQL = cmdSQL.ExecuteReader();
                            if (drSQL.HasRows)
                                retVal = true;
                            drSQL.Close();
                            conn.Close();
                            drSQL = null;
                            cmdSQL = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        retVal = false;
                        Restore.UIControls.Manager.WriteLog("Error in MarkedForRestore() - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                retVal = false;
                Restore.UIControls.Manager.WriteLog("Error in MarkedForRestore() - " + ex.Message);
            }
            return retVal;
        }
        /// <summary>
        /// Clears the restore flag on every Catalog row flagged -1 or 1, covering both values used
        /// across the two DB types. It uses the shared connection and returns true whenever the
        /// update runs, even if no rows changed.
        /// </summary>
        private bool ResetMarkedFiles()
        {
            Restore.UIControls.Manager.WriteLog("CALLING ResetMarkedFiles()...");
            bool retVal = false;
            string sQuery = "";
            // One statement covers both flag values, so it needs no branch on DBType.
            sQuery = "UPDATE [Catalog] Set [Restore]=0 Where [Restore]=-1 Or [Restore]=1";
            Restore.UIControls.Manager.WriteLog("QUERY - " + sQuery);
            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    OleDbCommand cmdOleDB = new OleDbCommand();
                    try
                    {
                        // The restore start closes the shared connection, so it is opened again here.
                        if (oleDB == null || oleDB.State != ConnectionState.Open)
                            InitiateConnection();
                        cmdOleDB.Connection = oleDB;
                        cmdOleDB.CommandText = sQuery;
                        // The affected-row count is ignored, so zero updated rows still count as
                        // success.
                        cmdOleDB.ExecuteNonQuery();
                        retVal = true;
                    }
                    catch
                    {
                        // The failure path closes the shared connection. If oleDB is null, Close
                        // throws and the outer handler still returns false.
                        oleDB.Close();
                        cmdOleDB = null;
                        retVal = false;
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    SqlCommand cmdSQL = new SqlCommand();
                    try
                    {
                        // Same reconnect rule as the MDB branch, applied to sqlConn.
                        if (sqlConn == null || sqlConn.State != ConnectionState.Open)
                            InitiateConnection();
                        cmdSQL.Connection = sqlConn;
                        cmdSQL.CommandText = sQuery;
                        cmdSQL.ExecuteNonQuery();
                        retVal = true;
                    }
                    catch
                    {
                        // A failure closes sqlConn, so the next shared-connection user has to
                        // reconnect.
                        sqlConn.Close();
                        cmdSQL = null;
                        retVal = false;
                    }
                }
            }
            catch
            {
                retVal = false;
            }
            return retVal;
        }
        /// <summary>
        /// Clears the restore flag on the single Catalog row with the given ID, on its own
        /// connection. It returns true whenever the statement runs, even if no row has that ID.
        /// </summary>
        private bool ResetMarkedFile(long lngFileID)
        {
            Restore.UIControls.Manager.WriteLog("CALLING ResetMarkedFile()...");
            bool retVal = false;
            string sQuery = "";
            try
            {
                // The numeric ID is appended directly, so 42 gives "UPDATE [Catalog] Set
                // [Restore]= 0 Where [ID] = 42".
                sQuery = "UPDATE [Catalog] Set [Restore]= 0 Where [ID] = " + lngFileID;
                Restore.UIControls.Manager.WriteLog("QUERY - " + sQuery);
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmdOleDB = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            cmdOleDB.ExecuteNonQuery();
                            // success is recorded before the close, and the affected-row count is
                            // not checked.
                            retVal = true;
                            conn.Close();
                            cmdOleDB = null;
                        }
                    }
                    catch 
                    {
                        // Errors are not logged here, and the caller sees only false.
                        retVal = false;
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmdSQL = new SqlCommand(sQuery, conn);
                            conn.Open();
                            cmdSQL.ExecuteNonQuery();
                            retVal = true;
                            conn.Close();
                            cmdSQL = null;
                        }
                    }
                    catch 
                    {
                        retVal = false;
                    }
                    
                }
            }
            catch
            {
                retVal = false;
            }
            return retVal;
        }
        /// <summary>
        /// Returns the names of all SetNames rows in ascending name order. The list is empty when
        /// there are none or when the query fails before any row is read.
        /// </summary>
        private ArrayList getBackupsets()
        {
            Restore.UIControls.Manager.WriteLog("CALLING getBackupsets()...");
            ArrayList retVal = new ArrayList();
            string sQuery = "Select [NAME] FROM SetNames ORDER BY [NAME]";
            Restore.UIControls.Manager.WriteLog("QUERY - " + sQuery);
            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmdOleDB = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            OleDbDataReader drOleDB = cmdOleDB.ExecuteReader();
                            while (drOleDB.Read())
                            {
                                // GetValue returns a plain object, so a NULL name is added as
                                // DBNull.Value rather than skipped, and callers must not assume
                                // every item is a string.
                                retVal.Add(drOleDB.GetValue(0));
                            }
                            drOleDB.Close();
                            conn.Close();
                            drOleDB = null;
                            cmdOleDB = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Names added before a mid-read failure stay in the list, so a partial
                        // result can be returned.
                        Restore.UIControls.Manager.WriteLog("Error in getBackupsets() - " + ex.Message);
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmdSQL = new SqlCommand(sQuery, conn);
                            conn.Open();
                            SqlDataReader drSQL = cmdSQL.ExecuteReader();
                            while (drSQL.Read())
                            {
                                // As in the MDB branch, items keep their database value type, with
                                // DBNull for NULL names.
                                retVal.Add(drSQL.GetValue(0));
                            }
                            drSQL.Close();
                            conn.Close();
                            drSQL = null;
                            cmdSQL = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in getBackupsets() - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Restore.UIControls.Manager.WriteLog("Error in getBackupsets() - " + ex.Message);
            }
            return retVal;
        }

    }
}
