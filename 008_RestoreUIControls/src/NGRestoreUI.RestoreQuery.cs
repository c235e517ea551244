/*
 * Builds a chain of saved queries over the backup catalog and returns a data reader over the files
 * to restore, using Jet SQL syntax such as #date# literals, Mid and First. FullCatalog joins
 * Catalog to its set names and long paths. qryGetLatest and qryGetLatestBySet reduce it to the
 * newest entry per original name. FullCatalogLatest, FullCatalogBySet and FullCatalogLatestBySet
 * build on those, so each view must be dropped and recreated before anything that reads it. The
 * date range, backup location, set ID and semicolon-separated name mask become WHERE conditions on
 * whichever view is the target. In restore-all mode, the first batch marks matching Catalog rows
 * with [Restore] = -1 and counts them. Most failures are only logged and the method carries on, so
 * a null reader is what the caller gets when the final query fails.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Globalization;
using System.Windows.Forms;

namespace Restore.UIControls
{
   public partial class NGRestoreUI : UserControl
   {
        /// <summary>
        /// Returns a reader opened on this.oleDB, or null. A lngSetID of 0 means all sets, and any
        /// other value limits the rows to that SetNameID. When bAllDate is false, sDateSearch
        /// chooses the date condition: "Before Date" uses only dtFrom as an upper bound, "Between
        /// Dates" uses dtFrom and dtTo, "On Date" covers dtFrom plus one day, and any other text
        /// applies only the lower bound dtFrom. A null sBackupLocation adds no location condition.
        /// The connection is opened when needed and left open, because the returned reader still
        /// depends on it.
        /// </summary>
        private OleDbDataReader RestoreQuery(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
        {
            Manager.WriteLog("CALLING RestoreQuery(UI)...");

            int iSqlEnd;
            string strSql = null;
            string strExtensionCondition = null;
            string strExtensionFilter = null;
            string strMaskFilter = null;
            var command = new OleDbCommand();
            OleDbDataReader reader = null;
            string strLatestSql = null;
            string strDateLocationFilter = null;
            string strWhereOrAnd = " WHERE";
            string strTarget = null;
            string strRestoreFilter = null;
            // Dates are formatted with en-US rules, which give month/day/year order. The date
            // literals in the generated SQL therefore read the same whatever culture the machine
            // uses.
            var cultureInfo = new CultureInfo("en-US");

            // The condition reduces to "not restore-all, or SelectedBatch is exactly Batch 1".
            // Later batches of a restore-all run skip this block and reuse the FullCatalog view
            // that the first batch created.
            if (!Manager.IsRestoreAll || !(Manager.SelectedBatch != "Batch 1"))
            {
                command.Connection = this.oleDB;

                try
                {
                    // CREATE PROC below fails if a query with that name already exists, so the old
                    // one is dropped first. A failure here, for example when nothing exists yet,
                    // is only logged, and the CREATE still runs.
                    this.DeleteQuery("FullCatalog");
                }
                catch (Exception eX)
                {
                    Manager.WriteLog("Error - " + eX.Message);
                }

                try
                {
                    // The RIGHT JOIN keeps Catalog rows that have no LongPaths256 entry. For those
                    // rows the folder plus file concatenation is null, so OrigName falls back to
                    // [Filename]. The outer INNER JOIN drops any Catalog row whose SetNameID has
                    // no matching SetNames row.
                    strSql = "SELECT [Catalog].ID, [Catalog].DateStamp, [Catalog].SetNameID, [Catalog].Extension, [Catalog].[File], [Catalog].[Restore], [Catalog].[Delete], [Catalog].Status, [Catalog].Attributes, [Catalog].Filename, [Catalog].StoreMethod, [Catalog].StoreName, [Catalog].LongPathID, [Catalog].OrigSize, [Catalog].PrepSize, [Catalog].TrfResult, [Catalog].PrepResult, [Catalog].Patch, [Catalog].FullPFolder, IIf(IsNull(LongPaths256.[SourceFolder]+''+LongPaths256.[SourceFile]),[Filename],LongPaths256.[SourceFolder]+''+LongPaths256.[SourceFile]) AS OrigName, SetNames.Name AS SetName, [Catalog].SubFolder, [Catalog].EncryptMethod, [Catalog].Plugin, [Catalog].ModifiedDate, [Catalog].PatchName, [Catalog].DependentFolder, [Catalog].BackupLocation, [Catalog].LPathID, [Catalog].FileIndex, LongPaths256.[SourceFolder] AS [SourceFolder], LongPaths256.[SourceFile] AS [SourceFile] FROM SetNames INNER JOIN (LongPaths256 RIGHT JOIN [Catalog] ON LongPaths256.LPathID = [Catalog].LPathID) ON SetNames.ID = [Catalog].SetNameID";

                    // In Jet, CREATE PROC stores a saved query with no parameters. Later
                    // statements select from it by name, as if it were a table.
                    command.CommandText = "CREATE PROC FullCatalog AS " + strSql;
                    Manager.WriteLog("QUERY 0 - " + command.CommandText);

                    if (command.Connection.State != ConnectionState.Open)
                    {
                        command.Connection.Open();
                    }
                    // If creation fails, the error is only logged. Every later query that names
                    // FullCatalog then uses whatever FullCatalog already exists in the database.
                    command.ExecuteNonQuery();
                }
                catch (Exception eX)
                {
                    Manager.WriteLog("Error - " + eX.Message);
                }
            }
            Manager.WriteLog("sMask - " + sMask);

            // A mask of "-1" skips all view building and filtering. It returns every FullCatalog
            // row already marked for restore ([Restore] = -1) whose Status is 2. lngSetID, the
            // dates, the location and bLatestOnly are all ignored on this path.
            if (sMask == "-1")
            {
                try
                {
                    command.Connection = this.oleDB;
                    command.CommandText = "SELECT * FROM FullCatalog WHERE [Restore] = -1 AND [Status] = 2";
                    Manager.WriteLog("QUERY 1 - " + command.CommandText);

                    if (command.Connection.State != ConnectionState.Open)
                    {
                        command.Connection.Open();
                    }
                    reader = command.ExecuteReader();
                }
                catch (Exception ex)
                {
                    // bLoadCustom decides whether the message text comes from the language file
                    // through getcultureText, with the English text as fallback, or is used as
                    // written. In both cases reader stays null and is returned that way.
                    if (this.bLoadCustom)
                    {
                        MessageBox.Show(this.getcultureText(this.langfile, "NGRestore", "sMsg50", "Error in Restore File Selection , Error:") + ex.Message + " " + this.getcultureText(this.langfile, "NGRestore", "sMsg39", "in RestoreQuery(Mask:-1)"), "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1);
                    }
                    else
                    {
                        MessageBox.Show("Error in Restore File Selection , Error:" + ex.Message + " in RestoreQuery(Mask:-1)", "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1);
                    }
                }
            }
            else
            {
                command.Connection = this.oleDB;
                try
                {
                    // Both grouping queries are recreated further down. They are dropped here so
                    // that their CREATE statements do not fail on an existing name.
                    DeleteQuery("qryGetLatestBySet");
                    DeleteQuery("qryGetLatest");
                }
                catch (Exception ex)
                {
                    Manager.WriteLog("Error - " + ex.Message);
                }
                try
                {
                    strTarget = "FullCatalogBySet";
                    // FullCatalogBySet is first rebuilt with no set filter, so qryGetLatestBySet
                    // can be created over it. In the bLatestOnly branch with a set ID, it is
                    // dropped and recreated again with a SetNameID condition.
                    DeleteQuery(strTarget);
                    try
                    {
                        // Takes a subset of FullCatalog's columns and joins SetNames again to
                        // supply SetName. Columns such as [Delete], LongPathID, FileIndex,
                        // SourceFolder and SourceFile are not carried into this view.
                        strSql = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
                        strSql = strSql + "FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";
                        command.CommandText = "CREATE PROC FullCatalogBySet AS " + strSql;
                        Manager.WriteLog("QUERY 2 - " + command.CommandText);

                        if (command.Connection.State != ConnectionState.Open)
                        {
                            command.Connection.Open();
                        }
                        command.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error - " + ex.Message);
                    }
                    try
                    {
                        // Groups by OrigName and takes the largest DateStamp and the largest ID
                        // separately. For a name with ID 10 at the later date and ID 12 at the
                        // earlier date, the row shows the later date with ID 12. Views that join
                        // on this ID then pick row 12.
                        command.CommandText = "CREATE PROC qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.ID) AS ID From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName;";
                        Manager.WriteLog("QUERY 3 - " + command.CommandText);
                        
                        if (command.Connection.State != ConnectionState.Open)
                        {
                            command.Connection.Open();
                        }
                        command.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error - " + ex.Message);
                    }
                    // qryGetLatest groups the whole FullCatalog. The optional date and location
                    // conditions are inserted between FROM and the GROUP BY that is added below,
                    // so they restrict which rows compete for the newest entry.
                    strLatestSql = "CREATE PROC qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";
                    // strWhereOrAnd holds " WHERE" until the first condition is appended and " AND"
                    // afterwards. This keeps the clauses joined correctly whichever filters are
                    // present.
                    if (!bAllDate)
                    {
                        // "Before Date" uses dtFrom as an inclusive upper bound, and dtTo is
                        // ignored.
                        if (sDateSearch == "Before Date")
                        {
                            // intDBType 0 uses #...# date literals and 1 uses quoted strings.
                            // Other values add no date condition, but strWhereOrAnd still switches to "
                            // AND".
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                strLatestSql = strLatestSql + strWhereOrAnd + " FullCatalog.DateStamp <= #" + dtFrom.ToString(cultureInfo) + "# ";
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                strLatestSql = strLatestSql + strWhereOrAnd + " FullCatalog.DateStamp <= '" + dtFrom.ToString(cultureInfo) + "' ";
                            }
                            strWhereOrAnd = " AND";
                        }
                        else
                        {
                            // DateTime.ToString never returns null, so this test always passes.
                            // The lower bound dtFrom is added for every mode other than "Before
                            // Date".
                            if (dtFrom.ToString() != null)
                            {
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    strLatestSql = strLatestSql + strWhereOrAnd + " FullCatalog.DateStamp >= #" + dtFrom.ToString(cultureInfo) + "# ";
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    strLatestSql = strLatestSql + strWhereOrAnd + " FullCatalog.DateStamp >= '" + dtFrom.ToString(cultureInfo) + "' ";
                                }
                                strWhereOrAnd = " AND";
                            }
                            // Only "Between Dates" reads the caller's dtTo as the inclusive upper
                            // bound.
                            if (sDateSearch == "Between Dates")
                            {
                                if (dtTo.ToString() != null)
                                {
                                    if (intDBType == Manager.eDataBaseType.MDB)
                                    {
                                        strLatestSql = strLatestSql + strWhereOrAnd + " FullCatalog.DateStamp <= #" + dtTo.ToString(cultureInfo) + "# ";
                                    }
                                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                                    {
                                        strLatestSql = strLatestSql + strWhereOrAnd + " FullCatalog.DateStamp <= '" + dtTo.ToString(cultureInfo) + "' ";
                                    }
                                }
                            }
                            else if (sDateSearch == "On Date")
                            {
                                // dtTo is replaced with dtFrom plus one day. If dtFrom is
                                // midnight, the window runs from that midnight up to and including
                                // the next midnight. The same recomputation is repeated in each
                                // later branch.
                                dtTo = dtFrom.AddDays(1.0);
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    strLatestSql = strLatestSql + strWhereOrAnd + " FullCatalog.DateStamp <= #" + dtTo.ToString(cultureInfo) + "# ";
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    strLatestSql = strLatestSql + strWhereOrAnd + " FullCatalog.DateStamp <= '" + dtTo.ToString(cultureInfo) + "' ";
                                }
                                strWhereOrAnd = " AND";
                            }
                        }
                    }

                    // BackupLocation is read as a flag string. Position 1 means Server, 2 means
                    // Local and 3 means Cloud, where '1' marks the file as present there. The
                    // location filter applies only when intDBType is 0, yet strWhereOrAnd moves to " AND"
                    // for any value that is not null.
                    if (sBackupLocation != null)
                    {
                        if (intDBType == Manager.eDataBaseType.MDB)
                        {
                            if (sBackupLocation == "Local")
                            {
                                strLatestSql = strLatestSql + strWhereOrAnd + " Mid(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                strLatestSql = strLatestSql + strWhereOrAnd + " Mid(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                strLatestSql = strLatestSql + strWhereOrAnd + " Mid(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                        }
                        strWhereOrAnd = " AND";
                    }

                    // GROUP BY must come after every WHERE condition, so it is added only once all
                    // the filters above have been appended.
                    strLatestSql = strLatestSql + " GROUP BY FullCatalog.OrigName";

                    try
                    {
                        // Creates qryGetLatest. The DROP for it ran at the start of this branch.
                        command.CommandText = strLatestSql;
                        Manager.WriteLog("QUERY 4 - " + command.CommandText);
                        if (command.Connection.State != ConnectionState.Open)
                        {
                            command.Connection.Open();
                        }
                        command.ExecuteNonQuery();
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error - " + ex.Message);
                    }
                    // With bLatestOnly, the target view keeps one row per original name: its
                    // newest catalog entry. Without it, the target is the plain FullCatalog view
                    // and every version of a file can be listed.
                    if (bLatestOnly)
                    {
                        // A set ID of 0 builds FullCatalogLatest across all sets from
                        // qryGetLatest. Any other ID builds the per-set views instead.
                        if (lngSetID == 0L)
                        {
                            strTarget = "FullCatalogLatest";
                            DeleteQuery(strTarget);

                            // The SELECT body is built only for intDBType 0. For any other type,
                            // strSql still holds the FullCatalogBySet text, and the conditions below
                            // are appended to that text.
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                // The INNER JOIN on qryGetLatest.ID keeps, for each name, the rows
                                // carrying the ID chosen by qryGetLatest, and the First()
                                // aggregates read their columns. Status = 2 is tested after that
                                // choice. A name whose chosen entry has any other status drops out
                                // entirely, rather than falling back to an older entry.
                                strSql = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
                                strSql = strSql + "Max(FullCatalog.ID) AS ID, First(FullCatalog.SetNameID) AS SetNameID, First(FullCatalog.Extension) AS Extension, ";
                                strSql = strSql + "First(FullCatalog.File) AS File, First(FullCatalog.Restore) AS Restore, First(FullCatalog.OrigSize) AS OrigSize, First(FullCatalog.Status) AS Status, ";
                                strSql = strSql + "First(FullCatalog.PrepSize) AS PrepSize, First(FullCatalog.Attributes) AS Attributes, First(FullCatalog.Filename) AS Filename, ";
                                strSql = strSql + "First(FullCatalog.StoreMethod) AS StoreMethod, First(FullCatalog.StoreName) AS StoreName, ";
                                strSql = strSql + "First(FullCatalog.LPathID) AS LPathID, First(FullCatalog.SetName) AS SetName, First(FullCatalog.SubFolder) AS SubFolder, First(FullCatalog.FullPFolder) AS FullPFolder, ";
                                strSql = strSql + "First(FullCatalog.Plugin) AS Plugin, First(FullCatalog.PatchName) AS PatchName, First(FullCatalog.DependentFolder) as DependentFolder, First(FullCatalog.Patch) AS Patch, First(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
                                strSql = strSql + "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";

                            }
                            // These conditions repeat the filters already inside qryGetLatest and
                            // always use # delimiters, whatever the database type. Each one starts
                            // with AND because the body above already ends in a WHERE clause.
                            if (!bAllDate)
                            {
                                if (sDateSearch == "Before Date")
                                {
                                    strSql = strSql + "AND FullCatalog.DateStamp <= #" + dtFrom.ToString(cultureInfo) + "# ";
                                }
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    {
                                        strSql = strSql + "AND FullCatalog.DateStamp >= #" + dtFrom.ToString(cultureInfo) + "# ";
                                    }
                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        {
                                            strSql = strSql + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(cultureInfo) + "# ";
                                        }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1.0);
                                        strSql = strSql + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(cultureInfo) + "# ";
                                    }
                                }
                                // The location test runs both inside the date branch and in the
                                // else-if below. The result is that it applies whether or not a
                                // date filter is in use.
                                if (sBackupLocation != null && intDBType == Manager.eDataBaseType.MDB)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        strSql = strSql + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        strSql = strSql + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        strSql = strSql + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                            }
                            else if (sBackupLocation != null && intDBType == Manager.eDataBaseType.MDB)
                            {
                                if (sBackupLocation == "Local")
                                {
                                    strSql = strSql + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                }
                                else if (sBackupLocation == "Cloud")
                                {
                                    strSql = strSql + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                }
                                else if (sBackupLocation == "Server")
                                {
                                    strSql = strSql + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                }
                            }

                            // Newest entries come first, and entries with equal dates are ordered
                            // by descending ID.
                            strSql = strSql + "GROUP BY FullCatalog.OrigName ORDER BY First(FullCatalog.DateStamp) DESC, First(FullCatalog.ID) DESC;";
                            // Saved as FullCatalogLatest. strTarget keeps this name, so the mask,
                            // set and final SELECT statements below all refer to this view.
                            command.CommandText = "CREATE PROC " + strTarget + " AS " + strSql;
                            Manager.WriteLog("QUERY 5 - " + command.CommandText);
                            if (command.Connection.State != ConnectionState.Open)
                            {
                                command.Connection.Open();
                            }
                            try
                            {
                                command.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Error - " + ex.Message);
                            }
                        }
                        else
                        {
                            strTarget = "FullCatalogBySet";
                            DeleteQuery(strTarget);
                            // Same column list as the earlier FullCatalogBySet. This time a
                            // SetNameID condition replaces the terminating semicolon.
                            strSql = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID;";
                            // IndexOf returns -1 when there is no ';', not 0. The literal above
                            // ends in ';', so iSqlEnd is its position and the cut removes the
                            // terminator before WHERE is appended.
                            iSqlEnd = strSql.IndexOf(';');
                            if (iSqlEnd == 0)
                            {
                                iSqlEnd = strSql.Length;
                            }
                            // strExtensionCondition is never assigned in this method, so the SetNameID condition is
                            // the one that always applies.
                            if (strExtensionCondition != null)
                            {
                                strSql = strSql.Substring(0, iSqlEnd) + " WHERE FullCatalog.Extension " + strExtensionCondition;
                            }
                            else
                            {
                                // lngSetID is written into the SQL as a bare number, for example "
                                // WHERE FullCatalog.SetNameID = 7".
                                strSql = strSql.Substring(0, iSqlEnd) + " WHERE FullCatalog.SetNameID = " + lngSetID;
                            }
                            if (!bAllDate)
                            {
                                if (sDateSearch == "Before Date")
                                {
                                    strSql = strSql + " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(cultureInfo) + "# ";
                                }
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    {
                                        strSql = strSql + " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(cultureInfo) + "# ";
                                    }
                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        {
                                            strSql = strSql + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(cultureInfo) + "# ";
                                        }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1.0);
                                        strSql = strSql + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(cultureInfo) + "# ";
                                    }
                                }
                            }
                            if (sBackupLocation != null && intDBType == Manager.eDataBaseType.MDB)
                            {
                                if (sBackupLocation == "Local")
                                {
                                    strSql = strSql + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                }
                                else if (sBackupLocation == "Cloud")
                                {
                                    strSql = strSql + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                }
                                else if (sBackupLocation == "Server")
                                {
                                    strSql = strSql + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                }
                            }
                            // qryGetLatestBySet was saved against the name FullCatalogBySet. Jet
                            // evaluates a saved query when it is run, so once this view is
                            // recreated with the set filter, qryGetLatestBySet groups only this
                            // set's rows.
                            command.CommandText = "CREATE PROC " + strTarget + " AS " + strSql;
                            Manager.WriteLog("QUERY 6 - " + command.CommandText);
                            if (command.Connection.State != ConnectionState.Open)
                            {
                                command.Connection.Open();
                            }
                            try
                            {
                                command.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Error - " + ex.Message);
                            }
                            // FullCatalogLatestBySet keeps one row per name from the filtered set
                            // view, using the ID chosen by qryGetLatestBySet. As in the all-sets
                            // case, Status = 2 is checked after the newest entry has been chosen.
                            strTarget = "FullCatalogLatestBySet";
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                strSql = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
                                strSql = strSql + "Max(FullCatalogBySet.ID) AS ID, First(FullCatalogBySet.SetNameID) AS SetNameID, ";
                                strSql = strSql + "First(FullCatalogBySet.Extension) AS Extension, First(FullCatalogBySet.OrigSize) AS OrigSize, First(FullCatalogBySet.File) AS File, ";
                                strSql = strSql + "First(FullCatalogBySet.PrepSize) AS PrepSize, First(FullCatalogBySet.Restore) AS Restore, First(FullCatalogBySet.Status) AS Status, ";
                                strSql = strSql + "First(FullCatalogBySet.Attributes) AS Attributes, First(FullCatalogBySet.Filename) AS Filename, ";
                                strSql = strSql + "First(FullCatalogBySet.StoreMethod) AS StoreMethod, First(FullCatalogBySet.StoreName) AS StoreName, ";
                                strSql = strSql + "First(FullCatalogBySet.LPathID) AS LPathID, First(FullCatalogBySet.SetName) AS SetName, First(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
                                strSql = strSql + "First(FullCatalogBySet.Plugin) AS Plugin, First(FullCatalogBySet.PatchName) AS PatchName, First(FullCatalogBySet.DependentFolder) as DependentFolder, First(FullCatalogBySet.Patch) AS Patch, First(FullCatalogBySet.SubFolder) AS SubFolder, First(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
                                strSql = strSql + "From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";
                            }
                            // Orders by newest date only, with no ID tie-breaker. This differs
                            // from FullCatalogLatest.
                            strSql = strSql + "GROUP BY FullCatalogBySet.OrigName ORDER BY First(FullCatalogBySet.DateStamp) DESC;";
                            // Dropped right before creation, because this name is not dropped
                            // anywhere else in the method.
                            DeleteQuery(strTarget);
                            command.CommandText = "CREATE PROC " + strTarget + " AS " + strSql;
                            Manager.WriteLog("QUERY 7 - " + command.CommandText);

                            if (command.Connection.State != ConnectionState.Open)
                            {
                                command.Connection.Open();
                            }
                            try
                            {
                                command.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Error - " + ex.Message);
                            }
                            strTarget = "FullCatalogLatestBySet";
                        }
                    }
                    else
                    {
                        // Without bLatestOnly, the date and location conditions are collected in
                        // strDateLocationFilter as a suffix that begins with AND. They are added to the final
                        // WHERE clause later instead of being stored in a view.
                        strTarget = "FullCatalog";
                        // MSSQL date literals use single quotes. Every other database type gets
                        // Jet's # delimiters.
                        string sDateDelim = (intDBType == Manager.eDataBaseType.MSSQL) ? "'" : "#";
                        if (!bAllDate)
                        {
                            if (sDateSearch == "Before Date")
                            {
                                // The filter text begins with " AND", so it can be appended
                                // directly after any WHERE clause built later. Without a date or
                                // location filter it stays null and is left out.
                                strDateLocationFilter = " AND FullCatalog.DateStamp <= " + sDateDelim + dtFrom.ToString(cultureInfo) + sDateDelim + " ";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    strDateLocationFilter = " AND FullCatalog.DateStamp >= " + sDateDelim + dtFrom.ToString(cultureInfo) + sDateDelim + " ";
                                }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        strDateLocationFilter = strDateLocationFilter + " AND FullCatalog.DateStamp <= " + sDateDelim + dtTo.ToString(cultureInfo) + sDateDelim + " ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    dtTo = dtFrom.AddDays(1.0);
                                    strDateLocationFilter = strDateLocationFilter + " AND FullCatalog.DateStamp <= " + sDateDelim + dtTo.ToString(cultureInfo) + sDateDelim + " ";
                                }
                            }
                        }
                        // Location flags are appended to the same suffix. As elsewhere, they apply
                        // only to the MDB type.
                        if (sBackupLocation != null)
                        {
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                if (sBackupLocation == "Local")
                                {
                                    strDateLocationFilter = strDateLocationFilter + " And Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                }
                                else if (sBackupLocation == "Cloud")
                                {
                                    strDateLocationFilter = strDateLocationFilter + " And Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                }
                                else if (sBackupLocation == "Server")
                                {
                                    strDateLocationFilter = strDateLocationFilter + " And Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                }
                            }
                            strWhereOrAnd = " AND";
                        }
                    }
                    // strSetFilter and strExtensionFilter are prefixed with strTarget, so they
                    // name columns of whichever view the final query reads.
                    string strSetFilter;
                    if (lngSetID != 0)
                    {
                        strSetFilter = "(" + strTarget + ".SetNameID = " + lngSetID + ")";
                    }
                    else
                    {
                        strSetFilter = null;
                    }
                    if (strExtensionCondition != null)
                    {
                        strExtensionFilter = "(" + strTarget + ".Extension " + strExtensionCondition + ")";
                    }
                    char[] separator = new char[] { ';' };
                    // Example: "*.doc;report" splits into "*.doc" and "report". The first loses
                    // its stars and becomes Like '%.doc%', the second becomes Like '%report%'.
                    // They are joined with OR and wrapped as "((X.OrigName Like '%.doc%') OR
                    // (X.OrigName Like '%report%'))". Every star is removed wherever it appears,
                    // so "a*b" matches names containing "ab".
                    string[] arrMaskItems = sMask.Split(separator);
                    int index = 0;
                    while (true)
                    {
                        // On exit, strRestoreFilter is reset to the [Restore] = -1 condition. Inside the loop
                        // it was only used as scratch space for the stripped pattern.
                        if (index >= arrMaskItems.Length)
                        {
                            if (strMaskFilter != null)
                            {
                                // The outer parentheses keep the OR list together when it is later
                                // combined with AND conditions.
                                strMaskFilter = "(" + strMaskFilter + ")";
                            }
                            // This restore condition is added to every final SELECT, so the
                            // returned rows are always limited to entries already marked with
                            // [Restore] = -1.
                            strRestoreFilter = "(" + strTarget + ".[Restore] = -1) ";
                            break;
                        }
                        string strMaskItem = arrMaskItems[index];
                        // Each single quote is doubled, so a name containing an apostrophe stays
                        // inside the quoted Like pattern.
                        strMaskItem = strMaskItem.Replace("'", "''");
                        // Empty items and the wildcard-only items "*.*" and "*" add no condition.
                        // A mask made only of such items leaves strMaskFilter null, which means no
                        // name restriction.
                        if ((strMaskItem != "") && ((strMaskItem != "*.*") && (strMaskItem != "*")))
                        {
                            if (strMaskItem.IndexOf('*') >= 0)
                            {
                                strRestoreFilter = strMaskItem.Replace("*", "");
                                if (strMaskFilter != null)
                                {
                                    strMaskFilter = strMaskFilter + " OR ";
                                }
                                strMaskFilter = strMaskFilter + "(" + strTarget + ".OrigName Like '%" + strRestoreFilter + "%')";
                            }
                            else
                            {
                                if (strMaskFilter != null)
                                {
                                    strMaskFilter = strMaskFilter + " OR ";
                                }
                                strMaskFilter = strMaskFilter + "(" + strTarget + ".OrigName Like '%" + strMaskItem + "%')";
                            }
                        }
                        index++;
                    }

                    // Marking happens only on the first batch of a fresh restore-all. Resumed runs
                    // and later batches rely on the [Restore] flags already stored in Catalog.
                    // "Batch 1" matches because stripping "Batch " leaves "1".
                    if (Manager.IsRestoreAll && !Manager.IsResumeRestoreAll && Manager.SelectedBatch.Replace("Batch ", "") == "1")
                    {
                        string strSql_UpdateAll = "";

                        if (lngSetID == 0L)
                        {
                            // For all sets, the subquery selects target-view IDs that pass the
                            // mask, date and location filters. The date and location suffix is
                            // placed inside the subquery's parentheses.
                            strSql_UpdateAll = "Update [Catalog] Set [Restore] = -1 Where [ID] In (SELECT ";
                            strSql_UpdateAll = strSql_UpdateAll + strTarget + ".[ID] from " + strTarget;
                            // For an unfiltered mask strMaskFilter is null, so it is left out. Otherwise
                            // "(null AND ...)" would produce invalid SQL.
                            if (sMask == "" || sMask == "*.*" || sMask == "*")
                            {
                                strSql_UpdateAll = strSql_UpdateAll + " WHERE (" + strTarget + ".[ID] Is Not Null)";
                            }
                            else
                            {
                                strSql_UpdateAll = strSql_UpdateAll + " WHERE (" + strMaskFilter + ")";
                            }
                            if (strDateLocationFilter != null)
                            {
                                strSql_UpdateAll = strSql_UpdateAll + strDateLocationFilter;
                            }
                            strSql_UpdateAll = strSql_UpdateAll + ")";
                        }
                        else
                        {
                            // For one set, the subquery combines the set filter with the optional
                            // extension and mask filters, all inside a single parenthesized WHERE.
                            strSql_UpdateAll = "Update [Catalog] Set [Restore] = -1 Where [ID] In (SELECT ";
                            strSql_UpdateAll = strSql_UpdateAll + strTarget + ".[ID] from " + strTarget + " WHERE (";
                            if (strSetFilter != null)
                            {
                                strSql_UpdateAll = strSql_UpdateAll + strSetFilter;
                            }
                            if (strExtensionCondition != null)
                            {
                                strSql_UpdateAll = strSql_UpdateAll + " AND " + strExtensionFilter;
                            }
                            if (strMaskFilter != null)
                            {
                                strSql_UpdateAll = strSql_UpdateAll + " AND " + strMaskFilter;
                            }
                            // The [Restore] = -1 condition is not applied here, so this UPDATE
                            // marks every row in the view that passes the other filters.
                            strSql_UpdateAll = strSql_UpdateAll + " AND (" + strTarget + ".[ID] Is Not Null)";
                            if (strDateLocationFilter != null)
                            {
                                strSql_UpdateAll = strSql_UpdateAll + strDateLocationFilter;
                            }
                            // The first closing parenthesis ends the WHERE group and the second
                            // ends the IN subquery.
                            strSql_UpdateAll = strSql_UpdateAll + "))";
                        }

                        if (!string.IsNullOrEmpty(strSql_UpdateAll))
                        {
                            if (command.Connection.State != ConnectionState.Open)
                            {
                                command.Connection.Open();
                            }
                            try
                            {
                                command.CommandText = strSql_UpdateAll;
                                command.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Error - " + ex.Message);
                            }
                        }

                        Manager.WriteLog("sNewSQL - " + strSql_UpdateAll);
                    }

                    // This runs on batch 1 of any restore-all, including a resumed one. It waits
                    // two seconds, then counts every Catalog row marked -1 and sums their OrigSize
                    // into Manager.raFilesSelected and Manager.raBytesSelected. The count covers
                    // the whole Catalog table, not just the target view.
                    if (Manager.IsRestoreAll && Manager.SelectedBatch.Replace("Batch ", "") == "1")
                    {
                        string sSQL_Select = "";

                        Manager.WriteLog("Delay 2");
                        System.Threading.Thread.Sleep(2000);
                        try
                        {
                            sSQL_Select = "Select count(*) As CNT, Sum(OrigSize) As [OrigSize] from [Catalog] Where [Restore] = -1";
                            DataTable dtResult = new DataTable();
                            dtResult = get_Data(sSQL_Select);
                            if (dtResult != null && dtResult.Rows.Count > 0)
                            {
                                // When no row is marked, the Sum is null and its text is empty, so
                                // Convert.ToInt64 throws. The empty catch then leaves both
                                // counters unchanged.
                                Manager.raBytesSelected = Convert.ToInt64(dtResult.Rows[0]["OrigSize"].ToString());
                                Manager.raFilesSelected = Convert.ToInt64(dtResult.Rows[0]["CNT"].ToString());
                                Manager.WriteLog("Manager.raFilesSelected : " + Manager.raFilesSelected.ToString());
                                Manager.WriteLog("Manager.raBytesSelected : " + Manager.raBytesSelected.ToString());
                            }
                        }
                        catch { }
                        
                    }

                    // For all sets, the final SELECT repeats the mask, date and location filters
                    // of the first-batch UPDATE and adds the [Restore] = -1 condition.
                    if (lngSetID == 0L)
                    {
                        strSql = "SELECT ";
                        if (Manager.IsBatch)
                        {
                            // With batching, the Login/BatchSize value from the ini file is
                            // inserted as text into "TOP n". An empty value means no row limit.
                            var iniFile = new IniFile(Manager.iniConfigDBpath);
                            var sBatchCnt = "";
                            sBatchCnt = iniFile.IniReadValue("Login", "BatchSize");

                            if (!string.IsNullOrEmpty(sBatchCnt))
                            {
                                strSql = strSql + "TOP " + sBatchCnt + " ";
                            }
                        }
                        strSql = strSql + strTarget + ".* from " + strTarget;

                        // This builds the WHERE clause of the first-batch UPDATE plus the
                        // [Restore] = -1 condition, so the listing and the marked rows line up.
                        if (sMask == "" || sMask == "*.*" || sMask == "*")
                        {
                            // Without a mask, only the restore flag condition is used, followed by
                            // any date or location suffix.
                            strSql = strSql + " WHERE " + strRestoreFilter;
                        }
                        else
                        {
                            strSql = strSql + " WHERE (" + strMaskFilter + " AND " + strRestoreFilter + ")";
                        }
                        if (strDateLocationFilter != null)
                        {
                            strSql = strSql + strDateLocationFilter;
                        }

                    }
                    else
                    {
                        // For one set, all conditions sit inside one parenthesized group: the set,
                        // the optional extension, the mask, the restore flag and the date/location
                        // suffix.
                        strSql = "SELECT ";
                        if (Manager.IsBatch)
                        {
                            var iniFile = new IniFile(Manager.iniConfigDBpath);
                            var sBatchCnt = "";
                            sBatchCnt = iniFile.IniReadValue("Login", "BatchSize");

                            if (!string.IsNullOrEmpty(sBatchCnt))
                            {
                                strSql = strSql + "TOP " + sBatchCnt + " ";
                            }
                        }
                        strSql = strSql + strTarget + ".* from " + strTarget + " WHERE (";
                        if (strSetFilter != null)
                        {
                            strSql = strSql + strSetFilter;
                        }
                        if (strExtensionCondition != null)
                        {
                            strSql = strSql + " AND " + strExtensionFilter;
                        }
                        if (strMaskFilter != null)
                        {
                            strSql = strSql + " AND " + strMaskFilter;
                        }
                        strSql = strSql + " AND " + strRestoreFilter;
                        if (strDateLocationFilter != null)
                        {
                            strSql = strSql + strDateLocationFilter;
                        }
                        strSql = strSql + ") ";
                    }
                    // Batch k > 1 is paged by ID. The same query is run without TOP, sorted by
                    // descending ID, and rows are counted until BatchSize × (k − 1) is reached.
                    // That row's ID becomes the upper bound. Example: with BatchSize 100 and
                    // "Batch 3", the 200th row's ID is taken, and this batch returns the next 100
                    // rows with smaller IDs.
                    if (Manager.IsBatch)
                    {
                        if (!string.IsNullOrEmpty(Manager.SelectedBatch))
                        {
                            var iniFile = new IniFile(Manager.iniConfigDBpath);
                            var sBatchCnt = "";
                            sBatchCnt = iniFile.IniReadValue("Login", "BatchSize");
                            double SelectId = 0;
                            if (Manager.SelectedBatch.Replace("Batch ", "") == "1")
                            {
                                SelectId = 0;
                            }
                            else
                            {
                                string sTempSql = strSql;
                                sTempSql = sTempSql.Replace("TOP " + sBatchCnt, "");
                                sTempSql = sTempSql + " ORDER BY " + strTarget + ".ID DESC";

                                DataTable dtTemp = new DataTable();
                                dtTemp = get_Data(sTempSql);
                                if (dtTemp != null && dtTemp.Rows.Count > 0)
                                {
                                    double selectCount = 0;
                                    // If fewer rows exist than the earlier batches would use, the
                                    // loop ends without breaking. SelectId then holds the last
                                    // row's ID, the smallest one.
                                    for (int i = 0; i < dtTemp.Rows.Count; i++)
                                    {
                                        selectCount = selectCount + 1;

                                        SelectId = Convert.ToInt64(dtTemp.Rows[i]["ID"].ToString());

                                        if (selectCount == Convert.ToInt64(Convert.ToInt64(sBatchCnt) * (Convert.ToInt64(Manager.SelectedBatch.Replace("Batch ", "")) - 1)))
                                        {
                                            selectCount = 0;
                                            break;
                                            
                                        }

                                    }
                                }
                                dtTemp = null;
                            }
                            if (Manager.IsRestoreAll)
                            {
                                strSql = strSql + " AND " + strTarget + ".[Restore] = -1";
                            }
                            // SelectId stays 0 for batch 1, and also when the paging query returns
                            // no rows. In those cases no ID bound is added and TOP alone limits
                            // the result.
                            if (SelectId > 0 && !string.IsNullOrEmpty(sBatchCnt))
                            {
                                strSql = strSql + " AND (" + strTarget + ".ID < " + SelectId + ")";
                            }
                            // Descending ID order has to match the order used to find SelectId, so
                            // that consecutive batches do not overlap.
                            strSql = strSql + " ORDER BY " + strTarget + ".ID DESC";
                        }
                    }
                    else
                    {
                        // Without batching, restore-all lists rows by descending ID. The normal
                        // listing is sorted by original name.
                        if (Manager.IsRestoreAll)
                        {
                            strSql = strSql + " AND " + strTarget + ".[Restore] = -1";
                        }
                        if (Manager.IsRestoreAll)
                        {
                            strSql = strSql + " ORDER BY " + strTarget + ".ID DESC";
                        }
                        else
                        {
                            strSql = strSql + " ORDER BY " + strTarget + ".OrigName ";
                        }
                    }
                    // DoEvents handles pending window messages before and after the two-second
                    // pause, so the control can still repaint while this method blocks the UI
                    // thread.
                    Application.DoEvents();
                    Manager.WriteLog("Delay 2");
                    System.Threading.Thread.Sleep(2000);
                    Application.DoEvents();
                    command.CommandText = strSql;
                    Manager.WriteLog("QUERY 8 - " + command.CommandText);
                    Manager.WriteLog(string.Concat(new object[] { "RQ : RestoreAll - ", Manager.RestoreAll, "; PlugIn - ", this.sPlugInCheck }));

                    if (command.Connection.State != ConnectionState.Open)
                    {
                        command.Connection.Open();
                    }
                    try
                    {                        
                        // The reader keeps the connection busy until the caller closes it.
                        reader = command.ExecuteReader();
                    }
                    catch (Exception ex)
                    {
                        // On failure the method returns null instead of throwing. The caller has
                        // to check for null before reading.
                        reader = null;
                        Manager.WriteLog("Error - " + ex.Message);
                    }
                }
                catch (Exception ex)
                {
                    // Any other exception raised while the SQL is being built, including
                    // conversion errors in the batch paging, ends up here. Because reader is
                    // assigned only by ExecuteReader, it is still null in that case.
                    Manager.WriteLog("Error in RestoreQuery() - " + ex.Message);
                }
            }
            return reader;
        }
    }
}
