/*
 * Builds the list of catalog rows to restore by redefining SQL Server views over the Catalog table
 * and then opening a reader on the result, filtered by backup set, date range, backup location and
 * file mask. RestoreQuery_SQL first redefines FullCatalog, then either reads rows flagged for
 * deletion or drops and recreates a chain of helper views whose names later statements read, so
 * the order of the CREATE steps matters. Each DDL step opens its own connection from _ConnString
 * and logs and swallows its own errors, so a failed step leaves the remaining steps to run against
 * whatever views exist. add_FileIndex adds the Catalog.FileIndex column that FullCatalog and the
 * mask filter read.
 */
using Restore.UIControls;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.IO;
using System.Windows.Forms;
using System.Globalization;

namespace JalriLin
{
    public partial class jalriLin : Form
    {
        #region Restore_SQL            
        /// <summary>
        /// Returns an open reader whose connection stays open until the caller closes the reader,
        /// or null when the final query or an earlier unguarded step throws. lngSetID 0 means no
        /// set filter, and bLatestOnly keeps one row per OrigName. bAllDate turns the date filter
        /// off. Otherwise sDateSearch picks "Before Date" (upper bound dtFrom), "Between Dates"
        /// (dtFrom to dtTo) or "On Date" (dtFrom plus one day); any other text gives only a lower
        /// bound at dtFrom. sBackupLocation "Local", "Cloud" or "Server" tests one character of
        /// BackupLocation, and other values add no location test.
        /// </summary>
        private SqlDataReader RestoreQuery_SQL(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom,
                                            DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch,
                                            string sBackupLocation)
        {
            Manager.WriteLog("CALLING - RestoreQuery_SQL()...", 3);

            int iIndex;
            string sExtension = null;
            string sSQL = null;
            string sExt = null;
            string sSetQry = null;
            string sExtFilter = null;
            string sExtQry = null;
            string sFileList = null;
            string sViewName = null;
            string sWhere = null;
            SqlDataReader oDR = null;
            // sFilteredBy and sAnd start null and stay null when no mask pattern or no date or
            // location test applies; the code further down tests them against null, not against an
            // empty string.
            string sFilteredBy = null;
            string sAnd = null;
            string sMask2 = null;
            // DateTime.ToString(IFormatProvider) uses the general "G" pattern, which joins the
            // short date and long time patterns. Overriding those two here therefore sets the text
            // of every date literal below: eight date digits, a space, and a 24-hour time.
            CultureInfo culture = new CultureInfo("en-US");
            culture.DateTimeFormat.ShortDatePattern = "yyyyMMdd";
            culture.DateTimeFormat.LongTimePattern = "HH:mm:ss";

            try
            {
                // ALTER VIEW needs FullCatalog to exist and every Catalog column it lists,
                // FileIndex included, to be present; otherwise the statement fails, the catch
                // below logs it, and the existing definition stays. OrigName is the long path
                // (SourceFolder, a backslash, SourceFile) when LPathID is above 0 and the
                // LongPaths256 row matches on Extension and SetNameID; otherwise it is Filename.
                // The RIGHT JOIN keeps catalog rows without a long-path row. The INNER JOIN to
                // SetNames drops rows whose SetNameID has no set.
                string sqlview = "ALTER VIEW FullCatalog AS" +
                    " SELECT Catalog.[ID], Catalog.DateStamp, Catalog.SetNameID, Catalog.Extension, Catalog.[File], Catalog.[Restore], Catalog.[Status], Catalog.Attributes, Catalog.[Filename], Catalog.StoreMethod, Catalog.StoreName, Catalog.LongPathID, Catalog.OrigSize, Catalog.PrepSize, Catalog.TrfResult, Catalog.PrepResult, Catalog.Patch, Catalog.FullPFolder," +
                    " '' AS LongPath, CASE WHEN Catalog.LPathID > 0 AND Catalog.Extension = L.Extension AND Catalog.SetNameID = L.SetNameID THEN (L.SourceFolder + '\\' + L.SourceFile) ELSE Catalog.Filename END AS OrigName, Catalog.SubFolder, Catalog.EncryptMethod, Catalog.Plugin, Catalog.ModifiedDate, Catalog.PatchName, Catalog.DependentFolder, Catalog.BackupLocation, Catalog.LPathID, Catalog.[Delete], Catalog.[FileIndex]," +
                    " SetNames.[Name] AS SetName FROM SetNames INNER JOIN (LongPaths256 L RIGHT JOIN [Catalog] ON L.LPathID = Catalog.LPathID) ON SetNames.ID = Catalog.SetNameID ";

                Manager.WriteLog("RestoreQuery_SQL Command(1) - " + sqlview, 3);
                // Each statement gets its own connection. The using block disposes it even when
                // ExecuteNonQuery throws, and the catch only logs.
                using (SqlConnection con = new SqlConnection(_ConnString))
                {
                    SqlCommand objSQLCmd1 = new SqlCommand(sqlview, con);
                    con.Open();
                    objSQLCmd1.ExecuteNonQuery();
                    con.Close();
                    objSQLCmd1 = null;
                }


            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in RestoreQuery_SQL (1) - " + ex.Message, 0);
            }

            // Uses the non-short-circuit | on two bools, so both comparisons run. Either value of
            // sMask returns every FullCatalog row with [Delete] = 1 and Status = 2, and the set,
            // date, location and latest-only arguments are ignored.
            if (sMask == "-1" | sMask == "1")
            {
                sSQL = "SELECT * FROM FullCatalog WHERE [Delete] =1 AND [Status]=2";
                Manager.WriteLog("RestoreQuery_SQL Command(2) : " + sSQL, 3);
                SqlConnection oConn = null;
                try
                {
                    oConn = new SqlConnection(_ConnString);
                    SqlCommand oCmd = new SqlCommand(sSQL, oConn);
                    oConn.Open();
                    // CommandBehavior.CloseConnection hands oConn to the reader, so closing the
                    // reader closes the connection. If Open or ExecuteReader throws, the
                    // connection is closed here and oDR stays null.
                    oDR = oCmd.ExecuteReader(CommandBehavior.CloseConnection);
                }
                catch (Exception ex)
                {
                    Manager.WriteLog("Error in RestoreQuery_SQL(2) : " + ex.Message, 0);
                    if (oConn != null) oConn.Close();
                }
            }
            else
            {
                try
                {
                    // Every view below is made with CREATE VIEW, which SQL Server rejects when the
                    // name already exists, so DeleteQuery is called on each name before its CREATE
                    // runs. Failures of these two calls are ignored.
                    DeleteQuery("qryGetLatestBySet");
                    DeleteQuery("qryGetLatest");
                }
                catch (Exception) { }



                try
                {
                    // FullCatalogBySet is first built over all sets with no filter, and
                    // qryGetLatestBySet below reads it. The set-specific latest-only path later
                    // replaces it with a filtered version.
                    sViewName = "FullCatalogBySet";
                    DeleteQuery(sViewName);

                    try
                    {
                        sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File],FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";
                        Manager.WriteLog("RestoreQuery_SQL Command(3):" + sSQL, 3);
                        using (SqlConnection con = new SqlConnection(_ConnString))
                        {
                            SqlCommand objSQLCmd2 = new SqlCommand("CREATE VIEW  " + sViewName + " AS " + sSQL, con);
                            con.Open();
                            objSQLCmd2.ExecuteNonQuery();
                            con.Close();
                            objSQLCmd2 = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in RestoreQuery_SQL(3) - " + ex.Message, 0);
                    }

                    try
                    {
                        // Groups by OrigName and takes Max of DateStamp and Max of ID separately,
                        // so the two values in one output row can come from different catalog
                        // rows.
                        sSQL = "CREATE VIEW qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";

                        Manager.WriteLog("RestoreQuery_SQL Command(4) -> " + sSQL, 3);
                        using (SqlConnection con = new SqlConnection(_ConnString))
                        {
                            SqlCommand objSQLCmd3 = new SqlCommand(sSQL, con);
                            con.Open();
                            objSQLCmd3.ExecuteNonQuery();
                            con.Close();
                            objSQLCmd3 = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in RestoreQuery_SQL (4) - " + ex.Message);
                    }

                    try
                    {
                        // sWhere holds the connector for the next condition: " WHERE" until one
                        // condition has been added, then " AND". For "Between Dates" this gives
                        // FROM FullCatalog WHERE DateStamp >= 'from' AND DateStamp <= 'to',
                        // followed by GROUP BY.
                        sWhere = " WHERE";
                        sSQL = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";

                        if (!bAllDate)
                        {
                            if (sDateSearch == "Before Date")
                            {
                                // Dates are written as yyyyMMdd HH:mm:ss whatever the user's
                                // culture, so the server reads the text the same under any
                                // language setting.
                                sSQL = sSQL + sWhere + " FullCatalog.DateStamp <= '" + dtFrom.ToString(culture) + "' ";
                                sWhere = " AND";
                            }
                            else
                            {
                                // DateTime.ToString() returns a string for every DateTime, so this
                                // test holds and the lower bound from dtFrom is added for "Between
                                // Dates", "On Date" and any other sDateSearch text.
                                if (dtFrom.ToString() != null)
                                {
                                    sSQL = sSQL + sWhere + " FullCatalog.DateStamp >= '" + dtFrom.ToString(culture) + "' ";
                                    sWhere = " AND";
                                }

                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                        sSQL = sSQL + sWhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(culture) + "' ";
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    // The upper bound is dtFrom plus one day and is inclusive.
                                    // With dtFrom at midnight, the range covers that whole day and
                                    // also the instant of the following midnight.
                                    dtTo = dtFrom.AddDays(1);
                                    sSQL = sSQL + sWhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(culture) + "' ";
                                    sWhere = " AND";
                                }
                            }
                        }

                        // BackupLocation is tested as a string of flag characters with SQL's
                        // 1-based SUBSTRING: position 1 for "Server", 2 for "Local" and 3 for
                        // "Cloud", matching when that character is '1'. A value of "011" matches
                        // Local and Cloud but not Server. When no date test was added, sWhere is
                        // still " WHERE", so this becomes the first condition.
                        if (sBackupLocation != null)
                        {
                            if (sBackupLocation == "Local")
                            {
                                sSQL = sSQL + sWhere + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                sSQL = sSQL + sWhere + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                sSQL = sSQL + sWhere + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                            sWhere = " AND";
                        }

                        // Grouping by OrigName leaves one row per name. FullCatalogLatest joins on
                        // this view's ID column, so the same date and location filters decide
                        // which ID counts as the latest.
                        sSQL += " GROUP BY FullCatalog.OrigName";
                        Manager.WriteLog("QUERY 4 - " + sSQL);

                        using (SqlConnection con = new SqlConnection(_ConnString))
                        {
                            SqlCommand objSQLCmd4 = new SqlCommand(sSQL, con);
                            con.Open();
                            objSQLCmd4.ExecuteNonQuery();
                            con.Close();
                            objSQLCmd4 = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in RestoreQuery_SQL(5) - " + ex.Message, 0);
                    }


                    if (bLatestOnly)
                    {
                        Manager.WriteLog("Loading Most Recent files...", 3);
                        // With lngSetID 0, FullCatalogLatest is built from qryGetLatest with no
                        // set test. Any other ID builds the set-filtered FullCatalogBySet and then
                        // FullCatalogLatestBySet.
                        if (lngSetID == 0)
                        {
                            Manager.WriteLog("Filter by SetID - " + lngSetID, 3);
                            try
                            {

                                sViewName = "FullCatalogLatest";
                                DeleteQuery(sViewName);

                                // Joins FullCatalog to qryGetLatest on ID, so each name keeps only
                                // the row with its highest ID, and only then filters on Status =
                                // 2. A name whose highest-ID row has another status therefore
                                // drops out rather than falling back to an older row. Columns
                                // outside the GROUP BY must be aggregated, which is why they are
                                // wrapped in Min or Max.
                                sSQL = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID, Min(FullCatalog.SetNameID) AS SetNameID, Min(FullCatalog.Extension) AS Extension, Min(FullCatalog.[File]) AS [File], FullCatalog.[Restore] AS [Restore]," +
                                        " Min(FullCatalog.OrigSize) AS OrigSize, Min(FullCatalog.Status) AS Status, Min(FullCatalog.PrepSize) AS PrepSize, Min(FullCatalog.Attributes) AS Attributes, Min(FullCatalog.Filename) AS Filename, Min(FullCatalog.StoreMethod) AS StoreMethod, Min(FullCatalog.StoreName) AS StoreName, Min(FullCatalog.LPathID) AS LPathID," +
                                        " Min(FullCatalog.SetName) AS SetName, Min(FullCatalog.SubFolder) AS SubFolder, Min(FullCatalog.FullPFolder) AS FullPFolder, Min(FullCatalog.Plugin) AS Plugin, Min(FullCatalog.PatchName) AS PatchName, Min(FullCatalog.DependentFolder) as DependentFolder, Min(FullCatalog.Patch) AS Patch, Min(FullCatalog.EncryptMethod) AS EncryptMethod, Max(FullCatalog.FileIndex) AS FileIndex " +
                                        "FROM FullCatalog INNER JOIN qryGetLatest ON qryGetLatest.ID = FullCatalog.ID " +
                                        "WHERE FullCatalog.Status = 2 ";


                                // The base text already ends in WHERE FullCatalog.Status = 2 plus
                                // a space, so each added condition starts with "AND" and relies on
                                // the trailing space of the text before it.
                                if (!bAllDate)
                                {
                                    if (sDateSearch == "Before Date")
                                    {
                                        sSQL = sSQL + "AND FullCatalog.DateStamp <= '" + dtFrom.ToString(culture) + "' ";
                                    }
                                    else
                                    {
                                        if (dtFrom.ToString() != null)
                                        {
                                            sSQL = sSQL + "AND FullCatalog.DateStamp >= '" + dtFrom.ToString(culture) + "' ";
                                        }

                                        if (sDateSearch == "Between Dates")
                                        {
                                            if (dtTo.ToString() != null)
                                                sSQL = sSQL + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(culture) + "' ";
                                        }
                                        else if (sDateSearch == "On Date")
                                        {
                                            dtTo = dtFrom.AddDays(1);
                                            sSQL = sSQL + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(culture) + "' ";
                                        }
                                    }

                                    if (sBackupLocation != null)
                                    {
                                        if (sBackupLocation == "Local")
                                        {
                                            sSQL += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Cloud")
                                        {
                                            sSQL += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Server")
                                        {
                                            sSQL += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                        }
                                    }
                                }
                                else if (sBackupLocation != null)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sSQL += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sSQL += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sSQL += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }

                                // Restore is grouped rather than aggregated, so rows that share an
                                // OrigName but differ in Restore stay separate.
                                sSQL += "GROUP BY FullCatalog.OrigName, FullCatalog.[Restore]";
                                Manager.WriteLog("RestoreQuery_SQL Command(View1) -> CREATE VIEW " + sViewName + " AS " + sSQL, 3);

                                using (SqlConnection con = new SqlConnection(_ConnString))
                                {
                                    SqlCommand objSQLCmd5 = new SqlCommand("CREATE VIEW " + sViewName + " AS " + sSQL, con);
                                    con.Open();
                                    objSQLCmd5.ExecuteNonQuery();
                                    con.Close();
                                    objSQLCmd5 = null;
                                }
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Error in RestoreQuery_SQL(6)" + ex.Message, 0);
                            }
                        }
                        else
                        {
                            // For a specific set, FullCatalogBySet is recreated with a WHERE on
                            // SetNameID plus the date and location filters, replacing the
                            // unfiltered version made above.
                            sViewName = "FullCatalogBySet";
                            DeleteQuery(sViewName);

                            sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation, FullCatalog.FileIndex FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID;";

                            // The literal ends in ';', so iIndex is its last position, and
                            // Substring keeps everything except the semicolon before a WHERE
                            // clause is appended.
                            iIndex = sSQL.IndexOf(';');
                            if ((iIndex == 0))
                                iIndex = sSQL.Length;

                            // When sExt is null, the set ID goes into the text as digits; set 12
                            // gives WHERE FullCatalog.SetNameID = 12. A WHERE is present either
                            // way, so each date condition below starts with " AND".
                            if ((sExt != null))
                                sSQL = sSQL.Substring(0, iIndex) + " WHERE FullCatalog.Extension " + sExt;
                            else
                                sSQL = sSQL.Substring(0, iIndex) + " WHERE FullCatalog.SetNameID = " + lngSetID;


                            if (!bAllDate)
                            {
                                if (sDateSearch == "Before Date")
                                {
                                    sSQL = sSQL + " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(culture) + "' ";
                                }
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    {
                                        sSQL = sSQL + " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(culture) + "' ";
                                    }

                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                            sSQL = sSQL + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(culture) + "' ";
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1);
                                        sSQL = sSQL + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(culture) + "' ";
                                    }
                                }
                            }
                            // The location test here depends on intDBType: the MDB type uses Mid
                            // and MSSQL uses SUBSTRING, both 1-based with the same positions as
                            // above. Any other intDBType adds no location test. The view is still
                            // created through a SqlConnection in every case.
                            if (sBackupLocation != null)
                            {
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sSQL += "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sSQL += "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sSQL += "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sSQL += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sSQL += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sSQL += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                            }
                            try
                            {
                                Manager.WriteLog("QUERY 6 - CREATE VIEW " + sViewName + " AS " + sSQL);
                                using (SqlConnection con = new SqlConnection(_ConnString))
                                {
                                    SqlCommand objSQLCmd2 = new SqlCommand("CREATE VIEW " + sViewName + " AS " + sSQL, con);
                                    con.Open();
                                    objSQLCmd2.ExecuteNonQuery();
                                    con.Close();
                                    objSQLCmd2 = null;
                                }
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Error in QUERY 6 - " + ex.Message);
                            }

                            // FullCatalogLatestBySet keeps rows of the set-filtered
                            // FullCatalogBySet whose ID is the highest within their OrigName. Here
                            // "latest" means the highest ID, not the latest DateStamp. Status = 2
                            // is checked after that choice, as in FullCatalogLatest.
                            sViewName = "FullCatalogLatestBySet";
                            DeleteQuery(sViewName);

                            sSQL = "SELECT FullCatalogBySet.OrigName, FullCatalogBySet.DateStamp, FullCatalogBySet.ID, FullCatalogBySet.SetNameID, FullCatalogBySet.Extension, FullCatalogBySet.OrigSize, FullCatalogBySet.[File], FullCatalogBySet.PrepSize, FullCatalogBySet.[Restore], FullCatalogBySet.[Status], FullCatalogBySet.Attributes, FullCatalogBySet.[Filename], FullCatalogBySet.StoreMethod, FullCatalogBySet.StoreName, FullCatalogBySet.LPathID, FullCatalogBySet.SetName, FullCatalogBySet.FullPFolder, FullCatalogBySet.Plugin, FullCatalogBySet.PatchName, FullCatalogBySet.DependentFolder, FullCatalogBySet.Patch, FullCatalogBySet.SubFolder, FullCatalogBySet.EncryptMethod, FullCatalogBySet.FileIndex " +
   "FROM FullCatalogBySet WHERE FullCatalogBySet.[Status] = 2 AND FullCatalogBySet.[ID] IN (SELECT Max([ID]) FROM FullCatalogBySet GROUP BY OrigName) ";

                            try
                            {
                                Manager.WriteLog("QUERY 7 - CREATE VIEW " + sViewName + " AS " + sSQL);
                                using (SqlConnection con = new SqlConnection(_ConnString))
                                {
                                    SqlCommand objSQLCmd3 = new SqlCommand("CREATE VIEW " + sViewName + " AS " + sSQL, con);
                                    con.Open();
                                    objSQLCmd3.ExecuteNonQuery();
                                    con.Close();
                                    objSQLCmd3 = null;
                                }
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Error in QUERY 7 - " + ex.Message);
                            }
                        }
                    }
                    else
                    {
                        // Without latest-only, the final query reads FullCatalog directly. Date
                        // and location tests go into sAnd, each starting with " AND", and are
                        // appended after the other conditions. sAnd starts null, and C# string
                        // concatenation treats null as empty, so the first append needs no special
                        // case.
                        sViewName = "FullCatalog";
                        if (!bAllDate)
                        {
                            if (sDateSearch == "Before Date")
                            {
                                sAnd = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(culture) + "' ";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    sAnd = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(culture) + "' ";
                                }

                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                        sAnd = sAnd + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(culture) + "' ";
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    dtTo = dtFrom.AddDays(1);
                                    sAnd = sAnd + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(culture) + "' ";
                                }
                            }
                        }

                        if (sBackupLocation != null)
                        {
                            if (sBackupLocation == "Local")
                            {
                                sAnd += " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                sAnd += " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                sAnd += " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                            sWhere = " AND";
                        }
                    }


                    // sSetQry and sExtFilter are built on sViewName, which by now names the view
                    // the final SELECT reads: FullCatalogLatest, FullCatalogLatestBySet or
                    // FullCatalog.
                    if (lngSetID != 0)
                        sSetQry = "(" + sViewName + ".SetNameID = " + lngSetID + ")";
                    else
                        sSetQry = null;

                    if (sExt != null)
                        sExtFilter = "(" + sViewName + ".Extension " + sExt + ")";

                    // sMask is a ';'-separated list of patterns, and their conditions are joined
                    // with OR into sFilteredBy. A null sMask throws at Split; the outer catch logs
                    // it and null is returned.
                    sMask2 = sMask;
                    foreach (var sFile in sMask2.Split(';'))
                    {
                        sFileList = sFile;
                        sExtension = "";
                        // Doubling single quotes keeps a pattern that contains an apostrophe
                        // inside the quoted LIKE literal.
                        sFileList = sFileList.Replace("'", "''");
                        // Empty, "*.*" and "*" entries add no condition, so "*.*;*.doc" filters
                        // only on *.doc.
                        if (sFileList == "" || sFileList == "*.*" || sFileList == "*")
                        {
                            //do nothing
                        }
                        else
                        {
                            // Each '*' becomes the SQL wildcard '%'. A pattern without a dot is
                            // padded with '%' at both ends and matched anywhere in OrigName, so
                            // "*report" becomes "%report%". A pattern with a dot is matched
                            // against the part of OrigName from character FileIndex + 2 to the
                            // end: with FileIndex 5, "*.txt" becomes "%.txt" and is compared with
                            // the text from position 7 on.
                            if (sFileList.IndexOf('*') >= 0)
                            {
                                sExtension = sFileList.Trim().Replace("*", "%");

                                // The OR is added before this pattern's condition, and only when
                                // an earlier pattern already added one, so the list never starts
                                // with OR.
                                if (sFilteredBy != null) { sFilteredBy = sFilteredBy + " OR "; }
                                if (sExtension.Contains(".") == false)
                                {
                                    if (!sExtension.StartsWith("%"))
                                    {
                                        sExtension = "%" + sExtension;
                                    }
                                    if (!sExtension.EndsWith("%"))
                                    {
                                        sExtension += "%";
                                    }
                                    sFilteredBy = sFilteredBy + " (" + sViewName + ".OrigName Like '" + sExtension + "') ";
                                }
                                else
                                {
                                    if (!sExtension.Contains("%"))
                                    {
                                        sExtension = "%" + sExtension;
                                        sExtension = sExtension.Replace(".", "%.");
                                    }
                                    sFilteredBy = sFilteredBy + " ((SUBSTRING(" + sViewName + ".OrigName, " + sViewName + ".FileIndex + 2, len(" + sViewName + ".OrigName) - " + sViewName + ".FileIndex)) Like '" + sExtension + "') ";
                                }
                            }
                            else
                            {
                                // sExtension was reset to "" for this pattern, so the trimmed
                                // pattern is always taken here.
                                if (string.IsNullOrEmpty(sExtension))
                                    sExtension = sFileList.Trim();

                                if (sFilteredBy != null) { sFilteredBy = sFilteredBy + " OR "; }
                                // Without a dot, the pattern is padded with '%' and then wrapped
                                // in '%' again in the LIKE text. So "report" gives LIKE
                                // '%%report%%', which matches the same names as '%report%'.
                                if (sExtension.Contains(".") == false)
                                {
                                    if (!sExtension.StartsWith("%"))
                                    {
                                        sExtension = "%" + sExtension;
                                    }
                                    if (!sExtension.EndsWith("%"))
                                    {
                                        sExtension += "%";
                                    }
                                    sFilteredBy = sFilteredBy + " (" + sViewName + ".OrigName Like '%" + sExtension + "%') ";
                                }
                                else
                                {
                                    // With a dot and no '%', a leading '%' is added and every dot
                                    // becomes "%.". So "report.txt" becomes "%report%.txt", which
                                    // also matches names with other characters between "report"
                                    // and ".txt".
                                    if (!sExtension.Contains("%"))
                                    {
                                        sExtension = "%" + sExtension;
                                        sExtension = sExtension.Replace(".", "%.");
                                    }
                                    sFilteredBy = sFilteredBy + " ((SUBSTRING(" + sViewName + ".OrigName, " + sViewName + ".FileIndex + 2, len(" + sViewName + ".OrigName) - " + sViewName + ".FileIndex)) Like '" + sExtension + "') ";
                                }
                            }
                        }
                    }

                    // The OR list is wrapped in parentheses so that the AND conditions joined to
                    // it apply to every pattern, not only the last one.
                    if (sFilteredBy != null) { sFilteredBy = "(" + sFilteredBy + ")"; }
                    // Every row the final query returns must have Status 2 and a non-null
                    // Filename; both branches below include this test.
                    sExtQry = "(" + sViewName + ".Status = 2) AND (" + sViewName + ".Filename IS NOT NULL)";

                    // With lngSetID 0 there is no set test. The mask test is skipped only when the
                    // whole sMask is empty, "*.*" or "*". sAnd is appended after the WHERE text
                    // and joins it because it starts with " AND".
                    if (lngSetID == 0)
                    {
                        sSQL = "SELECT " + sViewName + ".* from " + sViewName;

                        if (sMask == "" | sMask == "*.*" | sMask == "*")
                        {

                            sSQL = sSQL + " WHERE " + sExtQry;
                        }
                        else
                        {
                            sSQL = sSQL + " WHERE (" + sFilteredBy + " AND " + sExtQry + ")";
                        }
                        if (sAnd != null)
                            sSQL = sSQL + sAnd;
                    }
                    else
                    {
                        // For a specific set, the WHERE opens a parenthesis, starts with sSetQry
                        // (always set when lngSetID is not 0), joins each further test with AND,
                        // and then closes it. For set 12 with one mask pattern, this gives WHERE
                        // ((V.SetNameID = 12) AND (mask) AND (V.Status = 2) AND (V.Filename IS NOT
                        // NULL)).
                        sSQL = "SELECT " + sViewName + ".* from " + sViewName + " WHERE (";
                        if (sSetQry != null)
                            sSQL = sSQL + sSetQry;

                        if (sExt != null)
                            sSQL = sSQL + " AND " + sExtFilter;

                        if (sFilteredBy != null)
                            sSQL = sSQL + " AND " + sFilteredBy;

                        sSQL = sSQL + " AND " + sExtQry;

                        if (sAnd != null)
                            sSQL = sSQL + sAnd;


                        sSQL = sSQL + ") ";

                    }

                    SqlConnection oConn = null;
                    try
                    {
                        // ORDER BY ID DESC returns the highest IDs first. A CommandTimeout of 0
                        // lets the query run with no time limit.
                        sSQL = sSQL + " ORDER BY " + sViewName + ".ID  DESC";
                        Manager.WriteLog("QUERY 8 - " + sSQL);
                        oConn = new SqlConnection(_ConnString);
                        SqlCommand oCmd = new SqlCommand(sSQL, oConn);
                        oCmd.CommandTimeout = 0;
                        oConn.Open();

                        // The reader is kept open and returned. Closing it also closes oConn.
                        oDR = oCmd.ExecuteReader(CommandBehavior.CloseConnection);
                    }
                    catch (Exception ex)
                    {
                        // On failure, no reader owns the connection, so it is closed here and oDR
                        // stays null.
                        Manager.WriteLog("Error in QUERY 8 - " + ex.Message);
                        if (oConn != null) oConn.Close();
                    }
                }

                catch (Exception ex)
                {
                    // Catches errors outside the inner try blocks, such as a null sMask; oDR is
                    // still null on this path.
                    Manager.WriteLog("Error in RestoreQuery_SQL() - " + ex.Message);
                }
            }

            // The caller must close a non-null reader to release its connection.
            return oDR;
        }
        #endregion

        /// <summary>
        /// Makes sure Catalog has a FileIndex column. It reads one row to get the table's columns
        /// and treats a null result from CheckColumnExists as a missing column. It then adds the
        /// column as Int and calls UpdateFieldsWithDefault with "0". The ALTER VIEW in
        /// RestoreQuery_SQL names Catalog.[FileIndex] and fails until this column exists.
        /// </summary>
        private void add_FileIndex()
        {
            Manager.WriteLog("Calling - add_FileIndex()...", 3);
            DataTable record = new DataTable();
            string sStr = "";

            try
            {
                string strSQL = "SELECT Top 1 * FROM [Catalog]";
                record = get_Data(strSQL);
                // When get_Data returns null, no column check is made and nothing is added.
                if (record != null)
                {
                    sStr = CheckColumnExists(record, "FileIndex");
                    if (sStr == null)
                    {
                        AddFieldsWithDefault("Catalog", "FileIndex", "Number", "Int");
                        try
                        {
                            // A failing update is logged on its own and the success message below
                            // is still written. An exception from AddFieldsWithDefault instead
                            // goes to the outer catch and skips that message.
                            UpdateFieldsWithDefault("Catalog", "FileIndex", "0");
                        }
                        catch (Exception ex)
                        {
                            Manager.WriteLog("Excp(add_FileIndex) - " + ex.Message, 0);
                        }
                        Manager.WriteLog("Column FileIndex added successfully to Catalog table.", 3);
                    }

                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(add_FileIndex) - " + ex.Message, 0);
            }
        }
    }

}
