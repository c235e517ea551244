/*
 * Moves file records through the catalog tables of Access (Jet) databases over OleDb during a
 * server transfer. ST_GetTransDetails reads the next batch of Catalog_Temp rows for the current
 * SetID. It tries ProcessStage '2' or '4' first and falls back to '5', and it sets BatchStatus and
 * TransCompleted once the set has no rows left. InsertPrimaryCatalogforServerTransfer_MDB copies
 * one row of the shared objDTtransfer table into Catalog. ClearCatalogTempforServerTransfer_MDB
 * either deletes a temp row by ID or marks it stage '5', which puts it back in reach of the
 * fallback query. Both writers run their statement under lock(this) with intCommandTimeOut.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Data.Odbc;
using System.Security.Cryptography;
using System.Net.Sockets;
using Delimon.Win32.IO;
using RBSysLibNet82;
using DESBytes;

using Dart.PowerTCP.Ftp;


namespace VelreVel
{
    public partial class TransferLibrary
    {
        #region Transfer

        /// <summary>
        /// Returns up to NoofFiles Catalog_Temp rows for SetID from the batch database, ordered by
        /// FileName. Stage '2'/'4' rows are tried first, then stage '5' rows. The exception is when
        /// prep has completed and the set has no rows in any stage: then the temp data is updated
        /// through UpdateDBTemp_MDB and the batch is flagged complete instead. The result can be
        /// empty, or null if GetData_MDB yields null. Any exception is logged, and whatever dt held
        /// at that moment is returned.
        /// </summary>
        private DataTable ST_GetTransDetails(int NoofFiles, string BatchDBPath, string BatchDBName)
        {
            // Detailed tracing is on only when strNpLog is exactly "True" or "Trans". The same
            // check gates every trace line in this method and in the two writers below.
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling ST_GetTransDetails().");
                WriteLogFile("ST_GetTransDetails(). --> NoofFiles : " + NoofFiles.ToString());
            }
            // Starts as an empty table, so a failure before any query completes returns an empty
            // table rather than null.
            DataTable dt = new DataTable();
            string sSQL = "";
            string sConnStrMDB = "";

            try
            {
                string sTempTableName = "[Catalog_Temp]";
              
                    // sConnStrMDB is built only once prep has completed, and it is read nowhere
                    // but the exception log. Every query goes through BatchDBPath and BatchDBName
                    // instead.
                    if (isPrepCompleted)
                    {
                        sConnStrMDB = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(SR_TempDBLocation) + SR_TempDBName + "; Mode=16";
                    }


                    // NoofFiles and SetID are concatenated into the SQL text. For NoofFiles 10 and
                    // SetID 7 this reads SELECT TOP 10 * FROM [Catalog_Temp] WHERE ProcessStage
                    // In('2', '4') AND SetNameID = 7 ORDER BY [FileName].
                    sSQL = "SELECT TOP " + NoofFiles.ToString() + " * FROM " + sTempTableName +
                            " WHERE ProcessStage In('2', '4') AND SetNameID = " + SetID + " ORDER BY [FileName]";

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("ST_GetTransDetails(). --> sSQL : " + sSQL.ToString());
                        WriteLogFile("ST_GetTransDetails(). --> BatchDBPath : " + BatchDBPath.ToString());
                        WriteLogFile("ST_GetTransDetails(). --> BatchDBName : " + BatchDBName.ToString());
                    }
                    // The result replaces the empty starting table; the null check below allows
                    // for GetData_MDB handing back null.
                    dt = GetData_MDB(BatchDBPath, BatchDBName, sSQL, "Catalog_Temp");
                    // Every read resets the status to Running, so each call starts out reporting a
                    // running batch. Only the empty-set branch below can change it to Completed.
                    BatchStatus = "Running";

                    if (dt != null && dt.Rows.Count > 0)
                    {
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("ST_GetTransDetails(). --> dt.Rows.Count : " + dt.Rows.Count.ToString());
                        }
                    }
                    else
                    {
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("ST_GetTransDetails(). --> isPrepCompleted : " + isPrepCompleted.ToString());
                        }
                        // No stage '2' or '4' rows came back. With prep finished, the whole set is
                        // counted to tell "nothing left at all" apart from "only stage '5' rows
                        // left".
                        if (isPrepCompleted)
                        {
                            // Do a Count(*)
                            sSQL = "SELECT Count(*) FROM " + sTempTableName + " Where SetNameID = " + SetID;
                            DataTable objdt = new DataTable();
                            // The empty table created above is replaced by this result, and that
                            // result is what gets disposed after the branch.
                            objdt = GetData_MDB(BatchDBPath, BatchDBName, sSQL, "Catalog_Temp");

                            if (objdt != null && objdt.Rows.Count > 0)
                            {
                                if (strNpLog == "True" || strNpLog == "Trans")
                                {
                                    WriteLogFile("ST_GetTransDetails(). --> objdt.Rows.Count : " + objdt.Rows.Count.ToString());
                                }
                                // Count(*) comes back as one row with one column. Its text "0"
                                // means Catalog_Temp holds no rows for this set in any stage.
                                if (objdt.Rows[0].ItemArray[0].ToString() == "0")
                                {
                                    // Only a true result from UpdateDBTemp_MDB sets Completed and
                                    // TransCompleted. On false both stay as they were and the
                                    // caller gets the empty first result, so the same count check
                                    // runs again on the next call.
                                    if (UpdateDBTemp_MDB(ST_DBTempConnString, false))
                                    {
                                        BatchStatus = "Completed";
                                        TransCompleted = true;
                                        if (strNpLog == "True" || strNpLog == "Trans")
                                        {
                                            WriteLogFile("ST_GetTransDetails(). --> BatchStatus : " + BatchStatus.ToString());
                                            WriteLogFile("ST_GetTransDetails(). --> TransCompleted : " + TransCompleted.ToString());
                                        }
                                    }
                                }
                                else
                                {

                                    // Rows remain, but none are in stage '2' or '4'. The TOP query
                                    // is rerun for stage '5', which is the stage
                                    // ClearCatalogTempforServerTransfer_MDB writes when bRetryInte
                                    // is false.
                                    sSQL = "SELECT TOP " + NoofFiles.ToString() + " * FROM " + sTempTableName + " WHERE ProcessStage = '5' AND SetNameID = " + SetID + " ORDER BY [FileName]";

                                    if (strNpLog == "True" || strNpLog == "Trans")
                                    {
                                        WriteLogFile("ST_GetTransDetails(). --> sSQL. : " + sSQL.ToString());
                                    }
                                    dt = GetData_MDB(BatchDBPath, BatchDBName, sSQL, "Catalog_Temp");
                                    BatchStatus = "Running";

                                    if (dt != null && dt.Rows.Count > 0)
                                    {
                                        if (strNpLog == "True" || strNpLog == "Trans")
                                        {
                                            WriteLogFile("ST_GetTransDetails(). --> dt.Rows.Count : " + dt.Rows.Count.ToString());
                                        }
                                    }
                                }
                            }
                            // Errors from disposing the count table are swallowed here, so they
                            // cannot reach the outer catch and replace the rows already read into
                            // dt.
                            try
                            {
                                objdt.Dispose();
                            }
                            catch (Exception e1) { }
                        }
                        else
                        {
                            // Before prep finishes, an empty stage '2'/'4' read goes straight to
                            // stage '5' rows without the count check. Because of this, the batch
                            // cannot be marked Completed while prep is still running.
                            sSQL = "SELECT TOP " + NoofFiles.ToString() + " * FROM " + sTempTableName + " WHERE ProcessStage = '5' AND SetNameID = " + SetID + " ORDER BY [FileName]";

                            if (strNpLog == "True" || strNpLog == "Trans")
                            {
                                WriteLogFile("ST_GetTransDetails(). --> sSQL. : " + sSQL.ToString());
                            }
                            dt = GetData_MDB(BatchDBPath, BatchDBName, sSQL, "Catalog_Temp");
                            BatchStatus = "Running";

                            if (dt != null && dt.Rows.Count > 0)
                            {
                                if (strNpLog == "True" || strNpLog == "Trans")
                                {
                                    WriteLogFile("ST_GetTransDetails(). --> dt.Rows.Count : " + dt.Rows.Count.ToString());
                                }
                            }
                        }
                    }
                
                // Written with the gCATEGORY_DEBUG category whether or not strNpLog enables
                // tracing.
                WriteLogFile("ST_GetTransDetails(). --> BatchStatus : " + BatchStatus.ToString(), gCATEGORY_DEBUG);
            }
            catch (System.Exception e)
            {
                // Every failure is swallowed here. The caller receives dt as it stood: the empty
                // starting table, or the last result GetData_MDB returned.
                WriteLogFile("Excp(ST_GetTransDetails()). Ex -- " + e.Message.ToString());
                WriteLogFile("ST_GetTransDetails(). --> BatchStatus : " + BatchStatus.ToString());
                WriteLogFile("ST_GetTransDetails(). --> TransCompleted : " + TransCompleted.ToString());
                WriteLogFile("ST_GetTransDetails(). --> isPrepCompleted : " + isPrepCompleted.ToString());
                WriteLogFile("ST_GetTransDetails(). --> Query : " + sSQL.ToString());
                WriteLogFile("ST_GetTransDetails(). --> Batch ConnStrMDB : " + sConnStrMDB.ToString());
            }
            return dt;
        }

        /// <summary>
        /// Finishes one Catalog_Temp row by its ID. With bRetryInte true the row is deleted;
        /// otherwise the row is kept, its ProcessStage becomes '5', and bTransferwithOldClient is
        /// set. An error from ExecuteNonQuery is logged and true is still returned. False comes
        /// only from failures outside that block, such as opening the connection.
        /// </summary>
        private bool ClearCatalogTempforServerTransfer_MDB(string sConnString, int intFileID, bool bRetryInte)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling ClearCatalogTempforServerTransfer_MDB().");
            }
            string query = "";
            try
            {
                using (OleDbConnection con = new OleDbConnection(sConnString))
                {
                    if (bRetryInte)
                    {
                        query = "Delete from [Catalog_Temp] Where [ID] = ?";
                        // The progress text is shown only on the delete path. sTransferProgress is
                        // cleared to an empty string on both the success and the failure exit.
                        sTransferProgress = "Catalogue update...";
                    }
                    else
                    {
                        // This method only ever sets the flag to true; nothing here clears it.
                        bTransferwithOldClient = true;
                        query = "Update [Catalog_Temp] Set [ProcessStage] = '5' Where [ID] = ?";
                    }
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("ClearCatalogTempforServerTransfer_MDB() --> sConnString : " + sConnString);
                        WriteLogFile("ClearCatalogTempforServerTransfer_MDB() --> query : " + query);
                        WriteLogFile("ClearCatalogTempforServerTransfer_MDB() --> intFileID : " + intFileID.ToString());
                    }
                    con.Open();
                    try
                    {
                        using (OleDbCommand cmd = new OleDbCommand(query, con))
                        {
                            // OleDb binds by position rather than by name, so the single '?'
                            // receives intFileID whatever the parameter is called.
                            cmd.Parameters.AddWithValue("?", intFileID);

                            // Locking on this instance keeps this write from overlapping any other
                            // write on the same object that takes the same lock, such as the
                            // Catalog insert below.
                            lock (this)
                            {
                                cmd.CommandTimeout = intCommandTimeOut;
                                cmd.ExecuteNonQuery();
                            }
                            cmd.Dispose();
                        }
                    }
                    catch (System.Exception e)
                    {
                        WriteLogFile("Excp(ClearCatalogTempforServerTransfer_MDB(ExecuteNonQuery)). Ex -- " + e.Message.ToString());
                    }
                    try
                    {
                        con.Close();
                        con.Dispose();
                    }
                    catch (System.Exception e)
                    {
                        WriteLogFile("Excp(ClearCatalogTempforServerTransfer_MDB(con.Close)). Ex -- " + e.Message.ToString());
                    }
                }
                // Reached even when the statement itself failed inside the inner catch.
                sTransferProgress = "";
                return true;
            }
            catch (System.Exception e)
            {
                WriteLogFile("Excp(ClearCatalogTempforServerTransfer_MDB()). Ex -- " + e.Message.ToString());
                WriteLogFile("ClearCatalogTempforServerTransfer_MDB() --> sConnString : " + sConnString);
                WriteLogFile("ClearCatalogTempforServerTransfer_MDB() --> query : " + query);

                sTransferProgress = "";

                return false;
            }
        }

        /// <summary>
        /// Copies the single row at index count of objDTtransfer into the main Catalog table. It
        /// returns false when objDTtransfer is null or empty. count must be a valid row index. An
        /// error while binding or executing is logged and the method returns false.
        /// </summary>
        private bool InsertPrimaryCatalogforServerTransfer_MDB(string sTransConnString, int count)
        {
            // Traces the connection string before anything is opened.
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling InsertPrimaryCatalogforServerTransfer_MDB().");
                WriteLogFile("InsertPrimaryCatalogforServerTransfer_MDB() --> sTransConnString : " + sTransConnString);
            }

            string sqlStatement = "";

            try
            {
                using (OleDbConnection objTransDBCon = new OleDbConnection(sTransConnString))
                {
                    // With no table, or a table with no rows, the method returns false without
                    // opening the connection.
                    if (objDTtransfer != null && objDTtransfer.Rows.Count > 0)
                    {
                        objTransDBCon.Open();

                        // The column list and the values list are built to match one-for-one.
                        // PatchName and Plugin are added to both only when the row's value is
                        // non-empty, so an empty or DBNull value leaves that column out of the
                        // insert entirely. With both empty there are 28 columns and 28
                        // placeholders; with both set there are 30.
                        sqlStatement = "INSERT INTO [Catalog] ([DateStamp], [SetNameID], [Extension], [File], [Restore], [Status], [Attributes], [Filename], [StoreMethod], [StoreName], [OrigSize], [PrepSize], [PrepResult], [TrfResult], [EncryptMethod], [SubFolder], [Patch], ";
                        if (!String.IsNullOrEmpty(objDTtransfer.Rows[count]["PatchName"].ToString()))
                        {
                            sqlStatement += "[PatchName], ";
                        }
                        sqlStatement += "[FullPFolder], ";
                        if (!String.IsNullOrEmpty(objDTtransfer.Rows[count]["Plugin"].ToString()))
                        {
                            sqlStatement += "[Plugin], ";
                        }
                        sqlStatement += "[BackupLocation], [DependentFolder], [DependentSN], [ModifiedDate], [PatchResult], [LPathID], [PartialPurge], [ProcessStage], [FileIndex], [FileVersion])";
                        sqlStatement += " Values (@DateStamp, @SetNameID, @Extension, @File, @Restore, @Status, @Attributes, @Filename, @StoreMethod, @StoreName, @OrigSize, @PrepSize, @PrepResult, @TrfResult, @EncryptMethod, @SubFolder, @Patch, ";
                        
                        if (!String.IsNullOrEmpty(objDTtransfer.Rows[count]["PatchName"].ToString()))
                        {
                            sqlStatement += "@PatchName, ";
                        }
                        sqlStatement += "@FullPFolder, ";
                        if (!String.IsNullOrEmpty(objDTtransfer.Rows[count]["Plugin"].ToString()))
                        {
                            sqlStatement += "@Plugin, ";
                        }
                        sqlStatement += "@BackupLocation, @DependentFolder, @DependentSN, @ModifiedDate, @PatchResult, @LPathID, @PartialPurge, @ProcessStage, @FileIndex, @FileVersion)";

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("InsertPrimaryCatalogforTransBatch_MDB() --> query : " + sqlStatement);
                        }

                        // OleDb ignores the @names and binds parameters in the order they are
                        // added. The AddWithValue calls below must therefore follow the column
                        // order exactly, including the conditional PatchName and Plugin.
                        using (OleDbCommand insertCommand = new OleDbCommand(sqlStatement, objTransDBCon))
                        {
                            try
                            {
                                // Text columns such as DateStamp and ModifiedDate are passed as
                                // the string form of the row value. Converting them to each
                                // column's type is left to the database.
                                insertCommand.Parameters.AddWithValue("@DateStamp", objDTtransfer.Rows[count]["DateStamp"].ToString());

                                // Numeric columns follow one rule. An empty string, which is also
                                // what DBNull becomes through ToString, is written as 0. Anything
                                // else goes through Convert, and text that is not a number throws
                                // into the catch below, so the method returns false. For example,
                                // "" gives 0, "12" gives 12 and "abc" gives false.
                                if (objDTtransfer.Rows[count]["SetNameID"].ToString() == "")
                                {
                                    insertCommand.Parameters.AddWithValue("@SetNameID", 0);
                                }
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@SetNameID", Convert.ToInt32(objDTtransfer.Rows[count]["SetNameID"].ToString()));
                                }

                                insertCommand.Parameters.AddWithValue("@Extension", objDTtransfer.Rows[count]["Extension"].ToString());
                                insertCommand.Parameters.AddWithValue("@File", objDTtransfer.Rows[count]["File"].ToString());
                                // Restore is always written as 0, whatever the temp row holds.
                                insertCommand.Parameters.AddWithValue("@Restore", 0);

                                if (objDTtransfer.Rows[count]["Status"].ToString() == "")
                                {
                                    insertCommand.Parameters.AddWithValue("@Status", 0);
                                }
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@Status", Convert.ToInt32(objDTtransfer.Rows[count]["Status"].ToString()));
                                }

                                insertCommand.Parameters.AddWithValue("@Attributes", objDTtransfer.Rows[count]["Attributes"].ToString());
                                insertCommand.Parameters.AddWithValue("@Filename", objDTtransfer.Rows[count]["Filename"].ToString());

                                if (objDTtransfer.Rows[count]["StoreMethod"].ToString() == "")
                                {
                                    insertCommand.Parameters.AddWithValue("@StoreMethod", 0);
                                }
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@StoreMethod", Convert.ToInt32(objDTtransfer.Rows[count]["StoreMethod"].ToString()));
                                }

                                insertCommand.Parameters.AddWithValue("@StoreName", objDTtransfer.Rows[count]["StoreName"].ToString());

                                if (objDTtransfer.Rows[count]["OrigSize"].ToString() == "")
                                {
                                    insertCommand.Parameters.AddWithValue("@OrigSize", 0);
                                }
                                else
                                {
                                    // OrigSize and PrepSize go through Convert.ToInt64, so sizes
                                    // above Int32.MaxValue fit. The other numeric columns throw an
                                    // OverflowException past that limit.
                                    insertCommand.Parameters.AddWithValue("@OrigSize", Convert.ToInt64(objDTtransfer.Rows[count]["OrigSize"].ToString()));
                                }

                                if (objDTtransfer.Rows[count]["PrepSize"].ToString() == "")
                                {
                                    insertCommand.Parameters.AddWithValue("@PrepSize", 0);
                                }
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@PrepSize", Convert.ToInt64(objDTtransfer.Rows[count]["PrepSize"].ToString()));
                                }
                                if (objDTtransfer.Rows[count]["PrepResult"].ToString() == "")
                                {
                                    insertCommand.Parameters.AddWithValue("@PrepResult", 0);
                                }
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@PrepResult", Convert.ToInt32(objDTtransfer.Rows[count]["PrepResult"].ToString()));
                                }
                                if (objDTtransfer.Rows[count]["TrfResult"].ToString() == "")
                                {
                                    insertCommand.Parameters.AddWithValue("@TrfResult", 0);
                                }
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@TrfResult", Convert.ToInt32(objDTtransfer.Rows[count]["TrfResult"].ToString()));
                                }

                                if (objDTtransfer.Rows[count]["EncryptMethod"].ToString() == "")
                                {
                                    insertCommand.Parameters.AddWithValue("@EncryptMethod", 0);
                                }
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@EncryptMethod", Convert.ToInt32(objDTtransfer.Rows[count]["EncryptMethod"].ToString()));
                                }

                                insertCommand.Parameters.AddWithValue("@SubFolder", objDTtransfer.Rows[count]["SubFolder"].ToString());

                                if (objDTtransfer.Rows[count]["Patch"].ToString() == "")
                                {
                                    insertCommand.Parameters.AddWithValue("@Patch", 0);
                                }
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@Patch", Convert.ToInt32(objDTtransfer.Rows[count]["Patch"].ToString()));
                                }

                                // Must mirror the PatchName checks in both SQL lists; a mismatch
                                // would shift every later positional parameter.
                                if (!String.IsNullOrEmpty(objDTtransfer.Rows[count]["PatchName"].ToString()))
                                {
                                    insertCommand.Parameters.AddWithValue("@PatchName", objDTtransfer.Rows[count]["PatchName"].ToString());
                                }
                                insertCommand.Parameters.AddWithValue("@FullPFolder", objDTtransfer.Rows[count]["FullPFolder"].ToString());
                                // Same mirroring rule as PatchName, applied to Plugin.
                                if (!String.IsNullOrEmpty(objDTtransfer.Rows[count]["Plugin"].ToString()))
                                {
                                    insertCommand.Parameters.AddWithValue("@Plugin", objDTtransfer.Rows[count]["Plugin"].ToString());

                                }

                                insertCommand.Parameters.AddWithValue("@BackupLocation", objDTtransfer.Rows[count]["BackupLocation"].ToString());
                                insertCommand.Parameters.AddWithValue("@DependentFolder", objDTtransfer.Rows[count]["DependentFolder"].ToString());
                                insertCommand.Parameters.AddWithValue("@DependentSN", objDTtransfer.Rows[count]["DependentSN"].ToString());
                                insertCommand.Parameters.AddWithValue("@ModifiedDate", objDTtransfer.Rows[count]["ModifiedDate"].ToString());

                                if (objDTtransfer.Rows[count]["PatchResult"].ToString() == "")
                                {
                                    insertCommand.Parameters.AddWithValue("@PatchResult", 0);
                                }
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@PatchResult", Convert.ToInt32(objDTtransfer.Rows[count]["PatchResult"].ToString()));
                                }
                                if (objDTtransfer.Rows[count]["LPathID"].ToString() == "")
                                {
                                    insertCommand.Parameters.AddWithValue("@LPathID", 0);
                                }
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@LPathID", Convert.ToInt32(objDTtransfer.Rows[count]["LPathID"].ToString()));
                                }

                                insertCommand.Parameters.AddWithValue("@PartialPurge", objDTtransfer.Rows[count]["PartialPurge"].ToString());
                                insertCommand.Parameters.AddWithValue("@ProcessStage", objDTtransfer.Rows[count]["ProcessStage"].ToString());

                                // FileIndex depends on LPathID. A positive LPathID gives 0, while
                                // an empty, zero or negative one gives the length of the directory
                                // part of FileName. For example, LPathID "" with FileName
                                // C:\Data\Sub\a.txt gives DirectoryName C:\Data\Sub, so FileIndex
                                // is 11; LPathID "3" gives 0.
                                int length = 0;
                                // DataTable column lookup ignores case, so "FileName" finds the
                                // same column as the "Filename" bound above. The FileInfo is built
                                // before LPathID is checked, so a path FileInfo rejects throws
                                // into the catch below even when the directory length would go
                                // unused.
                                System.IO.FileInfo fileInfo = new System.IO.FileInfo(objDTtransfer.Rows[count]["FileName"].ToString());
                                String PFolder = fileInfo.DirectoryName;
                                try
                                {
                                    if (objDTtransfer.Rows[count]["LPathID"].ToString() == "")
                                    {
                                        length = 0;
                                    }
                                    else if (Convert.ToInt32(objDTtransfer.Rows[count]["LPathID"].ToString()) > 0)
                                    {
                                        length = Convert.ToInt32(objDTtransfer.Rows[count]["LPathID"].ToString());
                                    }
                                    else
                                    {
                                        length = 0;
                                    }
                                }
                                catch (System.Exception e)
                                {
                                    // A parse failure is logged and treated as length 0, which
                                    // selects the directory length for FileIndex.
                                    WriteLogFile("Excp(InsertPrimaryCatalogforServerTransfer_MDB(LPathID)). Exc -- " + e.Message.ToString());
                                    length = 0;
                                }

                                if (length > 0)
                                {
                                    insertCommand.Parameters.AddWithValue("@FileIndex", 0);
                                }
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@FileIndex", PFolder.Length);
                                }

                                // FileVersion comes from the strVersion field, not from the row
                                // being copied.
                                insertCommand.Parameters.AddWithValue("@FileVersion", strVersion);

                                // Same lock as the Catalog_Temp write, so the two statements on
                                // this instance never run at the same time.
                                lock (this)
                                {
                                    insertCommand.CommandTimeout = intCommandTimeOut;
                                    insertCommand.ExecuteNonQuery();
                                }
                                insertCommand.Dispose();
                            }
                            catch (System.Exception e)
                            {
                                WriteLogFile("Excp(InsertPrimaryCatalogforServerTransfer_MDB()). Ex -- " + e.Message.ToString());
                                WriteLogFile("InsertPrimaryCatalogforServerTransfer_MDB() --> Trans. ConnString : " + sTransConnString);
                                WriteLogFile("InsertPrimaryCatalogforServerTransfer_MDB() --> Query : " + sqlStatement);
                                // Returning here skips the explicit Close, but the enclosing using
                                // block still disposes the connection.
                                return false;
                            }
                        }
                        try
                        {
                            objTransDBCon.Close();
                            objTransDBCon.Dispose();
                        }
                        catch (System.Exception e)
                        {
                            WriteLogFile("Excp(InsertPrimaryCatalogforServerTransfer_MDB(con.Close)). Ex -- " + e.Message.ToString());
                        }
                        // True means the insert ran without throwing; an error while closing is
                        // only logged.
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            catch (System.Exception e)
            {
                // Catches failures outside the binding block, such as opening the connection, or a
                // count beyond the table's rows while the statement is being built.
                WriteLogFile("Excp(InsertPrimaryCatalogforServerTransfer_MDB()).. Ex -- " + e.Message.ToString());
                WriteLogFile("InsertPrimaryCatalogforServerTransfer_MDB() --> Trans. ConnString : " + sTransConnString);
                WriteLogFile("InsertPrimaryCatalogforServerTransfer_MDB() --> Query : " + sqlStatement);

                return false;
            }
        }
        #endregion
    }
}
