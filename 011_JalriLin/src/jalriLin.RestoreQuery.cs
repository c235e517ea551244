/*
 * Builds the set of catalog rows used to pick files for a restore and returns it as an open
 * OleDbDataReader, or null when building or running the query fails. Except for the deleted-files
 * request, it first drops and recreates a chain of stored queries on the shared this.oleDB
 * connection: FullCatalogBySet, qryGetLatestBySet, qryGetLatest, and then FullCatalogLatest or
 * FullCatalogLatestBySet when only the newest versions are wanted. Each later query reads an
 * earlier one by name, so the creation order matters. The final SELECT reads one of those stored
 * queries, or FullCatalog directly, and adds set, name-mask, status, date and backup-location
 * clauses. Each step logs its SQL through Manager.WriteLog and logs errors instead of rethrowing
 * them, so one failed step does not stop the steps after it.
 */
using System.Windows.Forms;
using System.Data.OleDb;
using System.IO;
using System.Security.Principal;
using System;
using System.Data;
using System.Globalization; //used to force US Date Format

using JalriLin;
using Restore.UIControls;
using System.Linq;

namespace JalriLin
{
    public partial class jalriLin : Form
    {
        /// <summary>
        /// lngSetID 0 means no set filter, and bLatestOnly keeps only the newest row per OrigName.
        /// sMask is a ';'-separated list of name masks, or "-1" for deleted files only. dtFrom,
        /// dtTo and sDateSearch apply only when bAllDate is false; sDateSearch is "Before Date",
        /// "Between Dates" or "On Date", and any other value means from dtFrom onward.
        /// sBackupLocation is "Local", "Cloud", "Server" or null. The returned reader stays open on
        /// this.oleDB and the caller must close it; null means a logged failure.
        /// </summary>
        private OleDbDataReader RestoreQuery(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch,string sBackupLocation)
        {
            Manager.WriteLog("CALLING -RestoreQuery()...", 3);
            int intPos;
            string sSQL = null;
            string sSetQuery = null;
            string sStatusQuery = null;
            string sExtQuery = null;
            string sMaskQuery = null;
            string sFilterQuery = null;
            string sTable;
            OleDbCommand oleDBCommand1 = new OleDbCommand();
            OleDbDataReader oleDBReader = null;
            string sGetLatestSQL = null;
            string sExtraSQLQuery = null;
            // Keyword placed before the next clause of qryGetLatest. It is " WHERE" for the first
            // clause and switches to " AND" once a clause has been added, so later clauses chain
            // correctly.
            string sAppend = " WHERE";
            string sMaskIndividual = null;
            string sMaskSplit = null;
            // Dates are written with the en-US culture so the literals come out month-first, which
            // is how Access reads #...# date literals, whatever the machine's regional settings.
            CultureInfo ci = new CultureInfo("en-US");
            Manager.WriteLog("If only Most recent Version is Checked or not" + bLatestOnly.ToString(), 3);

            // "-1" is a reserved mask value that skips every other filter, including set, dates
            // and backup location.
            if (sMask == "-1")
            {
                // just restore the deleted files
                try
                {
                    oleDBCommand1.Connection = this.oleDB;

                    // Rows flagged as deleted ([Delete] = -1, the Access value for a true Yes/No
                    // field) that also have Status 2, the status every other branch requires as
                    // well.
                    oleDBCommand1.CommandText = "SELECT * FROM [FullCatalog] WHERE [Delete]=-1 AND [Status] = 2";
                    Manager.WriteLog("RestoreQuery -> QUERY(1) - " + oleDBCommand1.CommandText, 3);
                    // The shared connection may be closed between calls, so it is opened on demand
                    // here and before every later command.
                    if (oleDBCommand1.Connection.State != ConnectionState.Open)
                    { oleDBCommand1.Connection.Open(); }

                    oleDBReader = oleDBCommand1.ExecuteReader();
                }
                catch (Exception e)
                {
                    // The error is only logged; oleDBReader stays null and is returned as null.
                    Manager.WriteLog("Error in RestoreQuery(1) :" + e.Message, 0);
                }
            }
            else
            {
                // *** set the table
                Manager.WriteLog("RestoreQuery - DeleteQuery Section...", 3);
                // One command object is reused for every CREATE PROC and SELECT below; only its
                // CommandText changes.
                oleDBCommand1.Connection = this.oleDB;
                try
                {
                    // Both grouping queries are dropped up front so the CREATE PROC statements
                    // below do not collide with copies left by an earlier call; a failure here is
                    // logged and the method carries on.
                    DeleteQuery("qryGetLatestBySet");
                    DeleteQuery("qryGetLatest");
                }
                catch (Exception e)
                {
                    Manager.WriteLog("Error in RestoreQuery(2) : " + e.Message, 0);
                }

                // Fetch records from FullCatalog based on Export Method selected
                try
                {
                    sTable = "FullCatalogBySet";


                    // FullCatalogBySet is first rebuilt without a filter, over every catalog row.
                    // When a set is chosen and only the latest versions are wanted, it is dropped
                    // again further down and rebuilt restricted to that set.
                    DeleteQuery(sTable);
                    try
                    {
                        // The join to SetNames exposes the set's Name as SetName, which
                        // FullCatalogLatestBySet later reads through First().
                        sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File],  FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod,  FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult,  FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName,  FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName,  FullCatalog.DependentFolder, FullCatalog.BackupLocation,  FullCatalog.[Delete], FullCatalog.FileIndex, FullCatalog.[SourceFolder] AS [SourceFolder], FullCatalog.[SourceFile] AS [SourceFile] FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";
                        // CREATE PROC saves the SELECT as a named query in the database, so later
                        // statements can join to it by name as if it were a table.
                        oleDBCommand1.CommandText = "CREATE PROC FullCatalogBySet AS " + sSQL;
                        Manager.WriteLog("RestoreQuery QUERY(2) -> " + oleDBCommand1.CommandText, 3);
                        if (oleDBCommand1.Connection.State != ConnectionState.Open)
                        { oleDBCommand1.Connection.Open(); }
                        oleDBCommand1.ExecuteNonQuery();
                    }
                    catch (Exception e)
                    {
                        Manager.WriteLog("Error in RestoreQuery(3)  - " + e.Message, 0);
                    }

                    try
                    {
                        // Groups FullCatalogBySet by OrigName, keeping the highest DateStamp and
                        // the highest ID for each name. The two maxima are computed separately, so
                        // ID is simply the largest ID under that name, and it is the column later
                        // joins match on. Because this query reads FullCatalogBySet by name, it
                        // groups whichever version of FullCatalogBySet exists when a later query
                        // runs it.
                        oleDBCommand1.CommandText = "CREATE PROC qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.ID) AS ID From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName;";
                        Manager.WriteLog("RestoreQuery QUERY(3) - " + oleDBCommand1.CommandText, 3);
                        if (oleDBCommand1.Connection.State != ConnectionState.Open)
                        { oleDBCommand1.Connection.Open(); }
                        oleDBCommand1.ExecuteNonQuery();
                    }
                    catch (Exception e)
                    {
                        Manager.WriteLog("Error in RestoreQuery(4): " + e.Message, 0);
                    }

                    // query to get based on Sets
                    sGetLatestSQL = "CREATE PROC qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";
                    // ***  Date Filter - will be default option if no Date has been entered
                    if (bAllDate == false)
                    {
                        //Get only files between certain dates
                        if (sDateSearch == "Before Date")
                        {
                            // Access needs #...# date literals, while SQL Server takes the date as
                            // a quoted string.
                            if (intDBType == Manager.eDataBaseType.MDB)
                            { sGetLatestSQL = sGetLatestSQL + sAppend + " FullCatalog.DateStamp <= #" + dtFrom.ToString(ci) + "# "; }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            { sGetLatestSQL = sGetLatestSQL + sAppend + " FullCatalog.DateStamp <= '" + dtFrom.ToString(ci) + "' "; }
                            // "Before Date" uses dtFrom as an inclusive upper bound, and dtTo is
                            // not read.
                            sAppend = " AND";
                        }
                        else
                        {
                            // DateTime.ToString never returns null, so this test always passes.
                            // The lower bound on dtFrom is therefore added for "Between Dates",
                            // "On Date" and any other search type.
                            if (dtFrom.ToString() != null)
                            {
                                if (intDBType == Manager.eDataBaseType.MDB)
                                { sGetLatestSQL = sGetLatestSQL + sAppend + " FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# "; }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                { sGetLatestSQL = sGetLatestSQL + sAppend + " FullCatalog.DateStamp >= '" + dtFrom.ToString(ci) + "' "; }
                                sAppend = " AND";
                            }
                            // "Between Dates" gives dtFrom <= DateStamp <= dtTo, both ends
                            // inclusive; sAppend is already " AND" from the lower bound.
                            if (sDateSearch == "Between Dates")
                            {
                                if (dtTo.ToString() != null)
                                {
                                    if (intDBType == Manager.eDataBaseType.MDB)
                                    { sGetLatestSQL = sGetLatestSQL + sAppend + " FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# "; }
                                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                                    { sGetLatestSQL = sGetLatestSQL + sAppend + " FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' "; }
                                }
                            }
                            else if (sDateSearch == "On Date")
                            {
                                // "On Date" spans one day. With dtFrom at midnight, dtTo becomes
                                // the next midnight, 24 hours later, and that next midnight is
                                // included by the <= test. The caller's dtTo is overwritten for
                                // this search.
                                dtTo = dtFrom.AddDays(1);
                                if (intDBType == Manager.eDataBaseType.MDB)
                                { sGetLatestSQL = sGetLatestSQL + sAppend + " FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# "; }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                { sGetLatestSQL = sGetLatestSQL + sAppend + " FullCatalog.DateStamp <= '" + dtTo.ToString(ci) + "' "; }
                                sAppend = " AND";
                            }
                        }
                    }
                    // BackupLocation is read as a positional flag string with Access's 1-based
                    // Mid: a '1' at character 1 selects Server rows, at 2 Local and at 3 Cloud.
                    // The clause is built only for Access databases.
                    if (sBackupLocation != null)						// Filter Files based On BackupLocation
                    {
                        if (intDBType == Manager.eDataBaseType.MDB)
                        {
                            if (sBackupLocation == "Local")
                            {sGetLatestSQL = sGetLatestSQL + sAppend + " Mid(FullCatalog.BackupLocation,2,1)='1' ";}
                            else if (sBackupLocation == "Cloud")
                            { sGetLatestSQL = sGetLatestSQL + sAppend + " Mid(FullCatalog.BackupLocation,3,1)='1' ";}
                            else if (sBackupLocation == "Server")
                            {sGetLatestSQL = sGetLatestSQL + sAppend + " Mid(FullCatalog.BackupLocation,1,1)='1' ";}
                        }
                        sAppend = " AND";
                    }
                    sGetLatestSQL = sGetLatestSQL + " GROUP BY FullCatalog.OrigName";		// OrigName value was not fetched from Table
                    // store the command
                    try
                    {
                        // Saved as qryGetLatest, so the date and location filters above decide
                        // which versions count as the latest before FullCatalogLatest joins to it.
                        oleDBCommand1.CommandText = sGetLatestSQL;
                        Manager.WriteLog("RestoreQuery QUERY(4) - " + oleDBCommand1.CommandText, 3);
                        if (oleDBCommand1.Connection.State != ConnectionState.Open)
                        { oleDBCommand1.Connection.Open(); }
                        oleDBCommand1.ExecuteNonQuery();
                    }
                    catch (Exception e)
                    {
                        Manager.WriteLog("Error in RestoreQuery(5)" + e.Message, 0);
                    }

                    // if only the latest version of a file should be restored
                    if (bLatestOnly == true)
                    {
                        // With no set chosen, the latest rows come from FullCatalog joined to
                        // qryGetLatest; with a set, they come from a set-filtered FullCatalogBySet
                        // joined to qryGetLatestBySet.
                        if (lngSetID == 0)
                        {
                            sTable = "FullCatalogLatest";
                            DeleteQuery(sTable);
                            // Needed to add "First(FullCatalog.FullPFolder) AS FullPFolder" 
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                // The join keeps only the catalog row whose ID is the per-name
                                // maximum from qryGetLatest. The outer GROUP BY with First() then
                                // collapses to one row per OrigName carrying the columns the
                                // restore needs. First() is an Access aggregate, and this text is
                                // built only for Access.
                                sSQL = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, First(FullCatalog.ID) AS ID, First(FullCatalog.SetNameID) AS SetNameID, First(FullCatalog.Extension) AS Extension, First(FullCatalog.File) AS File,First(FullCatalog.Restore) AS Restore,First(FullCatalog.OrigSize) AS OrigSize, First(FullCatalog.Status) AS Status, First(FullCatalog.PrepSize) AS PrepSize, First(FullCatalog.Attributes) AS Attributes, First(FullCatalog.Filename) AS Filename, First(FullCatalog.StoreMethod) AS StoreMethod, First(FullCatalog.StoreName) AS StoreName, First(FullCatalog.LPathID) AS LPathID, First(FullCatalog.SetName) AS SetName, First(FullCatalog.SubFolder) AS SubFolder, First(FullCatalog.FullPFolder) AS FullPFolder, First(FullCatalog.Plugin) AS Plugin, First(FullCatalog.PatchName) AS PatchName, First(FullCatalog.DependentFolder) as DependentFolder, First(FullCatalog.Patch) AS Patch, First(FullCatalog.EncryptMethod) AS EncryptMethod, First(FullCatalog.[Delete]) AS [Delete], First(FullCatalog.[FileIndex]) AS [FileIndex], First(FullCatalog.[SourceFolder]) AS [SourceFolder], First(FullCatalog.[SourceFile]) AS [SourceFile] FROM FullCatalog INNER JOIN qryGetLatest ON qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
                            }
                            // Repeats the date filters against the joined FullCatalog rows, always
                            // as Access # literals. Each clause starts with AND because the SELECT
                            // above already ends in a WHERE.
                            if (bAllDate == false)		//Get only files between certain dates
                            {
                                if (sDateSearch == "Before Date")
                                { sSQL = sSQL + "AND FullCatalog.DateStamp <= #" + dtFrom.ToString(ci) + "# "; }
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    { sSQL = sSQL + "AND FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# "; }
                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        { sSQL = sSQL + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# "; }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1);
                                        sSQL = sSQL + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
                                    }
                                }
                                // Location filter used when a date range applies; the else branch
                                // below adds the same filter when all dates are wanted.
                                if (sBackupLocation != null)						// Filter Files based On BackupLocation
                                {
                                    if (intDBType == Manager.eDataBaseType.MDB)
                                    {
                                        if (sBackupLocation == "Local")
                                        { sSQL = sSQL + "AND Mid(FullCatalog.BackupLocation,2,1)='1' "; }
                                        else if (sBackupLocation == "Cloud")
                                        { sSQL = sSQL + "AND Mid(FullCatalog.BackupLocation,3,1)='1' "; }
                                        else if (sBackupLocation == "Server")
                                        { sSQL = sSQL + "AND Mid(FullCatalog.BackupLocation,1,1)='1' "; }
                                    }
                                }
                            }
                            else 
                            {
                                if (sBackupLocation != null)						// Filter Files based On BackupLocation
                                {
                                    if (intDBType == Manager.eDataBaseType.MDB)
                                    {
                                        if (sBackupLocation == "Local")
                                        { sSQL = sSQL + "AND Mid(FullCatalog.BackupLocation,2,1)='1' "; }
                                        else if (sBackupLocation == "Cloud")
                                        { sSQL = sSQL + "AND Mid(FullCatalog.BackupLocation,3,1)='1' "; }
                                        else if (sBackupLocation == "Server")
                                        { sSQL = sSQL + "AND Mid(FullCatalog.BackupLocation,1,1)='1' "; }
                                    }
                                }
                            }

                            // Sorted newest first by date, with ID breaking ties.
                            sSQL = sSQL + "GROUP BY FullCatalog.OrigName ORDER BY First(FullCatalog.DateStamp) DESC, First(FullCatalog.ID) DESC;";
                            // Saved as FullCatalogLatest, which stays in sTable as the source of
                            // the final SELECT.
                            oleDBCommand1.CommandText = "CREATE PROC " + sTable + " AS " + sSQL;
                            Manager.WriteLog("RestoreQuery QUERY(5):" + oleDBCommand1.CommandText, 3);
                            if (oleDBCommand1.Connection.State != ConnectionState.Open)
                            { oleDBCommand1.Connection.Open(); }
                            // A failed create is only logged; the method still goes on to the
                            // final SELECT.
                            try
                            {
                                oleDBCommand1.ExecuteNonQuery();
                            }
                            catch (Exception e)
                            {
                                Manager.WriteLog("Error in RestoreQuery(6) - " + e.Message, 0);
                            }
                        }
                        else
                        {
                            // With a set chosen, FullCatalogBySet is dropped and rebuilt
                            // restricted to that set. Because qryGetLatestBySet reads
                            // FullCatalogBySet by name, this also narrows its grouping.
                            sTable = "FullCatalogBySet";
                            DeleteQuery(sTable);

                            sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore],FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation, FullCatalog.[Delete] AS [Delete], FullCatalog.FileIndex, FullCatalog.[SourceFolder], FullCatalog.[SourceFile] FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID;";
                            // The template ends with ';', so the text is cut at that position to
                            // drop the semicolon before the WHERE is appended. A position of 0 is
                            // treated as keeping the whole string.
                            intPos = sSQL.IndexOf(';');
                            if (intPos == 0)		//Added While Running above Query
                            { intPos = sSQL.Length; }
                            // When sExtQuery is set, an extension condition takes the place of the
                            // set filter. Otherwise rows are limited to the chosen set, for
                            // example "WHERE FullCatalog.SetNameID = 5".
                            if (sExtQuery != null)
                            { sSQL = sSQL.Substring(0, intPos) + " WHERE FullCatalog.Extension " + sExtQuery; }
                            else
                            { sSQL = sSQL.Substring(0, intPos) + " WHERE FullCatalog.SetNameID = " + lngSetID; }
                            // Same date rules as qryGetLatest, always as Access # literals; each
                            // clause starts with " AND" because a WHERE is always present by now.
                            if (bAllDate == false)		//Get only files between certain dates
                            {
                                if (sDateSearch == "Before Date")
                                    sSQL = sSQL + " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(ci) + "# ";
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    { sSQL = sSQL + " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# "; }
                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        { sSQL = sSQL + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# "; }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1);
                                        sSQL = sSQL + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
                                    }
                                }
                            }
                            // Same positional BackupLocation flags as above, built only for
                            // Access.
                            if (sBackupLocation != null)						// Filter Files based On BackupLocation
                            {
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    if (sBackupLocation == "Local")
                                    { sSQL = sSQL + " AND Mid(FullCatalog.BackupLocation,2,1)='1' "; }
                                    else if (sBackupLocation == "Cloud")
                                    { sSQL = sSQL + " AND Mid(FullCatalog.BackupLocation,3,1)='1' "; }
                                    else if (sBackupLocation == "Server")
                                    { sSQL = sSQL + " AND Mid(FullCatalog.BackupLocation,1,1)='1' "; }
                                }
                            }
                            // Saves the set-filtered FullCatalogBySet under the name dropped just
                            // above.
                            oleDBCommand1.CommandText = "CREATE PROC " + sTable + " AS " + sSQL;
                            Manager.WriteLog("RestoreQuery QUERY(6) - " + oleDBCommand1.CommandText, 3);
                            if (oleDBCommand1.Connection.State != ConnectionState.Open)
                            { oleDBCommand1.Connection.Open(); }
                            try
                            {
                                oleDBCommand1.ExecuteNonQuery();
                            }
                            catch (Exception e)
                            {
                                Manager.WriteLog("Error in RestoreQuery(7) : " + e.Message, 0);
                            }
                            sTable = "FullCatalogLatestBySet";
                            // Like FullCatalogLatest, but over the set-filtered FullCatalogBySet
                            // joined to qryGetLatestBySet on the per-name maximum ID. The text is
                            // built only for Access.
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                // Needed to add "First(FullCatalog.FullPFolder) AS FullPFolder" - added DependentFolder
                                sSQL = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, First(FullCatalogBySet.ID) AS ID, First(FullCatalogBySet.SetNameID) AS SetNameID, First(FullCatalogBySet.Extension) AS Extension, First(FullCatalogBySet.OrigSize) AS OrigSize, First(FullCatalogBySet.File) AS File, First(FullCatalogBySet.PrepSize) AS PrepSize,First(FullCatalogBySet.Restore) AS Restore, First(FullCatalogBySet.Status) AS Status, First(FullCatalogBySet.Attributes) AS Attributes, First(FullCatalogBySet.Filename) AS Filename, First(FullCatalogBySet.StoreMethod) AS StoreMethod, First(FullCatalogBySet.StoreName) AS StoreName, First(FullCatalogBySet.LPathID) AS LPathID, First(FullCatalogBySet.SetName) AS SetName, First(FullCatalogBySet.FullPFolder) AS FullPFolder, First(FullCatalogBySet.Plugin) AS Plugin, First(FullCatalogBySet.PatchName) AS PatchName, First(FullCatalogBySet.DependentFolder) as DependentFolder, First(FullCatalogBySet.Patch) AS Patch, First(FullCatalogBySet.SubFolder) AS SubFolder, First(FullCatalogBySet.EncryptMethod) AS EncryptMethod, First(FullCatalogBySet.[Delete]) AS [Delete], First(FullCatalogBySet.[FileIndex]) AS [FileIndex], First(FullCatalogBySet.[SourceFolder]) As [SourceFolder], First(FullCatalogBySet.[SourceFile]) As [SourceFile] From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";
                            }
                            // Unlike FullCatalogLatest, rows with equal dates are not ordered
                            // further by ID here.
                            sSQL = sSQL + "GROUP BY FullCatalogBySet.OrigName ORDER BY First(FullCatalogBySet.DateStamp) DESC;";
                            // Dropped just before its create so CREATE PROC does not collide with
                            // a copy left by an earlier call.
                            DeleteQuery(sTable);
                            oleDBCommand1.CommandText = "CREATE PROC " + sTable + " AS " + sSQL;
                            Manager.WriteLog("RestoreQuery QUERY(7) - " + oleDBCommand1.CommandText, 3);
                            if (oleDBCommand1.Connection.State != ConnectionState.Open)
                            { oleDBCommand1.Connection.Open(); }
                            try
                            {
                                oleDBCommand1.ExecuteNonQuery();
                            }
                            catch (Exception e)
                            {
                                Manager.WriteLog("Error in RestoreQuery(8) - " + e.Message, 0);
                            }
                            // sTable ends as FullCatalogLatestBySet, the source of the final
                            // SELECT.
                            sTable = "FullCatalogLatestBySet";

                        }
                    }
                    else
                    {
                        // Without the latest-only option, every version is read straight from
                        // FullCatalog. The date and location clauses are collected in sFilterQuery
                        // and appended to the final WHERE instead of being saved in a query.
                        sTable = "FullCatalog";
                        if (bAllDate == false)		//Get only files between certain dates
                        {
                            if (sDateSearch == "Before Date")
                            { sFilterQuery = " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(ci) + "# "; }
                            else
                            {
                                // As above, this test always passes, so the lower bound is
                                // assigned first. "Between Dates" or "On Date" then append the
                                // upper bound to it.
                                if (dtFrom.ToString() != null)
                                { sFilterQuery = " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(ci) + "# "; }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    { sFilterQuery = sFilterQuery + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# "; }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    dtTo = dtFrom.AddDays(1);
                                    sFilterQuery = sFilterQuery + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(ci) + "# ";
                                }
                            }
                        }
                        // Each location clause starts with " And" so it can follow the status
                        // clause directly. If no date clause was built, sFilterQuery is still null
                        // here, which C# concatenates as an empty string.
                        if (sBackupLocation != null)						// Filter Files based On BackupLocation
                        {
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                if (sBackupLocation == "Local")
                                { sFilterQuery = sFilterQuery + " And Mid(FullCatalog.BackupLocation,2,1)='1' "; }
                                else if (sBackupLocation == "Cloud")
                                { sFilterQuery = sFilterQuery + " And Mid(FullCatalog.BackupLocation,3,1)='1' "; }
                                else if (sBackupLocation == "Server")
                                { sFilterQuery = sFilterQuery + " And Mid(FullCatalog.BackupLocation,1,1)='1' "; }
                            }
                            sAppend = " AND";
                        }

                    }
                    // Get the latest by SET 

                    if (lngSetID != 0)
                    { sSetQuery = "(" + sTable + ".SetNameID = " + lngSetID + ")"; }
                    else
                    { sSetQuery = null; }
                    // sExtraSQLQuery is built only when sExtQuery is set, and only the per-set
                    // branch of the final SELECT reads it.
                    if (sExtQuery != null)
                    { sExtraSQLQuery = "(" + sTable + ".Extension " + sExtQuery + ")"; }

                    // Each ';'-separated mask becomes one LIKE group, and the groups are joined
                    // with OR, so a row matching any one mask is kept.
                    foreach (string sOneMask in sMask.Split(';'))
                    {
                        sMaskSplit = sOneMask;
                        sMaskIndividual = "";
                        // Single quotes are doubled so a name such as it's.txt stays inside the
                        // SQL string literal.
                        sMaskSplit = sMaskSplit.Replace("'", "''");
                        // The match-all test runs before trimming, so a piece like " *" with a
                        // leading space is not skipped. Skipped pieces add no condition.
                        if (sMaskSplit != "" && sMaskSplit != "*.*" && sMaskSplit != "*")
                        {
                            // A '*' is turned into '%', the LIKE wildcard used here. Masks without
                            // '*' go to the else branch and are shaped the same way from the
                            // trimmed text.
                            if (sMaskSplit.IndexOf("*") >= 0)
                            {
                                // build the mask query
                                {
                                    sMaskIndividual = sMaskSplit.Trim().Replace("*", "%");
                                    if (sMaskQuery != null)
                                    { sMaskQuery = sMaskQuery + " OR "; }

                                    // A mask without a '.' is treated as part of a name or folder.
                                    // It is wrapped in '%' on both sides and tested against
                                    // OrigName, SourceFolder and SourceFile; for example "*report"
                                    // becomes "%report%".
                                    if (sMaskIndividual.Contains(".") == false)
                                    {
                                        if (sMaskIndividual.StartsWith("%") == false)
                                        { sMaskIndividual = "%" + sMaskIndividual; }
                                        if (sMaskIndividual.EndsWith("%") == false)
                                        { sMaskIndividual = sMaskIndividual + "%"; }
                                        sMaskQuery = sMaskQuery + " ((" + sTable + ".OrigName Like '" + sMaskIndividual + "') " + " OR (" + sTable + ".[SourceFolder] Like '" + sMaskIndividual + "') " + " OR (" + sTable + ".[SourceFile] Like '" + sMaskIndividual + "')) "; }
                                    else
                                    {
                                        // cover extensions written as *.zip and *zip
                                        if (sMaskIndividual.Contains("%") == false)
                                        {
                                            sMaskIndividual = "%" + sMaskIndividual;
                                            sMaskIndividual = sMaskIndividual.Replace(".", "%.");
                                        }


                                        // A mask containing '.' is compared with OrigName from
                                        // character FileIndex + 2 onward (Access Mid is 1-based),
                                        // and with SourceFile. For example "*.zip" becomes "%.zip"
                                        // and matches names ending in .zip.
                                        sMaskQuery = sMaskQuery + " (((MID(" + sTable + ".OrigName, " + sTable + ".FileIndex + 2)) Like '" + sMaskIndividual + "') " + " OR (" + sTable + ".[SourceFile] Like '" + sMaskIndividual + "')) "; }
                                }
                            }
                            else
                            {

                                {
                                    // sMaskIndividual was reset to "" at the top of the loop, so
                                    // this always takes the trimmed mask.
                                    if (string.IsNullOrEmpty(sMaskIndividual)) { sMaskIndividual = sMaskSplit.Trim(); }
                                    // Exact Filename
                                    if (sMaskQuery != null)
                                    { sMaskQuery = sMaskQuery + " OR "; }

                                    // Exact names without a '.' are still wrapped in '%', so
                                    // "docs" becomes "%docs%" and matches anywhere in the name or
                                    // folder.
                                    if (sMaskIndividual.Contains(".") == false)
                                    {
                                        if (sMaskIndividual.StartsWith("%") == false)
                                        { sMaskIndividual = "%" + sMaskIndividual; }
                                        if (sMaskIndividual.EndsWith("%") == false)
                                        { sMaskIndividual = sMaskIndividual + "%"; }
                                        sMaskQuery = sMaskQuery + " ((" + sTable + ".OrigName Like '" + sMaskIndividual + "') " + " OR (" + sTable + ".[SourceFolder] Like '" + sMaskIndividual + "') " + " OR (" + sTable + ".[SourceFile] Like '" + sMaskIndividual + "')) "; }
                                    else
                                    {
                                        // cover extensions written as *.zip and *zip
                                        if (sMaskIndividual.Contains("%") == false)
                                        {
                                            // A dotted name with no wildcard gets a leading '%',
                                            // and every '.' becomes '%.'. "report.doc" becomes
                                            // "%report%.doc", which also matches longer stems such
                                            // as "report_v2.doc".
                                            sMaskIndividual = "%" + sMaskIndividual;
                                            sMaskIndividual = sMaskIndividual.Replace(".", "%.");
                                        }

                                        sMaskQuery = sMaskQuery + " (((MID(" + sTable + ".OrigName, " + sTable + ".FileIndex + 2)) Like '" + sMaskIndividual + "') " + " OR (" + sTable + ".[SourceFile] Like '" + sMaskIndividual + "')) "; }
                                }
                            }
                        }
                    } /* end foreach */
                    // The OR list is wrapped so it binds as a single condition beside the AND
                    // clauses below.
                    if (sMaskQuery != null)
                    { sMaskQuery = "(" + sMaskQuery + ")"; }
                    // Status 2 is required in every branch, including the deleted-files one.
                    sStatusQuery = "(" + sTable + ".Status = 2) ";
                    if (lngSetID == 0)
                    {
                        // build the query of which files to restore - without a set
                        sSQL = "SELECT " + sTable + ".* from " + sTable;
                        // Here the match-all test uses the whole sMask, while the loop above
                        // tested each piece. sFilterQuery is appended after the closing
                        // parenthesis and supplies its own leading " AND".
                        if (sMask == "" || sMask == "*.*" || sMask == "*")
                        { sSQL = sSQL + " WHERE " + sStatusQuery; }
                        else
                        { sSQL = sSQL + " WHERE (" + sMaskQuery + " AND " + sStatusQuery + ")"; }
                        if (sFilterQuery != null)
                        { sSQL = sSQL + sFilterQuery; }
                    }
                    else
                    {
                        // With a set chosen, every condition sits inside one pair of parentheses:
                        // the set clause comes first, and each later clause is prefixed with "
                        // AND".
                        sSQL = "SELECT " + sTable + ".* from " + sTable + " WHERE (";
                        if (sSetQuery != null)
                        { sSQL = sSQL + sSetQuery; }
                         if (sExtQuery != null)
                            { sSQL = sSQL + " AND " + sExtraSQLQuery; }
                        if (sMaskQuery != null)
                        { sSQL = sSQL + " AND " + sMaskQuery; }
                        sSQL = sSQL + " AND " + sStatusQuery + "";
                        if (sFilterQuery != null)
                        { sSQL = sSQL + sFilterQuery; }
                        // In this branch sFilterQuery goes inside the closing parenthesis, unlike
                        // the no-set branch above.
                        sSQL += ") ";
                    }
                    // The highest IDs come first, whichever source table was chosen.
                    sSQL = sSQL + " ORDER BY " + sTable + ".ID  DESC";
                    oleDBCommand1.CommandText = sSQL;
                    Manager.WriteLog(" RestoreQuery QUERY(8):" + oleDBCommand1.CommandText);
                    if (oleDBCommand1.Connection.State != ConnectionState.Open)
                    { oleDBCommand1.Connection.Open(); }
                    // On success the reader is returned open. On failure it is set to null, and
                    // only the log records why.
                    try
                    {
                        oleDBReader = oleDBCommand1.ExecuteReader();
                    }
                    catch (Exception e)
                    {
                        oleDBReader = null;
                        Manager.WriteLog("Error in RestoreQuery(9) - " + e.Message, 0);
                    }
                }
                catch (Exception e)
                {
                    // Catches any exception not handled by an inner try, for instance from the
                    // DeleteQuery calls; the reader is then returned as it stands, normally null.
                    Manager.WriteLog("Error in RestoreQuery() - " + e.Message, 0);
                }
            }

            // Null whenever the final query was not run or failed; otherwise an open reader the
            // caller must close.
            return oleDBReader;
        }
    }
}
