/*
 * Reads restore data from the catalog database, which is either an Access file reached through OLE
 * DB or SQL Server, depending on Manager.DBType. AddMarkedFilestoRestore reads each Catalog row
 * flagged for restore, builds a cRestore from it and passes it to GarleVikUI.AddItemToRestore one
 * row at a time. The other query methods fill form-level tables (dsLongPaths, dsVMs, dsTempPath,
 * dsLPaths256) from the LongPaths, Catalog, Preferences and LongPaths256 tables, each opening its
 * own connection from _ConnString. Caller-supplied ID lists go through SanitizeIdList before they
 * are joined into SQL text. Every query method logs its exceptions through Manager.WriteLog and
 * does not rethrow them, so callers get an empty or partly filled result instead of an exception.
 */
using System;
using System.Collections;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Data;
using System.Globalization;
using Restore.UIControls;

namespace CalbeZo
{
    public partial class calbeZo : Form
    {
        /// <summary>
        /// Builds one cRestore for each catalog row marked for restore and queues it with
        /// GarleVikUI. The Access branch reads through the form's shared oleDB connection, which
        /// must already be open because ExecuteReader throws on a closed connection. The SQL Server
        /// branch opens its own connection from _ConnString. A row that fails to read stops the
        /// loop, but every row queued before it stays in the restore list.
        /// </summary>
        private void AddMarkedFilestoRestore()
        {
            // Declared outside the loop and the try blocks, so it holds the ID of the most
            // recently read row when a later read fails.
            long catalogID = 0;

            Manager.WriteLog("CALLING AddMarkedFilestoRestore()...");

            // Counts the cRestore objects handed to AddItemToRestore in this call.
            int queuedFiles = 0;
            cRestore FileToRestore;
            string strFilename;
            string strInputFile;
            string extension;
            string strSubFolder;
            bool bPathID;
            long setNameID;
            DateTime DateStamp;
            string encrAttribStr;
            int StoreMethod;
            string StoreName;
            int EncryptMethod;
            string strPlugin;
            string FullPFolder = null;
            double origsize;
            double prepsize;
            // Set from the Patch column, with DBNull mapped to 0. GetInt32 widens into this long.
            long patch;
            // Long-path ID passed as the last cRestore argument. It is assigned only when the
            // LongPathID column has a value.
            long lngLPathID = 0;

            // Full path of the row's patch file, or null when the PatchName column is DBNull.
            string strPatchName = null;
            // Filled for each row from a file-system check on strPatchName and copied onto the
            // cRestore.
            bool bPatchExists = false;
            // Raw PatchName column value, before it is joined with the patch reference folder.
            string strTempPatchName = null;

            ArrayList myarraylist = new ArrayList();
            ArrayList myarraylistGuids = new ArrayList();

            string strSQLCatalog = "";

            try
            {
                // The temporary path parameters are set before the catalog is read, so they are in
                // place when items are queued.
                GarleVikUI.setTempPathParams(this.getRefPath(), "");
                // Both -1 and 1 count as marked. The C# escapes leave single backslashes, so the
                // LIKE pattern is the folder prefix C:\Temp\p@ followed by the % wildcard. Rows
                // whose Filename matches it are excluded.
                strSQLCatalog = "SELECT * From [Catalog] Where ([Restore] = -1 Or [Restore] = 1) And [Filename] Not Like 'C:\\Temp\\p@%'";

                // The query text is logged before it runs, so a failure logged later can be
                // matched to the exact SQL.
                Manager.WriteLog("QUERY - " + strSQLCatalog);

                // Only MDB and MSSQL are handled. Any other DBType leaves the method without
                // reading or queuing anything.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    OleDbConnection oleConn = new OleDbConnection();
                    try
                    {
                        OleDbDataReader dbOleDataReader;
                        OleDbCommand oCmdCatalog = new OleDbCommand();

                        // The command runs on the form-level oleDB connection, not on the local
                        // oleConn.
                        oCmdCatalog.Connection = this.oleDB;
                        oCmdCatalog.CommandText = strSQLCatalog;
                        dbOleDataReader = oCmdCatalog.ExecuteReader();

                        if (dbOleDataReader != null)
                        {
                            // With no matching rows HasRows is false, and nothing is queued.
                            if (dbOleDataReader.HasRows)
                            {
                                while (dbOleDataReader.Read())
                                {
                                    // GetInt32 needs a non-null integer ID. A DBNull or other type
                                    // throws, which ends the loop in the catch below. Rows already
                                    // queued stay queued.
                                    catalogID = dbOleDataReader.GetInt32(dbOleDataReader.GetOrdinal("ID"));

                                    // Both branches assign the same value, so strLPBSID always
                                    // ends up holding the ID of the last row read.
                                    if (Manager.strLPBSID == "")
                                    {
                                        Manager.strLPBSID = catalogID.ToString();
                                    }
                                    else
                                    {
                                        Manager.strLPBSID = catalogID.ToString();
                                    }

                                    // A DBNull LongPathID means the row has no long-path record.
                                    // That result is copied to the cRestore as bPathID after
                                    // construction.
                                    if (dbOleDataReader.GetValue(dbOleDataReader.GetOrdinal("LongPathID")) == DBNull.Value)
                                    {
                                        bPathID = false;
                                    }
                                    else
                                    {
                                        bPathID = true;
                                        // GetInt32 needs the column to hold a 32-bit integer.
                                        // Another type throws and ends the loop.
                                        lngLPathID = dbOleDataReader.GetInt32(dbOleDataReader.GetOrdinal("LongPathID"));
                                    }
                                    // Filename has no DBNull check. A null value throws here and
                                    // stops the read of this and every later row.
                                    strFilename = dbOleDataReader.GetString(dbOleDataReader.GetOrdinal("Filename"));
                                    if (dbOleDataReader.GetValue(dbOleDataReader.GetOrdinal("File")) == DBNull.Value)
                                    {
                                        // When there is no File value, the input file name falls
                                        // back to the catalog Filename.
                                        strInputFile = strFilename;
                                    }
                                    else
                                    {
                                        strInputFile = dbOleDataReader.GetString(dbOleDataReader.GetOrdinal("File"));
                                    }
                                    // Extension, SetNameID and DateStamp are also read without
                                    // DBNull checks. Each must be present for the row to be
                                    // queued.
                                    extension = dbOleDataReader.GetString(dbOleDataReader.GetOrdinal("Extension"));
                                    setNameID = dbOleDataReader.GetInt32(dbOleDataReader.GetOrdinal("SetNameID"));
                                    DateStamp = dbOleDataReader.GetDateTime(dbOleDataReader.GetOrdinal("DateStamp"));
                                    // The Attributes column holds an encrypted string and is
                                    // decrypted before it reaches cRestore. GetString throws if
                                    // the column is DBNull.
                                    encrAttribStr = GarleVikUI.DecryptString(dbOleDataReader.GetString(dbOleDataReader.GetOrdinal("Attributes")));

                                    // Nullable integer columns such as StoreMethod, EncryptMethod
                                    // and Patch fall back to 0 when DBNull. So a missing
                                    // StoreMethod selects the Filename-plus-Extension store name
                                    // below.
                                    if (dbOleDataReader.GetValue(dbOleDataReader.GetOrdinal("StoreMethod")) == DBNull.Value)
                                    {
                                        StoreMethod = 0;
                                    }
                                    else
                                    {
                                        StoreMethod = dbOleDataReader.GetInt32(dbOleDataReader.GetOrdinal("StoreMethod"));
                                    }

                                    if (StoreMethod == 0)
                                    {
                                        // For store method 0, the store name is rebuilt from
                                        // Filename, a dot and Extension. Example: "report" and
                                        // "doc" give "report.doc". Any other method reads the
                                        // StoreName column.
                                        StoreName = dbOleDataReader.GetString(dbOleDataReader.GetOrdinal("Filename")) + "." + extension;
                                    }
                                    else
                                    {
                                        // For any non-zero store method the StoreName column must
                                        // hold a string. DBNull throws here.
                                        StoreName = dbOleDataReader.GetString(dbOleDataReader.GetOrdinal("StoreName"));
                                    }

                                    // A DBNull EncryptMethod becomes 0, which is passed on to
                                    // cRestore unchanged.
                                    if (dbOleDataReader.GetValue(dbOleDataReader.GetOrdinal("EncryptMethod")) == DBNull.Value)
                                    {
                                        EncryptMethod = 0;
                                    }
                                    else
                                    {
                                        EncryptMethod = dbOleDataReader.GetInt32(dbOleDataReader.GetOrdinal("EncryptMethod"));
                                    }

                                    // A missing SubFolder becomes an empty string rather than
                                    // null, so cRestore always receives a string.
                                    if (dbOleDataReader.GetValue(dbOleDataReader.GetOrdinal("SubFolder")) == DBNull.Value)
                                    {
                                        strSubFolder = "";
                                    }
                                    else
                                    {
                                        strSubFolder = dbOleDataReader.GetString(dbOleDataReader.GetOrdinal("SubFolder"));
                                    }

                                    // The indexer returns DBNull.Value for a null column. A
                                    // missing size is treated as 0.
                                    if (dbOleDataReader["OrigSize"] == null || dbOleDataReader["OrigSize"] == DBNull.Value)
                                    {
                                        origsize = 0;
                                    }
                                    else
                                    {
                                        origsize = Convert.ToDouble(dbOleDataReader["OrigSize"]);
                                    }

                                    if (dbOleDataReader["PrepSize"] == null || dbOleDataReader["PrepSize"] == DBNull.Value)
                                    {
                                        prepsize = 0;
                                    }
                                    else
                                    {
                                        prepsize = Convert.ToDouble(dbOleDataReader["PrepSize"]);
                                    }

                                    // Patch is read as a 32-bit integer and widened into the long
                                    // patch variable.
                                    if (dbOleDataReader.GetValue(dbOleDataReader.GetOrdinal("Patch")) == DBNull.Value)
                                    {
                                        patch = 0;
                                    }
                                    else
                                    {
                                        patch = dbOleDataReader.GetInt32(dbOleDataReader.GetOrdinal("Patch"));
                                    }

                                    // A missing Plugin becomes an empty string before it is passed
                                    // to cRestore.
                                    if (dbOleDataReader.GetValue(dbOleDataReader.GetOrdinal("Plugin")) == DBNull.Value)
                                    {
                                        strPlugin = "";
                                    }
                                    else
                                    {
                                        strPlugin = dbOleDataReader.GetString(dbOleDataReader.GetOrdinal("Plugin"));
                                    }

                                    // FullPFolder is not a constructor argument. It is stored here
                                    // and set on the cRestore after construction, with DBNull
                                    // mapped to an empty string.
                                    if (dbOleDataReader.GetValue(dbOleDataReader.GetOrdinal("FullPFolder")) == DBNull.Value)
                                    {
                                        FullPFolder = "";
                                    }
                                    else
                                    {
                                        FullPFolder = dbOleDataReader.GetString(dbOleDataReader.GetOrdinal("FullPFolder"));
                                    }
                                    // Resetting strPatchName to null for a DBNull PatchName keeps
                                    // a patch path from an earlier row from being attached to this
                                    // one.
                                    if (dbOleDataReader.GetValue(dbOleDataReader.GetOrdinal("PatchName")) == DBNull.Value)
                                    {
                                        strPatchName = null;
                                    }
                                    else
                                    {
                                        // Only the bare file name is read here. The folder comes
                                        // from getPatchRefPath.
                                        strTempPatchName = dbOleDataReader.GetString(dbOleDataReader.GetOrdinal("PatchName"));
                                        if (strTempPatchName != null || strTempPatchName != "" || strTempPatchName != " ")
                                        {
                                            // The catalog stores only the patch file name. The
                                            // full path is built under the patch reference folder.
                                            strPatchName = GarleVikUI.AppendBS(this.getPatchRefPath()) + strTempPatchName;
                                        }
                                    }

                                    // File.Exists returns false instead of throwing for a missing
                                    // or malformed path. A null name counts as no patch on disk.
                                    bPatchExists = strPatchName != null && System.IO.File.Exists(strPatchName);

                                    // strFilename is passed twice, once for the file name argument
                                    // and once for the argument after the attribute string. The
                                    // trailing empty strings and false are fixed defaults for
                                    // every catalog row.
                                    FileToRestore = new cRestore(catalogID, strFilename, extension, strSubFolder, setNameID, DateStamp, encrAttribStr, strFilename, StoreMethod, StoreName, EncryptMethod, strPlugin, strInputFile, origsize, prepsize, patch, "", false, "", lngLPathID);
                                    // These four values are not constructor arguments. They are
                                    // assigned after construction and before the object is queued,
                                    // so AddItemToRestore sees them already set.
                                    FileToRestore.bPathID = bPathID;
                                    FileToRestore.FullPFolder = FullPFolder;
                                    FileToRestore.PatchName = strPatchName;
                                    FileToRestore.bPatchExists = bPatchExists;


                                    // Each row is queued as soon as it is built, so a failure on a
                                    // later row does not remove earlier entries.
                                    GarleVikUI.AddItemToRestore(FileToRestore);
                                    // Incremented only after AddItemToRestore returns, so a
                                    // failure inside that call leaves the count unchanged.
                                    queuedFiles = queuedFiles + 1;
                                }
                                // Reached only when the loop ends normally. An exception inside
                                // the loop jumps to the catch and skips this Close.
                                dbOleDataReader.Close();
                            }
                        }

                        // This closes the shared oleDB connection. Any later code that reads
                        // through oleDB has to open it again.
                        oleDB.Close();
                        // The return means the SQL Server branch and the outer catch are never
                        // reached after a normal Access read.
                        return;
                    }
                    catch (Exception ex)
                    {
                        // The message is logged and the method then runs to its end. Rows queued
                        // before the error stay queued.
                        Manager.WriteLog("Error in AddMarkedFilestoRestore() - " + ex.Message);
                        oleConn.Dispose();
                        oleConn = null;
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    // This branch has its own connection built from _ConnString, unlike the Access
                    // branch, which uses the form's oleDB.
                    SqlConnection sqlDB = new SqlConnection(_ConnString);
                    try
                    {
                        SqlDataReader dbSQLDataReader;
                        SqlCommand oCmdCatalog = new SqlCommand(strSQLCatalog, sqlDB);
                        // The connection is opened explicitly because ExecuteReader needs an open
                        // connection.
                        sqlDB.Open();

                        // SQL Server path. It mirrors the Access branch field for field, so keep
                        // the two in step when columns change.
                        dbSQLDataReader = oCmdCatalog.ExecuteReader();

                        if (dbSQLDataReader != null)
                        {
                            // As in the Access branch, a query with no matching rows queues
                            // nothing.
                            if (dbSQLDataReader.HasRows)
                            {
                                while (dbSQLDataReader.Read())
                                {
                                    catalogID = dbSQLDataReader.GetInt32(dbSQLDataReader.GetOrdinal("ID"));

                                    // Manager.strLPBSID is state held outside this form. After
                                    // this loop it holds the ID of the last row read here.
                                    if (Manager.strLPBSID == "")
                                    {
                                        Manager.strLPBSID = catalogID.ToString();
                                    }
                                    else
                                    {
                                        Manager.strLPBSID = catalogID.ToString();
                                    }

                                    // A DBNull LongPathID leaves bPathID false for this row, as in
                                    // the Access branch.
                                    if (dbSQLDataReader.GetValue(dbSQLDataReader.GetOrdinal("LongPathID")) == DBNull.Value)
                                    {
                                        bPathID = false;
                                    }
                                    else
                                    {
                                        bPathID = true;
                                        lngLPathID = dbSQLDataReader.GetInt32(dbSQLDataReader.GetOrdinal("LongPathID"));
                                    }
                                    // Filename, Extension, SetNameID, DateStamp and Attributes
                                    // have no DBNull checks. A null in any of them ends the loop.
                                    strFilename = dbSQLDataReader.GetString(dbSQLDataReader.GetOrdinal("Filename"));
                                    if (dbSQLDataReader.GetValue(dbSQLDataReader.GetOrdinal("File")) == DBNull.Value)
                                    {
                                        strInputFile = strFilename;
                                    }
                                    else
                                    {
                                        strInputFile = dbSQLDataReader.GetString(dbSQLDataReader.GetOrdinal("File"));
                                    }
                                    extension = dbSQLDataReader.GetString(dbSQLDataReader.GetOrdinal("Extension"));
                                    setNameID = dbSQLDataReader.GetInt32(dbSQLDataReader.GetOrdinal("SetNameID"));
                                    DateStamp = dbSQLDataReader.GetDateTime(dbSQLDataReader.GetOrdinal("DateStamp"));
                                    encrAttribStr = GarleVikUI.DecryptString(dbSQLDataReader.GetString(dbSQLDataReader.GetOrdinal("Attributes")));
                                    if (dbSQLDataReader.GetValue(dbSQLDataReader.GetOrdinal("StoreMethod")) == DBNull.Value)
                                    {
                                        StoreMethod = 0;
                                    }
                                    else
                                    {
                                        StoreMethod = dbSQLDataReader.GetInt32(dbSQLDataReader.GetOrdinal("StoreMethod"));
                                    }

                                    // This is the same store-name rule as the Access branch:
                                    // method 0 joins Filename, a dot and Extension, and any other
                                    // method reads StoreName.
                                    if (StoreMethod == 0)
                                    {
                                        StoreName = dbSQLDataReader.GetString(dbSQLDataReader.GetOrdinal("Filename")) + "." + extension;
                                    }
                                    else
                                    {
                                        StoreName = dbSQLDataReader.GetString(dbSQLDataReader.GetOrdinal("StoreName"));
                                    }

                                    if (dbSQLDataReader.GetValue(dbSQLDataReader.GetOrdinal("EncryptMethod")) == DBNull.Value)
                                    {
                                        EncryptMethod = 0;
                                    }
                                    else
                                    {
                                        EncryptMethod = dbSQLDataReader.GetInt32(dbSQLDataReader.GetOrdinal("EncryptMethod"));
                                    }

                                    if (dbSQLDataReader.GetValue(dbSQLDataReader.GetOrdinal("SubFolder")) == DBNull.Value)
                                    {
                                        strSubFolder = "";
                                    }
                                    else
                                    {
                                        strSubFolder = dbSQLDataReader.GetString(dbSQLDataReader.GetOrdinal("SubFolder"));
                                    }
                                    // SqlDataReader's name indexer returns DBNull.Value for a SQL
                                    // NULL. The null test is a second guard that maps to 0 too.
                                    if (dbSQLDataReader["OrigSize"] == null || dbSQLDataReader["OrigSize"] == DBNull.Value)
                                    {
                                        origsize = 0;
                                    }
                                    else
                                    {
                                        origsize = Convert.ToDouble(dbSQLDataReader["OrigSize"]);
                                    }

                                    if (dbSQLDataReader["PrepSize"] == null || dbSQLDataReader["PrepSize"] == DBNull.Value)
                                    {
                                        prepsize = 0;
                                    }
                                    else
                                    {
                                        prepsize = Convert.ToDouble(dbSQLDataReader["PrepSize"]);
                                    }

                                    if (dbSQLDataReader.GetValue(dbSQLDataReader.GetOrdinal("Patch")) == DBNull.Value)
                                    {
                                        patch = 0;
                                    }
                                    else
                                    {
                                        patch = dbSQLDataReader.GetInt32(dbSQLDataReader.GetOrdinal("Patch"));
                                    }

                                    if (dbSQLDataReader.GetValue(dbSQLDataReader.GetOrdinal("Plugin")) == DBNull.Value)
                                    {
                                        strPlugin = "";
                                    }
                                    else
                                    {
                                        strPlugin = dbSQLDataReader.GetString(dbSQLDataReader.GetOrdinal("Plugin"));
                                    }

                                    if (dbSQLDataReader.GetValue(dbSQLDataReader.GetOrdinal("FullPFolder")) == DBNull.Value)
                                    {
                                        FullPFolder = "";
                                    }
                                    else
                                    {
                                        FullPFolder = dbSQLDataReader.GetString(dbSQLDataReader.GetOrdinal("FullPFolder"));
                                    }
                                    // A DBNull PatchName resets strPatchName to null, so
                                    // bPatchExists becomes false for this row.
                                    if (dbSQLDataReader.GetValue(dbSQLDataReader.GetOrdinal("PatchName")) == DBNull.Value)
                                    {
                                        strPatchName = null;
                                    }
                                    else
                                    {
                                        strTempPatchName = dbSQLDataReader.GetString(dbSQLDataReader.GetOrdinal("PatchName"));
                                        if (strTempPatchName != null || strTempPatchName != "" || strTempPatchName != " ")
                                        {
                                            strPatchName = GarleVikUI.AppendBS(this.getPatchRefPath()) + strTempPatchName;
                                        }
                                    }

                                    bPatchExists = strPatchName != null && System.IO.File.Exists(strPatchName);

                                    // The argument list matches the Access branch exactly,
                                    // including strFilename passed twice and the fixed trailing
                                    // defaults.
                                    FileToRestore = new cRestore(catalogID, strFilename, extension, strSubFolder, setNameID, DateStamp, encrAttribStr, strFilename, StoreMethod, StoreName, EncryptMethod, strPlugin, strInputFile, origsize, prepsize, patch, "", false, "", lngLPathID);
                                    FileToRestore.bPathID = bPathID;
                                    FileToRestore.FullPFolder = FullPFolder;
                                    FileToRestore.PatchName = strPatchName;
                                    FileToRestore.bPatchExists = bPatchExists;


                                    // Rows are queued one at a time here as well. A failure on a
                                    // later row keeps earlier ones in the restore list.
                                    GarleVikUI.AddItemToRestore(FileToRestore);
                                    queuedFiles = queuedFiles + 1;
                                }
                                // Skipped when an exception leaves the loop early, in which case
                                // the catch below disposes the connection.
                                dbSQLDataReader.Close();
                            }
                        }

                        // There is no return after this, unlike the Access branch, so control
                        // continues to the end of the method.
                        sqlDB.Close();
                    }
                    catch (Exception ex)
                    {
                        // Logs the SQL Server error and disposes the connection. Rows queued
                        // before the failure are not removed.
                        Manager.WriteLog("Error in AddMarkedFilestoRestore() - " + ex.Message);
                        sqlDB.Dispose();
                    }
                }
            }
            catch (Exception Ex)
            {
                // Catches failures outside the two database branches, such as those from
                // setTempPathParams or getRefPath, before any row is read.
                Manager.WriteLog("Error in AddMarkedFilestoRestore, Error: " + Ex.Message, 0);
            }
        }

        /// <summary>
        /// Loads every PathID and LongPath pair from LongPaths into dsLongPaths. It uses
        /// _ConnString as it stands and does not call InitiateConnection, so the connection string
        /// must already be set. Without a primary key on the target, a second call without clearing
        /// dsLongPaths lists each path twice, because Fill updates matching rows only when a key is
        /// defined.
        /// </summary>
        private void GetLongPaths()
        {
            Manager.WriteLog("CALLING GetLongPaths()...");

            string strSQLLongPaths = "";

            try
            {
                // There is no WHERE clause, so every row of LongPaths is loaded.
                strSQLLongPaths = "Select [PathID], [LongPath] from [LongPaths]";
                Manager.WriteLog("QUERY - " + strSQLLongPaths);

                // Only MDB and MSSQL are handled. Any other DBType leaves dsLongPaths unchanged.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (var connection = new OleDbConnection(_ConnString))
                        {
                            var command = new OleDbCommand(strSQLLongPaths, connection);

                            // Fill would open and close a closed connection by itself. Opening it
                            // here lets Open errors be logged by the catch below.
                            connection.Open();

                            OleDbDataAdapter dataAdapter = new OleDbDataAdapter();
                            dataAdapter.SelectCommand = command;

                            // Fill adds to whatever dsLongPaths already holds. The using block
                            // closes the connection even when Fill throws.
                            dataAdapter.Fill(dsLongPaths);
                            connection.Close();

                            dataAdapter = null;
                            command = null;
                        }
                    }
                    catch (Exception Ex)
                    {
                        // On failure dsLongPaths keeps whatever rows it had before the call, plus
                        // any rows Fill added before the error.
                        Manager.WriteLog("Error in GetLongPaths() - " + Ex.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (var connection = new SqlConnection(_ConnString))
                        {
                            var command = new SqlCommand(strSQLLongPaths, connection);

                            connection.Open();

                            SqlDataAdapter dataAdapter = new SqlDataAdapter();
                            dataAdapter.SelectCommand = command;

                            // Same fill as the Access branch. The SqlDataAdapter maps the PathID
                            // and LongPath columns into dsLongPaths.
                            dataAdapter.Fill(dsLongPaths);
                            connection.Close();

                            dataAdapter = null;
                            command = null;
                        }
                    }
                    catch (Exception Ex)
                    {
                        Manager.WriteLog("Error in GetLongPaths() - " + Ex.Message);
                    }
                }
            }
            catch (Exception Ex)
            {
                Manager.WriteLog("Error in GetLongPaths() - " + Ex.Message);
            }
        }

        /// <summary>
        /// Returns the Filename of each Catalog row whose ID appears in strID, a comma-separated ID
        /// list. The result is also kept in the form field dsVMs, so the next call replaces it. A
        /// null, empty or all-invalid strID leaves the IN list empty.
        /// </summary>
        private DataTable GetVMFiles(string strID)
        {
            Manager.WriteLog("CALLING GetVMFiles()...");
            // The connection string is built only on first use.
            if (_ConnString == null)
            {
                // InitiateConnection is expected to set _ConnString. A connection string set
                // earlier is reused as is.
                InitiateConnection();
            }
            // The connection string is copied once, so both branches use the value current at this
            // point.
            string strConn = _ConnString;

            string strSQLVMs = "";

            try
            {
                // A new table is made on each call. On any failure the caller gets this empty
                // table, not null.
                dsVMs = new DataTable();
                // Example: strID "4, 9,abc" gives "Select [Filename] from [Catalog] Where [ID] in
                // (4,9)". The "abc" part is dropped by SanitizeIdList.
                strSQLVMs = "Select [Filename] from [Catalog] Where [ID] in (" + SanitizeIdList(strID) + ")";
                Manager.WriteLog("QUERY - " + strSQLVMs);

                // Only MDB and MSSQL are handled. Any other DBType returns the new empty table.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    OleDbConnection connection = new OleDbConnection(strConn);
                    
                    try
                    {
                        OleDbCommand command = new OleDbCommand();
                        System.Data.OleDb.OleDbDataAdapter dataAdapterr = new OleDbDataAdapter();

                        // The connection is opened before the adapter runs. It is disposed only in
                        // the catch below.
                        connection.Open();
                        command = new OleDbCommand(strSQLVMs, connection);
                        dataAdapterr.SelectCommand = command;
                        // The table gets one Filename column and one row for each matching catalog
                        // ID. IDs with no Catalog row add nothing.
                        dataAdapterr.Fill(dsVMs);
                    }
                    catch (Exception Ex)
                    {
                        Manager.WriteLog("Error in GetVMFiles() - " + Ex.Message);
                        // dsVMs is left as it stands, empty or partly filled, and is still
                        // returned to the caller.
                        connection.Dispose();
                        connection = null;
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    SqlConnection connection = new SqlConnection(strConn);

                    try
                    {
                        SqlCommand command;
                        SqlDataAdapter dataAdapter = new SqlDataAdapter();
                        connection.Open();
                        command = new SqlCommand(strSQLVMs, connection);
                        dataAdapter.SelectCommand = command;

                        // Same single-column fill as the Access branch.
                        dataAdapter.Fill(dsVMs);
                    }
                    catch (Exception Ex)
                    {
                        // On failure the connection is disposed and dsVMs, empty or partial, is
                        // returned.
                        Manager.WriteLog("Error in GetVMFiles() - " + Ex.Message);
                        connection.Dispose();
                    }
                }
            }
            catch (Exception Ex)
            {
                Manager.WriteLog("Error in GetVMFiles() - " + Ex.Message);
            }

            return dsVMs;
        }

        /// <summary>
        /// Fills dsLPaths256 from an inner join of Catalog and LongPaths256, optionally narrowed by
        /// a set ID and a catalog ID list. Every one of its four query forms uses the join, so only
        /// rows with a Catalog entry come back. It writes the same log text as GetLongPaths256, so
        /// the log cannot tell the two apart.
        /// </summary>
        private void GetLongPaths256_OLD(string sSetIDs, string sCatIDs)
        {
            Manager.WriteLog("CALLING GetLongPaths256()...");

            string strSQLLPaths256 = "";

            try
            {
                // Recreated before sSetIDs is touched, so a null sSetIDs, whose Trim throws into
                // the outer catch, still leaves an empty table.
                dsLPaths256 = new DataTable();

                // A set ID of "0" is treated the same as no set filter.
                if (sSetIDs.Trim() == "0")
                {
                    sSetIDs = "";
                }

                // The branches cover four cases: no filter, catalog IDs only, set only, and set
                // plus catalog IDs.
                if (sSetIDs == "")
                {
                    if (sCatIDs == "")
                    {
                        // The inner join keeps only catalog rows whose LPathID matches a
                        // LongPaths256 row, and LPathID > 0 drops rows with 0 or negative IDs.
                        strSQLLPaths256 = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0";
                    }
                    else
                    {
                        strSQLLPaths256 = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.ID in (" + SanitizeIdList(sCatIDs) + ")";
                    }
                }
                else
                {
                    if (sCatIDs == "")
                    {
                        // With a single set ID "7" the clause ends with "Cat.SetNameID = 7".
                        strSQLLPaths256 = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.SetNameID = " + SanitizeIdList(sSetIDs);
                    }
                    else
                    {                        
                        // Example: set "7" and catalog IDs "12,15" give "... Cat.SetNameID = 7 And
                        // Cat.ID in (12,15)".
                        strSQLLPaths256 = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.SetNameID = " + SanitizeIdList(sSetIDs) + " And Cat.ID in (" + SanitizeIdList(sCatIDs) + ")";
                    }
                }
                Manager.WriteLog("QUERY - " + strSQLLPaths256);

                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (var connection = new OleDbConnection(_ConnString))
                        {
                            var command = new OleDbCommand(strSQLLPaths256, connection);

                            connection.Open();

                            var dataAdapter = new OleDbDataAdapter();
                            dataAdapter.SelectCommand = command;

                            // The filled table has nine columns: LPathID, SourceFolder,
                            // SourceFile, DestFolder, DestFile, File, StoreName, SubFolder and ID.
                            dataAdapter.Fill(dsLPaths256);
                            connection.Close();

                            dataAdapter = null;
                            command = null;
                        }
                    }
                    catch (Exception Ex)
                    {
                        // Errors are logged. dsLPaths256 keeps whatever rows Fill had added,
                        // possibly none.
                        Manager.WriteLog("Error in GetLongPaths256() - " + Ex.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (var connection = new SqlConnection(_ConnString))
                        {
                            var command = new SqlCommand(strSQLLPaths256, connection);

                            connection.Open();

                            var dataAdapter = new SqlDataAdapter();
                            dataAdapter.SelectCommand = command;

                            dataAdapter.Fill(dsLPaths256);
                            connection.Close();

                            dataAdapter = null;
                            command = null;
                        }
                    }
                    catch (Exception Ex)
                    {
                        Manager.WriteLog("Error in GetLongPaths256() - " + Ex.Message);
                    }
                }
            }
            catch (Exception Ex)
            {
                Manager.WriteLog("Error in GetLongPaths256() - " + Ex.Message);
            }
        }

        /// <summary>
        /// Returns the TempPath column of the Preferences table as a DataTable, which is also kept
        /// in dsTempPath. Every row of Preferences is returned, so a caller that wants one value
        /// reads the first row.
        /// </summary>
        private DataTable GetTempPath()
        {
            Manager.WriteLog("CALLING GetTempPath()...");

            // Unlike GetVMFiles, this re-runs InitiateConnection on every call.
            this.InitiateConnection();

            string strSQLTempPath = "";

            try
            {
                // A new table on each call keeps rows from an earlier call out of the result.
                dsTempPath = new DataTable();
                strSQLTempPath = "Select [TempPath] from [Preferences]";
                Manager.WriteLog("QUERY - " + strSQLTempPath);

                // Only MDB and MSSQL are handled. Any other DBType returns the new empty table.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (var connection = new OleDbConnection(_ConnString))
                        {
                            var command = new OleDbCommand(strSQLTempPath, connection);

                            connection.Open();

                            var dataAdapter = new OleDbDataAdapter();
                            dataAdapter.SelectCommand = command;

                            // The table gets a single TempPath column with one row for each
                            // Preferences row.
                            dataAdapter.Fill(dsTempPath);
                            connection.Close();

                            command = null;
                        }
                    }
                    catch (Exception Ex)
                    {
                        // Logged only. Control continues to the return below with whatever Fill
                        // loaded.
                        Manager.WriteLog("Error in GetTempPath() - " + Ex.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (var connection = new SqlConnection(_ConnString))
                        {
                            var command = new SqlCommand(strSQLTempPath, connection);

                            connection.Open();

                            var dataAdapter = new SqlDataAdapter();
                            dataAdapter.SelectCommand = command;

                            // Same single-column fill as the Access branch.
                            dataAdapter.Fill(dsTempPath);
                            connection.Close();

                            command = null;
                        }
                    }
                    catch (Exception Ex)
                    {
                        Manager.WriteLog("Error in GetTempPath() - " + Ex.Message);
                    }
                }
                // The caller always receives a table. It is empty when the query failed or
                // Preferences has no rows.
                return dsTempPath;
            }
            catch (Exception)
            {
                // Reached only for errors outside the inner try blocks. It still returns the
                // table, which may be null if the failure came before it was created.
                return dsTempPath;
            }
        }

        /// <summary>
        /// Fills dsLPaths256 with long-path rows selected by a set ID, a catalog ID list, both or
        /// neither. With no set and no catalog IDs it loads all joined rows with LPathID &gt; 0.
        /// With catalog IDs only, it loads the joined rows for those IDs. With a set only, it reads
        /// LongPaths256 directly for that set. With both, it loads the joined rows matching both. A
        /// null sSetIDs throws on Trim, is logged by the outer catch and leaves the table empty.
        /// </summary>
        private void GetLongPaths256(string sSetIDs, string sCatIDs)
        {
            Manager.WriteLog("CALLING GetLongPaths256()...");

            string strSQLLPaths256 = "";

            try
            {
                // A new table is made on each call, because Fill appends rows to an existing
                // table.
                dsLPaths256 = new DataTable();

                // A set ID of "0", even with surrounding spaces, means no set filter. The query
                // then falls back to the catalog-ID form or the unfiltered form.
                if (sSetIDs.Trim() == "0")
                {
                    sSetIDs = "";
                }

                // Example: sSetIDs " 0 " and sCatIDs "12,15" become no set filter, which gives
                // "... Where Cat.LPathID > 0 And Cat.ID in (12,15)".
                if (sSetIDs == "")
                {
                    if (sCatIDs == "")
                    {
                        // No filter beyond LPathID > 0, so every catalog row linked to a
                        // LongPaths256 record is loaded.
                        strSQLLPaths256 = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0";
                    }
                    else
                    {
                        // The inner join keeps only the listed catalog IDs that have a matching
                        // LongPaths256 row. A listed ID without one adds nothing.
                        strSQLLPaths256 = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.ID in (" + SanitizeIdList(sCatIDs) + ")";
                    }
                }
                else
                {
                    // Only in this case does the query skip the Catalog join. It returns every
                    // LongPaths256 row of the set, whether or not a catalog row refers to it, and
                    // each row has ID 0 and empty File, StoreName and SubFolder.
                    if (sCatIDs == "")
                    {
                        strSQLLPaths256 = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.SetNameID = " + SanitizeIdList(sSetIDs);
                        // This assignment replaces the join query just built. With a set but no
                        // catalog IDs, the rows come straight from LongPaths256. The literal
                        // columns keep the same nine column names as the join form, so readers of
                        // dsLPaths256 see one shape either way.
                        strSQLLPaths256 = "Select LPathID, SourceFolder, SourceFile, DestFolder, DestFile, '' as [File], '' as StoreName, '' as SubFolder, 0 as ID from LongPaths256 LP Where SetNameID = " + SanitizeIdList(sSetIDs);
                    }
                    else
                    {
                        // Example: set "7" and catalog IDs "12,15" give "... Cat.SetNameID = 7 And
                        // Cat.ID in (12,15)".
                        strSQLLPaths256 = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.SetNameID = " + SanitizeIdList(sSetIDs) + " And Cat.ID in (" + SanitizeIdList(sCatIDs) + ")";
                    }
                }
                Manager.WriteLog("QUERY - " + strSQLLPaths256);

                // Only MDB and MSSQL are handled. Any other DBType leaves dsLPaths256 as the new
                // empty table.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (var connection = new OleDbConnection(_ConnString))
                        {
                            var command = new OleDbCommand(strSQLLPaths256, connection);

                            connection.Open();

                            var dataAdapter = new OleDbDataAdapter();
                            dataAdapter.SelectCommand = command;

                            // The filled table always has the same nine column names, whichever of
                            // the four query forms ran.
                            dataAdapter.Fill(dsLPaths256);
                            connection.Close();

                            dataAdapter = null;
                            command = null;
                        }
                    }
                    catch (Exception Ex)
                    {
                        // Errors are logged. dsLPaths256 keeps whatever rows Fill added before the
                        // error.
                        Manager.WriteLog("Error in GetLongPaths256() - " + Ex.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (var connection = new SqlConnection(_ConnString))
                        {
                            var command = new SqlCommand(strSQLLPaths256, connection);

                            connection.Open();

                            var dataAdapter = new SqlDataAdapter();
                            dataAdapter.SelectCommand = command;

                            // Same nine-column fill as the Access branch.
                            dataAdapter.Fill(dsLPaths256);
                            connection.Close();

                            dataAdapter = null;
                            command = null;
                        }
                    }
                    catch (Exception Ex)
                    {
                        // As with the Access branch, the table may be empty or partial after a
                        // logged error.
                        Manager.WriteLog("Error in GetLongPaths256() - " + Ex.Message);
                    }
                }
            }
            catch (Exception Ex)
            {
                // Catches errors raised before either branch runs, such as a null sSetIDs reaching
                // Trim.
                Manager.WriteLog("Error in GetLongPaths256() - " + Ex.Message);
            }
        }

        /// <summary>
        /// Turns a comma-separated ID list into digits, signs and commas only, so the result can be
        /// spliced into an IN clause. Every part that does not parse as a whole number is dropped.
        /// Example: " 12, x,7 ,-3" gives "12,7,-3". A null input, or one with no valid part, gives
        /// "".
        /// </summary>
        private static string SanitizeIdList(string strIDs)
        {
            // A null list gives an empty string instead of throwing, so callers can pass a missing
            // value straight through.
            if (strIDs == null)
            {
                return "";
            }

            ArrayList ids = new ArrayList();
            // Empty parts from doubled or trailing commas fail to parse and are dropped. For
            // example "5,,6," gives "5,6".
            foreach (string strPart in strIDs.Split(','))
            {
                long id;
                // With the invariant culture and NumberStyles.Integer, only an optional sign and
                // surrounding whitespace are accepted. Parts with thousands separators or decimals
                // are skipped, not rounded.
                if (long.TryParse(strPart.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out id))
                {
                    // Re-formatting the parsed value normalizes it. For example "+007" becomes
                    // "7", so the output holds only plain integers.
                    ids.Add(id.ToString(CultureInfo.InvariantCulture));
                }
            }
            // The list only ever holds strings, so the cast to string[] always succeeds.
            return string.Join(",", (string[])ids.ToArray(typeof(string)));
        }
    }
}
