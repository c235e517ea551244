/*
 * Builds the SQL Server queries behind the restore file list, and sets up and guards closing of
 * the restore form. RestoreQuery_SQL either reads relink rows directly or rebuilds a chain of
 * named views and then runs a final SELECT over whichever view or table sBase ends up naming. The
 * views are FullCatalogBySet, qryGetLatestBySet and qryGetLatest, plus FullCatalogLatest or
 * FullCatalogLatestBySet for latest-only searches. They are database objects that persist between
 * calls, so each run deletes and recreates them before the final SELECT reads them.
 * InitializeComponent and InitializeControls create the RestoreUIControl held in GarleVikUI and
 * wire its events to this form's handlers, while FormClosing asks for confirmation before the form
 * may close.
 */
using System;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Globalization;

namespace CalbeZo
{
    public partial class calbeZo : System.Windows.Forms.Form
    {
        /// <summary>
        /// Returns an open SqlDataReader over catalog rows with Status 2, or null when the step
        /// that creates the reader fails. An sMask of "-1" returns relink rows and ignores every
        /// other argument. Any other mask builds views filtered by date (bAllDate, sDateSearch,
        /// dtFrom, dtTo) and backup location, then filters by set, mask and status. bLatestOnly
        /// switches the source to a view holding one grouped row per OrigName and [Restore]. Each
        /// failure is logged and swallowed rather than thrown.
        /// </summary>
        private SqlDataReader RestoreQuery_SQL(long lngSetID, Boolean bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, Boolean bAllSets, Boolean bAllDate, string sDateSearch, string sBackupLocation) 
        {
            Restore.UIControls.Manager.WriteLog("CALLING RestoreQuery_SQL()...");
            int iSemicolon;
            string sSQL = null;
            string sExt = null;
            string sSetQuery = null;
            string sExtQuery = null;
            string sStatusQuery = null;
            string sMaskQuery = null;
            string sBase = null;
            string sDateQuery = null;
            string sDateWhere = " WHERE";
            string sMaskPart = null;
            string sMaskPiece = null;
            // en-US fixes how dates are written into the SQL literals.
            // DateTime.ToString(IFormatProvider) uses the general "G" pattern for that culture:
            // month/day/year with a 12-hour time and AM/PM, whatever the machine's own culture is.
            CultureInfo Culture = new System.Globalization.CultureInfo("en-US");
            SqlDataReader objSQLdr = null;
            SqlCommand objSQLcmd;
            SqlConnection _SQLconn;

            // "-1" is a sentinel mask: it skips all view building and returns rows already marked
            // for restore ([Restore] = 1) with status 2.
            if (sMask == "-1")
            {
                // Get Relink data
                sSQL = "SELECT * FROM FullCatalog WHERE [Restore] = 1 AND [Status] = 2";
                Restore.UIControls.Manager.WriteLog("QUERY 1 - " + sSQL);
                try
                {
                    // The reader returned here keeps its connection open, and closing the reader
                    // also closes that connection.
                    _SQLconn = new SqlConnection(_ConnString);
                    objSQLcmd = new SqlCommand(sSQL, _SQLconn);
                    _SQLconn.Open();
                    objSQLdr = objSQLcmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);
                    return objSQLdr;
                }
                catch (Exception ex)
                {
                    // On failure control falls through to the final return, so the caller gets
                    // null.
                    Restore.UIControls.Manager.WriteLog("Error in QUERY 1 - " + ex.Message);
                }
            }
            else
            {
                // Do a standard restore query
                // First delete any existing sql views
                try
                {
                    // Dropped first so that the CREATE VIEW statements below don't fail on a name
                    // that already exists; exceptions here, such as a view not existing yet, are
                    // ignored.
                    DeleteQuery("qryGetLatestBySet");
                    DeleteQuery("qryGetLatest");
                }
                catch (Exception ex)
                {
                }
                // Start by creating a view to hold the filtered results
                try
                {
                    //1) Build baseline query
                    sBase = "FullCatalogBySet";
                    //Delete any temporary query previously created
                    DeleteQuery(sBase);

                    // ************ Create first view
                    try
                    {
                        // FullCatalogBySet joins every catalog row to its set so that SetName is
                        // available. This version has no filter; it is deleted and rebuilt with a
                        // set filter further down when bLatestOnly is set and lngSetID is nonzero.
                        sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, " +
                        "FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, " +
                        "FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, " + 
                        "SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, " +
                        "FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
                        sSQL = sSQL + "FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";

                        Restore.UIControls.Manager.WriteLog("QUERY 2 - CREATE VIEW  " + sBase + " AS " + sSQL);
                        // Each view statement gets its own connection in a using block, so the
                        // connection is disposed even when ExecuteNonQuery throws into the catch
                        // below.
                        using (_SQLconn = new SqlConnection (_ConnString))
                        {
                            objSQLcmd = new SqlCommand("CREATE VIEW  " + sBase + " AS " + sSQL, _SQLconn);
                            _SQLconn.Open();
                            objSQLcmd.ExecuteNonQuery();
                            _SQLconn.Close();
                            objSQLcmd = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        // A failed view creation is only logged; the following steps still run and
                        // may read a stale or missing view.
                        Restore.UIControls.Manager.WriteLog("Error in QUERY 2 - " + ex.Message);
                    }

                    // ************ Create second view
                    try
                    {
                        // qryGetLatestBySet keeps, for each OrigName, the newest DateStamp and the
                        // highest ID in FullCatalogBySet. The two maxima are taken independently,
                        // so they need not come from the same row.
                        sSQL = "CREATE VIEW qryGetLatestBySet AS SELECT " +
                        "FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] " +
                        "From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";
                        Restore.UIControls.Manager.WriteLog("QUERY 3 - " + sSQL);
                        using (_SQLconn = new SqlConnection(_ConnString))
                        {
                            objSQLcmd = new SqlCommand(sSQL, _SQLconn);
                            _SQLconn.Open();
                            objSQLcmd.ExecuteNonQuery();
                            _SQLconn.Close();
                            objSQLcmd = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in QUERY 3 - " + ex.Message);
                    }

                    // ************ Create third view
                    try
                    {
                        // Create view for all files
                        sSQL = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";

                        // standard date criteria
                        if (!bAllDate)
                        {
                            // sDateWhere starts as " WHERE" and becomes " AND" after the first
                            // condition, so whichever condition is appended first opens the WHERE
                            // clause. Before Date keeps rows with DateStamp at or before dtFrom.
                            if (sDateSearch == "Before Date")
                            {
                                sSQL = sSQL + sDateWhere + " FullCatalog.DateStamp <= '" + dtFrom.ToString(Culture) + "' ";
                                sDateWhere = " AND";
                            }
                            else
                            {
                                // Apply there is a lower limit on the date
                                if (dtFrom.ToString() != null)
                                {
                                    // DateTime.ToString never returns null, so every search other
                                    // than Before Date reaches this line. An unrecognised
                                    // sDateSearch value therefore still gets the lower bound at
                                    // dtFrom.
                                    sSQL = sSQL + sDateWhere + " FullCatalog.DateStamp >= '" + dtFrom.ToString(Culture) + "' ";
                                    sDateWhere = " AND";
                                }

                                // Apply there is a upper limit on the date
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        // Between Dates adds an inclusive upper bound at dtTo;
                                        // sDateWhere is already " AND" from the lower bound.
                                        sSQL = sSQL + sDateWhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(Culture) + "' ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    // On Date ignores the dtTo argument and uses dtFrom plus one
                                    // day. With dtFrom at midnight the window covers that whole
                                    // day, and also the instant of the next midnight, because both
                                    // bounds are inclusive.
                                    dtTo = dtFrom.AddDays(1);
                                    sSQL = sSQL + sDateWhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(Culture) + "' ";
                                    sDateWhere = " AND";
                                }
                            }
                        }
                       
                        // Set criteria to filter on backup location
                        if (sBackupLocation != null)
                        {
                            // BackupLocation is read as a string of flag characters: character 1
                            // marks Server, 2 Local and 3 Cloud, and a row matches when that
                            // character is '1'. For example, a value "011" matches Local and Cloud
                            // but not Server.
                            if (sBackupLocation == "Local")
                            {
                                sSQL = sSQL + sDateWhere + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                sSQL = sSQL + sDateWhere + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                sSQL = sSQL + sDateWhere + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                            sDateWhere = " AND";
                        }

                        // Grouping by OrigName leaves one row per file name, so this view holds
                        // the newest matching DateStamp and the highest matching ID for each name
                        // after the date and location filters.
                        sSQL = sSQL + " GROUP BY FullCatalog.OrigName";

                        Restore.UIControls.Manager.WriteLog("QUERY 4 - " + sSQL);
                        // A separate connection variable is used here, but as in the other view
                        // steps the connection is opened for one statement and disposed by the
                        // using block.
                        using (var _SQLconn4 = new SqlConnection(_ConnString))
                        {
                            var objSQLcmd4 = new SqlCommand(sSQL, _SQLconn4);
                            _SQLconn4.Open();
                            objSQLcmd4.ExecuteNonQuery();
                            _SQLconn4.Close();
                            objSQLcmd4 = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in QUERY 4 - " + ex.Message);
                    }



                    // ************ Create fourth view
                    // Create view to filter files
                    if (bLatestOnly)
                    {
                        Restore.UIControls.Manager.WriteLog("Loading Most Recent files...");
                        // Do latest query by set

                        if (lngSetID == 0)
                        {
                            // A set ID of 0 means no set filter, so the latest view is built from
                            // FullCatalog through qryGetLatest instead of from a per-set view.
                            Restore.UIControls.Manager.WriteLog("Filter by SetID - " + lngSetID);
                            try
                            {
                                // Delete any previously used result tables
                                sBase = "FullCatalogLatest";
                                // The delete runs before CREATE VIEW because a FullCatalogLatest
                                // view left by an earlier call would make the create fail.
                                DeleteQuery(sBase);

                                // The inner join on qryGetLatest.ID limits rows to the IDs that
                                // qryGetLatest picked per OrigName. Because the view then groups
                                // by OrigName and [Restore], every other column must be
                                // aggregated, which is why Min and Max wrap them.
                                sSQL = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
                                sSQL = sSQL + "Max(FullCatalog.ID) AS ID, Min(FullCatalog.SetNameID) AS SetNameID, Min(FullCatalog.Extension) AS Extension, ";
                                sSQL = sSQL + "Min(FullCatalog.[File]) AS [File], FullCatalog.[Restore] AS [Restore], Min(FullCatalog.OrigSize) AS OrigSize, Min(FullCatalog.Status) AS Status, ";
                                sSQL = sSQL + "Min(FullCatalog.PrepSize) AS PrepSize, Min(FullCatalog.Attributes) AS Attributes, Min(FullCatalog.Filename) AS Filename, ";
                                sSQL = sSQL + "Min(FullCatalog.StoreMethod) AS StoreMethod, Min(FullCatalog.StoreName) AS StoreName, ";
                                sSQL = sSQL + "Min(FullCatalog.LPathID) AS LPathID, Min(FullCatalog.SetName) AS SetName, Min(FullCatalog.SubFolder) AS SubFolder, Min(FullCatalog.FullPFolder) AS FullPFolder, ";
                                sSQL = sSQL + "Min(FullCatalog.Plugin) AS Plugin, Min(FullCatalog.PatchName) AS PatchName, Min(FullCatalog.DependentFolder) as DependentFolder, Min(FullCatalog.Patch) AS Patch, Min(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
                                // Status = 2 opens the WHERE clause here, so every later condition
                                // is written with a leading "AND" instead of going through
                                // sDateWhere.
                                sSQL = sSQL + "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
                                // Add date criteria
                                // standard date criteria
                                if (!bAllDate)
                                {
                                    // These date and location conditions repeat the ones already
                                    // in qryGetLatest. They are applied both when qryGetLatest
                                    // picks the latest ID and to the rows of this view.
                                    if (sDateSearch == "Before Date")
                                    {
                                        sSQL = sSQL + "AND FullCatalog.DateStamp <= '" + dtFrom.ToString(Culture) + "' ";
                                    }
                                    else
                                    {
                                        // Apply there is a lower limit on the date
                                        if (dtFrom.ToString() != null)
                                        {
                                            sSQL = sSQL + "AND FullCatalog.DateStamp >= '" + dtFrom.ToString(Culture) + "' ";
                                        }

                                        // Apply there is a upper limit on the date
                                        if (sDateSearch == "Between Dates")
                                        {
                                            if (dtTo.ToString() != null)
                                            {
                                                sSQL = sSQL + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(Culture) + "' ";
                                            }
                                        }
                                        else if (sDateSearch == "On Date")
                                        {
                                            // As in qryGetLatest, On Date replaces dtTo with
                                            // dtFrom plus one day.
                                            dtTo = dtFrom.AddDays(1);
                                            sSQL = sSQL + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(Culture) + "' ";
                                        }
                                    }
                                    // Set criteria to filter on backup location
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
                                else
                                {
                                    // Must check here that there is a backup location filter at least
                                    if (sBackupLocation != null)
                                    {
                                        // With all dates allowed, only the location filter is
                                        // needed; the date branch above carries its own copy of
                                        // the same location conditions.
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

                                // [Restore] is grouped instead of wrapped in Min, so it appears in
                                // the view with its own value rather than an aggregate.
                                sSQL = sSQL + "GROUP BY FullCatalog.OrigName, FullCatalog.[Restore]";

                                Restore.UIControls.Manager.WriteLog("QUERY 5 - CREATE VIEW " + sBase + " AS " + sSQL);
                                using (_SQLconn = new SqlConnection(_ConnString))
                                {
                                    // The CREATE VIEW prefix is added here because sSQL holds only
                                    // the SELECT part.
                                    objSQLcmd = new SqlCommand("CREATE VIEW " + sBase + " AS " + sSQL, _SQLconn);
                                    _SQLconn.Open();
                                    objSQLcmd.ExecuteNonQuery();
                                    _SQLconn.Close();
                                    objSQLcmd = null;
                                }
                            }
                            catch (Exception ex)
                            {
                                Restore.UIControls.Manager.WriteLog("Error in QUERY 5 - " + ex.Message);
                            }
                        }
                        else
                        {
                            // Build this query to handle neither queries with SetNames or Extensions only criteria
                            // Build query that will be used to filter latest - DOES NOT APPLY TO BLANK QUERIES
                            sBase = "FullCatalogBySet";
                            //Delete any temporary query previously created
                            DeleteQuery(sBase);
                            // Rebuilds FullCatalogBySet with the same columns as the first view
                            // but restricted to one set. The earlier unfiltered view was just
                            // deleted, so qryGetLatestBySet, which reads FullCatalogBySet, sees
                            // the filtered version from now on.
                            sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, " +
                            "FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, " +
                            "FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, " + 
                            "FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, " +
                            "FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation " +
                                "FROM SetNames INNER JOIN FullCatalog ON " +
                                "SetNames.ID = FullCatalog.SetNameID;";

                            // The trailing ';' is located so the statement can be cut just before
                            // it and a WHERE clause appended. Since ';' is the last character,
                            // Substring drops only the semicolon.
                            iSemicolon = sSQL.IndexOf(';');
                            if (iSemicolon == 0)
                            {
                                // no where clause
                                iSemicolon = sSQL.Length;
                            }
                            if (sExt != null)
                            {
                                sSQL = sSQL.Substring(0, iSemicolon) + " WHERE FullCatalog.Extension " + sExt;
                            }
                            else
                            {
                                // Restricts the view to the requested set; for example, lngSetID 7
                                // gives "WHERE FullCatalog.SetNameID = 7".
                                sSQL = sSQL.Substring(0, iSemicolon) + " WHERE FullCatalog.SetNameID = " + lngSetID;
                            }

                            // Add the date query - choose the table where the dates are stored
                            if (!bAllDate)
                            {
                                // Each date condition here starts with " AND" because the set
                                // filter has already opened the WHERE clause.
                                if (sDateSearch == "Before Date")
                                {
                                    sSQL = sSQL + " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(Culture) + "' ";
                                }
                                else
                                {
                                    // Apply there is a lower limit on the date
                                    if (dtFrom.ToString() != null)
                                    {
                                        sSQL = sSQL + " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(Culture) + "' ";
                                    }

                                    // Apply there is a upper limit on the date
                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        {
                                            sSQL = sSQL + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(Culture) + "' ";
                                        }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1);
                                        sSQL = sSQL + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(Culture) + "' ";
                                    }
                                }
                            }

                            // Set criteria to filter on backup location
                            if (sBackupLocation != null)
                            {
                                // Only this branch checks intDBType. For MDB it writes Access's
                                // Mid function and for MSSQL it writes T-SQL's Substring, with the
                                // same character positions. Any other database type gets no
                                // location condition.
                                if (intDBType == Restore.UIControls.Manager.eDataBaseType.MDB)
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
                                else if (intDBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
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

                            // Create view to filter criteria
                            try
                            {
                                Restore.UIControls.Manager.WriteLog("QUERY 6 - CREATE VIEW " + sBase + " AS " + sSQL);
                                using (_SQLconn = new SqlConnection(_ConnString))
                                {
                                    objSQLcmd = new SqlCommand("CREATE VIEW " + sBase + " AS " + sSQL, _SQLconn);
                                    _SQLconn.Open();
                                    objSQLcmd.ExecuteNonQuery();
                                    _SQLconn.Close();
                                    objSQLcmd = null;
                                }
                            }
                            catch (Exception ex)
                            {
                                // As with the other views, a failure here is logged and the next
                                // view is still attempted.
                                Restore.UIControls.Manager.WriteLog("Error in QUERY 6 - " + ex.Message);
                            }

                            // Add the latest query to filter latest
                            sBase = "FullCatalogLatestBySet";
                            // Deleted before it is recreated, for the same reason as the other
                            // views.
                            DeleteQuery(sBase);
                            // FullCatalogLatestBySet collapses the set-filtered status-2 rows to
                            // one per OrigName and [Restore], taking the newest DateStamp and the
                            // highest ID. The other columns come from Min, so each holds the
                            // smallest value among that name's rows, and they may come from
                            // different rows.
                            sSQL = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.ID) AS ID, " +
                            "Min(FullCatalogBySet.SetNameID) AS SetNameID, Min(FullCatalogBySet.Extension) AS Extension, Min(FullCatalogBySet.OrigSize) AS OrigSize, " +
                            "Min(FullCatalogBySet.[File]) AS [File], Min(FullCatalogBySet.PrepSize) AS PrepSize, FullCatalogBySet.[Restore] AS [Restore], " +
                            "Min(FullCatalogBySet.Status) AS Status, Min(FullCatalogBySet.Attributes) AS Attributes, Min(FullCatalogBySet.Filename) AS Filename, " +
                            "Min(FullCatalogBySet.StoreMethod) AS StoreMethod, Min(FullCatalogBySet.StoreName) AS StoreName, Min(FullCatalogBySet.LPathID) AS LPathID, " +
                            "Min(FullCatalogBySet.SetName) AS SetName, Min(FullCatalogBySet.FullPFolder) AS FullPFolder, " +
                            "Min(FullCatalogBySet.Plugin) AS Plugin, Min(FullCatalogBySet.PatchName) AS PatchName, Min(FullCatalogBySet.DependentFolder) AS DependentFolder, Min(FullCatalogBySet.Patch) AS Patch, Min(FullCatalogBySet.SubFolder) AS SubFolder, Min(FullCatalogBySet.EncryptMethod) AS EncryptMethod " +
                            "From FullCatalogBySet WHERE FullCatalogBySet.Status = 2 " +
                            "GROUP BY FullCatalogBySet.OrigName, FullCatalogBySet.[Restore]";

                            try
                            {
                                Restore.UIControls.Manager.WriteLog("QUERY 7 - CREATE VIEW " + sBase + " AS " + sSQL);
                                using (_SQLconn = new SqlConnection(_ConnString))
                                {
                                    objSQLcmd = new SqlCommand("CREATE VIEW " + sBase + " AS " + sSQL, _SQLconn);
                                    _SQLconn.Open();
                                    objSQLcmd.ExecuteNonQuery();
                                    _SQLconn.Close();
                                    objSQLcmd = null;
                                }
                            }
                            catch (Exception ex)
                            {
                                Restore.UIControls.Manager.WriteLog("Error in QUERY 7 - " + ex.Message);
                            }
                        }
                    }
                    else
                    {
                        //* create query with all files ignoring latest condition
                        sBase = "FullCatalog";

                        // standard date criteria
                        if (!bAllDate)
                        {
                            // Without bLatestOnly the final query reads FullCatalog directly. Date
                            // and location conditions are therefore gathered in sDateQuery and
                            // appended to the final WHERE clause instead of going into a view.
                            if (sDateSearch == "Before Date")
                            {
                                sDateQuery = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(Culture) + "' ";
                            }
                            else
                            {
                                // Apply there is a lower limit on the date
                                if (dtFrom.ToString() != null)
                                {
                                    // Assigned rather than appended, because sDateQuery is still
                                    // null at this point; the later pieces concatenate onto it.
                                    sDateQuery = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(Culture) + "' ";
                                }
                                // Apply there is a upper limit on the date
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        sDateQuery = sDateQuery + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(Culture) + "' ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    dtTo = dtFrom.AddDays(1);
                                    sDateQuery = sDateQuery + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(Culture) + "' ";
                                }
                            }
                        }
                        // Set criteria to filter on backup location
                        if (sBackupLocation != null)
                        {
                            if (sBackupLocation == "Local")
                            {
                                // Location conditions also go into sDateQuery. Concatenating onto
                                // null in C# yields just the appended text, so this works even
                                // when no date condition was added.
                                sDateQuery = sDateQuery + " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                sDateQuery = sDateQuery + " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                sDateQuery = sDateQuery + " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                            sDateWhere = " AND";
                        }
                    }

                    // Set criteria clauses for each query segment
                    if (lngSetID != 0)
                    {
                        // Qualified with sBase, which by now names FullCatalog, FullCatalogLatest
                        // or FullCatalogLatestBySet depending on the branch taken above.
                        sSetQuery = "(" + sBase + ".SetNameID = " + lngSetID + ")";
                    }
                    else
                    {
                        sSetQuery = null;
                    }

                    if (sExt != null)
                    {
                        sExtQuery = "(" + sBase + ".Extension " + sExt + ")";
                    }

                    // Build the file name mask criteria
                    foreach (string sPiece in sMask.Split(';'))
                    {
                        // Each ';'-separated piece becomes a LIKE '%...%' substring test on
                        // OrigName, and the tests are joined with OR. Single quotes are doubled so
                        // they stay inside the SQL literal. Empty, "*.*" and "*" pieces add
                        // nothing. For example, "*.doc;it's" gives (X.OrigName Like '%.doc%') OR
                        // (X.OrigName Like '%it''s%').
                        sMaskPiece = sPiece;
                        sMaskPiece = sMaskPiece.Replace("'", "''");
                        if (sMaskPiece != "" && sMaskPiece != "*.*" && sMaskPiece != "*")
                        {
                            if (sMaskPiece.IndexOf('*') >= 0)
                            {
                                // Every '*' is removed rather than translated. So "a*b" becomes
                                // '%ab%' and matches names containing "ab", not "a" followed later
                                // by "b".
                                sMaskPart = sMaskPiece.Replace("*", "");
                                if (sMaskQuery != null)
                                {
                                    sMaskQuery += " OR ";
                                }
                                sMaskQuery = sMaskQuery + "(" + sBase + ".OrigName Like '%" + sMaskPart + "%')";
                            }
                            else
                            {
                                if (sMaskQuery != null)
                                {
                                    sMaskQuery += " OR ";
                                }
                                sMaskQuery = sMaskQuery + "(" + sBase + ".OrigName Like '%" + sMaskPiece + "%')";
                            }
                        }
                    }

                    if (sMaskQuery != null)
                    {
                        // Wrapped in parentheses so the OR chain is evaluated before the AND with
                        // the status and set conditions.
                        sMaskQuery = "(" + sMaskQuery + ")";
                    }

                    // Status 2 is required in every final query, as it is in the relink branch and
                    // in the latest views.
                    sStatusQuery = "(" + sBase + ".Status = 2) ";

                    // Build query
                    // Baseline query
                    if (lngSetID == 0)
                    {
                        // Without a set ID, only the mask and status conditions are used, followed
                        // by any sDateQuery. The check compares the whole sMask string, so a mask
                        // of "", "*.*" or "*" leaves out the mask condition entirely.
                        sSQL = "SELECT " + sBase + ".* from " + sBase;
                        if (sMask == "" || sMask == "*.*" || sMask == "*")
                        {
                            // Only add the status query, no mask
                            sSQL = sSQL + " WHERE " + sStatusQuery;
                        }
                        else
                        {
                            sSQL = sSQL + " WHERE (" + sMaskQuery + " AND " + sStatusQuery + ")";
                        }

                        if (sDateQuery != null)
                        {
                            // sDateQuery is non-null only when bLatestOnly is false; in the latest
                            // branches the date filter already lives in the views.
                            sSQL = sSQL + sDateQuery;
                        }
                    }
                    else
                    {
                        // With a set ID, all conditions sit inside one parenthesised group that
                        // starts with the set filter, so each later piece joins with " AND". For
                        // set 7 and mask "*.txt" on FullCatalog with no dates, this yields "SELECT
                        // FullCatalog.* from FullCatalog WHERE ((FullCatalog.SetNameID = 7) AND
                        // ((FullCatalog.OrigName Like '%.txt%')) AND (FullCatalog.Status = 2) )
                        // ORDER BY FullCatalog.OrigName".
                        sSQL = "SELECT " + sBase + ".* from " + sBase + " WHERE (";

                        if (sSetQuery != null)
                        {
                            sSQL = sSQL + sSetQuery;
                        }

                        if (sExtQuery != null)
                        {
                            sSQL = sSQL + " AND " + sExtQuery;
                        }

                        if (sMaskQuery != null)
                        {
                            sSQL = sSQL + " AND " + sMaskQuery;
                        }

                        sSQL = sSQL + " AND " + sStatusQuery;

                        if (sDateQuery != null)
                        {
                            sSQL += sDateQuery;
                        }
                        sSQL += ") ";
                    }

                    try
                    {
                        // Rows are returned sorted by file name within whichever source sBase
                        // names.
                        sSQL = sSQL + " ORDER BY " + sBase + ".OrigName ";
                        Restore.UIControls.Manager.WriteLog("QUERY 8 - " + sSQL);

                        _SQLconn = new SqlConnection(_ConnString);
                        objSQLcmd = new SqlCommand(sSQL, _SQLconn);
                        _SQLconn.Open();
                        objSQLdr = objSQLcmd.ExecuteReader();
                    }
                    catch (Exception ex)
                    {
                        Restore.UIControls.Manager.WriteLog("Error in QUERY 8 - " + ex.Message);
                    }
                }
                catch (Exception ex)
                {
                    Restore.UIControls.Manager.WriteLog("Error in RestoreQuery_SQL() - " + ex.Message);
                }
            }                   
            // Null here means the relink query failed, or something threw before the final reader
            // was created.
            return objSQLdr;
        }

        /// <summary>
        /// Runs on every attempt to close the form. Yes lets the close go ahead; No sets e.Cancel,
        /// so the form stays open.
        /// </summary>
        private void calbeZo_FormClosing(object sender, FormClosingEventArgs e)
        {
            DialogResult result1 = MessageBox.Show("Are you sure ? would you like to close the restore operation", "Restore", MessageBoxButtons.YesNo, MessageBoxIcon.Question);
            if (result1 == DialogResult.Yes)
                return;
            else
                e.Cancel = true;
        }

        /// <summary>
        /// Disposes the designer's components container and then the base form. Any exception from
        /// either is caught here and not passed on to the caller.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && (components != null))
                {
                    components.Dispose();
                }
                base.Dispose(disposing);
            }
            catch(Exception ex)
            {
            }
        }

        /// <summary>
        /// Builds the form and its single RestoreUIControl. SuspendLayout holds layout while
        /// properties are set, eight control events and the form's Load and FormClosing are wired
        /// to handlers, and ResumeLayout(false) followed by PerformLayout applies the layout once
        /// at the end. The form opens maximized, so ClientSize only takes effect when the window is
        /// restored.
        /// </summary>
        private void InitializeComponent()
        {

            this.GarleVikUI = new Restore.UIControls.RestoreUIControl();
            this.SuspendLayout();

            // GarleVikUI
            // 
            this.GarleVikUI.AutoSize = true;
            this.GarleVikUI.BackColor = System.Drawing.SystemColors.Window;
            this.GarleVikUI.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.GarleVikUI.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.GarleVikUI.Location = new System.Drawing.Point(0, 0);
            this.GarleVikUI.Name = "GarleVikUI";
            this.GarleVikUI.Size = new System.Drawing.Size(1364, 718);
            this.GarleVikUI.TabIndex = 0;
          
            this.GarleVikUI.Load += new System.EventHandler(this.GarleVikUI_Load);
            this.GarleVikUI.Cancelled += new System.EventHandler(this.GarleVikUI_Cancel);
            this.GarleVikUI.RestoreFinished += new Restore.UIControls.RestoreDoneEventHandler(this.GarleVikUI_RestoreFinished);
            this.GarleVikUI.RestoreStarted += new Restore.UIControls.RestoreEventHandler(this.GarleVikUI_RestoreStarted);           
            this.GarleVikUI.FileInfoRequested += new Restore.UIControls.FileInfoEventHandler(this.GarleVikUI_FileInfoRequested);
            this.GarleVikUI.SearchStarted += new Restore.UIControls.SearchEventHandler(this.GarleVikUI_SearchStarted);
            this.GarleVikUI.Checked += new Restore.UIControls.CheckEventHandler(this.GarleVikUI_Checked);
            this.GarleVikUI.FileRestoreFinished += new Restore.UIControls.FileRestoreDoneEventHandler(this.GarleVikUI_FileRestoreFinished);

            // 
            // calbeZo
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(979, 522);
            this.Controls.Add(this.GarleVikUI);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Name = "calbeZo";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.WindowState = System.Windows.Forms.FormWindowState.Maximized;
            this.Load += new System.EventHandler(this.calbeZo_Load_1);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.calbeZo_FormClosing);
            this.ResumeLayout(false);
            this.PerformLayout();
     
        }

        /// <summary>
        /// Replaces GarleVikUI with a control built from bSilent and strRedirectPath and wires six
        /// of its events. Unlike InitializeComponent, it does not hook SearchStarted or Checked,
        /// add the control to Controls, or set its size and position. Any control created earlier
        /// keeps its own handlers.
        /// </summary>
        private void InitializeControls(bool bSilent, string strRedirectPath)
        {
            this.GarleVikUI = new Restore.UIControls.RestoreUIControl(bSilent, strRedirectPath);
            this.GarleVikUI.Load += new System.EventHandler(this.GarleVikUI_Load);
            this.GarleVikUI.Cancelled += new System.EventHandler(this.GarleVikUI_Cancel);
            this.GarleVikUI.RestoreFinished += new Restore.UIControls.RestoreDoneEventHandler(this.GarleVikUI_RestoreFinished);
            this.GarleVikUI.RestoreStarted += new Restore.UIControls.RestoreEventHandler(this.GarleVikUI_RestoreStarted);
            this.GarleVikUI.FileInfoRequested += new Restore.UIControls.FileInfoEventHandler(this.GarleVikUI_FileInfoRequested);           
            this.GarleVikUI.FileRestoreFinished += new Restore.UIControls.FileRestoreDoneEventHandler(this.GarleVikUI_FileRestoreFinished);
        }

        public delegate void IdleDelegate();

        /// <summary>
        /// These tables and strFleName are static, so a single instance of each is shared by every
        /// calbeZo form in the process and starts empty when the class is first used.
        /// </summary>
        private static System.Data.DataTable dsLongPaths = new System.Data.DataTable();
        private static System.Data.DataTable dsVMs = new System.Data.DataTable();
        private static System.Data.DataTable dsLPaths256 = new System.Data.DataTable();
        private static System.Data.DataTable dsTempPath = new System.Data.DataTable();
        private static string strFleName = "";
    }
}
