/*
 * Runs the restore control's database work against either an Access file through OLE DB or SQL
 * Server through SqlClient, with most methods choosing the provider from Manager.DBType. get_Data
 * and set_Data run arbitrary query text, log it, swallow errors and return a table or a row count,
 * while getBackupSetID and getBRefPath read single values. RestoreQuery_SQL_NewUI drops and
 * recreates a chain of SQL Server views in dependency order, then opens a reader over the last one
 * for the file list; that reader keeps its connection open until the caller closes it. The rest
 * handles grid check boxes, date-picker visibility, tree nodes and adding a FileIndex column to
 * Catalog.
 */
using Microsoft.Win32;
using RBSysLibNet82;
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Globalization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Windows.Forms;
using System.Linq;

namespace Restore.UIControls
{
    public partial class NGRestoreUI : UserControl
    {
        #region DATA ACCESS FUNCTIONS

        /// <summary>
        /// Runs a query and returns the first result table, or null when DBType is neither MDB nor
        /// MSSQL or the fill failed before any table was added. Each connection is opened, used and
        /// disposed inside this call, so nothing is held between calls. Errors are logged and never
        /// rethrown, so callers must test for null rather than catch.
        /// </summary>
        private DataTable get_Data(string sQuery)
        {
            Manager.WriteLog("CALLING get_Data()...");
            DataSet ds = new DataSet();
            DataTable dt = new DataTable();
            DataTable dt1 = new DataTable();

            InitiateConnection();
            try
            {
                Manager.WriteLog("QUERY - " + sQuery);

                // **********************************************************
                // OLEDB ACCESS
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        // The using block disposes the connection even when Open or Fill throws,
                        // so the catch below only needs to log.
                        using (OleDbConnection oleDBConn = new OleDbConnection(this._ConnString))
                        {


                            OleDbCommand cmd = new OleDbCommand(sQuery, oleDBConn);

                            oleDBConn.Open();
                            OleDbDataAdapter da = new OleDbDataAdapter();
                            da.SelectCommand = cmd;
                            // Fill puts each result set in its own table; only Tables[0] is
                            // returned, so any further result sets from a batch are dropped.
                            da.Fill(ds);
                            oleDBConn.Close();
                            da = null;
                            cmd = null;
                        }
                    }
                    catch (Exception excp)
                    {
                        // The error is logged and swallowed; ds keeps whatever tables were filled
                        // before the failure, normally none, and that becomes a null return.
                        Manager.WriteLog("Excp(get_Data) - " + excp.Message, 0);
                    }
                }

                // **********************************************************
                // SQL SERVER CONN
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection sqlConn = new SqlConnection(this._ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, sqlConn);
                            // A CommandTimeout of 0 makes SqlClient wait without limit, so long
                            // catalogue queries are not cut off; the OLE DB branch keeps the
                            // provider default.
                            cmd.CommandTimeout = 0;
                            sqlConn.Open();
                            SqlDataAdapter da = new SqlDataAdapter();
                            da.SelectCommand = cmd;
                            da.Fill(ds);
                            sqlConn.Close();
                            da = null;
                            cmd = null;
                        }
                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Excp(get_Data) - " + excp.Message, 0);
                    }
                }
            }
            catch (Exception excp)
            {
                Manager.WriteLog("Excp(get_Data) - " + excp.Message, 0);
            }

            if (ds != null && ds.Tables.Count > 0)
            {
                //Just return the 1st table in the dataset
                return ds.Tables[0];
            }
            else
            {
                // ds itself is never null, so this branch covers both a failed query and an
                // unknown DBType.
                return null;
            }
        }

        /// <summary>
        /// Runs an action statement on a new connection and returns its affected-row count. A
        /// failure of any kind is logged and yields 0, the same value as a statement that matched
        /// no rows, so callers cannot tell those two apart from the result.
        /// </summary>
        private int set_Data(string sQuery)
        {
            Manager.WriteLog("CALLING set_Data()...");
            int intRetVal = 0;
            try
            {
                Manager.WriteLog("QUERY - " + sQuery);

                // DoEvents lets the form repaint and handle pending messages before the statement
                // blocks the UI thread; the call after the statement does the same once it
                // returns.
                Application.DoEvents();

                // **********************************************************
                // OLEDB ACCESS
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection oleDBConn = new OleDbConnection(this._ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sQuery, oleDBConn);

                            oleDBConn.Open();
                            // ExecuteNonQuery returns the rows touched by INSERT, UPDATE or DELETE
                            // and -1 for other statements such as CREATE or ALTER.
                            intRetVal = cmd.ExecuteNonQuery();
                            Manager.WriteLog("Records Affected " + intRetVal.ToString());

                            oleDBConn.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Excp(set_Data) - " + excp.Message, 0);
                    }
                }

                // **********************************************************
                // SQL SERVER CONN
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection sqlConn = new SqlConnection(this._ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, sqlConn);
                            cmd.CommandTimeout = 0;
                            sqlConn.Open();
                            intRetVal = cmd.ExecuteNonQuery();
                            Manager.WriteLog("Records Affected " + intRetVal.ToString());
                            sqlConn.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Excp(set_Data) - " + excp.Message, 0);
                    }
                }
            }
            catch (Exception excp)
            {
                Manager.WriteLog("Excp(set_Data) - " + excp.Message, 0);
            }

            Application.DoEvents();

            // -1 is rewritten to 1 so a statement that ran but reports no row count still comes
            // back positive. Example: an UPDATE touching 3 rows returns 3, a CREATE VIEW returns
            // -1 and becomes 1, and a failed statement returns 0.
            if (intRetVal == -1)
            {
                intRetVal = 1;
            }

            return intRetVal;
        }

        /// <summary>
        /// Looks up the ID of the SetNames row whose Name equals strBackupSet, passing the name as
        /// a parameter instead of splicing it into the text. Returns 0 when no row matches, when
        /// the lookup throws or when DBType is neither provider. If several rows share the name,
        /// the loop keeps the ID of the last row read.
        /// </summary>
        private long getBackupSetID(string strBackupSet)
        {
            Manager.WriteLog("CALLING getBackupSetID()...");
            long intSetID = 0;
            string strSQL = "";
            string strSQLMDB = "";

            AddStatus("Checking Longpath files...");
            Application.DoEvents();

            // Update for Access and validate nothing weird comes from strBackupSet
            strSQLMDB = "Select [ID] FROM SetNames WHERE Name= ?";
            // The two texts differ only in placeholder syntax: OLE DB binds parameters by position
            // through ?, so the name given to AddWithValue there does not matter, while SqlClient
            // binds by the @Name name.
            strSQL = "Select [ID] FROM SetNames WHERE Name= @Name";
            try
            {
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {

                    try
                    {
                        Manager.WriteLog("QUERY - " + strSQLMDB);

                        using (OleDbConnection oleDBConn = new OleDbConnection(this._ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(strSQLMDB, oleDBConn);
                            cmd.Parameters.AddWithValue("@Name", strBackupSet);
                            oleDBConn.Open();

                            OleDbDataReader dr = cmd.ExecuteReader();
                            while (dr.Read())
                            {
                                // GetInt32 needs the ID column to be a 32-bit integer; the value
                                // widens to long on assignment. Any other column type throws, is
                                // caught below and leaves 0.
                                intSetID = dr.GetInt32(0);
                            }

                            dr.Close();
                            oleDBConn.Close();

                            dr = null;
                            cmd = null;
                        }
                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Error in getBackupSetID() - " + excp.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        Manager.WriteLog("QUERY - " + strSQL);

                        using (SqlConnection sqlConn = new SqlConnection(this._ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(strSQL, sqlConn);
                            cmd.Parameters.AddWithValue("@Name", strBackupSet);
                            sqlConn.Open();

                            SqlDataReader dr = cmd.ExecuteReader();
                            while (dr.Read())
                            {
                                intSetID = dr.GetInt32(0);
                            }

                            dr.Close();
                            sqlConn.Close();

                            dr = null;
                            cmd = null;
                        }
                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Error in getBackupSetID() - " + excp.Message);
                    }
                }
            }
            catch (Exception excp)
            {
                Manager.WriteLog("Error in getBackupSetID() - " + excp.Message);
            }

            return intSetID;
        }

        /// <summary>
        /// Returns an empty string without touching the database; the stored PatchRefPath value is
        /// read by getBRefPath instead.
        /// </summary>
        private string getPatchRefPath()
        {
            string strBackupRef = "";

            strBackupRef = "";

            return strBackupRef;
        }

        /// <summary>
        /// Reads PatchRefPath from Preferences through the shared oleDB or sqlConn field instead of
        /// a new connection, so that field must already be open; ExecuteReader throws on a closed
        /// connection. With several rows the last one wins. Any exception, including a database
        /// NULL that GetString cannot read, replaces the result with a fixed fallback path.
        /// </summary>
        private string getBRefPath()
        {
            Manager.WriteLog("CALLING getBRefPath()...");
            // Starting at null means a Preferences table with no rows makes the method return
            // null, not the fallback path.
            string strBackupRef = null;
            string strSQL = "";

            strSQL = "Select PatchRefPath FROM Preferences";
            
            Manager.WriteLog("QUERY - " + strSQL);
            try
            {
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    OleDbCommand cmd = new OleDbCommand();
                    try
                    {
                        cmd.Connection = this.oleDB;
                        cmd.CommandText = strSQL;

                        OleDbDataReader dr = cmd.ExecuteReader();
                        while (dr.Read()) // while execute successfully
                        {
                            strBackupRef = dr.GetString(0);
                        }
                        dr.Close();
                    }
                    catch ( Exception excp)
                    {
                        strBackupRef = "C:\\Temp\\Rbackup\\BitBackup";
                        cmd = null;
                        // The catch closes the shared connection, so later code that uses
                        // this.oleDB must open it again.
                        this.oleDB.Close();
                        Manager.WriteLog("Error in getBRefPath() - " + excp.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    SqlCommand cmd = new SqlCommand();
                    try
                    {
                        cmd.Connection = this.sqlConn;
                        cmd.CommandText = strSQL;

                        SqlDataReader dr = cmd.ExecuteReader();
                        while (dr.Read()) // while execute successfully
                        {
                            strBackupRef = dr.GetString(0);
                        }
                        // Closing the reader frees the shared sqlConn; without MARS a
                        // SqlConnection allows only one open reader, so a later command on it
                        // would fail while this one stayed open.
                        dr.Close();
                    }
                    catch (Exception excp)
                    {
                        strBackupRef = "C:\\Temp\\Rbackup\\BitBackup";
                        cmd = null;
                        this.sqlConn.Close();
                        Manager.WriteLog("Error in getBRefPath() - " + excp.Message);

                    }
                }
            }
            catch (Exception excp)
            {
                Manager.WriteLog("Error in getBRefPath() - " + excp.Message);

                // This fallback only runs for exceptions raised outside the two inner try blocks.
                strBackupRef = "C:\\Temp\\Rbackup\\BitBackup";
            }

            return strBackupRef;
        }

        #endregion

        #region NEW RESTORE DATA ACCESS FUNCTIONS

        /// <summary>
        /// Builds the restore file list and returns an open SqlDataReader over it, or null if the
        /// final query fails. A mask of "-1" goes straight to the distinct folders of rows with
        /// Restore=-1. Otherwise it recreates views in dependency order: FullCatalogBySet,
        /// qryGetLatestBySet and qryGetLatest, then for latest-only either FullCatalogLatest or a
        /// set-filtered FullCatalogBySet plus FullCatalogLatestBySet. The final SELECT reads the
        /// view left in sView. Each step logs and swallows its own error, so later steps still run
        /// when an earlier one failed.
        /// </summary>
        private SqlDataReader RestoreQuery_SQL_NewUI(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
        {
            Manager.WriteLog("CALLING RestoreQuery_SQL()...");
            int intPos;
            string sSQL = null,
                sExtension = null,
                sSetClause = null,
                sExtensionClause = null,
                sNameClause = null,
                sPattern = null,
                sStatusClause = null,
                sDateClause = null,
                sView = null,
                sItem = null;

            string sSQLWhere = " WHERE";
            SqlDataReader drFiles = null;
            // Dates are formatted with the fixed en-US culture, giving month/day/year and a
            // 12-hour time with AM or PM, so the literal spliced into the SQL does not change with
            // the machine's regional settings.
            CultureInfo format = new CultureInfo("en-US");

            // The "-1" mask ignores every other filter argument; only the Restore column decides
            // which rows contribute folders.
            if (sMask == "-1")
            {
                // The folder is the text before the last backslash. Example: for C:\A\b.txt LEN is
                // 10, REVERSE puts the last backslash at position 6, and LEFT keeps 10 - 6 = 4
                // characters, C:\A. DISTINCT then gives one row per folder.
                sSQL = "SELECT DISTINCT(LEFT([Filename], LEN([Filename]) - CHARINDEX('\\',REVERSE([Filename])))) AS FolderName FROM FullCatalog WHERE Restore=-1";

                Manager.WriteLog("QUERY 1 - " + sSQL);

                try
                {
                    // The connection is not in a using block because the reader must outlive this
                    // method; CommandBehavior.CloseConnection closes the connection when the
                    // caller closes the reader.
                    SqlConnection sqlConn = new SqlConnection(this._ConnString);
                    SqlCommand cmd = new SqlCommand(sSQL, sqlConn);
                    sqlConn.Open();
                    drFiles = cmd.ExecuteReader(CommandBehavior.CloseConnection);
                }
                catch (Exception excp)
                {
                    Manager.WriteLog("Error in QUERY 1 - " + excp.Message);
                }
            }
            else // *************** THE HARD ONE ***************
            {

                try
                {
                    // DeleteQuery is called on the two grouping views before the views they read
                    // from; errors from these calls are discarded so the rebuild carries on.
                    this.DeleteQuery("qryGetLatestBySet");
                    this.DeleteQuery("qryGetLatest");
                }
                catch (Exception excp)
                {
                }

                // sView names the view the last step selects from; later branches overwrite it,
                // and the final SELECT and every clause built from it use whatever it holds then.
                sView = "FullCatalogBySet";

                try
                {
                    // This call sits directly in the outer try, so if it throws, every step down
                    // to the final query is skipped and the method returns null.
                    this.DeleteQuery(sView);

                    try
                    {
                        sSQL = "SELECT FullCatalog.* " +
                               " FROM SetNames INNER JOIN FullCatalog " +
                               "ON SetNames.ID = FullCatalog.SetNameID ";

                        Manager.WriteLog("QUERY 2 - CREATE VIEW  FullCatalogBySet AS " + sSQL);
                        try
                        {
                            using (SqlConnection sqlConn = new SqlConnection(this._ConnString))
                            {
                                // This view keeps only catalogue rows whose SetNameID matches an
                                // existing SetNames row.
                                SqlCommand cmd = new SqlCommand("CREATE VIEW  FullCatalogBySet AS " + sSQL, sqlConn);
                                sqlConn.Open();
                                // Each view is created on its own short-lived connection; views
                                // are stored database objects, so later steps on other connections
                                // still see them.
                                cmd.ExecuteNonQuery();
                                sqlConn.Close();
                                cmd = null;
                            }
                        }
                        catch (Exception excp)
                        {
                            Manager.WriteLog("Error in QUERY 2 - " + excp.Message);
                        }



                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Error in QUERY 2 - " + excp.Message);
                    }


                    // Create a privy query with only the latest entries in it
                    try
                    {
                        // Each OrigName becomes one row holding its largest DateStamp and its
                        // largest ID, each computed on its own; later views join on that ID to
                        // fetch the full catalogue row.
                        sSQL = "CREATE VIEW qryGetLatestBySet AS " +
                                        "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";



                        Manager.WriteLog("QUERY 3 - " + sSQL);
                        try
                        {
                            using (SqlConnection sqlConn = new SqlConnection(this._ConnString))
                            {
                                SqlCommand cmd = new SqlCommand(sSQL, sqlConn);
                                sqlConn.Open();
                                cmd.ExecuteNonQuery();
                                sqlConn.Close();
                                cmd = null;
                            }
                        }
                        catch (Exception excp)
                        {
                            Manager.WriteLog("Error in QUERY 3 - " + excp.Message);
                        }

                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Error in QUERY 3 - " + excp.Message);
                    }


                    // Create a privy query with only the latest entries in it
                    try
                    {
                        // qryGetLatest groups all of FullCatalog, but its date and location
                        // filters sit in the WHERE before GROUP BY, so the latest row is chosen
                        // only among rows that pass them. sSQLWhere starts as " WHERE" and
                        // switches to " AND" after the first condition so later ones chain
                        // correctly.
                        sSQL = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";

                        if (!bAllDate)
                        {
                            // Before Date is the only mode with just an upper bound; every other
                            // mode gets the lower bound DateStamp >= from, and Between Dates or On
                            // Date then add an upper bound.
                            if (sDateSearch == "Before Date")
                            {
                                sSQL = sSQL + sSQLWhere + " FullCatalog.DateStamp <= '" + dtFrom.ToString(format) + "' ";
                                sSQLWhere = " AND";
                            }
                            else
                            {
                                if (this.dtFrom.ToString() != null)
                                {
                                    sSQL = sSQL + sSQLWhere + " FullCatalog.DateStamp >= '" + dtFrom.ToString(format) + "' ";
                                    sSQLWhere = " AND";
                                }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (this.dtTo.ToString() != null)
                                    {
                                        sSQL = sSQL + sSQLWhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(format) + "' ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    // On Date spans from the from value to one day later, both
                                    // ends inclusive. Example: a from value at midnight gives an
                                    // upper bound of the next midnight. dtTo is the parameter, so
                                    // the change stays inside this call.
                                    dtTo = dtFrom.AddDays(1);
                                    sSQL = sSQL + sSQLWhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(format) + "' ";
                                    sSQLWhere = " AND";
                                }
                            }
                        }

                        // Each location tests one character of BackupLocation with 1-based SQL
                        // Substring: Server checks position 1, Local position 2, Cloud position 3.
                        // Example: a value of 011 matches Local and Cloud but not Server. A
                        // location other than these three adds no condition.
                        if (sBackupLocation != null)
                        {
                            if (sBackupLocation == "Local")
                            {
                                sSQL = sSQL + sSQLWhere + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                sSQL = sSQL + sSQLWhere + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                sSQL = sSQL + sSQLWhere + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }

                            sSQLWhere = " AND";
                        }

                        // GROUP BY is appended after every WHERE condition because SQL requires
                        // the filter to come before the grouping.
                        sSQL = sSQL + " GROUP BY FullCatalog.OrigName";
                        Manager.WriteLog("QUERY 4 - " + sSQL);
                        // Unlike the other CREATE VIEW steps this one has no inner try, so its
                        // failure is reported by the catch that logs QUERY 4.
                        using (SqlConnection sqlConn = new SqlConnection(this._ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sSQL, sqlConn);
                            sqlConn.Open();
                            cmd.ExecuteNonQuery();
                            sqlConn.Close();
                            cmd = null;
                        }
               
                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Error in QUERY 4 - " + excp.Message);
                    }

                    // Latest-only mode builds a view holding just the newest row per file name
                    // with the date and location filters written into it, so sDateClause stays
                    // null on this path and the final query adds only set, name and status
                    // conditions.
                    if (bLatestOnly)
                    {
                        Manager.WriteLog("Loading Most Recent files...");

                        // With no set chosen, the latest rows come from qryGetLatest over the
                        // whole catalogue; with a set chosen, the else branch narrows
                        // FullCatalogBySet to that set.
                        if (lngSetID == 0)
                        {



                            Manager.WriteLog("Filter by SetID - " + lngSetID);


                            try
                            {
                                sView = "FullCatalogLatest";
                                this.DeleteQuery(sView);

                                // Joins each catalogue row to qryGetLatest on ID and keeps rows
                                // whose Status is 2. The conditions appended below each start with
                                // AND because the Status test already opened the WHERE.
                                sSQL = "SELECT FullCatalog.* " +
                                               " FROM FullCatalog INNER JOIN qryGetLatest " +
                                                             "ON qryGetLatest.ID = FullCatalog.ID " +
                                            "WHERE FullCatalog.Status = 2 ";


                                if (!bAllDate)
                                {
                                    if (sDateSearch == "Before Date")
                                    {
                                        sSQL = sSQL + "AND FullCatalog.DateStamp <= '" + dtFrom.ToString(format) + "' ";
                                    }
                                    else
                                    {
                                        if (this.dtFrom.ToString() != null)
                                        {
                                            sSQL = sSQL + "AND FullCatalog.DateStamp >= '" + dtFrom.ToString(format) + "' ";
                                        }
                                        if (sDateSearch == "Between Dates")
                                        {
                                            if (this.dtTo.ToString() != null)
                                            {
                                                sSQL = sSQL + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(format) + "' ";
                                            }
                                        }
                                        else if (sDateSearch == "On Date")
                                        {
                                            dtTo = dtFrom.AddDays(1);
                                            sSQL = sSQL + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(format) + "' ";
                                        }
                                    }
                                    // Here the location filter is nested inside the date block;
                                    // the else if below applies the same filter when all dates are
                                    // allowed, so the location is used either way.
                                    if (sBackupLocation != null)
                                    {
                                        if (sBackupLocation == "Local")
                                        {
                                            sSQL = sSQL + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Cloud")
                                        {
                                            sSQL = sSQL + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Server")
                                        {
                                            sSQL = sSQL + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                        }
                                    }
                                }
                                else if (sBackupLocation != null)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sSQL = sSQL + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sSQL = sSQL + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sSQL = sSQL + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }

                                Manager.WriteLog("QUERY 5 - CREATE VIEW " + sView + " AS " + sSQL);

                                try
                                {
                                    using (SqlConnection sqlConn = new SqlConnection(this._ConnString))
                                    {
                                        SqlCommand cmd = new SqlCommand("CREATE VIEW " + sView + " AS " + sSQL, sqlConn);
                                        sqlConn.Open();
                                        cmd.ExecuteNonQuery();
                                        sqlConn.Close();
                                        cmd = null;
                                    }
                                }
                                catch (Exception excp)
                                {
                                    Manager.WriteLog("Error in QUERY 5 - " + excp.Message);
                                }

                            }
                            catch (Exception excp)
                            {
                                Manager.WriteLog("Error in QUERY 5 - " + excp.Message);
                            }
                        }
                        else
                        {
                            // FullCatalogBySet is rebuilt with a set filter, replacing the
                            // unfiltered version made earlier; qryGetLatestBySet and
                            // FullCatalogLatestBySet both read it by name.
                            sView = "FullCatalogBySet";
                            this.DeleteQuery(sView);
                            sSQL = "SELECT FullCatalog.* FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID;";

                            
                            // IndexOf finds the trailing semicolon and Substring below cuts the
                            // text there, so the WHERE is appended after the join instead of after
                            // the statement end.
                            intPos = sSQL.IndexOf(';');
                            if (intPos == 0)
                            {
                                intPos = sSQL.Length;
                            }
                            if (sExtension != null)
                            {
                                sSQL = sSQL.Substring(0, intPos) + " WHERE FullCatalog.Extension " + sExtension;
                            }
                            else
                            {
                                // With sExtension null the view is limited to SetNameID =
                                // lngSetID, written into the text as a number.
                                sSQL = sSQL.Substring(0, intPos) + " WHERE FullCatalog.SetNameID = " + lngSetID;
                            }
                            if (!bAllDate)
                            {
                                if (sDateSearch == "Before Date")
                                {
                                    sSQL = sSQL + " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(format) + "' ";
                                }
                                else
                                {
                                    if (this.dtFrom.ToString() != null)
                                    {
                                        sSQL = sSQL + " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(format) + "' ";
                                    }
                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (this.dtTo.ToString() != null)
                                        {
                                            sSQL = sSQL + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(format) + "' ";
                                        }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1);
                                        sSQL = sSQL + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(format) + "' ";
                                    }
                                }
                            }
                            if (sBackupLocation != null)
                            {
                                // intDBType picks the string function: Mid for Access syntax,
                                // Substring for SQL Server; both take a 1-based start and a length
                                // of 1.
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sSQL = sSQL + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sSQL = sSQL + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sSQL = sSQL + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sSQL = sSQL + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sSQL = sSQL + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sSQL = sSQL + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                            }
                            try
                            {
                                Manager.WriteLog("QUERY 6 - CREATE VIEW " + sView + " AS " + sSQL);

                                try
                                {
                                    using (SqlConnection sqlConn = new SqlConnection(this._ConnString))
                                    {
                                        SqlCommand cmd = new SqlCommand("CREATE VIEW " + sView + " AS " + sSQL, sqlConn);
                                        sqlConn.Open();
                                        cmd.ExecuteNonQuery();
                                        sqlConn.Close();
                                        cmd = null;
                                    }
                                }
                                catch (Exception excp)
                                {
                                    Manager.WriteLog("Error in QUERY 6 - " + excp.Message);
                                }

                            }
                            catch (Exception excp)
                            {
                                Manager.WriteLog("Error in QUERY 6 - " + excp.Message);
                            }

                            // FullCatalogLatestBySet joins the set-filtered view to
                            // qryGetLatestBySet on ID and keeps rows whose Status is 2; it is
                            // created last because it reads both of those views.
                            sView = "FullCatalogLatestBySet";
                            this.DeleteQuery(sView);

                            sSQL = "SELECT FullCatalogBySet.* From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID " +
                                          "WHERE FullCatalogBySet.Status = 2 ";

                            try
                            {
                                Manager.WriteLog("QUERY 7 - CREATE VIEW " + sView + " AS " + sSQL);

                                try
                                {
                                    using (SqlConnection sqlConn = new SqlConnection(this._ConnString))
                                    {
                                        SqlCommand cmd = new SqlCommand("CREATE VIEW " + sView + " AS " + sSQL, sqlConn);
                                        sqlConn.Open();
                                        cmd.ExecuteNonQuery();
                                        sqlConn.Close();
                                        cmd = null;
                                    }
                                }
                                catch (Exception excp)
                                {
                                    Manager.WriteLog("Error in QUERY 7 - " + excp.Message);
                                }

                            }
                            catch (Exception excp)
                            {
                                Manager.WriteLog("Error in QUERY 7 - " + excp.Message);
                            }
                        }
                    }
                    else
                    {
                        // Without latest-only, the final query reads FullCatalog directly. The
                        // date and location conditions are collected in sDateClause, and each one
                        // starts with AND so it can follow the main WHERE.
                        sView = "FullCatalog";

                        if (!bAllDate)
                        {
                            if (sDateSearch == "Before Date")
                            {
                                sDateClause = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(format) + "' ";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    sDateClause = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(format) + "' ";
                                }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        sDateClause = sDateClause + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(format) + "' ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    // As in the views, On Date sets the upper bound one day after
                                    // dtFrom.
                                    dtTo = dtFrom.AddDays(1);
                                    sDateClause = sDateClause + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(format) + "' ";
                                }
                            }
                        }
                        // The location test is appended to sDateClause even when all dates are
                        // allowed, so sDateClause may hold only a location condition.
                        if (sBackupLocation != null)
                        {
                            if (sBackupLocation == "Local")
                            {
                                sDateClause = sDateClause + " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                sDateClause = sDateClause + " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                sDateClause = sDateClause + " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                            sSQLWhere = " AND";
                        }
                    }

                    // A lngSetID of 0 means no set filter; any other value becomes a numeric
                    // SetNameID test on the current sView.
                    if (lngSetID != 0)
                    {
                        sSetClause = "(" + sView + ".SetNameID = " + lngSetID + ")";
                    }
                    else
                    {
                        sSetClause = null;
                    }

                    if (sExtension != null)
                    {
                        sExtensionClause = "(" + sView + ".Extension " + sExtension + ")";
                    }

                    // The mask is a semicolon-separated list of name patterns. Example: with sView
                    // FullCatalog, "*.doc;report" yields (FullCatalog.OrigName Like '%.doc%') OR
                    // (FullCatalog.OrigName Like '%report%').
                    string[] strList = sMask.Split(';');

                    foreach (string ssVal in strList)
                    {
                        sItem = ssVal;
                        // Doubling single quotes keeps a name inside the SQL string literal:
                        // it's.txt becomes it''s.txt.
                        sItem = sItem.Replace("'", "''");
                        if (sItem == "")
                        {
                            // SKIP
                        }
                        else if ((sItem == "*.*") ||
                                (sItem == "*"))
                        {
                            // SKIP
                        }
                        else if (sItem.IndexOf('*') >= 0)
                        {
                            // Every asterisk is removed and the rest is matched anywhere in
                            // OrigName, so *.doc and .doc behave alike; the surrounding % makes
                            // each item a contains test, not an exact or suffix match.
                            sPattern = sItem.Replace("*", "");
                            if (sNameClause != null)
                            {
                                sNameClause = sNameClause + " OR ";
                            }
                            sNameClause = sNameClause + "(" + sView + ".OrigName Like '%" + sPattern + "%')";
                        }
                        else
                        {
                            if (sNameClause != null)
                            {
                                sNameClause = sNameClause + " OR ";
                            }
                            sNameClause = sNameClause + "(" + sView + ".OrigName Like '%" + sItem + "%')";
                        }
                    }

                    if (sNameClause != null)
                    {
                        // Wrapping the OR list in parentheses keeps it grouped when it is joined
                        // to the other conditions with AND.
                        sNameClause = "(" + sNameClause + ")";
                    }

                    // The Status = 2 test is part of both final query forms.
                    sStatusClause = "(" + sView + ".Status = 2) ";

                    if (lngSetID == 0)
                    {
                        // Without a set, the WHERE holds either the status test alone or the name
                        // list ANDed with it; sDateClause, which begins with AND, follows it.
                        sSQL = "SELECT " + sView + ".* from " + sView;
                        // When the whole mask is a wildcard or empty, only the status filter goes
                        // into the WHERE clause. sDateClause then adds the date and location
                        // conditions.
                        if ((sMask == "") || (sMask == "*.*") || (sMask == "*"))
                        {
                            sSQL = sSQL + " WHERE " + sStatusClause;
                        }
                        else
                        {
                            sSQL = sSQL + " WHERE (" + sNameClause + " AND " + sStatusClause + ")";
                        }
                        if (sDateClause != null)
                        {
                            sSQL = sSQL + sDateClause;
                        }
                    }
                    else
                    {
                        // On this branch lngSetID is nonzero, so sSetClause is always set and every
                        // later piece can safely start with AND.
                        sSQL = "SELECT " + sView + ".* from " + sView + " WHERE (";
                        if (sSetClause != null)
                        {
                            sSQL = sSQL + sSetClause;
                        }
                        if (sExtensionClause != null)
                        {
                            sSQL = sSQL + " AND " + sExtensionClause;
                        }
                        if (sNameClause != null)
                        {
                            sSQL = sSQL + " AND " + sNameClause;
                        }
                        sSQL = sSQL + " AND " + sStatusClause;
                        if (sDateClause != null)
                        {
                            sSQL = sSQL + sDateClause;
                        }
                        // This closes the parenthesis opened after WHERE, so sDateClause ends up
                        // inside the group.
                        sSQL = sSQL + ") ";

                    }

                    try
                    {
                        Manager.WriteLog("QUERY 8 - " + sSQL);
                        try
                        {

                            // As with the folder query, the connection stays open for the returned
                            // reader.
                            SqlConnection sqlConn = new SqlConnection(this._ConnString);
                            SqlCommand cmd = new SqlCommand(sSQL, sqlConn);
                            sqlConn.Open();
                            // The returned reader owns the connection through CloseConnection; the
                            // caller must close or dispose it to release that connection.
                            drFiles = cmd.ExecuteReader(CommandBehavior.CloseConnection);
                        }
                        catch (Exception excp)
                        {
                            Manager.WriteLog("Error in QUERY 8 - " + excp.Message);
                        }



                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Error in RestoreQuery. " + excp.Message);
                    }
                }
                catch (Exception excp)
                {
                    Manager.WriteLog("Error in RestoreQuery_SQL() - " + excp.Message);
                }


            }

            // drFiles is null when the chosen query failed or when the outer try was left early.
            return drFiles;
        }

        #endregion

        /// <summary>
        /// Runs squery through get_Data, keeps the table in dtFiles and returns it; a failed query
        /// sets dtFiles to null.
        /// </summary>
        public DataTable LoadDatas(string squery)
        {
            this.dtFiles = get_Data(squery);

            return this.dtFiles;
        }

        /// <summary>
        /// The header checkbox applies its state to every row. Column 0 holds the row's check state
        /// and column 1 holds the catalogue ID passed on to MarkFilesForRetore. get_Marked_Count runs
        /// after the loop so the count reflects all the rows.
        /// </summary>
        private void chkboxSelect_CheckedChanged(object sender, EventArgs e)
        {
            try
            {
                for (int i = 0; i < sgFiles.RowCount; i++)
                {
                    // Controls.Find searches the grid's child controls by name, including nested
                    // ones; indexing [0] throws when no such control exists, and the empty catch
                    // below swallows that and ends the loop.
                    sgFiles[0, i].Value = ((System.Windows.Forms.CheckBox)this.sgFiles.Controls.Find("chkboxSelect", true)[0]).Checked;
                    // The row's new state is passed as the text True or False from the boxed
                    // bool's ToString.
                    MarkFilesForRetore(Convert.ToInt32(sgFiles[1, i].Value), sgFiles[0, i].Value.ToString(), "");
                }

                Application.DoEvents();
                // EndEdit commits any cell still in edit mode so the grid shows the values written
                // above.
                sgFiles.EndEdit();
                get_Marked_Count();
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// Index 0 hides both pickers, indexes 1 to 3 show only the from picker, and index 4 shows
        /// both; any other index leaves visibility as it was.
        /// </summary>
        private void cmbDate_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (this.cmbDate.SelectedIndex == 0)
            {
                this.lblDtFrom.Visible = false;
                this.dtpFrom.Visible = false;
                this.lblDtTo.Visible = false;
                this.dtpTo.Visible = false;
            }
            else if (this.cmbDate.SelectedIndex == 1)
            {
                this.lblDtFrom.Visible = true;
                this.dtpFrom.Visible = true;
                this.lblDtTo.Visible = false;
                this.dtpTo.Visible = false;
            }
            else if (this.cmbDate.SelectedIndex == 2)
            {
                this.lblDtFrom.Visible = true;
                this.dtpFrom.Visible = true;
                this.lblDtTo.Visible = false;
                this.dtpTo.Visible = false;
            }
            else if (this.cmbDate.SelectedIndex == 3)
            {
                this.lblDtFrom.Visible = true;
                this.dtpFrom.Visible = true;
                this.lblDtTo.Visible = false;
                this.dtpTo.Visible = false;
            }
            else if (this.cmbDate.SelectedIndex == 4)
            {
                this.lblDtFrom.Visible = true;
                this.dtpFrom.Visible = true;
                this.lblDtTo.Visible = true;
                this.dtpTo.Visible = true;
                // dtpTo must stay at least one day after dtpFrom; dtpFrom_ValueChanged keeps this
                // rule when the from date moves.
                this.dtpTo.MinDate = this.dtpFrom.Value.AddDays(1);
            }
        }

        private void dtpFrom_ValueChanged(object sender, EventArgs e)
        {
            // Setting MinDate above dtpTo's current value makes the DateTimePicker raise that
            // value to MinDate, so the to date follows the from date forward.
            this.dtpTo.MinDate = this.dtpFrom.Value.AddDays(1);
        }

        #region TxtFunctions

        private void txtHaveDiskLocation_TextChanged(object sender, EventArgs e)
        {

        }

        #endregion


        #region "Metadata"
        /// <summary>
        /// Returns the child of node with the given key, creating it with key as both key and
        /// display text if missing, so repeated calls for the same key never duplicate nodes.
        /// </summary>
        private TreeNode AddNodes(TreeNode node, string key)
        {
            if (node.Nodes.ContainsKey(key))
                return node.Nodes[key];
            return node.Nodes.Add(key, key);
        }
        #endregion

        #region "ADD FILEINDEX COLUMN IN CATALOG"
        /// <summary>
        /// Adds an integer FileIndex column to Catalog when a sample row shows it is missing, then
        /// sets it to 0. An empty Catalog returns no rows, so no check or change happens then, and
        /// a null table from a failed query is skipped the same way.
        /// </summary>
        private void add_FileIndex_Column()
        {
            DataTable dTable = get_Data("SELECT TOP 1 * FROM Catalog");

            string strFieldName = "";

            try
            {

                // ensure the column is only added once
                if (dTable != null && dTable.Rows.Count > 0)
                {
                    strFieldName = CheckColumnExists(dTable, "FileIndex");

                    if (string.IsNullOrEmpty(strFieldName))
                    {
                        // The text Int is the type placed in the ALTER TABLE statement for either
                        // provider.
                        AddFieldsWithDefault("Catalog", "FileIndex", "Number", "Int");

                        // populate the field with 0
                        try
                        {
                            // UpdateFieldsWithDefault receives the default as the string 0; an
                            // exception from it is logged here and does not stop the method.
                            UpdateFieldsWithDefault("Catalog", "FileIndex", "0");
                            
                        }
                        catch (System.Exception ex)
                        {
                            Manager.WriteLog("Excp(add_FileIndex) - " + ex.Message);
                        }

                        Manager.WriteLog("Column FileIndex added successfully to Catalog table.");
                    }
                }
            }
            catch (System.Exception ex)
            {
                Manager.WriteLog("Excp(add_FileIndex) - " + ex.Message);
            }
        }

        /// <summary>
        /// Returns the string Exists when dTable has a column named colName, otherwise null. The
        /// comparison is ordinal and case-sensitive, so fileindex would not match FileIndex.
        /// Columns are only examined when the table holds at least one row; with zero rows the
        /// result is null.
        /// </summary>
        private string CheckColumnExists(DataTable dTable, string colName)
        {
            string rtnStr = null;
            int idxFound = 0;
            try
            {
                if (dTable.Rows.Count > 0)
                {
                    foreach (DataColumn cTable in dTable.Columns)
                    {
                        if (cTable.ColumnName == colName)
                        {
                            rtnStr = "Exists";
                            idxFound = 1;
                            break;
                        }
                        else
                            idxFound = 0;
                    }
                }

                // idxFound is set to 0 on each non-matching column and to 1 with a break on a
                // match, so it is 1 here only when some column matched.
                if (idxFound == 0)
                    rtnStr = null;
            }
            catch (System.Exception ex)
            {
                rtnStr = null;
            }
            return rtnStr;
        }

        /// <summary>
        /// Runs ALTER TABLE [TableName] ADD FieldName SQLType on a fresh connection for the current
        /// provider and returns the ExecuteNonQuery result; an error inside either provider branch
        /// is logged and leaves 0. The table name is bracketed, while the field name and type are
        /// inserted as given.
        /// </summary>
        private int AddFieldsWithDefault(string TableName, string FieldName, string MDBType, string SQLType)
        {
            int retVal = 0;
            string strSQL = "";

            try
            {
                //Add new field Values
                strSQL = "ALTER TABLE [" + TableName + "] ADD " + FieldName + " " + SQLType;

                if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                    try
                    {
                        using (OleDbConnection oleDBConn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(strSQL, oleDBConn);

                            oleDBConn.Open();
                            retVal = cmd.ExecuteNonQuery();
                            oleDBConn.Close();

                            cmd = null;
                        }
                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Excp(AddFieldsWithDefault) - " + excp.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection sqlConn = new SqlConnection(this._ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(strSQL, sqlConn);
                            cmd.CommandTimeout = 0;

                            sqlConn.Open();
                            retVal = cmd.ExecuteNonQuery();
                            sqlConn.Close();

                            cmd = null;
                        }
                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Excp(AddFieldsWithDefault) - " + excp.Message);
                    }
                }
            }
            catch (System.Exception ex)
            {
                Manager.WriteLog("Excp(AddFieldsWithDefault) - " + ex.Message);

                // Only an exception raised outside the provider branches reaches here; a non-empty
                // message makes the result 1 and an empty one makes it 0.
                if (ex.Message == "")
                {
                    retVal = 0;
                }
                else
                {
                    retVal = 1;
                }
            }
            return retVal;
        }

        #endregion
    }
}
