/*
 * Builds and runs catalog queries that pick which backed-up files can be restored, and returns the
 * open reader to the caller. The main query method either runs one fixed query for failed files,
 * or drops and recreates a chain of SQL views (FullCatalogBySet, qryGetLatestBySet, qryGetLatest,
 * then FullCatalogLatest or FullCatalogLatestBySet) and selects from the chosen source with
 * name-mask, set, date and backup-location filters. DeleteQuery drops a view by name through OleDb
 * or SqlClient, chosen by Manager.DBType, and runs before each CREATE VIEW so the create does not
 * hit an existing view. getBackupSetID and getBRefPath read single values, the latter through the
 * form's shared oleDB or sqlConn connection. Errors are written with Manager.WriteLog and
 * swallowed, so callers get null, 0 or a fixed path instead of an exception.
 */
#region Using Directives

using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using System.IO.Compression;
using System.Resources;
using System.Windows.Forms;

using Restore.UIControls;
#endregion

namespace JalriLin
{
    public partial class jalriLin : Form
    { 
        // =========================================
        //      Restore Query Run
        // =========================================
        private System.Data.SqlClient.SqlDataReader RestoreQuery_SQL_b4_SearchUpdate(long lngSetID, bool bLatestOnly, string sMask, System.DateTime dtFrom, System.DateTime dtTo, Boolean bAllSets, Boolean bAllDate, string sDateSearch, string sBackupLocation)
        {
            // Returns an open SqlDataReader over the selected catalog rows, or null when the final
            // query (or the single failed-files query) throws. Every CREATE VIEW and DROP VIEW
            // step logs and continues on error, so a failed early step only shows up as a missing
            // or stale view when a later query runs.
            Manager.WriteLog("CALLING RestoreQuery_SQL()...");
            string sExtension = null;
            string sBackupFolder = null;
            string sQuery = null;
            string sBSetID = null;
            string sBExt = null;
            string sWhere = null;
            string sMasks = null;
            string sQry = null;
            string sAnd = " WHERE";
            string sLocWhere = null;
            SqlDataReader FileRestoreSQL = null;
            string sMask2 = null;

            // Dates are written into the SQL text as quoted literals; formatting them with en-US
            // keeps the month-first layout the same whatever the machine's culture is.
            System.Globalization.CultureInfo enUS = new System.Globalization.CultureInfo("en-US");

            // A mask of "-1" or "1" switches to the failed-files query; in that case every other
            // argument is ignored and no views are touched.
            if ((sMask == "-1") || (sMask == "1"))
            {
                // Get All Failed files
                sQuery = "SELECT * FROM FullCatalog WHERE [Delete] =1 AND [Status]=2";
                // Status and Delete are compared to fixed values here; the same Status = 2 test
                // appears in every later query path.
                Manager.WriteLog("QUERY 1 - " + sQuery);
                try
                {

                    // The connection is not wrapped in using because the returned reader still
                    // needs it open; whoever reads the result is left holding this connection.
                    SqlConnection conn = new SqlConnection(_ConnString);
                    SqlCommand cmd = new SqlCommand(sQuery, conn);

                    conn.Open();
                    FileRestoreSQL = cmd.ExecuteReader();
                     
                }
                catch (Exception retException)
                {
                    Manager.WriteLog("Error in QUERY 1 - " + retException.Message);
                }
            }
            else
            {
                // Get Specific files

                //** Set up Resources
                // First delete existing views
                try
                {
                    // Both aggregate views read FullCatalogBySet or FullCatalog, so they are
                    // dropped first; the empty catch only matters if DeleteQuery itself throws,
                    // since it already logs and swallows its own errors.
                    DeleteQuery("qryGetLatestBySet");
                    DeleteQuery("qryGetLatest");
                }
                catch (Exception cbException)
                { }

                // Set up for latest versions only
                try
                {
                    // sBackupFolder holds the name of the view being rebuilt and, after the
                    // branches below, the name of the source that the final SELECT reads and
                    // prefixes its columns with.
                    sBackupFolder = "FullCatalogBySet";
                    DeleteQuery(sBackupFolder);

                    try
                    {
                        // Base view over every catalog row, joined to SetNames so each row carries
                        // its set's Name as SetName; later views and the specific-set path read
                        // from it.
                        sQuery = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File],FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
                        sQuery += "FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";

                        Manager.WriteLog("QUERY 2 - CREATE VIEW  FullCatalogBySet AS " + sQuery);

                        using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString))
                        {

                            // The view name is written into the command text directly because
                            // CREATE VIEW cannot take it as a parameter.
                            SqlCommand cmd = new SqlCommand("CREATE VIEW  FullCatalogBySet AS " + sQuery, conn);
                            conn.Open();
                            cmd.ExecuteNonQuery();
                            conn.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception retException)
                    {
                        Manager.WriteLog("Error in QUERY 2 - " + retException.Message);
                    }

                    // Latest by set
                    try
                    {
                        // Groups by OrigName only, so one row comes back per original file name;
                        // the maximum DateStamp and maximum ID are taken separately and need not
                        // come from the same catalog row.
                        sQuery = "CREATE VIEW qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";

                        Manager.WriteLog("QUERY 3 - " + sQuery);

                        using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            cmd.ExecuteNonQuery();
                            conn.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception retException)
                    {
                        Manager.WriteLog("Error in QUERY 3 - " + retException.Message);
                    }

                    // Get Latest
                    try
                    {
                        // sAnd starts as " WHERE" so the first filter added opens the WHERE clause
                        // and each later one is joined with " AND". Example: "Before Date" plus
                        // "Local" gives "... FROM FullCatalog  WHERE FullCatalog.DateStamp <=
                        // '...'  AND Substring(FullCatalog.BackupLocation,2,1)='1'  GROUP BY
                        // FullCatalog.OrigName".
                        sQuery = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";
                        // With bAllDate true no date filter is added and only the backup-location
                        // test can narrow qryGetLatest.
                        if (bAllDate == false)
                        {
                            // Between dates
                            if (sDateSearch == "Before Date")
                            {
                                // "Before Date" uses dtFrom as the upper bound and sets no lower
                                // bound; dtTo is not read in this mode.
                                sQuery = sQuery + sAnd + " FullCatalog.DateStamp <= '" + dtFrom.ToString(enUS) + "' ";
                                sAnd = " AND";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    // Every mode other than "Before Date" uses dtFrom as an
                                    // inclusive lower bound, including any sDateSearch text not
                                    // matched below, which then has no upper bound.
                                    sQuery = sQuery + sAnd + " FullCatalog.DateStamp >= '" + dtFrom.ToString(enUS) + "' ";
                                    sAnd = " AND";
                                }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        sQuery = sQuery + sAnd + " FullCatalog.DateStamp <= '" + dtTo.ToString(enUS) + "' ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    // "On Date" replaces dtTo with dtFrom plus one day, so the
                                    // window runs from dtFrom to exactly 24 hours later, both ends
                                    // inclusive; a dtTo passed in is discarded.
                                    dtTo = dtFrom.AddDays(1);
                                    sQuery = sQuery + sAnd + " FullCatalog.DateStamp <= '" + dtTo.ToString(enUS) + "' ";
                                    sAnd = " AND";
                                }
                            }
                        }
                        // Backup Location

                        if ((sBackupLocation != null))
                        {
                            // BackupLocation is read as a string of flag characters tested against
                            // '1'; SQL Substring is 1-based, so position 2 is tested for "Local",
                            // 3 for "Cloud" and 1 for "Server".
                            if (sBackupLocation == "Local")
                            {
                                sQuery = sQuery + sAnd + " Substring(FullCatalog.BackupLocation,2,1)='1' ";

                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                sQuery = sQuery + sAnd + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                sQuery = sQuery + sAnd + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                            // sAnd becomes " AND" for any non-null location, even an unmatched
                            // value that added no condition.
                            sAnd = " AND";
                        }


                        // GROUP BY has to follow any WHERE text, so it is appended only after all
                        // filters.
                        sQuery = sQuery + " GROUP BY FullCatalog.OrigName";

                        Manager.WriteLog("QUERY 4 - " + sQuery);

                        using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            cmd.ExecuteNonQuery();
                            conn.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception retException)
                    {
                        Manager.WriteLog("Error in QUERY 4 - " + retException.Message);
                    }

                    // Now go form the query
                    if (bLatestOnly == true)
                    {

                        // From here the method builds the per-name latest view used as the final
                        // source when bLatestOnly is true; otherwise it reads FullCatalog
                        // directly.
                        Manager.WriteLog("Loading Most Recent files...");
                        // Latest - All Sets
                        if (lngSetID == 0)
                        {
                            // lngSetID of 0 means no set restriction; this branch builds
                            // FullCatalogLatest from qryGetLatest.
                            Manager.WriteLog("Filter by SetID - " + lngSetID);
                            // Set up Query
                            try
                            {
                                // FullCatalogLatest is rebuilt on each call, so its contents match
                                // the current date and location arguments.
                                sBackupFolder = "FullCatalogLatest";

                                // first delete custom BitBackup View if it exists
                                DeleteQuery(sBackupFolder);

                                // The inner join to qryGetLatest on ID keeps, for each OrigName,
                                // only the row whose ID is the highest inside qryGetLatest's
                                // filters; the Min aggregates then fold that row back into one
                                // result row per OrigName and Restore value.
                                sQuery = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
                                sQuery += "Max(FullCatalog.ID) AS ID, Min(FullCatalog.SetNameID) AS SetNameID, Min(FullCatalog.Extension) AS Extension, ";
                                sQuery += "Min(FullCatalog.[File]) AS [File], FullCatalog.[Restore] AS [Restore], Min(FullCatalog.OrigSize) AS OrigSize, Min(FullCatalog.Status) AS Status, ";
                                sQuery += "Min(FullCatalog.PrepSize) AS PrepSize, Min(FullCatalog.Attributes) AS Attributes, Min(FullCatalog.Filename) AS Filename, ";
                                sQuery += "Min(FullCatalog.StoreMethod) AS StoreMethod, Min(FullCatalog.StoreName) AS StoreName, ";
                                sQuery += "Min(FullCatalog.LPathID) AS LPathID, Min(FullCatalog.SetName) AS SetName, Min(FullCatalog.SubFolder) AS SubFolder, Min(FullCatalog.FullPFolder) AS FullPFolder, ";
                                sQuery += "Min(FullCatalog.Plugin) AS Plugin, Min(FullCatalog.PatchName) AS PatchName, Min(FullCatalog.DependentFolder) as DependentFolder, Min(FullCatalog.Patch) AS Patch, Min(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
                                // The WHERE clause already exists here, so every filter below is
                                // appended with a leading "AND" instead of using sAnd.
                                sQuery += "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";

                                // These date filters repeat the ones already in qryGetLatest and
                                // are applied again to the joined FullCatalog row.
                                if (bAllDate == false)
                                {
                                    // Between dates
                                    if (sDateSearch == "Before Date")
                                    {
                                        sQuery = sQuery + "AND FullCatalog.DateStamp <= '" + dtFrom.ToString(enUS) + "' ";
                                    }
                                    else
                                    {
                                        if (dtFrom.ToString() != null)
                                        {
                                            sQuery = sQuery + "AND FullCatalog.DateStamp >= '" + dtFrom.ToString(enUS) + "' ";
                                        }
                                        if (sDateSearch == "Between Dates")
                                        {
                                            if (dtTo.ToString() != null)
                                            {
                                                sQuery = sQuery + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(enUS) + "' ";
                                            }
                                        }
                                        else if (sDateSearch == "On Date")
                                        {
                                            dtTo = dtFrom.AddDays(1);
                                            sQuery = sQuery + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(enUS) + "' ";
                                        }
                                    }
                                    // Backup Location
                                    if (sBackupLocation != null)
                                    {
                                        // Same position-to-location mapping as in qryGetLatest: 2
                                        // for Local, 3 for Cloud, 1 for Server.
                                        if (sBackupLocation == "Local")
                                        {
                                            sQuery += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Cloud")
                                        {
                                            sQuery += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Server")
                                        {
                                            sQuery += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                        }
                                    }
                                }
                                else
                                {
                                    // When bAllDate is true the location filter is still applied,
                                    // so it reaches the view in both date cases.
                                    if (sBackupLocation != null)
                                    {
                                        if (sBackupLocation == "Local")
                                        {
                                            sQuery += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Cloud")
                                        {
                                            sQuery += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Server")
                                        {
                                            sQuery += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                        }
                                    }
                                }

                                // Grouping includes Restore as well as OrigName, because Restore
                                // is selected without an aggregate and SQL requires every
                                // non-aggregated column in the GROUP BY.
                                sQuery += "GROUP BY FullCatalog.OrigName, FullCatalog.[Restore]";

                                Manager.WriteLog("QUERY 5 - CREATE VIEW " + sBackupFolder + " AS " + sQuery);

                                using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString))
                                {

                                    // View names are built into the command text directly, the
                                    // same as in the earlier CREATE VIEW steps.
                                    SqlCommand cmd = new SqlCommand("CREATE VIEW " + sBackupFolder + " AS " + sQuery, conn);
                                    conn.Open();
                                    cmd.ExecuteNonQuery();
                                    conn.Close();
                                    cmd = null;
                                }

                            }
                            catch (Exception retException)
                            {
                                Manager.WriteLog("Error in QUERY 5 - " + retException.Message);

                            }
                        }
                        else
                        {
                            // Latest - Specific Set
                            sBackupFolder = "FullCatalogBySet";
                            // For a specific set, FullCatalogBySet is dropped again and rebuilt
                            // with set, date and location filters, replacing the unfiltered
                            // version made above.
                            DeleteQuery(sBackupFolder);

                            // The text ends with ';' only so the next line can cut it there; the
                            // part before the semicolon is the bare SELECT that the filters are
                            // appended to.
                            sQuery = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID;";
                            // sBSetID is used here only as a holder for the SELECT text; it is
                            // assigned again further down as the set predicate.
                            sBSetID = sQuery.Substring(0, sQuery.IndexOf(';'));

                            if (sExtension != null)
                            {
                                sQuery = sBSetID + " WHERE FullCatalog.Extension " + sExtension;
                            }
                            else
                            {
                                // lngSetID is joined into the SQL as a number, so the filter is an
                                // exact match on SetNameID.
                                sQuery = sBSetID + " WHERE FullCatalog.SetNameID = " + lngSetID;
                            }
                            // Each date filter here begins with " AND" because the SetNameID test
                            // has already opened the WHERE clause.
                            if (bAllDate == false)
                            {
                                // Between dates
                                if (sDateSearch == "Before Date")
                                {
                                    sQuery = sQuery + " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(enUS) + "' ";

                                }
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    {
                                        sQuery = sQuery + " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(enUS) + "' ";

                                    }
                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        {
                                            sQuery = sQuery + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(enUS) + "' ";
                                        }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1);
                                        sQuery = sQuery + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(enUS) + "' ";
                                    }
                                }
                            }
                            if (sBackupLocation != null)
                            {
                                // intDBType picks the substring function by database: Mid for the
                                // Access type and Substring for SQL Server, both 1-based, with the
                                // same 2/3/1 position mapping for Local, Cloud and Server.
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    if (sBackupLocation  == "Local")
                                    {
                                        sQuery += "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sQuery += "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sQuery += "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sQuery += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sQuery += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sQuery += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                            }
                            try
                            {
                                // The view is still created through SqlClient whichever function
                                // name was picked above.
                                Manager.WriteLog("QUERY 6 - CREATE VIEW " + sBackupFolder + " AS " + sQuery);

                                using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString))
                                {

                                    SqlCommand cmd = new SqlCommand("CREATE VIEW " + sBackupFolder + " AS " + sQuery, conn);
                                    conn.Open();
                                    cmd.ExecuteNonQuery();
                                    conn.Close();
                                    cmd = null;
                                }
                            }
                            catch (Exception retException)
                            {
                                Manager.WriteLog("Error in QUERY 6 - " + retException.Message);
                            }

                            // Setup new view
                            sBackupFolder = "FullCatalogLatestBySet";
                            // FullCatalogLatestBySet is built on top of the just-filtered
                            // FullCatalogBySet, so its rows are already limited to the set, dates
                            // and location.
                            DeleteQuery(sBackupFolder);
                            // One row per OrigName and Restore value with Status = 2; Max gives
                            // the newest DateStamp and highest ID, while the Min aggregates pick
                            // the other columns, which need not come from that same row.
                            sQuery = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.ID) AS ID, Min(FullCatalogBySet.SetNameID) AS SetNameID, Min(FullCatalogBySet.Extension) AS Extension, Min(FullCatalogBySet.OrigSize) AS OrigSize, Min(FullCatalogBySet.[File]) AS [File], Min(FullCatalogBySet.PrepSize) AS PrepSize, FullCatalogBySet.[Restore] AS [Restore], Min(FullCatalogBySet.Status) AS Status, Min(FullCatalogBySet.Attributes) AS Attributes, Min(FullCatalogBySet.Filename) AS Filename, Min(FullCatalogBySet.StoreMethod) AS StoreMethod, Min(FullCatalogBySet.StoreName) AS StoreName, Min(FullCatalogBySet.LPathID) AS LPathID, Min(FullCatalogBySet.SetName) AS SetName, Min(FullCatalogBySet.FullPFolder) AS FullPFolder, Min(FullCatalogBySet.Plugin) AS Plugin, Min(FullCatalogBySet.PatchName) AS PatchName, Min(FullCatalogBySet.DependentFolder) AS DependentFolder, Min(FullCatalogBySet.Patch) AS Patch, Min(FullCatalogBySet.SubFolder) AS SubFolder, Min(FullCatalogBySet.EncryptMethod) AS EncryptMethod From FullCatalogBySet WHERE FullCatalogBySet.Status = 2 GROUP BY FullCatalogBySet.OrigName, FullCatalogBySet.[Restore]";

                            try
                            {
                                Manager.WriteLog("QUERY 7 - CREATE VIEW " + sBackupFolder + " AS " + sQuery);

                                using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString))
                                {

                                    SqlCommand cmd = new SqlCommand("CREATE VIEW " + sBackupFolder + " AS " + sQuery, conn);
                                    conn.Open();
                                    cmd.ExecuteNonQuery();
                                    conn.Close();
                                    cmd = null;
                                }
                            }
                            catch (Exception retException)
                            {
                                Manager.WriteLog("Error in QUERY 7 - " + retException.Message);

                            }
                        }
                    }
                    else
                    {
                        //All Versions
                        sBackupFolder = "FullCatalog";
                        // The all-versions path reads FullCatalog directly and collects its date
                        // and location tests in sLocWhere, each starting with " AND", so they can
                        // be appended after the main WHERE condition of the final query.
                        if (bAllDate == false)
                        {
                            // Between dates
                            if (sDateSearch == "Before Date")
                            {
                                // "Before Date" sets sLocWhere to a single upper bound; the other
                                // modes start with dtFrom as the lower bound and may add an upper
                                // bound to it.
                                sLocWhere = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(enUS) + "' ";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    sLocWhere = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(enUS) + "' ";

                                }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        sLocWhere = sLocWhere + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(enUS) + "' ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    // As above, "On Date" turns dtTo into dtFrom plus one day
                                    // before using it as the upper bound.
                                    dtTo = dtFrom.AddDays(1);
                                    sLocWhere = sLocWhere + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(enUS) + "' ";
                                }
                            }
                        }
                        // Location tests are appended with +=; if sLocWhere is still null here, C#
                        // string concatenation treats null as empty, so the result is just the
                        // location text.
                        if (sBackupLocation != null)
                        {
                            if (sBackupLocation == "Local")
                            {
                                sLocWhere += " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                sLocWhere += " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                sLocWhere += " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                            sAnd = " AND";
                        }
                    }

     
                    //** Construct Query

                    // Format Where Clauses
                    if (lngSetID != 0)
                    {
                        // The set predicate is prefixed with the source view's name so it matches
                        // whichever of FullCatalog, FullCatalogLatest or FullCatalogLatestBySet
                        // was chosen.
                        sBSetID = "(" + sBackupFolder + ".SetNameID = " + lngSetID + ")";
                    }
                    else
                    {
                        sBSetID = null;
                    }
                    if (sExtension != null)
                    {
                        sBExt = "(" + sBackupFolder + ".Extension " + sExtension + ")";
                    }
                    // The mask is a ';'-separated list; each piece has single quotes doubled so it
                    // stays inside its SQL string literal, empty pieces and "*.*" or "*" are
                    // skipped, and the rest become OR-joined substring LIKE tests. Example:
                    // "*.doc;report" gives "((FullCatalog.OrigName Like '%.doc%') OR
                    // (FullCatalog.OrigName Like '%report%'))".
                    foreach (string sFile in sMask.Split(';'))
                    {
                        sMask2 = sFile;
                        sMask2 = sMask2.Replace("'", "''");
                        if (sMask2 != "")
                        {
                            if ((sMask2 != "*.*") && (sMask2 != "*"))
                            {
                                // Stars are removed rather than turned into SQL wildcards, so
                                // "a*b" becomes Like '%ab%'; pieces without a star get the same
                                // %...% wrapping in the else branch.
                                if ((sMask2).IndexOf('*') >= 0)
                                {
                                    sMasks = sMask2.Replace("*", "");
                                    if (sWhere != null)
                                    {
                                        sWhere += " OR ";
                                    }
                                    sWhere += "(" + sBackupFolder + ".OrigName Like '%" + sMasks + "%')";
                                }
                                else
                                {
                                    if (sWhere != null)
                                    {
                                        sWhere += " OR ";
                                    }
                                    sWhere += "(" + sBackupFolder + ".OrigName Like '%" + sMask2 + "%')";
                                }
                            }
                        }
                    }
                    // The outer parentheses keep the OR group together when it is later joined
                    // with AND conditions.
                    if (sWhere != null)
                    {
                        sWhere = "(" + sWhere + ")";
                    }


                    // Start Actual Query
                    sQry = "(" + sBackupFolder + ".Status = 2) ";
                    // In the all-sets case the WHERE clause is either the Status = 2 test alone or
                    // the mask group ANDed with it, and then sLocWhere, which is set only on the
                    // all-versions path.
                    if (lngSetID == 0)
                    {
                        sQuery = "SELECT " + sBackupFolder + ".* from " + sBackupFolder;

                        // This compares the whole mask string, so only an empty mask or a lone
                        // "*.*" or "*" skips the mask group.
                        if ((sMask == "") || (sMask == "*.*") || (sMask == "*"))
                        {
                            sQuery = sQuery + " WHERE " + sQry;
                        }
                        else
                        {
                            sQuery = sQuery + " WHERE (" + sWhere + " AND " + sQry + ")";
                        }
                        if (sLocWhere != null)
                        {
                            sQuery += sLocWhere;
                        }

                    }
                    else
                    {
                        //Specific Set
                        sQuery = "SELECT " + sBackupFolder + ".* from " + sBackupFolder + " WHERE (";

                        // In this branch lngSetID is non-zero, so sBSetID always holds the set
                        // predicate and opens the parenthesised condition.
                        if (sBSetID != null)
                        {
                            sQuery += sBSetID;

                        }
                        if (sExtension != null)
                        {
                            sQuery = sQuery + " AND " + sBExt;
                        }
                        if (sWhere != null)
                        {
                            // The mask group is added only if at least one piece survived the
                            // filtering above.
                            sQuery = sQuery + " AND " + sWhere;

                        }
                        // Status = 2 is always part of the final condition, after the set and mask
                        // predicates.
                        sQuery = sQuery + " AND " + sQry;
                        if (sLocWhere != null)
                        {
                            sQuery += sLocWhere;
                        }
                        // The closing parenthesis matches the one opened after WHERE, so sLocWhere
                        // ends up inside it.
                        sQuery += ") ";

                    }
                    try
                    {

                        Manager.WriteLog("QUERY 8 - " + sQuery);

                        // As with the failed-files query, the connection stays open after this
                        // method returns because the reader depends on it.
                        SqlConnection conn1 = new SqlConnection(_ConnString);
                        SqlCommand cmd1 = new SqlCommand(sQuery, conn1);
                        conn1.Open();
                        FileRestoreSQL = cmd1.ExecuteReader();
                         
                    }
                    catch (Exception retException)
                    {
                        Manager.WriteLog("Error in QUERY 8 - " + retException.Message);

                    }

                }
                catch (Exception retException)
                {
                    // Catches errors from the view steps that sit outside their own try blocks,
                    // such as the DeleteQuery calls; the method then returns whatever reader, if
                    // any, was already set.
                    Manager.WriteLog("Error in RestoreQuery_SQL() - " + retException.Message);
                }
            }

            // Null means no query produced a reader; the caller has to check for it.
            return FileRestoreSQL;
        }

        //*****

        private void DeleteQuery(string sQuery)
        {

            try
            {
                // Takes a view name and drops that view; errors, including a view that does not
                // exist, are logged and never thrown back to the caller.
                Manager.WriteLog("CALLING DeleteQuery()...");
                // The name goes straight into the statement because DROP VIEW cannot take a
                // parameter.
                sQuery = "DROP VIEW " + sQuery;
                Manager.WriteLog("QUERY - " + sQuery);

                // The provider follows Manager.DBType: OleDb for the Access type, SqlClient for
                // SQL Server; any other value does nothing beyond the log lines.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {// Access

                    try
                    {

                        // A fresh connection is opened from _ConnString for the drop, and the
                        // using block closes it even when ExecuteNonQuery throws.
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand delCommand = new OleDbCommand(sQuery, conn);
                            conn.Open();
                            delCommand.ExecuteNonQuery();
                            conn.Close();
                            delCommand = null;
                        }
                    }
                    catch (Exception retException)
                    {
                        Manager.WriteLog("ERROR in DeleteQuery() - " + retException.Message);

                        // On failure the form's shared oleDB connection is also closed, so later
                        // code that uses oleDB has to reopen it.
                        oleDB.Close();
                    }

                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                { // SQL
                    SqlCommand delCommand = new SqlCommand();
                    try
                    {
                        using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            conn.Open();
                            cmd.ExecuteNonQuery();
                            conn.Close();
                            cmd = null;
                        }

                    }
                    catch (Exception retException)
                    {
                        Manager.WriteLog("ERROR in DeleteQuery() - " + retException.Message);

                        // The null-conditional call closes oleDB only if that field has been set.
                        oleDB?.Close();
                    }

                }
            }
            catch (Exception retException)
            {
                Manager.WriteLog("ERROR in DeleteQuery() - " + retException.Message);


                oleDB?.Close();
            }

        }
        private int getBackupSetID(string stevvaNexSet)
        {
            // Returns the ID of the set whose Name equals the argument, or 0 when nothing matches
            // or the lookup fails.
            Manager.WriteLog("CALLING getBackupSetID()...");
            int intBackupSetID = 0;
            string sQuery = "";
            // SqlClient binds the value through the named @Name placeholder in this text.
            sQuery = "Select [ID] FROM SetNames WHERE Name=@Name";
            Manager.WriteLog("QUERY - " + sQuery);

            try
            {
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {
                            // OleDb binds parameters by position through '?', so the Access path
                            // uses its own command text and the "@Name" label below only names the
                            // single parameter.
                            OleDbCommand cmd = new OleDbCommand("Select [ID] FROM SetNames WHERE Name=?", conn);
                            // A null set name is sent as an empty string instead of a null
                            // parameter value.
                            cmd.Parameters.AddWithValue("@Name", stevvaNexSet ?? "");
                            conn.Open();
                            System.Data.OleDb.OleDbDataReader objReader = cmd.ExecuteReader();
                            // If several rows share the name, the loop leaves the ID of the last
                            // one read; with no rows the initial 0 is kept.
                            while (objReader.Read())
                            {
                                // GetInt32 requires the ID column to read as a 32-bit integer; any
                                // other type throws, and the catch leaves 0 or the last value
                                // read.
                                intBackupSetID = objReader.GetInt32(0);
                            }
                            objReader.Close();
                            conn.Close();
                            objReader = null;
                            cmd = null;
                        }
                    }
                    catch (Exception retException)
                    {
                        Manager.WriteLog("ERROR in getBackupSetID() - " + retException.Message);
                    }

                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                { // SQL

                    try
                    {
                        using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sQuery, conn);
                            cmd.Parameters.AddWithValue("@Name", stevvaNexSet ?? "");
                            conn.Open();
                            System.Data.SqlClient.SqlDataReader objReader = cmd.ExecuteReader();
                            while (objReader.Read())
                            {
                                intBackupSetID = objReader.GetInt32(0);
                            }
                            objReader.Close();
                            conn.Close();
                            objReader = null;
                            cmd = null;
                        }

                    }
                    catch (Exception retException)
                    {
                        Manager.WriteLog("ERROR in getBackupSetID() - " + retException.Message);
                    }

                }
            }
            catch (Exception retException)
            {
                Manager.WriteLog("ERROR in getBackupSetID() - " + retException.Message);
            }
            return intBackupSetID;
        }
        private string getBRefPath()
        {
            Manager.WriteLog("CALLING getBRefPath()...");
            // Stays null when Preferences has no rows and no error occurs, so a null result means
            // an empty table, not a failure.
            string strBRefPath = null;
            string sQuery = "";
            sQuery = "Select PatchRefPath FROM Preferences";
            Manager.WriteLog("QUERY - " + sQuery);

            try
            {
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    System.Data.OleDb.OleDbCommand myCommand = new OleDbCommand();
                    try
                    {
                        // This path uses the form's shared oleDB connection and does not open it;
                        // if it is closed, ExecuteReader throws and the fixed fallback path is
                        // returned.
                        myCommand.Connection = oleDB;
                        myCommand.CommandText = sQuery;
                        System.Data.OleDb.OleDbDataReader objReader = myCommand.ExecuteReader();
                        while (objReader.Read())
                        {
                            strBRefPath = objReader.GetString(0);
                        }
                        objReader.Close();
                    }
                    catch (Exception retException)
                    {
                        // Any failure in the Access path returns this fixed folder path instead of
                        // null.
                        strBRefPath = "C:\\Temp\\Evvanex\\BitBackup";
                        myCommand = null;
                        // The shared oleDB connection is closed after an error, so it is closed
                        // for whatever code uses it next.
                        oleDB.Close();
                        Manager.WriteLog("ERROR in getBRefPath() - " + retException.Message);
                    }

                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                { // SQL
                    System.Data.SqlClient.SqlCommand myCommand = new System.Data.SqlClient.SqlCommand();
                    try
                    {
                        // The shared sqlConn is opened if needed and is left open afterwards for
                        // other code that uses the same connection.
                        if (sqlConn.State != System.Data.ConnectionState.Open)
                        {
                            sqlConn.Open();
                        }
                        myCommand.Connection = sqlConn;
                        myCommand.CommandText = sQuery;
                        System.Data.SqlClient.SqlDataReader objReader = myCommand.ExecuteReader();
                        while (objReader.Read())
                        {
                            // Only the first column is read; with several rows the last one wins,
                            // and a NULL value makes GetString throw, which leads to the fallback
                            // path.
                            strBRefPath = objReader.GetString(0);
                        }
                        objReader.Close();
                    }
                    catch (Exception retException)
                    {
                        strBRefPath = "C:\\Temp\\Evvanex\\BitBackup";
                        myCommand = null;
                        // As in the Access path, an error closes the shared connection as well as
                        // returning the fallback.
                        sqlConn.Close();
                        Manager.WriteLog("ERROR in getBRefPath() - " + retException.Message);
                    }

                }
            }
            catch (Exception retException)
            {
                Manager.WriteLog("ERROR in getBRefPath() - " + retException.Message);
                // The outer catch returns the same fallback, so callers get either the stored
                // path, null for an empty table, or this fixed value.
                strBRefPath = "C:\\Temp\\Evvanex\\BitBackup";
            }

            return strBRefPath;

        }


    }
}
