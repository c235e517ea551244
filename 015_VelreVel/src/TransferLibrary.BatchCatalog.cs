/*
 * Copies one set's catalog rows from the Catalog_Temp table of a Jet database into the Catalog
 * table of a transfer database over OLE DB, and also updates or clears temp rows.
 * InsertPrimaryCatalogforTransBatch_MDB drives the copy: GetCatalogTempRecordsforBatch builds a
 * stage '4' query and runs it through getDataforBatch_OLDB, each returned row is inserted, and
 * then its temp record is deleted by ID through DeleteCatalogTempforTranspBatch_MDB. When no stage
 * 4 rows are found after preparation is flagged complete, the fetch may mark the batch finished
 * through the shared BatchStatus and TransCompleted fields. Each method catches its own
 * exceptions, logs them, and returns 0, null or false instead of throwing. Most tracing runs only
 * when strNpLog is "True" or "Trans".
 */
using System;
using System.IO;
using System.Data;
using System.Data.OleDb;
using System.Windows.Forms;

namespace VelreVel
{
    public partial class TransferLibrary
    {
        #region "Private Common Functions"
        /// <summary>
        /// Sets ProcessStage on the single row of strTableName matched by SetNameID and ID in the
        /// Jet file at strDBPath plus strDBName. Returns the number of rows updated, which is 0
        /// when no row matches or when any step fails.
        /// </summary>
        private int UpdatePreparedFiles_OLDB(Int64 ID, Int64 SetNameID, string sValue, string strDBPath, string strDBName, string strTableName)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling UpdatePreparedFiles_OLDB().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            string sConnString = null;
            int intAffectedRows = 0;
            OleDbCommand cmd = null;

            try
            {
                // The data source is the directory from AppendBS followed by the file name, so
                // strDBName must be a bare file name rather than a path.
                sConnString = "Provider=Microsoft.Jet.Oledb.4.0;Data Source=" + AppendBS(strDBPath) + strDBName + "; Mode=16";
                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("UpdatePreparedFiles_OLDB() --> dbConn : " + sConnString.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                using (OleDbConnection con = new OleDbConnection(sConnString))
                {
                    string sQuery = "";
                    // The values "3", "0" and "2" change only ProcessStage. Any other value, null
                    // included, also sets Status to 2 and TrfResult to 0. For example, sValue "4"
                    // produces ProcessStage '4', Status 2 and TrfResult 0.
                    if (sValue == "3")
                    {
                        sQuery = "UPDATE " + strTableName + " SET ProcessStage  = @ProcessStage WHERE SetNameID = " + SetNameID + " And [ID] = " + ID;
                    }
                    else if (sValue == "0")
                    {
                        sQuery = "UPDATE " + strTableName + " SET ProcessStage  = @ProcessStage WHERE SetNameID = " + SetNameID + " And [ID] = " + ID;
                    }
                    else if (sValue == "2")
                    {
                        sQuery = "UPDATE " + strTableName + " SET ProcessStage  = @ProcessStage WHERE SetNameID = " + SetNameID + " And [ID] = " + ID;
                    }
                    else
                    {
                        sQuery = "UPDATE " + strTableName + " SET ProcessStage  = @ProcessStage, [Status] = 2, TrfResult = 0 WHERE SetNameID = " + SetNameID + " And [ID] = " + ID;
                    }
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("UpdatePreparedFiles_OLDB() --> query : " + sQuery.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    con.Open();
                    cmd = new OleDbCommand(sQuery, con);
                    // OLE DB binds parameters by position, and this query has exactly one
                    // placeholder. A null sValue has already taken the else branch above, and it
                    // is stored as an empty string.
                    cmd.Parameters.AddWithValue("@ProcessStage", sValue ?? "");
                    try
                    {
                        // ExecuteNonQuery returns how many rows the WHERE clause matched, so 0
                        // here means no row has that SetNameID and ID.
                        intAffectedRows = cmd.ExecuteNonQuery();
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("UpdatePreparedFiles_OLDB() --> AffectedRows : " + intAffectedRows.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        // Cleanup has its own try block, so a failure while closing is logged
                        // without losing the count that was already read.
                        try
                        {
                            cmd.Dispose();
                            con.Close();
                            con.Dispose();
                        }
                        catch (Exception ex)
                        {
                            WriteLogFile("Excp(UpdatePreparedFiles_OLDB(con.Close())). Exx -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        return intAffectedRows;
                    }
                    catch (Exception ex)
                    {
                        // The query and connection string are logged with the error, and
                        // intAffectedRows is still 0 because the assignment never completed.
                        WriteLogFile("Excp(UpdatePreparedFiles_OLDB()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("UpdatePreparedFiles_OLDB(). --> Query : " + sQuery.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("UpdatePreparedFiles_OLDB(). --> Connectionstring : " + sConnString.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);

                        try
                        {
                            cmd.Dispose();
                            con.Close();
                            con.Dispose();
                        }
                        catch (Exception exc)
                        {
                            WriteLogFile("Excp(UpdatePreparedFiles_OLDB(con.Close())).. Exx -- " + exc.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        return intAffectedRows;
                    }
                    finally
                    {
                        // The finally block runs after either return above, so the command is
                        // disposed on both the success path and the failure path.
                        if (cmd != null)
                        {
                            cmd.Dispose();
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // This catch handles failures before the command runs, such as con.Open on a
                // missing or locked file. The method returns 0 in that case.
                WriteLogFile("Excp(UpdatePreparedFiles_OLDB()).. Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return intAffectedRows;
            }

        }

        /// <summary>
        /// Runs sQuery and returns the resulting DataTable. A query that matches nothing still
        /// yields a table with zero rows. The result is null only when no table was created, for
        /// example when the fill throws before reading the schema, so callers test both null and
        /// Rows.Count.
        /// </summary>
        private System.Data.DataTable getDataforBatch_OLDB(string sQuery, string tblName, string sConnString)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling getDataforBatch_OLDB().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            System.Data.DataTable dt = null;
            DataSet ds = new DataSet();

            try
            {
                using (OleDbConnection sourceConnection = new OleDbConnection(sConnString))
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("getDataforBatch_OLDB() --> sQuery : " + sQuery, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("getDataforBatch_OLDB() --> sourceConnection : " + sourceConnection, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("getDataforBatch_OLDB() --> sConnString : " + sConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    // Define the Select command to query the source data.
                    OleDbCommand cmd = new OleDbCommand(sQuery, sourceConnection);
                    // The intCommandTimeOut field gives the timeout in seconds for this select, as
                    // it does for the delete and insert commands elsewhere in this class.
                    cmd.CommandTimeout = intCommandTimeOut;

                    // Open the connection.
                    sourceConnection.Open();

                    // Create new DataAdapter and set the SelectCommand property.
                    OleDbDataAdapter adapter = new OleDbDataAdapter(cmd);

                    // Fill the DataSet.
                    try
                    {
                        // A fill error is logged and not rethrown. Execution still reaches the
                        // cleanup and the table check, and ds.Tables stays empty unless the table
                        // was added before the error.
                        adapter.Fill(ds, tblName);
                    }
                    catch (Exception ex)
                    {
                        WriteLogFile("Excp(getDataforBatch_OLDB(adapter.Fill)). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("getDataforBatch_OLDB() --> sQuery : " + sQuery, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("getDataforBatch_OLDB() --> sConnString : " + sConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    // Dispose and Close errors are kept apart from the fill, so a problem while
                    // releasing the connection does not discard rows already loaded into ds.
                    try
                    {
                        adapter.Dispose();
                        cmd.Dispose();
                        sourceConnection.Close();
                        sourceConnection.Dispose();
                    }
                    catch (Exception exc)
                    {
                        WriteLogFile("Excp(getDataforBatch_OLDB(adapter.Dispose)). Ex -- " + exc.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }

                //fill dt with dsdata
                try
                {
                    // Only one Fill runs on ds, so Tables[0] is the table named tblName whenever
                    // any table exists.
                    if (ds != null && ds.Tables != null && ds.Tables.Count > 0)
                    {
                        dt = ds.Tables[0];
                    }
                }
                catch (Exception eee)
                {
                    WriteLogFile("Excp(getDataforBatch_OLDB(dsData)). Ex -- " + eee.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    dt = null;
                }

                try
                {
                    // The returned DataTable keeps its rows after its DataSet is disposed. Errors
                    // here are deliberately ignored because dt is already set.
                    ds.Dispose();
                }
                catch (Exception exce) { }

                return dt;
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(getDataforBatch_OLDB()).. Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return dt;
            }
        }

        /// <summary>
        /// Returns the set's Catalog_Temp rows whose ProcessStage is the text '4', ordered by ID.
        /// When none are found and preparation is complete, it can also mark the whole batch as
        /// completed. An empty table and null both mean there is no work.
        /// </summary>
        private System.Data.DataTable GetCatalogTempRecordsforBatch(string sConnString, int SetID)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling GetCatalogTempRecordsforBatch().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            System.Data.DataTable dtCatTemp = new System.Data.DataTable();
            dtCatTemp = null;
            string sQuery = "";

            try
            {
                //build sqlaelct query
                sQuery = "SELECT * FROM [Catalog_Temp] WHERE ProcessStage = '4' And [SetNameID] = " + SetID + " ORDER BY [ID]";

                // sConnString is handed through unchanged, so the rows come from whichever
                // database the caller's batch connection names.
                dtCatTemp = getDataforBatch_OLDB(sQuery, "Catalog_Temp", sConnString);
                if (dtCatTemp != null && dtCatTemp.Rows.Count > 0)
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("GetCatalogTempRecordsforBatch() --> dtCatTemp.Rows.Count - " + dtCatTemp.Rows.Count.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }
                else
                {
                    // The completion check runs only once isPrepCompleted is set. It counts every
                    // temp row of the set at any stage, reading through GetData_MDB from
                    // SR_TempDBLocation and SR_TempDBName rather than from sConnString.
                    if (isPrepCompleted)
                    {
                        string sTempQuery = "";
                        sTempQuery = "SELECT Count(*) FROM [Catalog_Temp] Where SetNameID = " + SetID;
                        System.Data.DataTable dt = new System.Data.DataTable();
                        dt = GetData_MDB(SR_TempDBLocation, SR_TempDBName, sTempQuery, "Catalog_Temp");
                        // The && operators short-circuit, so UpdateDBTemp_MDB runs only when the
                        // count is "0", and the batch is marked completed only if that call also
                        // returns true. For example, 0 rows at stage 4 but 3 rows at stage 2 give
                        // a count of "3", so nothing is updated and TransCompleted stays
                        // unchanged.
                        if (dt != null && dt.Rows.Count > 0 && dt.Rows[0].ItemArray[0].ToString() == "0" && UpdateDBTemp_MDB(ST_DBTempConnString, false))
                        {
                            BatchStatus = "Completed";
                            TransCompleted = true;
                        }

                        try
                        {
                            // If GetData_MDB returned null, this Dispose call throws, and the
                            // empty catch absorbs that exception.
                            dt.Dispose();
                        }
                        catch (Exception exc) { }
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("GetCatalogTempRecordsforBatch() --> dtCatTemp.Rows.Count - 0", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }
                // On this path dtCatTemp is the table from getDataforBatch_OLDB, which can be
                // empty or null.
                return dtCatTemp;
            }
            catch (Exception ex)
            {
                // After an exception the method returns whatever dtCatTemp held at that point,
                // which is null if the failure came before the fetch returned.
                WriteLogFile("Excp(GetCatalogTempRecordsforBatch()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("GetCatalogTempRecordsforBatch() --> sQuery : " + sQuery.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return dtCatTemp;
            }

        }

        /// <summary>
        /// Deletes every row of Catalog_Temp, whatever set it belongs to. Returns true whenever the
        /// open, the delete and the close raise no exception, including when there was nothing to
        /// delete.
        /// </summary>
        private bool ClearCatalogTempforTranspBatch_MDB(string sConnString)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling ClearCatalogTempforTranspBatch_MDB().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            string sQuery = "";
            try
            {
                using (OleDbConnection con = new OleDbConnection(sConnString))
                {
                    sQuery = "Delete from [Catalog_Temp]";

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("ClearCatalogTempforTranspBatch_MDB() --> sConnString : " + sConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("ClearCatalogTempforTranspBatch_MDB() --> query : " + sQuery, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    con.Open();
                    using (OleDbCommand cmd = new OleDbCommand(sQuery, con))
                    {
                        cmd.CommandTimeout = intCommandTimeOut;
                        int introws = cmd.ExecuteNonQuery();
                        // Unlike the other trace lines, the affected row count is logged whether
                        // or not strNpLog enables tracing.
                        WriteLogFile("ClearCatalogTempforTranspBatch_MDB() --> affectedrows : " + introws.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        // DoEvents processes pending Windows messages so the form stays responsive
                        // after a possibly long delete. It can also run other UI event handlers
                        // before this method returns.
                        Application.DoEvents();
                        cmd.Dispose();
                    }
                    try
                    {
                        con.Close();
                        con.Dispose();
                    }
                    catch (Exception ex)
                    {
                        WriteLogFile("Excp(ClearCatalogTempforTranspBatch_MDB(con.Close)). Exx -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }
                // A failure in the close step is only logged, so the method still returns true
                // once the delete itself has succeeded.
                return true;
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(ClearCatalogTempforTranspBatch_MDB()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ClearCatalogTempforTranspBatch_MDB() --> sConnString : " + sConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ClearCatalogTempforTranspBatch_MDB() --> query : " + sQuery, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return false;
            }

        }

        /// <summary>
        /// Copies each stage 4 Catalog_Temp row of the set into Catalog on the transfer database,
        /// deleting each temp row after its insert succeeds.
        /// </summary>
        private bool InsertPrimaryCatalogforTransBatch_MDB(string sBatchConnString, int setID, string sTransConnString)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling InsertPrimaryCatalogforTransBatch_MDB().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("InsertPrimaryCatalogforTransBatch_MDB() --> sTransConnString : " + sTransConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("InsertPrimaryCatalogforTransBatch_MDB() --> sBatchConnString : " + sBatchConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            System.Data.DataTable dsData;
            string sQuery = "";

            try
            {
                // This connection is shared by the whole loop. It is opened and closed once per
                // row, and the using block disposes it when the method leaves.
                using (OleDbConnection conn = new OleDbConnection(sTransConnString))
                {

                    dsData = new System.Data.DataTable();

                    //get data from current database
                    dsData = GetCatalogTempRecordsforBatch(sBatchConnString, setID);
                    sQuery = "";

                    // The fetch may already have set BatchStatus and TransCompleted when it found
                    // no stage 4 rows, and in that case this method returns false.
                    if (dsData != null && dsData.Rows.Count > 0)
                    {
                        bool blnAllInserted = true;
                        for (int i = 0; i < dsData.Rows.Count; i++)
                        {
                            bool blnRowInserted = false;
                            // Open must pair with the Close after the insert, because opening an
                            // already open connection throws. If Open itself fails, the outer
                            // catch ends the loop. Rows already copied remain in Catalog, and
                            // their temp records are already deleted.
                            conn.Open();

                            // The column list, the placeholders and the parameter adds below must
                            // follow the same order, because OLE DB binds parameters by position.
                            // PatchName and Plugin are included only when the row's value is
                            // non-empty, and a DBNull counts as empty because its ToString is "".
                            // The same test guards their parameters, which keeps all three lists
                            // aligned. There are 29 columns with neither optional column, so an
                            // empty PatchName with a Plugin value gives 30.
                            sQuery = "INSERT INTO [Catalog] ([DateStamp], [SetNameID], [Extension], [File], [Restore], [Status], [Attributes], [Filename], [StoreMethod], [StoreName], [LongPathID], [OrigSize], [PrepSize], [PrepResult], [TrfResult], [EncryptMethod], [SubFolder], [Patch], ";
                            if (!string.IsNullOrEmpty(dsData.Rows[i]["PatchName"].ToString()))
                            {
                                sQuery += "[PatchName], ";
                            }
                            sQuery += "[FullPFolder], ";
                            if (!string.IsNullOrEmpty(dsData.Rows[i]["Plugin"].ToString()))
                            {
                                sQuery += "[Plugin], ";
                            }
                            sQuery += "[BackupLocation], [DependentFolder], [DependentSN], [ModifiedDate], [PatchResult], [LPathID], [PartialPurge], [ProcessStage], [FileIndex], [FileVersion])";
                            sQuery += " Values (@DateStamp, @SetNameID, @Extension, @File, @Restore, @Status, @Attributes, @Filename, @StoreMethod, @StoreName, @LongPathID, @OrigSize, @PrepSize, @PrepResult, @TrfResult, @EncryptMethod, @SubFolder, @Patch, ";
                            if (!string.IsNullOrEmpty(dsData.Rows[i]["PatchName"].ToString()))
                            {
                                sQuery += "@PatchName, ";
                            }
                            sQuery += "@FullPFolder, ";
                            if (!string.IsNullOrEmpty(dsData.Rows[i]["Plugin"].ToString()))
                            {
                                sQuery += "@Plugin, ";
                            }
                            sQuery += "@BackupLocation, @DependentFolder, @DependentSN, @ModifiedDate, @PatchResult, @LPathID, @PartialPurge, @ProcessStage, @FileIndex, @FileVersion)";

                            if (strNpLog == "True" || strNpLog == "Trans")
                            {
                                WriteLogFile("InsertPrimaryCatalogforTransBatch_MDB() --> query : " + sQuery, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            }

                            using (OleDbCommand cmd = new OleDbCommand(sQuery, conn))
                            {
                                try
                                {
                                    //insert data
                                    cmd.Parameters.AddWithValue("@DateStamp", dsData.Rows[i]["DateStamp"].ToString());
                                    // Each numeric column follows this pattern: empty text, which
                                    // includes DBNull, becomes 0, and any other value is parsed. A
                                    // value that does not parse throws FormatException. The catch
                                    // below then handles it, so that row is neither inserted nor
                                    // removed from Catalog_Temp.
                                    if (dsData.Rows[i]["SetNameID"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@SetNameID", 0);
                                    }
                                    else
                                    {
                                        cmd.Parameters.AddWithValue("@SetNameID", Convert.ToInt32(dsData.Rows[i]["SetNameID"].ToString()));
                                    }

                                    cmd.Parameters.AddWithValue("@Extension", dsData.Rows[i]["Extension"].ToString());
                                    cmd.Parameters.AddWithValue("@File", dsData.Rows[i]["File"].ToString());

                                    // Restore is always written as 0, whatever the temp row holds.
                                    cmd.Parameters.AddWithValue("@Restore", 0);
                                    if (dsData.Rows[i]["Status"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@Status", 0);
                                    }
                                    else
                                    {
                                        cmd.Parameters.AddWithValue("@Status", Convert.ToInt32(dsData.Rows[i]["Status"].ToString()));
                                    }

                                    cmd.Parameters.AddWithValue("@Attributes", dsData.Rows[i]["Attributes"].ToString());
                                    cmd.Parameters.AddWithValue("@Filename", dsData.Rows[i]["Filename"].ToString());

                                    if (dsData.Rows[i]["StoreMethod"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@StoreMethod", 0);
                                    }
                                    else
                                    {
                                        cmd.Parameters.AddWithValue("@StoreMethod", Convert.ToInt32(dsData.Rows[i]["StoreMethod"].ToString()));
                                    }

                                    cmd.Parameters.AddWithValue("@StoreName", dsData.Rows[i]["StoreName"].ToString());

                                    if (dsData.Rows[i]["LongPathID"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@LongPathID", 0);
                                    }
                                    else
                                    {
                                        cmd.Parameters.AddWithValue("@LongPathID", Convert.ToInt32(dsData.Rows[i]["LongPathID"].ToString()));
                                    }

                                    if (dsData.Rows[i]["OrigSize"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@OrigSize", 0);
                                    }
                                    else
                                    {
                                        // OrigSize and PrepSize are parsed as Int64, so sizes
                                        // above the Int32 range still convert. The other numeric
                                        // columns use Convert.ToInt32 and would overflow on such
                                        // values.
                                        cmd.Parameters.AddWithValue("@OrigSize", Convert.ToInt64(dsData.Rows[i]["OrigSize"].ToString()));
                                    }

                                    if (dsData.Rows[i]["PrepSize"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@PrepSize", 0);
                                    }
                                    else
                                    {
                                        cmd.Parameters.AddWithValue("@PrepSize", Convert.ToInt64(dsData.Rows[i]["PrepSize"].ToString()));
                                    }

                                    if (dsData.Rows[i]["PrepResult"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@PrepResult", 0);
                                    }
                                    else
                                    {
                                        cmd.Parameters.AddWithValue("@PrepResult", Convert.ToInt32(dsData.Rows[i]["PrepResult"].ToString()));
                                    }

                                    if (dsData.Rows[i]["TrfResult"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@TrfResult", 0);
                                    }
                                    else
                                    {
                                        cmd.Parameters.AddWithValue("@TrfResult", Convert.ToInt32(dsData.Rows[i]["TrfResult"].ToString()));
                                    }

                                    if (dsData.Rows[i]["EncryptMethod"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@EncryptMethod", 0);
                                    }
                                    else
                                    {
                                        cmd.Parameters.AddWithValue("@EncryptMethod", Convert.ToInt32(dsData.Rows[i]["EncryptMethod"].ToString()));
                                    }

                                    cmd.Parameters.AddWithValue("@SubFolder", dsData.Rows[i]["SubFolder"].ToString());

                                    if (dsData.Rows[i]["Patch"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@Patch", 0);
                                    }
                                    else
                                    {
                                        cmd.Parameters.AddWithValue("@Patch", Convert.ToInt32(dsData.Rows[i]["Patch"].ToString()));
                                    }
                                    if (!string.IsNullOrEmpty(dsData.Rows[i]["PatchName"].ToString()))
                                    {
                                        cmd.Parameters.AddWithValue("@PatchName", dsData.Rows[i]["PatchName"].ToString());
                                    }
                                    cmd.Parameters.AddWithValue("@FullPFolder", dsData.Rows[i]["FullPFolder"].ToString());
                                    if (!string.IsNullOrEmpty(dsData.Rows[i]["Plugin"].ToString()))
                                    {
                                        cmd.Parameters.AddWithValue("@Plugin", dsData.Rows[i]["Plugin"].ToString());
                                    }

                                    cmd.Parameters.AddWithValue("@BackupLocation", dsData.Rows[i]["BackupLocation"].ToString());
                                    cmd.Parameters.AddWithValue("@DependentFolder", dsData.Rows[i]["DependentFolder"].ToString());
                                    cmd.Parameters.AddWithValue("@DependentSN", dsData.Rows[i]["DependentSN"].ToString());
                                    // DateStamp and ModifiedDate are bound as the text that
                                    // ToString produces under the current culture, not as DateTime
                                    // values.
                                    cmd.Parameters.AddWithValue("@ModifiedDate", dsData.Rows[i]["ModifiedDate"].ToString());

                                    if (dsData.Rows[i]["PatchResult"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@PatchResult", 0);
                                    }
                                    else
                                    {
                                        cmd.Parameters.AddWithValue("@PatchResult", Convert.ToInt32(dsData.Rows[i]["PatchResult"].ToString()));
                                    }

                                    if (dsData.Rows[i]["LPathID"].ToString() == "")
                                    {
                                        cmd.Parameters.AddWithValue("@LPathID", 0);
                                    }
                                    else
                                    {
                                        cmd.Parameters.AddWithValue("@LPathID", Convert.ToInt32(dsData.Rows[i]["LPathID"].ToString()));
                                    }

                                    cmd.Parameters.AddWithValue("@PartialPurge", dsData.Rows[i]["PartialPurge"].ToString());
                                    cmd.Parameters.AddWithValue("@ProcessStage", dsData.Rows[i]["ProcessStage"].ToString());

                                    // FileIndex is the length of the directory part of the
                                    // FileName column. For example, "C:\Data\a.txt" has the
                                    // directory name "C:\Data", which gives 7. An empty FileName
                                    // makes the FileInfo constructor throw, and a root path such
                                    // as "C:\" has a null DirectoryName. Either case ends up in
                                    // the catch below, so the row is not inserted.
                                    FileInfo fileName = new FileInfo(dsData.Rows[i]["FileName"].ToString());
                                    string strName = fileName.DirectoryName;

                                    cmd.Parameters.AddWithValue("@FileIndex", strName.Length);

                                    // strVersion is a field read once per row, so every row
                                    // inserted by this call receives the same FileVersion.
                                    cmd.Parameters.AddWithValue("@FileVersion", strVersion);

                                    cmd.CommandTimeout = intCommandTimeOut;
                                    // blnRowInserted becomes true only after ExecuteNonQuery
                                    // returns. A rejected insert therefore leaves the flag false,
                                    // and the temp row is not deleted.
                                    cmd.ExecuteNonQuery();
                                    blnRowInserted = true;

                                    try
                                    {
                                        cmd.Dispose();
                                    }
                                    catch (Exception exc)
                                    {
                                        WriteLogFile("Excp(InsertPrimaryCatalogforTransBatch_MDB(command.Dispose)). Exx -- " + exc.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A failed insert is logged and its temp record is kept, so
                                    // the row is not lost from both tables.
                                    WriteLogFile("Excp(InsertPrimaryCatalogforTransBatch_MDB()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                    WriteLogFile("InsertPrimaryCatalogforTransBatch_MDB() --> Trans ConnString : " + sTransConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                    WriteLogFile("InsertPrimaryCatalogforTransBatch_MDB() --> Batch ConnString : " + sBatchConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                    WriteLogFile("InsertPrimaryCatalogforTransBatch_MDB() --> Query : " + sQuery, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                }
                            }
                            // Closing inside the loop lets the next iteration reopen the
                            // connection. A close error is logged and the loop continues.
                            try
                            {
                                conn.Close();
                            }
                            catch (Exception ex)
                            {
                                WriteLogFile("Excp(InsertPrimaryCatalogforTransBatch_MDB(con.Close)). Exx -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            }

                            //delete the processing catalog_temp record 
                            if (!blnRowInserted)
                            {
                                // A single failed row makes the method return false, but the loop
                                // still goes on to the remaining rows.
                                blnAllInserted = false;
                            }
                            else if (!DeleteCatalogTempforTranspBatch_MDB(sBatchConnString, Convert.ToInt32(dsData.Rows[i]["ID"].ToString())))
                            {
                                // A failed delete is retried once with the same ID. The row stays
                                // in Catalog either way, and the outcome of the delete does not
                                // affect the return value.
                                DeleteCatalogTempforTranspBatch_MDB(sBatchConnString, Convert.ToInt32(dsData.Rows[i]["ID"].ToString()));
                            }
                        }
                        try
                        {
                            dsData.Dispose();
                        }
                        catch (Exception exc) { }

                        // True only when the loop ran over at least one row and every insert
                        // succeeded.
                        return blnAllInserted;
                    }
                    else
                    {
                        // Having no stage 4 rows gives the same false as a failure, so callers
                        // cannot tell an empty set from a failed copy by the result alone.
                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                // This catch covers failures outside the per-row insert, such as the connection
                // failing to open, parsing a row's ID for the delete, or the fetch itself.
                // Returning false here ends the loop, and any rows not yet reached stay in
                // Catalog_Temp.
                WriteLogFile("Excp(InsertPrimaryCatalogforTransBatch_MDB()).. Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("InsertPrimaryCatalogforTransBatch_MDB() --> Trans ConnString : " + sTransConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("InsertPrimaryCatalogforTransBatch_MDB() --> Batch ConnString : " + sBatchConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return false;
            }


        }
        #endregion

    }
}
