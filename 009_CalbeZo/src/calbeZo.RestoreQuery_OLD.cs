/*
 * Builds and runs the catalog query behind the restore file list, returning an open
 * OleDbDataReader over the matching rows, or null when the statement chain throws. The database is
 * either Access (MDB) or SQL Server, chosen by intDBType, and each statement is written in that
 * dialect: saved queries through CREATE PROC and # date literals for Access, views and quoted date
 * strings for SQL Server. Apart from the "-1" mask, which reads flagged rows directly, the method
 * first drops and recreates a chain of named queries: FullCatalogBySet, qryGetLatestBySet and
 * qryGetLatest. When only the latest versions are wanted it also builds FullCatalogLatest or
 * FullCatalogLatestBySet. These named queries hold the date and backup-location filters, and the
 * method then selects from the last of them, adding the set, name-mask and status conditions.
 * Every step shares one OleDbCommand on the form's oleDB connection, which is opened on demand and
 * left open for the returned reader.
 */
using System;
using System.Windows.Forms;

using System.Data.OleDb;

using Restore.UIControls;




namespace CalbeZo
{
    public partial class calbeZo : System.Windows.Forms.Form
    {
        /// <summary>
        /// Returns an open reader over catalog rows for the restore list, or null if the statements
        /// throw. lngSetID 0 means no set filter, and a non-zero value limits rows to that
        /// SetNameID. bLatestOnly keeps one row per OrigName. sMask is a semicolon-separated list
        /// of name patterns, with "-1" as a separate mode. bAllDate true skips dtFrom, dtTo and
        /// sDateSearch. A null sBackupLocation skips the location test. The caller owns the
        /// returned reader and should close it.
        /// </summary>
        OleDbDataReader RestoreQuery_OLD(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
        {
            // Each statement built below is also written to the log with a QUERY n tag, so the log
            // shows which step ran last before a failure.
            Manager.WriteLog("CALLING RestoreQuery()...");
            // Position of the ';' that ends the FullCatalogBySet text in the per-set branch, used
            // to cut that character off before a WHERE clause is appended.
            int iSemicolon;
            string sql = null;
            // Body of the view or saved query being built in the latest-only branches, reused for
            // each query in turn.
            string theSqlStr = null;
            string theExtensions = null;
            string theSetID = null;
            string theExt = null;
            string theMask = null;
            // OR-joined LIKE tests, one per usable mask entry; it stays null when the mask yields
            // none.
            string sub1Query = null;
            // Status test that every final select applies.
            string sub2Query = null;

            // One command object is reused for every statement. Only CommandText changes, and each
            // branch sets the connection before its first execute.
            OleDbCommand Maincmd = new OleDbCommand();
            // Stays null unless ExecuteReader succeeds, so callers get null after any caught
            // exception.
            OleDbDataReader dr = null;
            string onlylatestSQL = null;
            // Keyword placed before the next qryGetLatest filter. It is WHERE for the first filter
            // and switches to AND once a filter has been written, so the clauses chain correctly
            // whatever subset of filters is present.
            string mastwhere = " WHERE";
            // AND-prefixed date and location filters for the all-versions branch, appended after
            // the final WHERE; it stays null when none apply.
            string theDateQuery = null;
            // A fixed en-US culture, so every date literal is written month first, as in "M/d/yyyy
            // h:mm:ss AM", and the literal text does not change with the machine's regional
            // settings.
            System.Globalization.CultureInfo provider = new System.Globalization.CultureInfo("en-US");

            // A mask of "-1" bypasses all filters and named queries and simply reads the rows
            // flagged in Restore.
            if (sMask == "-1")
            {
                try
                {
                    Maincmd.Connection =oleDB;
                    // Selects rows whose Restore column holds -1. No date, set or location filter
                    // applies in this mode.
                    Maincmd.CommandText = "SELECT * FROM FullCatalog WHERE Restore=-1";


                    Manager.WriteLog("QUERY 1 - " + Maincmd.CommandText);

                    // The shared connection may already be open from an earlier call, and calling
                    // Open on an open OleDbConnection throws. That is why this state check is
                    // repeated before each execute.
                    if (Maincmd.Connection.State != System.Data.ConnectionState.Open)
                    {
                        Maincmd.Connection.Open();
                    }
                    dr = Maincmd.ExecuteReader();
                }
                catch (Exception e1)
                {
                    // The failure is shown to the user and dr stays null, which is what this mode
                    // then returns.
                    MessageBox.Show("Error in Restore File Selection , Error:" + e1.Message + " in RestoreQuery(Mask:-1)");
                }
            }
            else
            {
                // The two grouping queries are dropped first so the CREATE statements below do not
                // collide with copies left by a previous call. Any exception from DeleteQuery here
                // is ignored.
                try
                {
                    DeleteQuery("qryGetLatestBySet");
                    DeleteQuery("qryGetLatest");
                }
                catch (Exception)
                { }
                try
                {
                    Maincmd.Connection = oleDB;
                    string fullcatsql = null;
                    // FullCatalogBySet starts as the unfiltered join. When a set is chosen, the
                    // per-set branch later replaces it with a set-filtered version.
                    string queryName = "FullCatalogBySet";
                    DeleteQuery(queryName);
                    // Its creation sits in its own try, so a failure here is ignored and the later
                    // statements still run against whatever FullCatalogBySet exists.
                    try
                    {
                        if (intDBType == Manager.eDataBaseType.MDB)
                        {
                            // OrigName is the LongPaths path when the row has a matching
                            // LongPathID, and the FullCatalog Filename otherwise. IIF with IsNull
                            // is the Access way to pick the first non-null value.
                            fullcatsql = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IIF(IsNull(LongPaths.[LongPath]),FullCatalog.[Filename],LongPaths.[LongPath]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation, FullCatalog.LPathID ";
                        }
                        else if (intDBType == Manager.eDataBaseType.MSSQL)
                        {
                            // The same column list for SQL Server, where the two-argument IsNull
                            // returns its first argument unless that is null. The result is cast
                            // to nvarchar(max), giving OrigName one fixed type.
                            fullcatsql = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, CAST(IsNull(LongPaths.[LongPath],FullCatalog.[Filename])  AS nvarchar(max)) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation, FullCatalog.LPathID ";
                        }
                        // The RIGHT JOIN keeps every FullCatalog row even without a LongPaths
                        // entry, which lets OrigName fall back to Filename. The INNER JOIN to
                        // SetNames drops rows whose SetNameID has no matching set.
                        fullcatsql += "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID";
                        if (intDBType == Manager.eDataBaseType.MDB)
                        {
                            // Access stores the SELECT as a saved query through CREATE PROC, while
                            // SQL Server gets a view. Either way, later statements can use it by
                            // name.
                            Maincmd.CommandText = "CREATE PROC FullCatalogBySet AS " + fullcatsql;
                        }
                        else if (intDBType == Manager.eDataBaseType.MSSQL)
                        {
                            Maincmd.CommandText = "CREATE VIEW  FullCatalogBySet AS " + fullcatsql;
                        }
                        // Both dialects share the logging and execution steps from here on.
                        Manager.WriteLog("QUERY 2 - " + Maincmd.CommandText);
                        if (Maincmd.Connection.State != System.Data.ConnectionState.Open)
                        {
                            Maincmd.Connection.Open();
                        }
                        // Exceptions from this CREATE are swallowed by the surrounding catch, for
                        // example when the name still exists.
                        Maincmd.ExecuteNonQuery();
                    }
                    catch (Exception)
                    {
                    }

                    if (intDBType == Manager.eDataBaseType.MDB)
                    {
                        // Produces one row per OrigName over FullCatalogBySet, with the highest
                        // DateStamp and the highest ID. FullCatalogLatestBySet later joins on that
                        // ID. Max(ID) and Max(DateStamp) are taken independently, so they need not
                        // come from the same row.
                        Maincmd.CommandText = "CREATE PROC qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.ID) AS ID From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName;";
                    }
                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                    {
                        Maincmd.CommandText = "CREATE VIEW qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";
                    }
                    Manager.WriteLog("QUERY 3 - " + Maincmd.CommandText);
                    if (Maincmd.Connection.State != System.Data.ConnectionState.Open)
                    {
                        Maincmd.Connection.Open();
                    }
                    // Unlike FullCatalogBySet, a failure here is not caught locally. It ends the
                    // whole chain, and the method returns null.
                    Maincmd.ExecuteNonQuery();

                    if (intDBType == Manager.eDataBaseType.MDB)
                    {
                        // qryGetLatest does the same per-name reduction directly on FullCatalog.
                        // The date and location filters below are inserted before its GROUP BY, so
                        // the latest version is chosen only among rows inside the requested range.
                        onlylatestSQL = "CREATE PROC qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";
                    }
                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                    {
                        onlylatestSQL = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";
                    }


                    // Date filters are added only when bAllDate is false; otherwise qryGetLatest
                    // covers all dates.
                    if (!bAllDate)
                    {
                        // Before Date is an inclusive upper bound taken from dtFrom; dtTo is not
                        // consulted in this mode.
                        if (sDateSearch == "Before Date")
                        {
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                // Access needs date literals inside # marks, while SQL Server
                                // takes them as quoted strings. The same en-US text is used for
                                // both.
                                onlylatestSQL = onlylatestSQL + mastwhere + " FullCatalog.DateStamp <= #" + dtFrom.ToString(provider) + "# ";
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                onlylatestSQL = onlylatestSQL + mastwhere + " FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                            }

                            mastwhere = " AND";
                        }
                        else
                        {
                            // Every other mode starts with an inclusive lower bound at dtFrom. A
                            // value of sDateSearch that matches none of the three named strings,
                            // null included, ends up with only this bound.
                            if (dtFrom.ToString() != null)
                            {
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    onlylatestSQL = onlylatestSQL + mastwhere + " FullCatalog.DateStamp >= #" + dtFrom.ToString(provider) + "# ";
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    onlylatestSQL = onlylatestSQL + mastwhere + " FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";
                                }
                                mastwhere = " AND";
                            }

                            // Between Dates adds dtTo as an inclusive upper bound.
                            if (sDateSearch == "Between Dates")
                            {
                                if (dtTo.ToString() != null)
                                {
                                    if (intDBType == Manager.eDataBaseType.MDB)
                                    {
                                        onlylatestSQL = onlylatestSQL + mastwhere + " FullCatalog.DateStamp <= #" + dtTo.ToString(provider) + "# ";
                                    }
                                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                                    {

                                        onlylatestSQL = onlylatestSQL + mastwhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";

                                    }
                                }
                            }
                            else if (sDateSearch == "On Date")
                            {
                                // On Date replaces dtTo with dtFrom plus one day; the change stays
                                // local because DateTime is a value type. With dtFrom at midnight
                                // of day D, the filter keeps stamps from midnight of D through
                                // midnight of D+1, both ends included.
                                dtTo = dtFrom.AddDays(1);
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    onlylatestSQL = onlylatestSQL + mastwhere + " FullCatalog.DateStamp <= #" + dtTo.ToString(provider) + "# ";
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    onlylatestSQL = onlylatestSQL + mastwhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                }
                                mastwhere = " AND";
                            }
                        }
                    }
                    // The backup location filter tests one character of the BackupLocation string:
                    // position 1 for Server, 2 for Local and 3 for Cloud, each matching when that
                    // character is '1'. For example, a value of "011" passes Local and Cloud but
                    // not Server. Any other non-null sBackupLocation adds no test.
                    if (sBackupLocation != null)
                    {
                        if (intDBType == Manager.eDataBaseType.MDB)
                        {
                            if (sBackupLocation == "Local")
                            {
                                onlylatestSQL = onlylatestSQL + mastwhere + " Mid(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                onlylatestSQL = onlylatestSQL + mastwhere + " Mid(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                onlylatestSQL = onlylatestSQL + mastwhere + " Mid(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                        }
                        else if (intDBType == Manager.eDataBaseType.MSSQL)
                        {
                            if (sBackupLocation == "Local")
                            {
                                // SQL Server's Substring is 1-based like Access's Mid, so the
                                // positions are the same in both dialects.
                                onlylatestSQL = onlylatestSQL + mastwhere + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {

                                onlylatestSQL = onlylatestSQL + mastwhere + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {

                                onlylatestSQL = onlylatestSQL + mastwhere + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                        }
                        mastwhere = " AND";
                    }
                    // GROUP BY comes after all filters, so they restrict rows before the per-name
                    // maxima are taken.
                    onlylatestSQL = onlylatestSQL + " GROUP BY FullCatalog.OrigName";
                    Maincmd.CommandText = onlylatestSQL;
                    Manager.WriteLog("QUERY 4 - " + Maincmd.CommandText);

                    if (Maincmd.Connection.State != System.Data.ConnectionState.Open)
                    {
                        Maincmd.Connection.Open();
                    }
                    // The view or saved query is only created here. Nothing reads it until the
                    // latest-only branch joins to it.
                    Maincmd.ExecuteNonQuery();


                    // Latest-only mode builds one more named query that keeps only the row picked
                    // for each OrigName, then points queryName at it for the final select.
                    if (bLatestOnly)
                    {
                        // With no set chosen, FullCatalogLatest is built over the whole catalog,
                        // joined to qryGetLatest.
                        if (lngSetID == 0)
                        {
                            queryName = "FullCatalogLatest";
                            DeleteQuery(queryName);
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                theSqlStr = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
                                // Access uses First() for the carried columns. The join to
                                // qryGetLatest keeps only rows whose ID equals their name's
                                // maximum ID, so with unique IDs each group holds one row and
                                // First returns that row's values.
                                theSqlStr += "First(FullCatalog.ID) AS ID, First(FullCatalog.SetNameID) AS SetNameID, First(FullCatalog.Extension) AS Extension, ";
                                theSqlStr += "First(FullCatalog.File) AS File, First(FullCatalog.Restore) AS Restore, First(FullCatalog.OrigSize) AS OrigSize, First(FullCatalog.Status) AS Status, ";
                                theSqlStr += "First(FullCatalog.PrepSize) AS PrepSize, First(FullCatalog.Attributes) AS Attributes, First(FullCatalog.Filename) AS Filename, ";
                                theSqlStr += "First(FullCatalog.StoreMethod) AS StoreMethod, First(FullCatalog.StoreName) AS StoreName, ";
                                theSqlStr += "First(FullCatalog.LongPathID) AS LongPathID, First(FullCatalog.SetName) AS SetName, First(FullCatalog.SubFolder) AS SubFolder, First(FullCatalog.FullPFolder) AS FullPFolder, ";
                                theSqlStr += "First(FullCatalog.Plugin) AS Plugin, First(FullCatalog.PatchName) AS PatchName, First(FullCatalog.DependentFolder) as DependentFolder, First(FullCatalog.Patch) AS Patch, First(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
                                // Only rows with Status 2 are kept, and the same date and location
                                // filters are repeated below on FullCatalog.
                                theSqlStr += "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                theSqlStr = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
                                // SQL Server has no First aggregate, so Min is used instead. With
                                // one row per group, it yields the same values.
                                theSqlStr += "Min(FullCatalog.ID) AS ID, Min(FullCatalog.SetNameID) AS SetNameID, Min(FullCatalog.Extension) AS Extension, ";
                                // Restore is selected without an aggregate and is therefore also
                                // listed in the SQL Server GROUP BY below.
                                theSqlStr += "Min(FullCatalog.[File]) AS [File], FullCatalog.[Restore] AS [Restore], Min(FullCatalog.OrigSize) AS OrigSize, Min(FullCatalog.Status) AS Status, ";
                                theSqlStr += "Min(FullCatalog.PrepSize) AS PrepSize, Min(FullCatalog.Attributes) AS Attributes, Min(FullCatalog.Filename) AS Filename, ";
                                theSqlStr += "Min(FullCatalog.StoreMethod) AS StoreMethod, Min(FullCatalog.StoreName) AS StoreName, ";
                                theSqlStr += "Min(FullCatalog.LongPathID) AS LongPathID, Min(FullCatalog.SetName) AS SetName, Min(FullCatalog.SubFolder) AS SubFolder, Min(FullCatalog.FullPFolder) AS FullPFolder, ";
                                theSqlStr += "Min(FullCatalog.Plugin) AS Plugin, Min(FullCatalog.PatchName) AS PatchName, Min(FullCatalog.DependentFolder) as DependentFolder, Min(FullCatalog.Patch) AS Patch, Min(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
                                theSqlStr += "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
                            }

                            // These filters mirror those in qryGetLatest, but each is written with
                            // a leading AND because the WHERE clause above already exists.
                            if (!bAllDate)
                            {
                                if (sDateSearch == "Before Date")
                                {
                                    if (intDBType == Manager.eDataBaseType.MDB)
                                    {
                                        theSqlStr += "AND FullCatalog.DateStamp <= #" + dtFrom.ToString(provider) + "# ";
                                    }
                                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                                    {
                                        theSqlStr += "AND FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                                    }
                                }
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    {
                                        if (intDBType == Manager.eDataBaseType.MDB)
                                        {
                                            theSqlStr += "AND FullCatalog.DateStamp >= #" + dtFrom.ToString(provider) + "# ";
                                        }
                                        else if (intDBType == Manager.eDataBaseType.MSSQL)
                                        {
                                            theSqlStr += "AND FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";
                                        }
                                    }

                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        {
                                            if (intDBType == Manager.eDataBaseType.MDB)
                                            {
                                                theSqlStr += "AND FullCatalog.DateStamp <= #" + dtTo.ToString(provider) + "# ";
                                            }
                                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                                            {
                                                theSqlStr += "AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                            }
                                        }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1);
                                        if (intDBType == Manager.eDataBaseType.MDB)
                                        {
                                            theSqlStr += "AND FullCatalog.DateStamp <= #" + dtTo.ToString(provider) + "# ";
                                        }
                                        else if (intDBType == Manager.eDataBaseType.MSSQL)
                                        {
                                            theSqlStr += "AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                        }
                                    }
                                }
                                if (sBackupLocation != null)
                                {
                                    if (intDBType == Manager.eDataBaseType.MDB)
                                    {
                                        if (sBackupLocation == "Local")
                                        {
                                            theSqlStr += "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Cloud")
                                        {
                                            theSqlStr += "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Server")
                                        {
                                            theSqlStr += "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                        }
                                    }
                                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                                    {
                                        if (sBackupLocation == "Local")
                                        {
                                            theSqlStr += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Cloud")
                                        {
                                            theSqlStr += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Server")
                                        {
                                            theSqlStr += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                        }
                                    }
                                }
                            }
                            else if (sBackupLocation != null)
                            {
                                // With bAllDate set, only the location test is added, using the
                                // same character positions as above.
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        theSqlStr += "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        theSqlStr += "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        theSqlStr += "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        theSqlStr += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        theSqlStr += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        theSqlStr += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                            }
                            // Access keeps an ORDER BY in the saved query, newest first, with ID
                            // breaking ties. SQL Server views cannot carry ORDER BY without TOP,
                            // so that version only groups.
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                theSqlStr += "GROUP BY FullCatalog.OrigName ORDER BY First(FullCatalog.DateStamp) DESC, First(FullCatalog.ID) DESC;";
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                theSqlStr += "GROUP BY FullCatalog.OrigName, FullCatalog.[Restore]";
                            }
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                // The assembled text becomes a saved query or view named
                                // FullCatalogLatest, which the final select then reads through
                                // queryName.
                                Maincmd.CommandText = "CREATE PROC " + queryName + " AS " + theSqlStr;
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                Maincmd.CommandText = "CREATE VIEW " + queryName + " AS " + theSqlStr;
                            }
                            Manager.WriteLog("QUERY 5 - " + Maincmd.CommandText);
                            if (Maincmd.Connection.State != System.Data.ConnectionState.Open)
                            {
                                Maincmd.Connection.Open();
                            }
                            Maincmd.ExecuteNonQuery();
                        }
                        else
                        {
                            // A set was chosen, so FullCatalogBySet is dropped and rebuilt
                            // restricted to that set. qryGetLatestBySet refers to FullCatalogBySet
                            // by name, so its per-name maxima now come from this set only.
                            queryName = "FullCatalogBySet";
                            DeleteQuery(queryName);

                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                // The same join as the first FullCatalogBySet, but without
                                // BackupLocation and LPathID in the column list. The location
                                // filter below reads BackupLocation from the FullCatalog table
                                // inside this query's own WHERE.
                                theSqlStr = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, IIF(IsNull([LongPaths.LongPath]),[FullCatalog.Filename],[LongPaths.LongPath]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder ";
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                theSqlStr = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, LongPaths.LongPath, CAST(IsNull(LongPaths.[LongPath],FullCatalog.[Filename])  AS nvarchar(max)) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder ";
                            }
                            theSqlStr += "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID;";
                            // The text ends with ';', so this finds that final character, and the
                            // Substring below drops it before WHERE is appended.
                            iSemicolon = theSqlStr.IndexOf(';');

                            if (iSemicolon == 0)
                            {
                                iSemicolon = theSqlStr.Length;
                            }
                            if (theExtensions != null)
                            {
                                theSqlStr = theSqlStr.Substring(0, iSemicolon) + " WHERE FullCatalog.Extension " + theExtensions;
                            }
                            else
                            {
                                // Restricts the rebuilt FullCatalogBySet to lngSetID, with the
                                // number written directly into the SQL text.
                                theSqlStr = theSqlStr.Substring(0, iSemicolon) + " WHERE FullCatalog.SetNameID = " + lngSetID;
                            }
                            // Date filters follow the set condition with leading spaces, using the
                            // same modes and bounds as in qryGetLatest.
                            if (!bAllDate)
                            {
                                if (sDateSearch == "Before Date")
                                {
                                    if (intDBType == Manager.eDataBaseType.MDB)
                                    {
                                        theSqlStr += " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(provider) + "# ";
                                    }
                                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                                    {
                                        theSqlStr += " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                                    }
                                }
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    {
                                        if (intDBType == Manager.eDataBaseType.MDB)
                                        {
                                            theSqlStr += " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(provider) + "# ";
                                        }
                                        else if (intDBType == Manager.eDataBaseType.MSSQL)
                                        {
                                            theSqlStr += " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";

                                        }

                                    }

                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        {
                                            if (intDBType == Manager.eDataBaseType.MDB)
                                            {
                                                theSqlStr += " AND FullCatalog.DateStamp <= #" + dtTo.ToString(provider) + "# ";
                                            }
                                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                                            {
                                                theSqlStr += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                            }
                                        }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1);
                                        if (intDBType == Manager.eDataBaseType.MDB)
                                        {
                                            theSqlStr += " AND FullCatalog.DateStamp <= #" + dtTo.ToString(provider) + "# ";
                                        }
                                        else if (intDBType == Manager.eDataBaseType.MSSQL)
                                        {
                                            theSqlStr += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                        }
                                    }
                                }
                            }
                            // The location filter uses the same character positions as before and
                            // is appended to the FullCatalogBySet text.
                            if (sBackupLocation != null)
                            {
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        theSqlStr += "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        theSqlStr += "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        theSqlStr += "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        theSqlStr += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        theSqlStr += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        theSqlStr += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                            }
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                Maincmd.CommandText = "CREATE PROC " + queryName + " AS " + theSqlStr;
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                Maincmd.CommandText = "CREATE VIEW " + queryName + " AS " + theSqlStr;
                            }
                            Manager.WriteLog("QUERY 6 - " + Maincmd.CommandText);
                            if (Maincmd.Connection.State != System.Data.ConnectionState.Open)
                            {
                                Maincmd.Connection.Open();
                            }
                            // This execute is not wrapped locally, so a failed rebuild ends the
                            // chain and the method returns null.
                            Maincmd.ExecuteNonQuery();

                            // The second named query for this branch, built on the filtered
                            // FullCatalogBySet joined to qryGetLatestBySet.
                            queryName = "FullCatalogLatestBySet";

                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                theSqlStr = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
                                theSqlStr += "First(FullCatalogBySet.ID) AS ID, First(FullCatalogBySet.SetNameID) AS SetNameID, ";
                                theSqlStr += "First(FullCatalogBySet.Extension) AS Extension, First(FullCatalogBySet.OrigSize) AS OrigSize, First(FullCatalogBySet.File) AS File, ";
                                theSqlStr += "First(FullCatalogBySet.PrepSize) AS PrepSize, First(FullCatalogBySet.Restore) AS Restore, First(FullCatalogBySet.Status) AS Status, ";
                                theSqlStr += "First(FullCatalogBySet.Attributes) AS Attributes, First(FullCatalogBySet.Filename) AS Filename, ";
                                theSqlStr += "First(FullCatalogBySet.StoreMethod) AS StoreMethod, First(FullCatalogBySet.StoreName) AS StoreName, ";
                                theSqlStr += "First(FullCatalogBySet.LongPathID) AS LongPathID, First(FullCatalogBySet.SetName) AS SetName, First(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
                                theSqlStr += "First(FullCatalogBySet.Plugin) AS Plugin, First(FullCatalogBySet.PatchName) AS PatchName, First(FullCatalogBySet.DependentFolder) as DependentFolder, First(FullCatalogBySet.Patch) AS Patch, First(FullCatalogBySet.SubFolder) AS SubFolder, First(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";

                                // The join keeps the row whose ID is its name's maximum within the
                                // set, and Status 2 is required, as in FullCatalogLatest.
                                theSqlStr += "From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                theSqlStr = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
                                theSqlStr += "Min(FullCatalogBySet.ID) AS ID, Min(FullCatalogBySet.SetNameID) AS SetNameID, ";
                                theSqlStr += "Min(FullCatalogBySet.Extension) AS Extension, Min(FullCatalogBySet.OrigSize) AS OrigSize, Min(FullCatalogBySet.[File]) AS [File], ";
                                theSqlStr += "Min(FullCatalogBySet.PrepSize) AS PrepSize, FullCatalogBySet.[Restore] AS [Restore], Min(FullCatalogBySet.Status) AS Status, ";
                                theSqlStr += "Min(FullCatalogBySet.Attributes) AS Attributes, Min(FullCatalogBySet.Filename) AS Filename, ";
                                theSqlStr += "Min(FullCatalogBySet.StoreMethod) AS StoreMethod, Min(FullCatalogBySet.StoreName) AS StoreName, ";
                                theSqlStr += "Min(FullCatalogBySet.LongPathID) AS LongPathID, Min(FullCatalogBySet.SetName) AS SetName, Min(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
                                theSqlStr += "Min(FullCatalogBySet.Plugin) AS Plugin, Min(FullCatalogBySet.PatchName) AS PatchName, Min(FullCatalogBySet.DependentFolder) as DependentFolder, Min(FullCatalogBySet.Patch) AS Patch, Min(FullCatalogBySet.SubFolder) AS SubFolder, Min(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
                                theSqlStr += "From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";
                            }
                            // As with FullCatalogLatest, only the Access version sorts. The SQL
                            // Server version also groups by Restore because that column is not
                            // aggregated.
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                theSqlStr += "GROUP BY FullCatalogBySet.OrigName ORDER BY First(FullCatalogBySet.DateStamp) DESC;";
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                theSqlStr += "GROUP BY FullCatalogBySet.OrigName, FullCatalogBySet.[Restore]";
                            }
                            // The previous FullCatalogLatestBySet is dropped right before the
                            // CREATE so the name is free.
                            DeleteQuery(queryName);
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                Maincmd.CommandText = "CREATE PROC " + queryName + " AS " + theSqlStr;
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                Maincmd.CommandText = "CREATE VIEW " + queryName + " AS " + theSqlStr;
                            }
                            Manager.WriteLog("QUERY 7 - " + Maincmd.CommandText);
                            if (Maincmd.Connection.State != System.Data.ConnectionState.Open)
                            {
                                Maincmd.Connection.Open();
                            }
                            Maincmd.ExecuteNonQuery();
                            // queryName already holds this name, so the final select reads
                            // FullCatalogLatestBySet.
                            queryName = "FullCatalogLatestBySet";
                        }
                    }
                    else
                    {
                        // All versions are wanted, so the final select reads the FullCatalog table
                        // itself. The filters are collected into theDateQuery instead of a named
                        // query.
                        queryName ="FullCatalog";
                        if (!bAllDate)
                        {
                            if (sDateSearch == "Before Date")
                            {
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    // The first date clause assigns theDateQuery, and later
                                    // clauses append to it with +=.
                                    theDateQuery = " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(provider) + "# ";
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    theDateQuery = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                                }
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    if (intDBType == Manager.eDataBaseType.MDB)
                                    {
                                        theDateQuery = " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(provider) + "# ";
                                    }
                                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                                    {
                                        theDateQuery = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";
                                    }
                                }

                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        if (intDBType == Manager.eDataBaseType.MDB)
                                        {
                                            theDateQuery += " AND FullCatalog.DateStamp <= #" + dtTo.ToString(provider) + "# ";
                                        }
                                        else if (intDBType == Manager.eDataBaseType.MSSQL)
                                        {
                                            theDateQuery += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                        }
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    // The same one-day widening as in qryGetLatest: the upper
                                    // bound is dtFrom plus one day, inclusive.
                                    dtTo = dtFrom.AddDays(1);
                                    if (intDBType == Manager.eDataBaseType.MDB)
                                    {
                                        theDateQuery += " AND FullCatalog.DateStamp <= #" + dtTo.ToString(provider) + "# ";
                                    }
                                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                                    {
                                        theDateQuery += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                    }
                                }
                            }
                        }
                        // The location test is appended to theDateQuery. C# string concatenation
                        // treats a null left side as empty, so this also works when no date clause
                        // was written.
                        if (sBackupLocation != null)
                        {
                            if (intDBType == Manager.eDataBaseType.MDB)
                            {
                                if (sBackupLocation == "Local")
                                {
                                    theDateQuery += " And Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                }
                                else if (sBackupLocation == "Cloud")
                                {
                                    theDateQuery += " And Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                }
                                else if (sBackupLocation == "Server")
                                {
                                    theDateQuery += " And Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                }
                            }
                            else if (intDBType == Manager.eDataBaseType.MSSQL)
                            {
                                if (sBackupLocation == "Local")
                                {
                                    theDateQuery += " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                }
                                else if (sBackupLocation == "Cloud")
                                {
                                    theDateQuery += " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                }
                                else if (sBackupLocation == "Server")
                                {
                                    theDateQuery += " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                }
                            }
                            mastwhere = " AND";
                        }
                    }

                    // The set condition is used only in the final select. It is qualified with the
                    // current queryName, so it fits whichever table or view is read.
                    if (lngSetID != 0)
                    {
                        theSetID = "(" + queryName + ".SetNameID = " + lngSetID + ")";
                    }
                    else
                    {
                        theSetID = null;
                    }
                    if (theExtensions != null)
                    {
                        theExt = "(" + queryName + ".Extension " + theExtensions + ")";
                    }
                    // Each ';'-separated mask entry becomes one LIKE test on OrigName. For
                    // example, "*.txt;report" yields (X.OrigName Like '%.txt%') OR (X.OrigName
                    // Like '%report%'), where X is queryName.
                    foreach (string theMask1 in sMask.Split(';'))
                    {
                        theMask = theMask1;
                        // Single quotes are doubled so a name containing an apostrophe stays
                        // inside the SQL string literal.
                        theMask = theMask.Replace("'", "''");
                        // Empty entries and the match-all entries * and *.* add no test.
                        if ((theMask != "") && (theMask != "*.*") && (theMask != "*"))
                        {
                            if (theMask.IndexOf('*') >= 0)
                            {
                                // Every * is removed and the remainder is matched as a substring
                                // anywhere in OrigName, so * is not positional: "a*b" becomes Like
                                // '%ab%'.
                                sql = theMask.Replace("*", "");
                                if (sub1Query != null)
                                {
                                    sub1Query += " OR ";
                                }
                                sub1Query += "(" + queryName + ".OrigName Like '%" + sql + "%')";
                            }
                            else
                            {
                                if (sub1Query != null)
                                {
                                    sub1Query += " OR ";
                                }
                                // Entries without * are also matched as substrings, not as exact
                                // names.
                                sub1Query += "(" + queryName + ".OrigName Like '%" + theMask + "%')";
                            }
                        }
                    }
                    // Outer parentheses keep the OR list grouped when it is joined to other
                    // conditions with AND.
                    if (sub1Query != null)
                    {
                        sub1Query = "(" + sub1Query + ")";
                    }
                    sub2Query = "(" + queryName + ".Status = 2) ";
                    if (lngSetID == 0)
                    {
                        // Without a set, the select applies the mask and Status conditions, then
                        // theDateQuery. theDateQuery is non-null only in the all-versions branch,
                        // because the latest-only branches put their filters into the named
                        // queries.
                        sql = "SELECT " + queryName + ".* from " + queryName;
                        // The mask test is skipped only when the whole sMask string is empty, * or
                        // *.*.
                        if ((sMask == "") || (sMask == "*.*") || (sMask == "*"))
                        {
                            sql = sql + " WHERE " + sub2Query;
                        }
                        else
                        {
                            sql = sql + " WHERE (" + sub1Query + " AND " + sub2Query + ")";
                        }

                        if (theDateQuery != null)
                        {
                            sql = sql + theDateQuery;
                        }
                    }
                    else
                    {
                        // With a set, the conditions are wrapped in one parenthesised group that
                        // starts with the SetNameID test. In latest-only mode, this repeats the
                        // restriction already inside FullCatalogBySet.
                        sql = "SELECT " + queryName + ".* from " + queryName + " WHERE (";

                        if (theSetID != null)
                        {
                            sql += theSetID;
                        }
                        if (theExtensions != null)
                        {
                            sql = sql + " AND " + theExt;
                        }
                        if (sub1Query != null)
                        {
                            sql = sql + " AND " + sub1Query;
                        }
                        // The Status condition is always added. theDateQuery already starts with
                        // AND, so it can follow directly.
                        sql = sql + " AND " + sub2Query;
                        if (theDateQuery != null)
                        {
                            sql += theDateQuery;
                        }
                        sql += ") ";
                    }

                    // Example for lngSetID 5, sMask "*.txt", all versions, all dates and no
                    // location: SELECT FullCatalog.* from FullCatalog WHERE
                    // ((FullCatalog.SetNameID = 5) AND ((FullCatalog.OrigName Like '%.txt%')) AND
                    // (FullCatalog.Status = 2) ).
                    Maincmd.CommandText = sql;
                    Manager.WriteLog("QUERY 8 - " + Maincmd.CommandText);
                    if (Maincmd.Connection.State != System.Data.ConnectionState.Open)
                    {
                        Maincmd.Connection.Open();
                    }
                    // The reader stays attached to the open connection, and nothing in this method
                    // closes either one.
                    dr = Maincmd.ExecuteReader();
                }
                catch (Exception)
                { }
            }
            // Null when the "-1" query failed and a message was shown, or when the second branch
            // threw and the exception was swallowed silently; otherwise the open reader.
            return dr;
        }

    }
}
