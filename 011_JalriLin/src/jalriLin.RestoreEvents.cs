/*
 * Handles the restore events raised by GarleVikUI and builds the OLE DB reader that lists catalog
 * entries for a restore. When a restore starts, the stored transfer settings are read from
 * Preferences, decrypted and handed to GarleVikUI. When it finishes, marked files may be reset and
 * bRestoreFinished is set. The query method either selects entries whose Delete flag is set, or
 * drops and re-creates a chain of saved Access queries and uses one of them as the body of a final
 * SELECT. That SELECT is filtered by set, name mask, status, date and backup location. The
 * returned reader stays open on the shared oleDB connection for the caller to use.
 */
using System;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Data;
using System.Security.Cryptography;
using System.IO;
using Microsoft.Win32;
using System.Reflection;
using System.Net.NetworkInformation;
using System.Globalization;
using System.Text;
using Restore.UIControls;

namespace JalriLin
{
    public partial class jalriLin : Form
    {
        #region RESTORE EVENT INITIALIZATION

        /// <summary>
        /// Loads the transfer settings from Preferences when a restore starts and passes them to
        /// GarleVikUI. Every row read causes another FTPParameters call, so normally there is
        /// exactly one row. If there are no rows, nothing is passed on. Errors are only logged, and
        /// the restore goes ahead without the settings.
        /// </summary>
        private void GarleVikUI_RestoreStarted(object sender, System.EventArgs e)
        {
            // Each step is logged before it runs, so a failure logged later can be placed after
            // this entry point in the log.
            Manager.WriteLog("CALLING GarleVikUI_RestoreStarted()...");
            string sUser, sPassword, sServerURL, sPort, sAuthentication, sRefPatchFolderPath, sRefFolderPath;            
            string sQryPrefs = "";
            bool bLocalTransfer = false;
            string sLocalPath = "";
            
            // GetLocalBackupPath fills sLocalPath through the ref argument and returns whether
            // local transfer is enabled. Both values are read once here and passed unchanged to
            // every FTPParameters call made in the loops below.
            bLocalTransfer = GetLocalBackupPath(ref sLocalPath, "LocalTransfer");
            // The five columns are read by position, from 0 to 4, in both database branches.
            // Reordering this column list would hand the wrong values to DecryptString and
            // FTPParameters.
            sQryPrefs = "SELECT [FTPLogin], [FTPPassword], [ServerURL], [FTPPort], [Authentication] FROM Preferences";
            Manager.WriteLog("QUERY - " + sQryPrefs);
            // The branch is chosen by Manager.DBType, while the query method further down tests
            // intDBType. Each method follows its own field.
            if (Manager.DBType==Manager.eDataBaseType.MDB)
            {
                try
                {
                    // The using block disposes the OLE DB connection even when ExecuteReader or a
                    // decrypt call throws, before the catch below logs the error.
                    using (OleDbConnection oleDBPrefs = new OleDbConnection(_ConnString))
                    {
                        OleDbCommand oleDBPrefsCmd = new OleDbCommand(sQryPrefs, oleDBPrefs);
                        oleDBPrefs.Open();
                        OleDbDataReader reader = oleDBPrefsCmd.ExecuteReader();
                        while (reader.Read())
                        {
                            // Login, password, server URL and authentication are stored encrypted
                            // and go through GarleVikUI.DecryptString. The port in column 3 is
                            // read as plain text.
                            sUser = GarleVikUI.DecryptString(reader.GetString(0));
                            sPassword = GarleVikUI.DecryptString(reader.GetString(1));
                            sServerURL = GarleVikUI.DecryptString(reader.GetString(2));
                            sPort = reader.GetString(3);
                            sAuthentication = GarleVikUI.DecryptString(reader.GetString(4));
                            // Both reference paths are looked up again for every row, so they
                            // reflect the current settings at the moment each FTPParameters call
                            // is made.
                            sRefPatchFolderPath = getPatchRefPath();
                            sRefFolderPath = getRefPath();
                            GarleVikUI.FTPParameters(sUser, sPassword, sServerURL, sPort, sAuthentication, sRefFolderPath, sRefPatchFolderPath, bLocalTransfer, sLocalPath);
                        }
                        reader.Close();
                        oleDBPrefs.Close();
                        reader = null;
                        oleDBPrefsCmd = null;
                    }
                }
                catch (Exception error)
                {
                    Manager.WriteLog("ERROR in GarleVikUI_RestoreStarted() - " + error.Message);
                }
            }
            else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
            {
                try
                {
                    // In the SQL Server branch, the connection and reader are closed only on the
                    // success path. An exception jumps straight to the catch, which only logs it.
                    SqlConnection sqlDBPrefs = new SqlConnection(_ConnString);
                    SqlCommand sqlDBPrefsCmd = new SqlCommand(sQryPrefs, sqlDBPrefs);
                    sqlDBPrefs.Open();
                    SqlDataReader readerSQL = sqlDBPrefsCmd.ExecuteReader();
                    while (readerSQL.Read())
                    {
                        sUser = GarleVikUI.DecryptString(readerSQL.GetString(0));
                        sPassword = GarleVikUI.DecryptString(readerSQL.GetString(1));
                        sServerURL = GarleVikUI.DecryptString(readerSQL.GetString(2));
                        // As in the Access branch, the port column is taken without decryption.
                        // GetString requires it to be stored as text, or the read throws.
                        sPort = readerSQL.GetString(3);
                        sAuthentication = GarleVikUI.DecryptString(readerSQL.GetString(4));
                        sRefPatchFolderPath = getPatchRefPath();
                        sRefFolderPath = getRefPath();
                        GarleVikUI.FTPParameters(sUser, sPassword, sServerURL, sPort, sAuthentication, sRefFolderPath, sRefPatchFolderPath, bLocalTransfer, sLocalPath);
                    }
                    readerSQL.Close();
                    sqlDBPrefs.Close();
                    readerSQL = null;
                    sqlDBPrefsCmd = null;
                }
                catch (Exception error)
                {
                    Manager.WriteLog("ERROR in GarleVikUI_RestoreStarted() - " + error.Message);
                }
            }   
        }

        private void GarleVikUI_FileRestoreFinished(object sender, FileIDEventArgs e)
        {
            try
            {
                long iFileID = e.FileID;
            }
            catch (Exception error)
            {
                Manager.WriteLog("ERROR in GarleVikUI_FileRestoreFinished() - " + error.Message);
            }
        }

        /// <summary>
        /// Runs once the whole restore has ended. In silent mode it clears the file marks through
        /// ResetMarkedFiles, then records completion in bRestoreFinished.
        /// </summary>
        private void GarleVikUI_RestoreFinished(object sender, System.EventArgs e)
        {
            try
            {
                if (bSilentInterface)
                {
                    // ResetMarkedFiles runs before the flag is set. If it throws, bRestoreFinished
                    // stays unchanged and the error is only logged.
                    ResetMarkedFiles();
                }
                bRestoreFinished = true;
            }
            catch (Exception error)
            {
                Manager.WriteLog("ERROR in GarleVikUI_RestoreFinished() - " + error.Message);
            }            
        }

        #endregion


        #region RESTORE FILE QUERY


        /// <summary>
        /// Returns a reader over catalog rows to restore, or null when the chosen query fails. If
        /// sMask is "-1", it returns rows with Delete = -1 and Status = 2. Otherwise it rebuilds
        /// saved queries on the shared oleDB connection and runs a SELECT against FullCatalog,
        /// FullCatalogLatest or FullCatalogLatestBySet, picked by bLatestOnly and lngSetID. Dates
        /// are written in en-US form between # for Access or quotes for SQL Server. sBackupLocation
        /// "Server", "Local" or "Cloud" tests the 1st, 2nd or 3rd character of BackupLocation for
        /// '1'.
        /// </summary>
        private OleDbDataReader RestoreQuery_b4_SearchUpdate(long lngSetID, Boolean bLatestOnly, String sMask, DateTime dtFrom, DateTime dtTo, Boolean bAllSets, Boolean bAllDate, String sDateSearch, String sBackupLocation)
        {
            Manager.WriteLog("CALLING RestoreQuery()...");
            int iComaPos;
            string sSetQry = null, sMaskQry = null, sFilterQry = null, sExtQry = null;
            string sQueryString = null, sMaskClause = null;
            OleDbCommand cmdRestoreQry = new OleDbCommand();
            OleDbDataReader dbreader = null;
            string subqry = null;
            string sFilterWhere = " WHERE";
            string sQueryName = null, sBodyClause = null;
            string sMaskPadd = null;
            // The en-US culture fixes the month/day/year order of every date written into the SQL
            // text, so the literals do not depend on the machine's regional settings.
            CultureInfo MyCultureInfo = new CultureInfo("en-US");
            
            Manager.WriteLog("If only Most recent Version is Checked or not" + bLatestOnly.ToString());
            //No Selected file type selection with Mark
            if (sMask == "-1")
            {
                // Access stores a true Boolean as -1, so this selects rows whose Delete column is
                // set and whose Status is 2. No set, date, mask or location filter applies in this
                // path.
                try
                {
                   
                    cmdRestoreQry.Connection = oleDB;
                    cmdRestoreQry.CommandText = "SELECT * FROM [FullCatalog] WHERE [Delete]=-1 AND [Status] = 2";
                    Manager.WriteLog("QUERY 1 - " + cmdRestoreQry.CommandText);
                    // oleDB is a shared connection. It is opened only when needed, and it is not
                    // closed here, because the returned reader still reads through it.
                    if (cmdRestoreQry.Connection.State != System.Data.ConnectionState.Open)
                        cmdRestoreQry.Connection.Open();
                    dbreader = cmdRestoreQry.ExecuteReader();
                }
                catch (System.Exception error)
                {
                    Manager.WriteLog("Error in Restore File selection Query :" + error.Message);
                }

            }
            else
            {
                Manager.WriteLog("Inside DeleteQuery Section...................");
                // The same command object is reused for every DDL and SELECT statement below. Each
                // use replaces CommandText and reopens the connection only if it is closed.
                cmdRestoreQry.Connection = oleDB;
                try
                {
                    // The two grouping queries are dropped first. Each is re-created further down,
                    // and qryGetLatestBySet reads FullCatalogBySet, which is dropped and rebuilt
                    // next. Failures here are only logged, so the re-creation still goes ahead.
                    DeleteQuery("qryGetLatestBySet");
                    DeleteQuery("qryGetLatest");
                }
                catch (Exception error)
                {
                    Manager.WriteLog("Error IN DeleteQuery() Module: - " + error.Message);
                }
                try
                {
                    sBodyClause = "FullCatalogBySet";

                    // Each saved query is deleted before its CREATE PROC, so every search
                    // re-creates it with the current filters instead of running into an existing
                    // query of the same name.
                    DeleteQuery(sBodyClause);

                    try
                    {    
                        //CreateLatestSetQuery
                        sSetQry = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File],FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
                        sSetQry += "FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";
                        // Through Jet OLE DB, CREATE PROC stores the SELECT as a saved query. This
                        // first version of FullCatalogBySet joins every catalog row to its set
                        // name, with no set restriction.
                        cmdRestoreQry.CommandText = "CREATE PROC FullCatalogBySet AS " + sSetQry;
                        Manager.WriteLog("QUERY 2 - " + cmdRestoreQry.CommandText);
                        if (cmdRestoreQry.Connection.State != System.Data.ConnectionState.Open)
                            cmdRestoreQry.Connection.Open();
                        cmdRestoreQry.ExecuteNonQuery();
                    }
                    catch (System.Exception error)
                    {
                        Manager.WriteLog("Error - " + error.Message);

                    }
                    try
                    {
                        // For each OrigName, this takes the highest DateStamp and the highest ID,
                        // computed separately. ID is the value later joined back to pick one row
                        // per name.
                        cmdRestoreQry.CommandText = "CREATE PROC qryGetLatestBySet AS " +
                            "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.ID) AS ID " +
                            "From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName;";
                        Manager.WriteLog("QUERY 3 - " + cmdRestoreQry.CommandText);
                        if (cmdRestoreQry.Connection.State != System.Data.ConnectionState.Open)
                            cmdRestoreQry.Connection.Open();
                        cmdRestoreQry.ExecuteNonQuery();
                    }
                    catch (System.Exception error)
                    {
                        Manager.WriteLog("Error - " + error.Message);

                    }

                    //CreateQuery4
                    sQueryName = "CREATE PROC qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID " +
                        "FROM FullCatalog ";
                    // sFilterWhere starts as " WHERE" and becomes " AND" once a condition has been
                    // added, so only the first condition opens the WHERE clause.
                    if (!bAllDate)
                    {
                        if (sDateSearch == "Before Date")
                        {
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                sQueryName = sQueryName + sFilterWhere + " FullCatalog.DateStamp <= #" + dtFrom.ToString(MyCultureInfo) + "# ";
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                sQueryName = sQueryName + sFilterWhere + " FullCatalog.DateStamp <= '" + dtFrom.ToString(MyCultureInfo) + "' ";
                            }

                            sFilterWhere = " AND";
                        }
                        else
                        {
                            if (dtFrom.ToString() != null)
                            {
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    sQueryName = sQueryName + sFilterWhere + " FullCatalog.DateStamp >= #" + dtFrom.ToString(MyCultureInfo) + "# ";
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    sQueryName = sQueryName + sFilterWhere + " FullCatalog.DateStamp >= '" + dtFrom.ToString(MyCultureInfo) + "' ";
                                }

                                sFilterWhere = " AND";
                            }
                            if (sDateSearch == "Between Dates")
                            {
                                if (dtTo.ToString() != null)
                                {
                                    if (intDBType == Manager.eDataBaseType.MDB)
                                    {
                                        sQueryName = sQueryName + sFilterWhere + " FullCatalog.DateStamp <= #" + dtTo.ToString(MyCultureInfo) + "# ";
                                    }
                                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                                    {
                                        sQueryName = sQueryName + sFilterWhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(MyCultureInfo) + "' ";
                                    }
                                }
                            }
                            else if (sDateSearch == "On Date")
                            {
                                // "On Date" turns the single date into a window from dtFrom to
                                // dtFrom plus one day, both ends inclusive. With dtFrom at
                                // midnight, the window runs to the next midnight.
                                dtTo = dtFrom.AddDays(1.0);
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    sQueryName = sQueryName + sFilterWhere + " FullCatalog.DateStamp <= #" + dtTo.ToString(MyCultureInfo) + "# ";
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    sQueryName = sQueryName + sFilterWhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(MyCultureInfo) + "' ";
                                }

                                sFilterWhere = " AND";
                            }
                        }

                    }
                    // The location test is added only for Access, which provides Mid. A value
                    // whose second character is '1' matches "Local", and one whose third character
                    // is '1' matches "Cloud". sFilterWhere still switches to " AND" for any
                    // non-null location.
                    if (sBackupLocation != null)
                    {
                        if (intDBType == Manager.eDataBaseType.MDB)
                        {
                            if (sBackupLocation == "Local")
                            {
                                sQueryName = sQueryName + sFilterWhere + " Mid(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                sQueryName = sQueryName + sFilterWhere + " Mid(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                sQueryName = sQueryName + sFilterWhere + " Mid(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                        }

                        sFilterWhere = " AND";
                    }

                    // GROUP BY has to follow all WHERE conditions, so it is appended only after
                    // the date and location filters.
                    sQueryName = sQueryName + " GROUP BY FullCatalog.OrigName";
                    try
                    {
                        cmdRestoreQry.CommandText = sQueryName;
                        Manager.WriteLog("QUERY 4 - " + cmdRestoreQry.CommandText);
                        if (cmdRestoreQry.Connection.State != System.Data.ConnectionState.Open)
                            cmdRestoreQry.Connection.Open();
                        cmdRestoreQry.ExecuteNonQuery();
                    }
                    catch (System.Exception error)
                    {
                        Manager.WriteLog("Error - " + error.Message);

                    }

                    // Latest-only mode keeps one row per OrigName. The source is FullCatalogLatest
                    // when no set is chosen (lngSetID 0), or FullCatalogLatestBySet for a single
                    // set.
                    if (bLatestOnly)
                    {
                        if (lngSetID == 0)
                        {
                            sBodyClause = "FullCatalogLatest";
                            //CreateLatestAllQuery 
                            DeleteQuery(sBodyClause);

                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                // First() is the Access aggregate that returns a value from the
                                // first row in each group. Because FullCatalog is joined to
                                // qryGetLatest on ID, each group holds only the row with the
                                // highest ID for that name.
                                sSetQry = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
                                sSetQry = sSetQry + "First(FullCatalog.ID) AS ID, First(FullCatalog.SetNameID) AS SetNameID, First(FullCatalog.Extension) AS Extension, ";
                                sSetQry = sSetQry + "First(FullCatalog.File) AS File,First(FullCatalog.Restore) AS Restore,First(FullCatalog.OrigSize) AS OrigSize, First(FullCatalog.Status) AS Status, ";
                                sSetQry = sSetQry + "First(FullCatalog.PrepSize) AS PrepSize, First(FullCatalog.Attributes) AS Attributes, First(FullCatalog.Filename) AS Filename, ";
                                sSetQry = sSetQry + "First(FullCatalog.StoreMethod) AS StoreMethod, First(FullCatalog.StoreName) AS StoreName, ";
                                sSetQry = sSetQry + "First(FullCatalog.LPathID) AS LPathID, First(FullCatalog.SetName) AS SetName, First(FullCatalog.SubFolder) AS SubFolder, First(FullCatalog.FullPFolder) AS FullPFolder, ";
                                sSetQry = sSetQry + "First(FullCatalog.Plugin) AS Plugin, First(FullCatalog.PatchName) AS PatchName, First(FullCatalog.DependentFolder) as DependentFolder, First(FullCatalog.Patch) AS Patch, First(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
                                sSetQry = sSetQry + "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
                            }
                            // The date and location filters are applied again here, to FullCatalog
                            // itself, on top of the same filters already applied inside
                            // qryGetLatest.
                            if (!bAllDate)
                            {
                                if (sDateSearch == "Before Date")
                                {
                                    sSetQry = sSetQry + "AND FullCatalog.DateStamp <= #" + dtFrom.ToString(MyCultureInfo) + "# ";
                                }
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    {
                                        sSetQry = sSetQry + "AND FullCatalog.DateStamp >= #" + dtFrom.ToString(MyCultureInfo) + "# ";
                                    }
                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        {
                                            sSetQry = sSetQry + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(MyCultureInfo) + "# ";
                                        }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1.0);
                                        sSetQry = sSetQry + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(MyCultureInfo) + "# ";
                                    }
                                }

                                if (sBackupLocation != null && intDBType == Manager.eDataBaseType.MDB)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sSetQry = sSetQry + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sSetQry = sSetQry + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sSetQry = sSetQry + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                            }
                            else
                            {
                                if (sBackupLocation != null && intDBType == Manager.eDataBaseType.MDB)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sSetQry = sSetQry + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sSetQry = sSetQry + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sSetQry = sSetQry + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                            }
                            // Newest first: rows are sorted by date, then by ID, both descending.
                            sSetQry = sSetQry + "GROUP BY FullCatalog.OrigName ORDER BY First(FullCatalog.DateStamp) DESC, First(FullCatalog.ID) DESC;";
                            // This DDL is run after the connection check, inside its own try
                            // block. A failure leaves FullCatalogLatest missing or outdated, and
                            // the final SELECT then fails and yields a null reader.
                            cmdRestoreQry.CommandText = "CREATE PROC " + sBodyClause + " AS " + sSetQry;
                            Manager.WriteLog("QUERY 5 - " + cmdRestoreQry.CommandText);
                            if (cmdRestoreQry.Connection.State != System.Data.ConnectionState.Open)
                                cmdRestoreQry.Connection.Open();
                            try
                            {
                                cmdRestoreQry.ExecuteNonQuery();
                            }
                            catch (System.Exception error)
                            {
                                Manager.WriteLog("Error - " + error.Message);
                            }
                        }
                        else
                        {
                            //CreateQuery5
                            sBodyClause = "FullCatalogBySet";
                            DeleteQuery(sBodyClause);
                            sSetQry = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File],FullCatalog.[Restore],FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation " +
                            "FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID;";

                            // The statement is cut at its trailing semicolon so a WHERE clause can
                            // be appended directly after the FROM part.
                            iComaPos = sSetQry.IndexOf(';');
                            if (iComaPos == 0)
                            {
                                iComaPos = sSetQry.Length;
                            }

                            if (sExtQry != null)
                            {
                                sSetQry = sSetQry.Substring(0, iComaPos) + " WHERE FullCatalog.Extension " + sExtQry;
                            }
                            else
                            {
                                // lngSetID is written into the SQL text as a number. For example,
                                // set 5 yields " WHERE FullCatalog.SetNameID = 5 ".
                                sSetQry = sSetQry.Substring(0, iComaPos) + " WHERE FullCatalog.SetNameID = " + lngSetID + " ";
                            }

                            if (!bAllDate)
                            {
                                if (sDateSearch == "Before Date")
                                {
                                    sSetQry = sSetQry + " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(MyCultureInfo) + "# ";
                                }
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    {
                                        sSetQry = sSetQry + " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(MyCultureInfo) + "# ";
                                    }
                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        {
                                            sSetQry = sSetQry + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(MyCultureInfo) + "# ";
                                        }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1.0);
                                        sSetQry = sSetQry + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(MyCultureInfo) + "# ";
                                    }
                                }
                            }
                            if (sBackupLocation != null && intDBType == Manager.eDataBaseType.MDB)
                            {
                                if (sBackupLocation == "Local")
                                {
                                    sSetQry = sSetQry + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                }
                                else if (sBackupLocation == "Cloud")
                                {
                                    sSetQry = sSetQry + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                }
                                else if (sBackupLocation == "Server")
                                {
                                    sSetQry = sSetQry + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                }
                            }
                            cmdRestoreQry.CommandText = "CREATE PROC " + sBodyClause + " AS " + sSetQry;
                            Manager.WriteLog("QUERY 6 - " + cmdRestoreQry.CommandText);
                            if (cmdRestoreQry.Connection.State != System.Data.ConnectionState.Open)
                                cmdRestoreQry.Connection.Open();
                            try
                            {
                                cmdRestoreQry.ExecuteNonQuery();
                            }
                            catch (System.Exception error)
                            {
                                Manager.WriteLog("Error - " + error.Message);
                            }

                            // FullCatalogLatestBySet joins the set-restricted FullCatalogBySet to
                            // qryGetLatestBySet on ID. This gives one row per OrigName within the
                            // set, limited to Status 2.
                            sBodyClause = "FullCatalogLatestBySet";

                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                sSetQry = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
                                sSetQry = sSetQry + "First(FullCatalogBySet.ID) AS ID, First(FullCatalogBySet.SetNameID) AS SetNameID, ";
                                sSetQry = sSetQry + "First(FullCatalogBySet.Extension) AS Extension, First(FullCatalogBySet.OrigSize) AS OrigSize, First(FullCatalogBySet.File) AS File, ";
                                sSetQry = sSetQry + "First(FullCatalogBySet.PrepSize) AS PrepSize,First(FullCatalogBySet.Restore) AS Restore, First(FullCatalogBySet.Status) AS Status, ";
                                sSetQry = sSetQry + "First(FullCatalogBySet.Attributes) AS Attributes, First(FullCatalogBySet.Filename) AS Filename, ";
                                sSetQry = sSetQry + "First(FullCatalogBySet.StoreMethod) AS StoreMethod, First(FullCatalogBySet.StoreName) AS StoreName, ";
                                sSetQry = sSetQry + "First(FullCatalogBySet.LPathID) AS LPathID, First(FullCatalogBySet.SetName) AS SetName, First(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
                                sSetQry = sSetQry + "First(FullCatalogBySet.Plugin) AS Plugin, First(FullCatalogBySet.PatchName) AS PatchName, First(FullCatalogBySet.DependentFolder) as DependentFolder, First(FullCatalogBySet.Patch) AS Patch, First(FullCatalogBySet.SubFolder) AS SubFolder, First(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
                                sSetQry = sSetQry + "From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";
                            }
                            // This ORDER BY sorts by date only. The all-sets query above also
                            // breaks ties by ID.
                            sSetQry = sSetQry + "GROUP BY FullCatalogBySet.OrigName ORDER BY First(FullCatalogBySet.DateStamp) DESC;";
                            DeleteQuery(sBodyClause);
                            cmdRestoreQry.CommandText = "CREATE PROC " + sBodyClause + " AS " + sSetQry;
                            Manager.WriteLog("QUERY 7 - " + cmdRestoreQry.CommandText);
                            if (cmdRestoreQry.Connection.State != System.Data.ConnectionState.Open)
                                cmdRestoreQry.Connection.Open();
                            try
                            {
                                cmdRestoreQry.ExecuteNonQuery();
                            }
                            catch (System.Exception error)
                            {
                                Manager.WriteLog("Error - " + error.Message);
                            }
                            sBodyClause = "FullCatalogLatestBySet";
                        }
                    }
                    else
                    {
                        // Without latest-only mode, the final SELECT reads FullCatalog directly.
                        // Date and location conditions go into subqry and are appended after the
                        // status filter, instead of being stored in a saved query.
                        sBodyClause = "FullCatalog";
                        // SQL Server date literals use quotes, while Access uses #. For example,
                        // "Before Date" produces " AND FullCatalog.DateStamp <= #<date>#" for
                        // Access.
                        string sDateDelim = (intDBType == Manager.eDataBaseType.MSSQL) ? "'" : "#";

                        if (!bAllDate)
                        {
                            if (sDateSearch == "Before Date")
                            {
                                // subqry starts with " AND" because it is always appended after
                                // the Status condition in the final query.
                                subqry = " AND FullCatalog.DateStamp <= " + sDateDelim + dtFrom.ToString(MyCultureInfo) + sDateDelim + " ";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    subqry = " AND FullCatalog.DateStamp >= " + sDateDelim + dtFrom.ToString(MyCultureInfo) + sDateDelim + " ";
                                }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        subqry = subqry + " AND FullCatalog.DateStamp <= " + sDateDelim + dtTo.ToString(MyCultureInfo) + sDateDelim + " ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    dtTo = dtFrom.AddDays(1.0);
                                    subqry = subqry + " AND FullCatalog.DateStamp <= " + sDateDelim + dtTo.ToString(MyCultureInfo) + sDateDelim + " ";
                                }
                            }
                        }
                        if (sBackupLocation != null)
                        {
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                if (sBackupLocation == "Local")
                                {
                                    subqry = subqry + " And Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                }
                                else if (sBackupLocation == "Cloud")
                                {
                                    subqry = subqry + " And Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                }
                                else if (sBackupLocation == "Server")
                                {
                                    subqry = subqry + " And Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                }
                            }

                            sFilterWhere = " AND";
                        }

                    }



                    // Main Query
                    if (lngSetID != 0)
                        sSetQry = "(" + sBodyClause + ".SetNameID = " + lngSetID + ")";
                    else
                        sSetQry = null;

                    if (sExtQry != null)
                        sExtQry = "(" + sBodyClause + ".Extension " + sExtQry + ")";

                    // The mask is a semicolon-separated list. Each entry becomes a substring match
                    // on OrigName, and the entries are joined with OR.
                    foreach (string i in sMask.Split(';'))
                    {
                        sMaskQry = i;
                        // Single quotes are doubled so a name such as o'neil stays inside the SQL
                        // string literal as o''neil.
                        sMaskQry = sMaskQry.Replace("'", "''");
                        // Ingore *.* and empty strings in the mask. This will be the same as selecting all records in restore. 
                        if (sMaskQry != "" && sMaskQry != "*.*" && sMaskQry != "*")
                        {
                            // Asterisks are removed, and the rest is matched anywhere in the name.
                            // For example, "*.doc;report" gives "((FullCatalog.OrigName Like
                            // '%.doc%') OR (FullCatalog.OrigName Like '%report%'))".
                            if (sMaskQry.IndexOf('*') >= 0)
                            {
                                //Remove '*' if it is there in the mask since we use 'Your Column' Like '%YourData%' 

                                sMaskPadd = sMaskQry.Replace("*", "");
                                if (sMaskClause != null)
                                    sMaskClause = sMaskClause + " OR ";
                                sMaskClause = sMaskClause + "(" + sBodyClause + ".OrigName Like '%" + sMaskPadd + "%')";
                            }
                            else
                            {
                                if (sMaskClause != null)
                                    sMaskClause = sMaskClause + " OR ";
                                sMaskClause = sMaskClause + "(" + sBodyClause + ".OrigName Like '%" + sMaskQry + "%')";
                            }
                        }
                    }

                    if (sMaskClause != null)
                        sMaskClause = "(" + sMaskClause + ")";

                    // Status 2 is required in every path, matching the Status = 2 filter used by
                    // the marked-file query and the latest-only saved queries.
                    sFilterQry = "(" + sBodyClause + ".Status = 2) ";

                    if (lngSetID == 0)
                    {
                        sQueryString = "SELECT " + sBodyClause + ".* from " + sBodyClause;
                        // This test applies to the whole mask string. A mask of "", "*.*" or "*"
                        // leaves out the name condition and keeps only the status filter.
                        if (sMask == "" || sMask == "*.*" || sMask == "*")
                        {
                            sQueryString = sQueryString + " WHERE " + sFilterQry;
                        }
                        else
                        {
                            sQueryString = sQueryString + " WHERE (" + sMaskClause + " AND " + sFilterQry + ")";
                        }
                        if (subqry != null)
                            sQueryString = sQueryString + subqry;
                    }
                    else
                    {
                        // With a set chosen, the conditions are joined with AND inside a single
                        // pair of parentheses, for example "WHERE ((FullCatalog.SetNameID = 5) AND
                        // (mask) AND (FullCatalog.Status = 2) ) ".
                        sQueryString = "SELECT " + sBodyClause + ".* from " + sBodyClause + " WHERE (";
                        if (sSetQry != null)
                            sQueryString = sQueryString + sSetQry;

                        if (sExtQry != null)
                            sQueryString = sQueryString + " AND " + sExtQry;

                        if (sMaskClause != null)
                            sQueryString = sQueryString + " AND " + sMaskClause;

                        sQueryString = sQueryString + " AND " + sFilterQry;
                        if (subqry != null)
                            sQueryString = sQueryString + subqry;

                        sQueryString = sQueryString + ") ";
                    }

                    cmdRestoreQry.CommandText = sQueryString;
                    Manager.WriteLog("QUERY 8 - " + cmdRestoreQry.CommandText);
                    if (cmdRestoreQry.Connection.State != System.Data.ConnectionState.Open)
                        cmdRestoreQry.Connection.Open();

                    try
                    {
                        // A failing SELECT sets dbreader to null instead of throwing, so callers
                        // must check the result for null before reading.
                        dbreader = cmdRestoreQry.ExecuteReader();
                    }
                    catch (System.Exception error)
                    {
                        dbreader = null;
                        Manager.WriteLog("Error - " + error.Message);
                    }

                }
                catch (System.Exception error)
                {
                    Manager.WriteLog("Error in RestoreQuery() - " + error.Message);
                }



            }




            // The reader is returned open. Closing it, and the shared oleDB connection it depends
            // on, is left to the caller.
            return dbreader;

        }




        #endregion

    }

}
