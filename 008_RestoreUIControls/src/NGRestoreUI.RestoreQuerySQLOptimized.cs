/*
 * Builds and runs the catalog query that picks the files for a restore, and returns an open
 * SqlDataReader whose connection closes when the caller closes the reader. On the first batch
 * (ENH_Current_Batch zero) it creates stored procedures that wrap a dynamic SELECT and clears
 * older saved queries through DeleteQuery. Later batches reuse those procedures. When a restore is
 * resumed, or the mask is "-1", it reads the marked rows of FullCatalog directly. Otherwise it
 * builds a WHERE clause from the set, mask and date filters, optionally marks the newest version
 * of each matching file, and executes one procedure with that clause and the batch size.
 * Exceptions are logged and leave the result null.
 */
using System;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using System.Data.SqlClient;
using Xceed.FileSystem;
using System.ServiceProcess;
using System.Xml.Serialization;
using Microsoft.Win32;
using System.Data.SqlTypes;
using System.IO;
using System.Data;
using System.Linq;

namespace Restore.UIControls
{
    public partial class NGRestoreUI : UserControl
    {

        #region QueryGeneration

        // this function returns a sqlDataReader object that contains
        // all the information about the files to be restored
        // passes the SetNameID as well as the LatestOnly on/off flag.
        // Only restore files that have [Restore] = 1, and have a 
        // status of 2

        private SqlDataReader RestoreQuery_SQL_OPTIMIZED_SP(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
        {
            string sSQL = null;
            string sInSpec = null;
            string sCommand = null;
            string sInSpecWhere = null;
            string sFilenameFilter = null;
            string sStatusCheck = null;
            string sSelect = null;

            SqlDataReader Result = null;

            string sDateFilter = null;
            // en-US formatting makes the date literals month/day/year in the general pattern. For
            // example, 5 March 2021 14:00 is written as '3/5/2021 2:00:00 PM'.
            System.Globalization.CultureInfo us = new System.Globalization.CultureInfo("en-US");

            Manager.WriteLog("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx");
            Manager.WriteLog("CALLING RestoreQuery_SQL_OPTIMIZED_SP(UI)...");

            Manager.WriteLog("ENH_Current_Batch : " + Manager.ENH_Current_Batch.ToString());

            // Batch zero is the first call of a restore run, so setup such as creating procedures
            // and deleting saved queries happens once per run and not for every batch.
            if (Manager.ENH_Current_Batch == 0)
            {
                #region QRY - 1
                try
                {                    
                    // The procedure turns @TopValue into a row limit: '500' becomes 'TOP 500', and
                    // 0 or less becomes nothing, which returns every row. @input is appended after
                    // the joins, so the caller must pass text that starts with WHERE. OrigName
                    // uses the LongPaths256 folder and file when LPathID is set and the extension
                    // and set match; otherwise it falls back to Filename.
                    sCommand = "CREATE PROC spFullCatalog(@input nvarchar(1000), @TopValue Varchar(15))"
                            + " AS BEGIN DECLARE @sqlCommand nvarchar(max) "
                            + " IF @TopValue > 0 SET @TopValue = 'TOP ' + @TopValue " 
                            + " ELSE SET @TopValue = '' " 
                            + " SET @sqlCommand = 'SET NOCOUNT ON "
                            + "SELECT " + "' + @TopValue + ' " 
                            + " C.[ID], C.DateStamp, C.SetNameID, C.Extension, C.[File], C.[Restore], C.[Status], "
                            + " C.Attributes, C.[Filename], C.StoreMethod, C.StoreName, C.LongPathID, C.OrigSize, "
                            + " C.PrepSize, C.TrfResult, C.PrepResult, C.Patch, C.FullPFolder, '''' AS LongPath, "
                            + " CASE WHEN C.LPathID > 0 AND C.Extension = L.Extension AND C.SetNameID = L.SetNameID THEN (L.SourceFolder + '''' + L.SourceFile) ELSE C.Filename END AS OrigName, "
                            + " C.SubFolder, C.EncryptMethod, C.Plugin, C.ModifiedDate, C.PatchName, C.DependentFolder, "
                            + " C.BackupLocation, C.LPathID, C.[Delete], C.[FileIndex], S.[Name] AS SetName "
                            + " FROM [Catalog] AS C  LEFT OUTER JOIN LongPaths256 AS L ON C.LPathID = L.LPathID "
                            + " INNER JOIN SETNAMES AS S ON C.SetNameID = S.ID "
                            + "' + "
                            + " + @input "
                            + " EXEC (@sqlCommand) "
                            + " END ";



                    // CREATE PROC fails if the procedure already exists, so it is only sent when
                    // check_SP_Exist reports the name absent.
                    if (check_SP_Exist("spFullCatalog") == false)
                    {
                        Manager.WriteLog("Query - " + sCommand);
                        using (SqlConnection dbConnection = new SqlConnection(_ConnString))
                        {
                            SqlCommand dbCommand = new SqlCommand(sCommand, dbConnection);
                            dbConnection.Open();
                            dbCommand.ExecuteNonQuery();
                            dbConnection.Close();
                            dbCommand = null;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure here is only logged; a later EXEC of spFullCatalog then fails in
                    // its own try block and the method returns null.
                    Manager.WriteLog("Excp(Qry 1) - " + ex.Message);
                }
                #endregion
            }

            // A resumed restore ignores the caller's mask and falls into the "-1" branch. That
            // branch restores whatever rows are already marked, without filtering again.
            if (Manager.ResumeRestore || !string.IsNullOrEmpty(Manager.ResumeMask))
            {
                sMask = "-1";
                Manager.WriteLog("ResumeRestore - " + Manager.ResumeRestore);
            }

            if (sMask == "-1")
            {
                #region QRY - 2
                sSQL = "SELECT * FROM FullCatalog WHERE [Restore] = 1";
                // Status 2 together with Restore = 1 selects the rows that are eligible and
                // marked. This branch adds no set, date or name filter, and no TOP limit.
                sSQL = "SELECT * FROM [FullCatalog] "
                   + " WHERE [Restore]=1 "
                   + " AND [Status]=2";

                Manager.WriteLog("QUERY 1 - " + sSQL);
                try
                {
                    // The connection is not wrapped in using because
                    // CommandBehavior.CloseConnection hands its lifetime to the returned reader.
                    // Disposing it here would close the reader before the caller reads it.
                    SqlConnection dbConnection = new SqlConnection(_ConnString);
                    SqlCommand dbCommand = new SqlCommand(sSQL, dbConnection);
                    dbConnection.Open();
                    Result = dbCommand.ExecuteReader(CommandBehavior.CloseConnection);
                }
                catch (Exception ex)
                {
                    Manager.WriteLog("Error in QUERY 1 - " + ex.Message);
                }
                #endregion
            }
            else
            {
                if (Manager.ENH_Current_Batch == 0)
                {
                    #region QRY - 4
                    try
                    {
                        // Removes saved queries by name before the new filters are built; failures
                        // are logged and do not stop the query.
                        DeleteQuery("qryGetLatestBySet");
                        DeleteQuery("qryGetLatest");

                        sSQL = "FullCatalogBySet";

                        sSQL = "FullCatalogLatest";

                        DeleteQuery(sSQL);
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(DeleteViews) - " + ex.Message);
                    }
                    #endregion
                }

                try
                {
                    Manager.WriteLog("Most Recent Version - " + bLatestOnly);
                    string sAlias = "C";
                    // Latest-only and restore-all both use the grouped procedure, which returns
                    // one row per OrigName. Any other request keeps alias C and returns every
                    // matching version.
                    if (bLatestOnly || Manager.Start_RestoreAll)
                    {
                        #region QRY - 5
                        sSQL = "FullCatalogLatest";
                        if (Manager.ENH_Current_Batch == 0)
                        {
                            Manager.WriteLog("Loading Most Recent files...");
                            Manager.WriteLog("Filter by SetID - " + lngSetID);

                            try
                            {
                                sSQL = "FullCatalogLatest";

                                DeleteQuery(sSQL);


                                // The procedure groups FullCatalog by OrigName. DateStamp and ID
                                // take MAX, so versions with IDs 10 and 14 report ID 14. Restore
                                // is converted to int for MAX, so a group counts as marked if any
                                // of its rows is marked. Each other column takes its own MIN
                                // across the group, independently of the others.
                                sCommand = "CREATE PROC spFullCatalogLatest(@input nvarchar(1000), @TopValue Varchar(15)) "
                                + "AS BEGIN "
                                + "DECLARE @sqlCommand nvarchar(max) " 
                                + " IF @TopValue > 0 SET @TopValue = 'TOP ' + @TopValue  ELSE SET @TopValue = '' "
                                + " SET @sqlCommand = "
                                + "'SET NOCOUNT ON SELECT " + "' + @TopValue + ' "
                                + " FC.OrigName AS OrigName, MAX(FC.DateStamp) AS DateStamp, MAX(FC.ID) AS ID, "
                                + " Min(FC.SetNameID) AS SetNameID, Min(FC.Extension) AS Extension, Min(FC.[File]) AS [File], "
                                + " MAX(CONVERT(int, FC.[Restore])) AS [Restore], Min(FC.OrigSize) AS OrigSize, Min(FC.Status) AS Status, "
                                + " Min(FC.PrepSize) AS PrepSize, Min(FC.Attributes) AS Attributes, Min(FC.Filename) AS Filename, "
                                + " Min(FC.StoreMethod) AS StoreMethod, Min(FC.StoreName) AS StoreName, Min(FC.LPathID) AS LPathID, "
                                + " Min(FC.SetName) AS SetName, Min(FC.SubFolder) AS SubFolder, Min(FC.FullPFolder) AS FullPFolder, "
                                + " Min(FC.Plugin) AS Plugin, Min(FC.PatchName) AS PatchName, Min(FC.DependentFolder) AS DependentFolder, "
                                + " Min(FC.Patch) AS Patch, Min(FC.EncryptMethod) AS EncryptMethod "
                                + " FROM FullCatalog FC ' + @input " 
                                + " EXEC (@sqlCommand) "
                                + " END ";
                                
                                if (check_SP_Exist("FullCatalogLatest") == false)
                                {
                                    Manager.WriteLog("QUERY 2 - " + sCommand);
                                    using (SqlConnection dbConnection = new SqlConnection(_ConnString))
                                    {
                                        SqlCommand dbCommand = new SqlCommand(sCommand, dbConnection);
                                        dbConnection.Open();
                                        dbCommand.ExecuteNonQuery();
                                        dbConnection.Close();
                                        dbCommand = null;
                                    }
                                }

                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Excp(QUERY 2) - " + ex.Message);
                            }

                        }
                        // FC must match the alias that spFullCatalogLatest gives FullCatalog,
                        // because every filter below is written with this prefix.
                        sAlias = "FC";
                        #endregion
                    }
                    if (sAlias != "FC")
                    {
                        sSQL = "FullCatalog";
                    }
                    
                    #region QRY - 6 (Filter Query_
                    // The date filter compares DateStamp with culture-formatted literals. "Before
                    // Date" uses only the upper bound dtFrom. Every other value starts with the
                    // lower bound dtFrom; "Between Dates" adds dtTo, and any unlisted value keeps
                    // only the lower bound.
                    sDateFilter = "";
                    if (bAllDate)
                    {
                        sDateFilter = "";
                    }
                    else
                    {
                        switch (sDateSearch)
                        {
                            case "Before Date":
                                sDateFilter = sAlias + ".DateStamp <= '" + dtFrom.ToString(us) + "' ";
                                break;
                            default:
                                if (dtFrom.ToString() != null)
                                {
                                    sDateFilter = sAlias + ".DateStamp >= '" + dtFrom.ToString(us) + "' ";
                                }
                                switch (sDateSearch)
                                {
                                    case "Between Dates":
                                        if (dtTo.ToString() != null)
                                        {
                                            sDateFilter = sDateFilter + " AND  " + sAlias + ".DateStamp <= '" + dtTo.ToString(us) + "' ";
                                        }
                                        break;
                                    case "On Date":
                                        // "On Date" spans dtFrom up to the same time one day
                                        // later, inclusive. From 3/5/2021 12:00:00 AM the upper
                                        // bound becomes 3/6/2021 12:00:00 AM, so a row stamped
                                        // exactly at that midnight also matches.
                                        dtTo = dtFrom.AddDays(1);
                                        sDateFilter = sDateFilter + " AND  " + sAlias + ".DateStamp <= '" + dtTo.ToString(us) + "' ";
                                        break;
                                }
                                break;
                        }

                    }

                    #endregion
                    #region QRY - 7 (Filter Query_
                    sBackupLocation = "";
                    string sCrossFilter = null;
                    if (sBackupLocation != null)
                    {
                        // SUBSTRING is 1-based, so Server reads the first character of
                        // BackupLocation, Local the second and Cloud the third, each compared with
                        // '1'.
                        switch (sBackupLocation)
                        {
                            case "Local":
                                sCrossFilter = " SUBSTRING(" + sAlias + ".BackupLocation,2,1)='1' ";
                                break;
                            case "Cloud":
                                sCrossFilter = " SUBSTRING(" + sAlias + ".BackupLocation,3,1)='1' ";
                                break;
                            case "Server":
                                sCrossFilter = " SUBSTRING(" + sAlias + ".BackupLocation,1,1)='1' ";
                                break;
                        }
                    }

                    // A set ID of 0 adds no set clause. Set 7 with alias C gives "(C.SetNameID =
                    // 7)".
                    if (lngSetID != 0)
                    {
                        sSelect = "(" + sAlias + ".SetNameID = " + lngSetID + ")";
                    }
                    else
                    {
                        sSelect = null;
                    }
                    if (sInSpec != null)
                    {
                        sInSpecWhere = "(" + sAlias + ".Extension " + sInSpec + ")";
                    }

                    sFilenameFilter = "";
                    // Each ';'-separated mask entry gets its quotes doubled so it stays inside the
                    // SQL literal. Empty entries, "*" and "*.*" add nothing, which means no name
                    // filter.
                    foreach (var Val in sMask.Split(';'))
                    {
                        string sFilter = Val;
                        sFilter = sFilter.Replace("'", "''");
                        if (sFilter == "")
                        {
                            sFilter = "*.*";
                        }
                        if ((sFilter == "*.*" || sFilter == "*"))
                        {
                            continue;
                        }
                        string sFile = null;

                        // Stars are removed and the rest is matched anywhere in OrigName, so "a*b"
                        // matches names that contain "ab". Entries without a star are matched the
                        // same way. Entries are ORed: "*.doc;report" gives "(C.OrigName Like
                        // '%.doc%') OR (C.OrigName Like '%report%')".
                        if (sFilter.IndexOf('*') >= 0)
                        {
                            sFile = sFilter.Replace("*", "");
                            if (sFilenameFilter != "")
                            {
                                sFilenameFilter = sFilenameFilter + " OR ";
                            }
                            sFilenameFilter = sFilenameFilter + "(" + sAlias + ".OrigName Like '%" + sFile + "%')";

                        }
                        else
                        {
                            if (sFilenameFilter != "")
                            {
                                sFilenameFilter = sFilenameFilter + " OR ";
                            }
                            sFilenameFilter = sFilenameFilter + "(" + sAlias + ".OrigName Like '%" + sFilter + "%')";

                        }
                    }
                    if (!string.IsNullOrEmpty(sFilenameFilter))
                    {
                        // The OR list is wrapped in brackets so the AND clauses added below cannot
                        // bind to just its last term.
                        sFilenameFilter = "(" + sFilenameFilter + ")";
                    }

                    // The clause always starts with Status = 2, and each filter that is not empty
                    // is ANDed after it in a fixed order: set, extension, file name, date.
                    sCommand = " WHERE (" + sAlias + ".[Status] = 2)";

                    if (!string.IsNullOrEmpty(sSelect))
                    {
                        sCommand = sCommand + " AND " + sSelect;
                    }
                    if (!string.IsNullOrEmpty(sInSpec))
                    {
                        sCommand = sCommand + " AND (" + sInSpecWhere + ")";
                    }
                    if (!string.IsNullOrEmpty(sFilenameFilter))
                    {
                        sCommand = sCommand + " AND (" + sFilenameFilter + ")";
                    }
                    if (!string.IsNullOrEmpty(sDateFilter))
                    {
                        sCommand = sCommand + " AND (" + sDateFilter + ")";
                    }
                    if (!string.IsNullOrEmpty(sStatusCheck))
                    {
                        sCommand = sCommand + " AND (" + sStatusCheck + ")";
                    }
                    #endregion

                    if (Manager.ENH_Current_Batch == 0)
                    {
                        Manager.WriteLog("Function - " + sFunction);
                        Manager.WriteLog("SetWhere - " + sSelect);
                        Manager.WriteLog("sInSpec - " + sInSpec);
                        Manager.WriteLog("InSpecWhere - " + sInSpecWhere);
                        Manager.WriteLog("AllDate - " + bAllDate);
                        Manager.WriteLog("DateSearch - " + sDateSearch);
                        Manager.WriteLog("DateFilter - " + sDateFilter);
                        Manager.WriteLog("BackupLocation - " + sBackupLocation);
                        Manager.WriteLog("FilenameFilter - " + sFilenameFilter);
                        Manager.WriteLog("StatusCheck - " + sStatusCheck);
                    }

                    // Restore-all on the first batch marks records in the database before anything
                    // is read. Because alias FC is forced above, the shared clause fits the "FROM
                    // FullCatalog FC" subquery.
                    if (Manager.Start_RestoreAll && Manager.ENH_Current_Batch == 0)
                    {
                        #region QRY - 8
                        try
                        {
                            int iResult = 0;
                            // For each OrigName that passes the filter, only the row with the
                            // highest ID gets Restore = 1. If a file has IDs 10 and 14, only 14 is
                            // marked.
                            sSQL = "UPDATE [CATALOG] SET [RESTORE] = 1 "
                                + "WHERE [ID] IN "
                                + " (SELECT MAX(FC.ID) AS ID FROM FullCatalog FC "
                                + sCommand
                                + " GROUP BY FC.OrigName) ";
                            Manager.WriteLog("QUERY(Upd) - " + sSQL);
                            using (SqlConnection dbConnection = new SqlConnection(_ConnString))
                            {
                                SqlCommand dbCommand = new SqlCommand(sSQL, dbConnection);
                                // A timeout of 0 lets the update run as long as it needs, because
                                // marking a large catalog can take longer than the default limit.
                                dbCommand.CommandTimeout = 0;
                                dbConnection.Open();
                                iResult = dbCommand.ExecuteNonQuery();
                                Manager.WriteLog("Updated : " + iResult + " record(s).");
                                dbConnection.Close();
                                dbCommand = null;
                            }

                            try
                            {
                                sSQL = "Select COUNT(*) As CNT, Sum(OrigSize) As [OrigSize] FROM [Catalog] WHERE [Restore] = 1";
                                sSQL = "SELECT * FROM vwGetMarkedCount ";

                                DataTable allRecords = new DataTable();
                                // vwGetMarkedCount must return Files and Bytes columns. Empty or
                                // NULL values leave the totals at 0. Bytes is parsed as Int64 and
                                // then formatted by Manager.FileSize for display.
                                allRecords = get_Data(sSQL);
                                if (allRecords != null)
                                {
                                    if (allRecords.Rows.Count > 0)
                                    {                                        
                                        long TotalFiles = 0;
                                        double TotalBytes = 0;
                                        string sDBResult = Convert.ToString(allRecords.Rows[0]["Files"]);
                                        if (!string.IsNullOrEmpty(sDBResult))
                                        {
                                            TotalFiles = Convert.ToInt64(sDBResult);
                                        }
                                        sDBResult = Convert.ToString(allRecords.Rows[0]["Bytes"]);
                                        if (!string.IsNullOrEmpty(sDBResult))
                                        {
                                            TotalBytes = Convert.ToInt64(sDBResult);
                                        }

                                        Manager.ENH_Total_Files_Count = TotalFiles;
                                        Manager.ENH_Total_Bytes_Count = Manager.FileSize(TotalBytes);
                                    }
                                }
                            }
                            catch
                            {
                                // ignored
                            }
                        }
                        catch (Exception ex)
                        {
                            Manager.WriteLog("Excp(Upd) - " + ex.Message);
                        }

                        #endregion
                    }
                    #region QRY - 8.5
                    // The grouped procedure needs GROUP BY OrigName. Restore = 1 sits in the
                    // WHERE, so it filters versions before grouping and MAX(ID) picks the newest
                    // marked version. ORDER BY PrepSize resolves to the aggregated alias, and the
                    // ungrouped path orders by the column itself.
                    if (sAlias == "FC" || Manager.Start_RestoreAll)
                    {
                        sCommand = sCommand + " AND (" + sAlias + ".[Restore] = 1) GROUP BY "
                            + sAlias + ".OrigName ORDER BY PrepSize ASC ";
                    }
                    else
                    {
                        sCommand = sCommand + " AND (" + sAlias + ".[Restore] = 1) ORDER BY PrepSize ASC ";
                    }

                    #endregion

                    try
                    {
                        if (sAlias == "FC" || Manager.Start_RestoreAll)
                        {
                            sSQL = "spFullCatalogLatest";
                        }
                        else
                        {
                            sSQL = "spFullCatalog";
                        }

                        // The batch size becomes @TopValue, so each call returns at most that many
                        // rows, or all of them when the size is 0 or less. The WHERE text has to
                        // fit the 1000-character size declared for @input.
                        string sTopValue = Convert.ToString(Manager.ENH_Batch_Size);
                        Manager.WriteLog("QUERY 8 - Exec " + sSQL + " " + sCommand + ", " + sTopValue);
                        Manager.WriteLog("RQS : RestoreAll - " + Manager.RestoreAll + "; PlugIn - " + sPlugInCheck);
                        // As in the resume branch, the reader owns the connection through
                        // CloseConnection, so the caller must close or dispose the reader to
                        // release it.
                        SqlConnection dbConnection1 = new SqlConnection(_ConnString);
                        SqlCommand dbCommand1 = new SqlCommand(sSQL, dbConnection1);
                        dbCommand1.CommandType = CommandType.StoredProcedure;
                        dbCommand1.Parameters.Add("@input", SqlDbType.NVarChar, 1000).Value = sCommand;
                        dbCommand1.Parameters.Add("@TopValue", SqlDbType.VarChar, 15).Value = sTopValue;
                        // No timeout, because the dynamic grouped SELECT over the full catalog can
                        // run long.
                        dbCommand1.CommandTimeout = 0;
                        dbConnection1.Open();
                        Result = dbCommand1.ExecuteReader(CommandBehavior.CloseConnection);
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in QUERY 8 - " + ex.Message);
                    }
                }
                catch (Exception ex)
                {
                    Manager.WriteLog("Error in RestoreQuery_SQL() - " + ex.Message);
                }
            }
            Manager.WriteLog("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx");

            // Null when a query threw or no reader was opened; the caller must check before
            // reading.
            return Result;
        }

        #endregion
    }
}
