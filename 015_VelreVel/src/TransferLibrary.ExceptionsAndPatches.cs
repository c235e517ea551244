/*
 * Records backup bookkeeping rows (exceptions, catalog lookups and patch rows) in either an OleDb
 * (Jet) database or a SQL Server database, through paired _MDB and _SQL methods that build the
 * same SQL text with single quotes doubled and, for SQL Server, N-prefixed Unicode literals. Patch
 * bookkeeping looks things up before it writes: the insert and update methods first resolve the
 * file's Catalog ID, the update also fetches the previous patch name, and after the Patch row
 * changes the older patch folders under ST_BITBACKUP_TEMPPATH are removed through
 * DelFileAndFolder. Most methods catch their own exceptions, log them through WriteLogFile with
 * the connection string passed through MaskConnStringPassword, and report failure as false, 0 or
 * an empty string instead of throwing. Verbose tracing is written only while strNpLog is "True" or
 * "Trans". Smaller helpers roll a log file over at a size limit, format percentages and transfer
 * rates, and keep FTP progress in FTPBytesTransferred.
 */
using System;
using Microsoft.Win32;
using System.Data;
using System.IO;
using System.Xml.XPath;
using System.Windows.Forms;
namespace VelreVel 
{
	public partial class TransferLibrary
	{
        /// <summary>
        /// Renames a log file out of the way once it reaches lngLogSize bytes, so that its original
        /// path is free again; any failure is swallowed and the file is left as it was.
        /// </summary>
        static void Split_Logfile(string sFilename)
        {
            // Reading Length on a file that does not exist throws, which the catch below turns
            // into a silent return, so a missing log file is never rolled over.
            FileInfo fileInfo = new FileInfo(sFilename);

            //Split the file if the size reaches the configured limit 
            try
            {
                // The roll-over happens at or above the limit, so a file of exactly lngLogSize
                // bytes is already moved.
                if (fileInfo.Length >= lngLogSize)
                {
                    // The backup name starts from the file name with its extension text removed,
                    // e.g. "app.log" gives "app" and ".log" is kept aside to be added back after
                    // the suffix.
                    string backupFileName = fileInfo.Name.Replace(fileInfo.Extension, String.Empty);
                    string fileLocation = fileInfo.Directory.FullName;
                    string fileExtension = fileInfo.Extension;

                    if (fileInfo.Exists == true)
                    {
                        // The counter starts at 1 and the loop keeps the first suffix whose file
                        // is free, e.g. with "app(1).log" already present the backup becomes
                        // "app(2).log".
                        int i = 0;
                        string sSuffix;
                        do
                        {
                            i++;
                            sSuffix = "(" + i + ")";
                        } while (File.Exists(fileLocation + "\\" + backupFileName + sSuffix + fileExtension));

                        backupFileName += sSuffix;
                    }
                    // The move renames the live file to the backup name in the same folder, so the
                    // original path no longer exists afterwards.
                    fileInfo.MoveTo(fileLocation + "\\" + backupFileName + fileExtension);
                }
            }
            catch (Exception ex)
            {
                // Missing files, sharing violations and rename clashes all end here without
                // logging or rethrowing.
                return;
            }
        }


        /// <summary>
        /// Write Exceptions to Audit log file
        /// </summary>
        /// <param name="sConnString">MDB Connection string</param>
        /// <param name="iSetID">Set ID for SQL and MDB</param>
        /// <param name="sExtension">File Extension with / EG: /DwG, /DGN, /OT</param>
        /// <param name="sFile">Exception Source File</param>
        /// <param name="sFileName">With Path</param>
        /// <param name="sErrorMessage">Error Message</param>
        /// <param name="sErrorCode">Exception Code for further verification</param>
        /// <returns>Exception written success = true else false</returns>
        private bool WriteException_MDB(string sConnString, long iSetID, string sExtension, string sFile, string sFileName, string sErrorMessage, long sErrorCode)
        {
            // The entry trace is written only while strNpLog is "True" or "Trans"; the same check
            // gates every verbose trace in this class, while the exception logs in the catch
            // blocks are written regardless.
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling WriteException_MDB().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

                // The query is declared outside the try so the outer catch can still log the text
                // that was built before the failure.
                string query = ""; 
                try
                {
                                      
                    using (System.Data.OleDb.OleDbConnection object_connection = new System.Data.OleDb.OleDbConnection(sConnString))
                    {

                        string strSourceFileName = string.Empty;
                        string strExtension = string.Empty;
                        
                            // The slash is stripped and the first three characters become the
                            // Extension value, e.g. "/DWG" gives "DWG"; a value shorter than three
                            // characters after stripping, such as "/OT" giving "OT", makes
                            // Substring throw into the outer catch, so the method returns false.
                            strSourceFileName = sExtension.Replace("/", "");
                        strExtension = strSourceFileName.Substring(0, 3).Replace("'", "''");
                        // Every text value has its single quotes doubled so it stays one SQL
                        // literal; SetNameID comes from the SetID field, Status is always written
                        // as 1, and the date is formatted with the current culture, so its
                        // separators and AM/PM marker follow the machine settings.
                        query = "INSERT INTO [BackupAuditLog] ([DateStamp], [SetNameID], [Extension], [File], [Filename], [Exception], [ExcepCode], [Status]) Values ('" + DateTime.Now.ToString("MM/dd/yyyy h:mm:ss tt") + "'," + SetID + ",'" + strExtension + "','" + sFile.Replace("'", "''") + "','" + sFileName.Replace("'", "''") + "','" + sErrorMessage.Replace("'", "''") + "'," + sErrorCode + ", 1)";

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            // Only the masked connection string is traced, so password values do
                            // not reach the log.
                            WriteLogFile("WriteException_MDB() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("WriteException_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                        object_connection.Open();
                        try
                        {
                            using (System.Data.OleDb.OleDbCommand oc_ExecuteNonCommand = new System.Data.OleDb.OleDbCommand(query, object_connection))
                            {
                                // The command timeout comes from the shared intCommandTimeOut
                                // setting used by every command in this class.
                                oc_ExecuteNonCommand.CommandTimeout = intCommandTimeOut;
                                bool lockTaken = false;
                                try
                                {
                                    // Locking on this instance lets only one insert run at a time
                                    // among threads sharing the object; lockTaken makes sure the
                                    // finally block releases the monitor only when it was actually
                                    // acquired.
                                    System.Threading.Monitor.Enter(this, ref lockTaken);
                              oc_ExecuteNonCommand.ExecuteNonQuery();
                                oc_ExecuteNonCommand.Dispose();
                            }
                                finally
                            {
                                    if (lockTaken)
                                          {
                                                System.Threading.Monitor.Exit(this);

                                  }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failed insert is only logged here, so the method still goes on to
                            // close the connection and returns true.
                            WriteLogFile("Excp(WriteException_MDB(ExecuteNonQuery)). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        try
                        {
                            // Closing is wrapped separately so a close failure is logged without
                            // turning the method's result into false.
                            object_connection.Close();
                            object_connection.Dispose();
                        }
                        catch (Exception ex)
                        {
                            WriteLogFile("Excp(WriteException_MDB(con.Close)). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                    }

                    // True means the connection opened and the flow finished; it does not prove
                    // that the row was inserted, because insert failures are swallowed above.
                    return true;
                }
                catch (Exception ex)
                {
                    // Reached when opening the connection fails, an argument is null, or the
                    // extension is too short; the failing query is logged with the masked
                    // connection string and false is returned.
                    WriteLogFile("Excp(WriteException_MDB()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("WriteException_MDB() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("WriteException_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    return false;
                }            
        }



        /// <summary>
        /// Write Exceptions to Audit log file
        /// </summary>
        /// <param name="sConnString">SQL Connection string</param>
        /// <param name="iSetID">Set ID for SQL and MDB</param>
        /// <param name="sExtension">File Extension with / EG: /DwG, /DGN, /OT</param>
        /// <param name="sFile">Exception Source File</param>
        /// <param name="sFileName">With Path</param>
        /// <param name="sErrorMessage">Error Message</param>
        /// <param name="sErrorCode">Exception Code for further verification</param>
        /// <returns>Exception written success = true else false</returns>
        private bool WriteException_SQL(string sConnString, long iSetID, string sExtension, string sFile, string sFileName, string sErrorMessage, long sErrorCode)
        {
            // Same flow as WriteException_MDB, but over SqlClient, with N-prefixed literals and
            // invariant-culture date formatting.
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling WriteException_SQL().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
          
                string query = "";
                try
                {                   
                    using (System.Data.SqlClient.SqlConnection object_connection = new System.Data.SqlClient.SqlConnection(sConnString))
                    {

                        string strSourceFileName = string.Empty;
                        string strExtension = string.Empty;
                      
                            strSourceFileName = sExtension.Replace("/", "");
                       strExtension = strSourceFileName.Substring(0, 3).Replace("'", "''");
                       // The date uses the invariant culture, so the text is always month/day/year
                       // with "/" separators and AM or PM, whatever the machine culture; the file
                       // name, path and message are sent as N'...' Unicode literals.
                       query = "INSERT INTO [BackupAuditLog] ([DateStamp], [SetNameID], [Extension], [File], [Filename], [Exception], [ExcepCode], [Status]) Values ('" + DateTime.Now.ToString("MM/dd/yyyy h:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "'," + SetID + ",'" + strExtension + "',N'" + sFile.Replace("'", "''") + "',N'" + sFileName.Replace("'", "''") + "',N'" + sErrorMessage.Replace("'", "''") + "'," + sErrorCode + ", 1)";

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("WriteException_SQL() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("WriteException_SQL() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                        object_connection.Open();
                        try
                        {
                            using (System.Data.SqlClient.SqlCommand oc_ExecuteNonCommand = new System.Data.SqlClient.SqlCommand(query, object_connection))
                            {
                                bool lockTaken = false;
                                try
                                {
                                    // The monitor on this instance serializes executions; here the
                                    // timeout is also set while the lock is held, and the command
                                    // is disposed only after the lock is released.
                                    System.Threading.Monitor.Enter(this, ref lockTaken);
                                oc_ExecuteNonCommand.CommandTimeout = intCommandTimeOut;
                                oc_ExecuteNonCommand.ExecuteNonQuery();
                            }
                                finally
                            {
                                    if (lockTaken)
                                    {
                                        System.Threading.Monitor.Exit(this);

                                    }
                                }
                                // Disposal happens after the lock is released; the using block
                                // would also dispose the command at its end.
                                oc_ExecuteNonCommand.Dispose();
                            }
                        }
                        catch (Exception ex)
                        {
                            // As in the OleDb version, an execution failure is only logged, and
                            // the method still returns true.
                            WriteLogFile("Excp(WriteException_SQL(ExecuteNonQuery)). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        try
                        {
                            object_connection.Close();
                            object_connection.Dispose();
                        }
                        catch (Exception ex)
                        {
                            WriteLogFile("Excp(WriteException_SQL(con.Close)). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                    }

                    // True is returned whenever the connection opened, even if the insert itself
                    // failed above.
                    return true;
                }
                catch (Exception ex)
                {
                    // Connection and argument failures land here; the masked connection string and
                    // the query text are logged and false is returned.
                    WriteLogFile("Excp(WriteException_SQL()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("WriteException_SQL() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("WriteException_SQL() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    return false;
                }            
        }


        /// <summary>
        /// Tells whether the Catalog table holds a row for this set, file name and extension by
        /// counting matches in the OleDb database.
        /// </summary>
        private bool CheckFileExist_MDB(string sConnString, int intSetNameID, string sFileName, string sExtension)
        {
            bool blnStatus = false;
            // The name is escaped before the try, so a null sFileName throws straight to the
            // caller, while a null sExtension is treated as an empty string.
            sFileName = sFileName.Replace("'", "''");
            sExtension = (sExtension ?? "").Replace("'", "''");
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling CheckFileExist_MDB().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
          
                string query = "";

                try
                {
                    using (System.Data.OleDb.OleDbConnection object_connection = new System.Data.OleDb.OleDbConnection(sConnString))
                    {
                        // Count(ID) always yields exactly one row, so the first cell of the first
                        // row holds the number of matching catalog entries.
                        query = "Select Count(ID) from [Catalog] Where [SetNameID] = " + intSetNameID.ToString() + " and FileName = '" + sFileName + "' and Extension = '" + sExtension + "'";
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("CheckFileExist_MDB() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("CheckFileExist_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        DataSet dsFileCount = new DataSet();
                        System.Data.OleDb.OleDbCommand oc_DataSetCommand = new System.Data.OleDb.OleDbCommand(query, object_connection);
                        // The connection is opened before the adapter runs, so the finally block
                        // below is responsible for closing it.
                        object_connection.Open();
                        oc_DataSetCommand.CommandTimeout = intCommandTimeOut;
                        System.Data.OleDb.OleDbDataAdapter dataAdapterCommon = new System.Data.OleDb.OleDbDataAdapter(oc_DataSetCommand);
                        try
                        {
                            // Fill loads the single count row into a table inside the DataSet; the
                            // name passed here is only the DataSet's table name.
                            dataAdapterCommon.Fill(dsFileCount, "[Catalog]");

                            if (dsFileCount != null && dsFileCount.Tables.Count > 0)
                            {
                                // The count arrives as an object and is turned into text and then
                                // into an int, e.g. a count of 2 gives true and 0 gives false.
                                int intCount = Convert.ToInt32(dsFileCount.Tables[0].Rows[0].ItemArray[0].ToString());
                                if (intCount > 0)
                                {
                                    blnStatus = true;
                                }
                                else
                                {
                                    blnStatus = false;
                                }
                            }
                            else
                                blnStatus = false;
                        }
                        catch (Exception ex)
                        {
                            // An adapter or conversion failure is logged and leaves blnStatus at
                            // false, so the caller sees the file as not catalogued.
                            WriteLogFile("Error in GetCatalogID_MDB(adapter). ex.. -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                        finally
                        {
                            // The command, adapter and connection are released on every path;
                            // DataSet disposal is wrapped so its failure cannot escape the finally
                            // block.
                            oc_DataSetCommand.Dispose();
                            dataAdapterCommon.Dispose();
                            object_connection.Close();
                            object_connection.Dispose();
                            try { dsFileCount.Dispose(); }
                            catch (Exception ex) {/*Surpress*/}
                        }
                    }
                    // The result is true only when the count was read and was above zero.
                    return blnStatus;
                }
                catch (Exception ex)
                {
                    WriteLogFile("Excp(CheckFileExist_MDB()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("CheckFileExist_MDB() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("CheckFileExist_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    return blnStatus;
                }            
        }



        /// <summary>
        /// To Verify whether the given file exist in the Catalog
        /// </summary>
        /// <param name="intSetNameID">Set Name ID verify and filter files set by set</param>
        /// <param name="sFileName">To verify whether file has already backupped</param>
        /// <returns>Status true when file exists else returns false</returns>
        private bool CheckFileExist_SQL(int intSetNameID, string sFileName, string sExtension)
        {
            // Starts as false so every failure path below reports the file as absent.
            bool blnStatus = false;
            // As in the OleDb version, a null sFileName throws here, before the try, and a null
            // sExtension becomes an empty string.
            sFileName = sFileName.Replace("'", "''");
            sExtension = (sExtension ?? "").Replace("'", "''");
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling CheckFileExist_SQL().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
          
                string query = "";            
                try
                {
                    // On SQL Server the name is compared with the StoreName column, not FileName,
                    // and is sent as an N'...' Unicode literal.
                    query = "Select Count(ID) from Catalog Where SetNameID = " + intSetNameID.ToString() + " and StoreName = N'" + sFileName + "' and Extension = '" + sExtension + "'";

                     if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("CheckFileExist_SQL(). --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    //Get the result in data table
                    DataTable dtFileCount = new DataTable();
                    // GetData_SQL is handed the query, the SQLServerName, SQLUserName and
                    // SQLPassword fields, "RBBACKUP" and "Catalog", and its table is expected to
                    // hold the single count row.
                    dtFileCount = GetData_SQL(query, SQLServerName, SQLUserName, SQLPassword, "RBBACKUP", "Catalog");

                    // A null or empty result counts as not found; otherwise the first cell holds
                    // the count, e.g. 3 gives true.
                    if (dtFileCount != null && dtFileCount.Rows.Count > 0)
                    {
                        int intCount = Convert.ToInt32(dtFileCount.Rows[0].ItemArray[0].ToString());
                        if (intCount > 0)
                        {
                            blnStatus = true;
                        }
                        else
                        {
                            blnStatus = false;
                        }
                    }
                    else
                        blnStatus = false;

                    // Disposing the table is wrapped so a failure there cannot change the result
                    // already worked out.
                    try { dtFileCount.Dispose(); }
                    catch (Exception ex) {/*Surpress*/}

                    return blnStatus;
                }
                catch (Exception ex)
                {
                    // Query or conversion failures are logged with the query text and report the
                    // file as not found.
                    WriteLogFile("Excp(CheckFileExist_SQL()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("CheckFileExist_SQL(). --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    return blnStatus;
                }            
        }



        /// <summary>
        /// Updates this file's Patch row in the OleDb database, then deletes the patch folders that
        /// the new state replaces; returns false if the connection or the update fails.
        /// </summary>
        private bool UpdatePatch_MDB(string sTransConnStr, int intSetNameID, string sFileName, string sExtension, string BasePatchName,string LastBaseName, int PatchCount, int PatchStatus, string sFilePathforBitBackup)
        {
            long intCatalogID = 0;
            string oldPatchFolderName = "";

            // The Catalog ID is looked up before sFileName is escaped below, because
            // GetCatalogID_MDB doubles the quotes itself and escaping first would double them
            // twice; a file with no catalog entry gives 0.
            intCatalogID = GetCatalogID_MDB(sTransConnStr, intSetNameID, sFileName, sExtension);
            // The earlier patch name is fetched only when PatchCount is not 1, using the SetID
            // field and sFilePathforBitBackup, and excluding the catalog entry just found.
            if (PatchCount != 1) { oldPatchFolderName = GetPatchName_MDB(sTransConnStr, SetID, sFilePathforBitBackup, sExtension, intCatalogID); }
           
            sFileName = sFileName.Replace("'", "''");
            string query = "";

            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling UpdatePatch_MDB().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
           
                try
                {
                    using (System.Data.OleDb.OleDbConnection object_connection = new System.Data.OleDb.OleDbConnection(sTransConnStr))
                    {
                        // Without a LastBaseName only PatchCount changes; with one, CatalogID and
                        // BasePatchName are rewritten as well, e.g. PatchCount 3 and LastBaseName
                        // "B1" set all three columns for the matching set and file name.
                        if (String.IsNullOrEmpty(LastBaseName))
                            query = "Update [Patch] Set PatchCount = " + PatchCount.ToString() + " Where [SetNameID] = " + intSetNameID.ToString() + " and FileName = '" + sFileName + "'";
                        else
                            query = "Update [Patch] Set CatalogID = " + intCatalogID.ToString() + ", BasePatchName = '" + (BasePatchName ?? "").Replace("'", "''") + "', PatchCount = " + PatchCount.ToString() + " Where [SetNameID] = " + intSetNameID.ToString() + " and FileName = '" + sFileName + "'";
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("UpdatePatch_MDB() --> sConnString : " + MaskConnStringPassword(sTransConnStr), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("UpdatePatch_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        // Opening comes after the query is built, so the traced query can be
                        // logged even when opening fails.
                        object_connection.Open();
                        using (System.Data.OleDb.OleDbCommand oc_ExecuteNonCommand = new System.Data.OleDb.OleDbCommand(query, object_connection))
                        {
                            oc_ExecuteNonCommand.CommandTimeout = intCommandTimeOut;
                            // If the update throws, control jumps to the outer catch, so neither
                            // deletion below runs and the method returns false.
                            oc_ExecuteNonCommand.ExecuteNonQuery();
                            // Remove the older patch files
                            if (!String.IsNullOrEmpty(oldPatchFolderName)) { DelFileAndFolder(AppendBS(ST_BITBACKUP_TEMPPATH) + oldPatchFolderName); }
                            // When a LastBaseName is given, that path under the temporary folder
                            // is removed too, after the row has been repointed at the new base.
                            if (!String.IsNullOrEmpty(LastBaseName)) { DelFileAndFolder(AppendBS(ST_BITBACKUP_TEMPPATH) + LastBaseName); }
                            oc_ExecuteNonCommand.Dispose();
                        }

                        try
                        {
                            object_connection.Close();
                            object_connection.Dispose();
                        }
                        catch (Exception ex)
                        {
                            WriteLogFile("Excp(UpdatePatch_MDB(con.Close)). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                    }
                    // True means the update statement ran without error; how many rows it changed
                    // is not checked here.
                    return true;
                }
                catch (Exception ex)
                {
                    // Connection, update and deletion failures all end here and return false, with
                    // the masked connection string and the query logged.
                    WriteLogFile("Excp(UpdatePatch_MDB()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("UpdatePatch_MDB() --> sConnString : " + MaskConnStringPassword(sTransConnStr), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("UpdatePatch_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    return false;
                }            
        }
        


        /// <summary>
        /// SQL Server version of UpdatePatch_MDB; the update goes through UpdateRecordstoSQLDB with
        /// the server fields and "RBBACKUP" instead of an own connection.
        /// </summary>
        private bool UpdatePatch_SQL(int intSetNameID, string sFileName, string sExtension, string BasePatchName,string LastBaseName, int PatchCount, int PatchStatus, string sFilePathforBitBackup)
        {
            try
            {
                long intCatalogID = 0;
                string oldPatchFolderName = "";

                // As in the OleDb version, the Catalog ID is resolved before sFileName is escaped,
                // because GetCatalogID_SQL does its own quote doubling.
                intCatalogID = GetCatalogID_SQL(intSetNameID, sFileName, sExtension);
                // The previous patch name is needed only when PatchCount is not 1, and is looked
                // up with the SetID field and sFilePathforBitBackup.
                if (PatchCount != 1) { oldPatchFolderName = GetPatchName_SQL(SetID, sFilePathforBitBackup, sExtension, intCatalogID); }

                sFileName = sFileName.Replace("'", "''");
                string query = "";
                
                // Same two query shapes as the OleDb version, with N-prefixed literals for the
                // file and base names.
                if (String.IsNullOrEmpty(LastBaseName))
                    query = "Update [Patch] Set PatchCount = " + PatchCount.ToString() + " Where [SetNameID] = " + intSetNameID.ToString() + " and FileName = N'" + sFileName + "'";
                else
                    query = "Update [Patch] Set CatalogID = " + intCatalogID.ToString() + ", BasePatchName = N'" + (BasePatchName ?? "").Replace("'", "''") + "', PatchCount = " + PatchCount.ToString() + " Where [SetNameID] = " + intSetNameID.ToString() + " and FileName = N'" + sFileName + "'";
                
                // Old folders are deleted only when UpdateRecordstoSQLDB reports more than zero,
                // so an update that returns zero leaves them in place and the method returns
                // false.
                if (UpdateRecordstoSQLDB(query, "RBBACKUP", SQLServerName, SQLUserName, SQLPassword) > 0)
                {                       
                    if (!String.IsNullOrEmpty(oldPatchFolderName)) { DelFileAndFolder(AppendBS(ST_BITBACKUP_TEMPPATH) + oldPatchFolderName); }
                    if (!String.IsNullOrEmpty(LastBaseName)) { DelFileAndFolder(AppendBS(ST_BITBACKUP_TEMPPATH) + LastBaseName); }
                    return true;
                }
                else { return false; }
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(UpdatePatch_SQL()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                // Any exception, including one from the lookups above, is logged and reported as
                // false.
                return false;
            }
        }



        /// <summary>
        /// Returns the ID of the Catalog row matching the set, file name and extension in the OleDb
        /// database, or 0 when none is found or the lookup fails.
        /// </summary>
        private long GetCatalogID_MDB(string sConnString, int intSetNameID, string sFileName, string sExtension)
        {
            DataSet dsCatalogID = new DataSet();
            long intCatalogID = 0;
            // Quotes are doubled here, so callers pass the raw name; a null sFileName throws
            // before the try and reaches the caller.
            sFileName = sFileName.Replace("'", "''");
            sExtension = (sExtension ?? "").Replace("'", "''");
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling GetCatalogID_MDB().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
           
                string query = "";
                try
                {
                    using (System.Data.OleDb.OleDbConnection object_connection = new System.Data.OleDb.OleDbConnection(sConnString))
                    {
                        // PatchName is selected as well, but only the first column, ID, is read
                        // below.
                        query = "Select [ID], [PatchName] from [Catalog] Where [SetNameID] = " + intSetNameID.ToString() + " and FileName = '" + sFileName + "' and Extension = '" + sExtension + "'";
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("GetCatalogID_MDB() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("GetCatalogID_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        
                        System.Data.OleDb.OleDbCommand oc_DataSetCommand = new System.Data.OleDb.OleDbCommand(query, object_connection);
                        object_connection.Open();
                        oc_DataSetCommand.CommandTimeout = intCommandTimeOut;
                        System.Data.OleDb.OleDbDataAdapter dataAdapterCommon = new System.Data.OleDb.OleDbDataAdapter(oc_DataSetCommand);
                        try
                        {
                            // Fill runs on the already opened connection; the finally block closes
                            // that connection whatever happens.
                            dataAdapterCommon.Fill(dsCatalogID, "[Catalog]");

                            if (dsCatalogID != null && dsCatalogID.Tables.Count > 0)
                            {
                                // When several rows match, the first returned row's ID wins; when
                                // none match, either the table check fails or Rows[0] throws into
                                // the catch below, and in both cases 0 is returned.
                                intCatalogID = Convert.ToInt64(dsCatalogID.Tables[0].Rows[0].ItemArray[0].ToString());
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failed fill or conversion is logged and leaves the ID at 0.
                            WriteLogFile("Excp(GetCatalogID_MDB(adapter)). Err.. -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                        finally
                        {
                            // The command, adapter and connection are released on every path
                            // before the ID is returned.
                            oc_DataSetCommand.Dispose();
                            dataAdapterCommon.Dispose();
                            object_connection.Close();
                            object_connection.Dispose();
                            try { dsCatalogID.Dispose(); }
                            catch (Exception ex) {/*Surpress*/}
                        }
                    }
                    // 0 doubles as the "not catalogued" value, which InsertPatch_MDB then writes
                    // into the Patch row as is.
                    return intCatalogID;
                }
                catch (Exception ex)
                {
                    WriteLogFile("Excp(GetCatalogID_MDB()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("GetCatalogID_MDB() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("GetCatalogID_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    return intCatalogID;
                }
            
        }



        /// <summary>
        /// To get the Catalog ID of the given file
        /// </summary>
        /// <param name="intSetNameID">Set Name ID verify and filter files set by set</param>
        /// <param name="sFileName">File name to look up in the Catalog</param>
        /// <returns>Catalog ID when file exists else returns 0</returns>
        private long GetCatalogID_SQL(int intSetNameID, string sFileName, string sExtension)
        {
            // Stays 0 unless a matching row is found, so every failure path returns 0.
            long intCatalogID = 0;
            sFileName = sFileName.Replace("'", "''");
            sExtension = (sExtension ?? "").Replace("'", "''");
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling GetCatalogID_SQL().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
           
                string query = "";  
             try
             {
                 // FileName is compared as an N'...' Unicode literal, while the extension is a
                 // plain literal.
                 query = "Select ID from Catalog Where SetNameID = " + intSetNameID.ToString() + " and FileName = N'" + sFileName + "' and Extension = '" + sExtension + "'";
                 if (strNpLog == "True" || strNpLog == "Trans")
                {
                     WriteLogFile("GetCatalogID_SQL(). --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                 }

                DataTable dtCatalogID = new DataTable();
                // The lookup goes through GetData_SQL with the SQL server fields rather than a
                // connection string passed in.
                dtCatalogID = GetData_SQL(query, SQLServerName, SQLUserName, SQLPassword, "RBBACKUP", "Catalog");

                  if (dtCatalogID != null && dtCatalogID.Rows.Count > 0)
                {
                      // The first row's ID is taken, e.g. rows with IDs 14 and 20 give 14 if the
                      // server returns 14 first.
                      intCatalogID = Convert.ToInt64(dtCatalogID.Rows[0].ItemArray[0].ToString());
                }
                return intCatalogID;
             }
                catch (Exception ex)
                {
                // Failures are logged with the query and return 0, the same as a file that is not
                // catalogued.
                WriteLogFile("Excp(GetCatalogID_SQL()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("GetCatalogID_SQL(). --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    return intCatalogID;
                }
           
        }






        #region Common Functinos for Transaction DB files. Cannot place in Common Lib.

        /// <summary>
        /// Returns every Patch row of the current set, read through GetData_MDB from the database
        /// given by BatchDBPath and BatchDBName.
        /// </summary>
        public DataTable ST_GetPatchDetails(string BatchDBPath, string BatchDBName)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling ST_GetPatchDetails().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

                DataTable dtPatch = new DataTable();
                string sSQL = "";

                try
                {
                    string strConnString = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(SR_TempDBLocation) + SR_TempDBName +  "; Mode=16";
                    // The set filter comes from the SetID field, not from a parameter.
                    sSQL = "SELECT * FROM [Patch] WHERE SetNameID = " + SetID;
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("ST_GetPatchDetails(). --> sSQL : " + sSQL.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("ST_GetPatchDetails(). --> BatchDBPath : " + BatchDBPath.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("ST_GetPatchDetails(). --> BatchDBName : " + BatchDBName.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    
                   // The returned table replaces the empty one created above, which is what the
                   // caller receives only if this line throws.
                   dtPatch = GetData_MDB(BatchDBPath, BatchDBName, sSQL, "Patch");

                    return dtPatch;
                }
                catch (Exception ex)
                {
                    // On failure the caller gets the empty table created above, never null.
                    WriteLogFile("Excp(ST_GetTransDetails()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("ST_GetPatchDetails(). --> sSQL : " + sSQL.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                    WriteLogFile("ST_GetPatchDetails(). --> BatchDBPath : " + BatchDBPath.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                    WriteLogFile("ST_GetPatchDetails(). --> BatchDBName : " + BatchDBName.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);

                    return dtPatch;
                }
            
        }


        /// <summary>
        /// Adds a Patch row for this file in the OleDb database, linked to its Catalog ID; returns
        /// false only when the connection or argument handling fails.
        /// </summary>
        private bool InsertPatch_MDB(string sConnString, int intSetNameID, string sFileName, string sExtension, string BasePatchName, string LastBaseName, int PatchCount, int PatchStatus)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling InsertPatch_MDB().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
           
                long intCatalogID = 0;
                // The lookup runs before the try because GetCatalogID_MDB handles its own errors
                // and returns 0 when the file is not catalogued.
                intCatalogID = GetCatalogID_MDB(sConnString, intSetNameID, sFileName, sExtension);

                string query = "";

                try
                {
                    using (System.Data.OleDb.OleDbConnection object_connection = new System.Data.OleDb.OleDbConnection(sConnString))
                    {
                        // PatchStatus is written as given; a null BasePatchName makes Replace
                        // throw into the outer catch, so the method returns false.
                        query = "INSERT INTO [Patch] ([SetNameID], [CatalogID], [FileName], [BasePatchName], [PatchCount], [PatchStatus]) Values (" + intSetNameID + ", " + intCatalogID + ", '" + sFileName.Replace("'", "''") + "', '" + BasePatchName.Replace("'", "''") + "', " + PatchCount + ", " + PatchStatus + ")";

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("InsertPatch_MDB() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("InsertPatch_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                        object_connection.Open();
                        try
                        {
                            using (System.Data.OleDb.OleDbCommand oc_ExecuteNonCommand = new System.Data.OleDb.OleDbCommand(query, object_connection))
                            {
                                oc_ExecuteNonCommand.CommandTimeout = intCommandTimeOut;
                                // Unlike the update, an insert failure is caught just below and
                                // only logged.
                                oc_ExecuteNonCommand.ExecuteNonQuery();
                                oc_ExecuteNonCommand.Dispose();
                            }
                        }
                        catch (Exception ex)
                        {
                            // After a logged insert failure the method still closes the connection
                            // and returns true.
                            WriteLogFile("Excp(InsertPatch_MDB(ExecuteNonQuery). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        try
                        {
                            object_connection.Close();
                            object_connection.Dispose();
                        }
                        catch (Exception ex)
                        {
                            WriteLogFile("Excp(InsertPatch_MDB(con.Close)). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                    }

                    // True means the connection opened; it does not prove that the row was
                    // inserted.
                    return true;
                }
                catch (Exception ex)
                {
                    // Open failures and null arguments land here and return false with the masked
                    // connection string and query logged.
                    WriteLogFile("Excp(InsertPatch_MDB()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("InsertPatch_MDB() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("InsertPatch_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    return false;
                }            
        }


        /// <summary>
        /// SQL Server version of InsertPatch_MDB, inserting through its own connection opened from
        /// sConnString.
        /// </summary>
        private bool InsertPatch_SQL(string sConnString, int intSetNameID, string sFileName, string sExtension, string BasePatchName, string LastBaseName, int PatchCount, int PatchStatus)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling InsertPatch_SQL().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
           
              string query = "";
             try
             {
                 long intCatalogID = 0;
                 // The Catalog ID is read through GetData_SQL with the server fields, while the
                 // insert itself uses sConnString, so both must point at the same data for the
                 // link to be right.
                 intCatalogID = GetCatalogID_SQL(intSetNameID, sFileName, sExtension);
                using (System.Data.SqlClient.SqlConnection object_connection = new System.Data.SqlClient.SqlConnection(sConnString))
                {
                    // Same column order as the OleDb insert, with the file and base names sent as
                    // N'...' Unicode literals.
                    query = "INSERT INTO [Patch] ([SetNameID], [CatalogID], [FileName], [BasePatchName], [PatchCount], [PatchStatus]) Values (" + intSetNameID + ", " + intCatalogID + ", N'" + sFileName.Replace("'", "''") + "', N'" + BasePatchName.Replace("'", "''") + "', " + PatchCount + ", " + PatchStatus + ")";

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("InsertPatch_SQL() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("InsertPatch_SQL() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    object_connection.Open();
                    try
                    {
                        using (System.Data.SqlClient.SqlCommand sqlCommand = new System.Data.SqlClient.SqlCommand(query, object_connection))
                        {
                            //Do NonQuery
                            sqlCommand.CommandTimeout = intCommandTimeOut;
                            sqlCommand.ExecuteNonQuery();
                            sqlCommand.Dispose();
                        }
                    }
                    catch (Exception ex)
                    {
                        // An insert failure is only logged, so the method still returns true.
                        WriteLogFile("Excp(InsertPatch_SQL(ExecuteNonQuery)). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    try
                    {
                        object_connection.Close();
                        object_connection.Dispose();
                    }
                    catch (Exception ex)
                    {
                        // A close failure is logged under the same text as a top-level failure but
                        // does not change the result.
                        WriteLogFile("Excp(InsertPatch_SQL()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }

                // True whenever the connection opened, whether or not the insert succeeded.
                return true;
            }
               catch (Exception ex)
               {
                // Lookup, connection and null-argument failures end here and return false.
                WriteLogFile("Excp(InsertPatch_SQL()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("InsertPatch_SQL() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("InsertPatch_SQL() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    return false;
                }            
        }



        /// <summary>
        /// Returns the PatchName of the most recent other catalog entry for this set and file name
        /// in the OleDb database, or an empty string when there is none.
        /// </summary>
        private string GetPatchName_MDB(string sConnString, int intSetNameID, string sFileName, string sExtension, long intCatalogID)
        {
            DataSet dsPatchName = new DataSet();
            string strPatchName = "";
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling GetPatchName_MDB().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            string query = "";
            try
            {
                using (System.Data.OleDb.OleDbConnection object_connection = new System.Data.OleDb.OleDbConnection(sConnString))
                {
                    // Only rows whose [Patch] column equals 2 are considered, the current catalog
                    // entry is excluded, and the highest ID comes first, e.g. IDs 5, 9 and 12 with
                    // current ID 12 give the PatchName of row 9; sExtension is not part of the
                    // filter.
                    query = "SELECT Top 1 [PatchName] FROM [Catalog] WHERE [Patch] = 2 AND SetNameID = " + intSetNameID + " AND [ID] <> " + intCatalogID + " AND [FileName] = '" + sFileName.Replace("'", "''") + "' ORDER BY [ID] DESC ";
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("GetPatchName_MDB() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("GetPatchName_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }


                    System.Data.OleDb.OleDbCommand oc_DataSetCommand = new System.Data.OleDb.OleDbCommand(query, object_connection);
                    object_connection.Open();
                    oc_DataSetCommand.CommandTimeout = intCommandTimeOut;
                    System.Data.OleDb.OleDbDataAdapter dataAdapterCommon = new System.Data.OleDb.OleDbDataAdapter(oc_DataSetCommand);
                    try
                    {
                        // Fill runs on the opened connection, and the finally block below closes
                        // it on every path.
                        dataAdapterCommon.Fill(dsPatchName, "[Catalog]");

                        if (dsPatchName != null && dsPatchName.Tables.Count > 0)
                        {
                            // A database null arrives as DBNull rather than null, and
                            // Convert.ToString turns it into an empty string; with no row at all,
                            // Rows[0] throws into the catch and the name stays empty.
                            strPatchName = Convert.ToString(dsPatchName.Tables[0].Rows[0]["PatchName"]??"");
                        }
                    }
                    catch (Exception ex)
                    {
                        // The failure is logged and the empty name is returned, which callers
                        // treat as no older patch folder to delete.
                        WriteLogFile("Excp(GetCatalogID_MDB(adapter)). Err.. -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    finally
                    {
                        oc_DataSetCommand.Dispose();
                        dataAdapterCommon.Dispose();
                        object_connection.Close();
                        object_connection.Dispose();
                        try { dsPatchName.Dispose(); }
                        catch (Exception ex) {/*Surpress*/}
                    }
                }
                // An empty result makes the callers skip deleting an older patch folder.
                return strPatchName;
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(GetPatchName_MDB()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("GetPatchName_MDB() --> sConnString : " + MaskConnStringPassword(sConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("GetPatchName_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return strPatchName;
            }

        }



        /// <summary>
        /// SQL Server version of GetPatchName_MDB, reading through GetData_SQL with the server
        /// fields.
        /// </summary>
        private string GetPatchName_SQL(int intSetNameID, string sFileName, string sExtension, long intCatalogID)
        {
            string strPatchName = "";
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling GetPatchName_SQL().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            string query = "";
            try
            {
                // Same selection as the OleDb version: [Patch] equal to 2, same set and file name,
                // current catalog ID excluded, newest ID first.
                query = "SELECT Top 1 [PatchName] FROM [Catalog] WHERE [Patch] = 2 AND SetNameID = " + intSetNameID + " AND [ID] <> " + intCatalogID + " AND [FileName] = N'" + sFileName.Replace("'", "''") + "' ORDER BY [ID] DESC ";
                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("GetPatchName_SQL(). --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                DataTable dtPatchName = new DataTable();
                dtPatchName = GetData_SQL(query, SQLServerName, SQLUserName, SQLPassword, "RBBACKUP", "Catalog");

                // An empty or null result leaves the name empty; a DBNull value also converts to
                // an empty string.
                if (dtPatchName != null && dtPatchName.Rows.Count > 0)
                {
                    strPatchName = Convert.ToString(dtPatchName.Rows[0]["PatchName"]??"");
                }
                // Disposal is wrapped so that its failure cannot replace the name already read.
                try { dtPatchName.Dispose(); }
                catch (Exception ex) {/*Surpress*/}

                return strPatchName;
            }
            catch (Exception ex)
            {
                // Failures are logged with the query and return whatever name had been read,
                // normally empty.
                WriteLogFile("Excp(GetPatchName_SQL()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("GetPatchName_SQL(). --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return strPatchName;
            }

        }

        #endregion






        #region Common Functions

        /// <summary>
        /// Deletes the given file if it exists, then deletes its folder when that folder holds no
        /// files; each step logs its own failure and never throws to the caller.
        /// </summary>
        private void DelFileAndFolder(string strFile)
        {
            try
            {
                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("Calling DelFileAndFolder().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("DelFileAndFolder(). --> strFile : " + strFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }
              
                    // Delete file
                    try
                    {
                        // A path that does not exist, or that names a folder, fails the Exists
                        // check and nothing is deleted in this step.
                        FileInfo _FileInfo = new FileInfo(strFile);
                        if (_FileInfo.Exists) { _FileInfo.Delete(); }
                    }
                    catch (Exception ex)
                    {
                        WriteLogFile("Excp(DelFileAndFolder()). File Ex : " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    // Delete folder
                    string strfPath;
                    // GetFilePath gives the parent folder, or an empty string on failure, which
                    // makes the folder step below throw and be logged.
                    strfPath = GetFilePath(strFile);

                    try
                    {
                    DirectoryInfo _di = new DirectoryInfo(strfPath);
                    // Only files are counted, so a folder that still has subfolders passes this
                    // test, and its non-recursive Delete then throws into the catch below.
                    if (_di.GetFiles().Length == 0) { _di.Delete(); } //delete if empty
                }
                    catch (Exception ex)
                    {
                        WriteLogFile("Excp(DelFileAndFolder()). Folder Ex : " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
            }
            catch (Exception ex)
            {
                // Only failures outside the two inner steps reach here, such as a failure while
                // writing the trace.
                WriteLogFile("Excp(DelFileAndFolder()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
        }


        /// <summary>
        /// Returns the folder part of a path, passed through AppendBS, or an empty string when the
        /// path cannot be parsed.
        /// </summary>
        private string GetFilePath(string strIn)
        {
            try
            {
                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("Calling GetFilePath().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("GetFilePath(). --> Filepath : " + strIn, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }
              
                FileInfo f = new FileInfo(strIn);
                // The directory is derived from the path text, so the file itself does not have to
                // exist.
                return AppendBS(f.DirectoryName);
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(GetFilePath()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                // The empty string on failure is what DelFileAndFolder then hands to
                // DirectoryInfo.
                return "";
            }
        }


        /// <summary>
        /// Returns the connection string with its password values replaced by asterisks so it can
        /// go into the log.
        /// </summary>
        private static string MaskConnStringPassword(string sConnString)
        {
            try
            {
                System.Data.Common.DbConnectionStringBuilder connBuilder = new System.Data.Common.DbConnectionStringBuilder();
                // DbConnectionStringBuilder parses the key/value pairs; keys are matched without
                // regard to case, so "pwd=" is found as "Pwd".
                connBuilder.ConnectionString = sConnString;
                // Three key spellings are masked, covering the SQL Server forms and the Jet
                // database password, e.g. a Pwd value becomes "*****" while every other key keeps
                // its value.
                foreach (string strKey in new string[] { "Password", "Pwd", "Jet OLEDB:Database Password" })
                {
                    if (connBuilder.ContainsKey(strKey)) { connBuilder[strKey] = "*****"; }
                }
                return connBuilder.ConnectionString;
            }
            catch (Exception)
            {
                // A string that cannot be parsed is logged as an empty string rather than in raw
                // form.
                return "";
            }
        }


        /// <summary>
        /// Returns Current as a whole percentage of Maximum, or 0 when Maximum is 0 or Current is
        /// larger than Maximum.
        /// </summary>
        private static long GetPercentage(long Current, long Maximum)
        {
            long intPercentage = 0;
            // A Current above Maximum gives 0, not 100, and the zero check keeps the division
            // defined.
            if (Current <= Maximum && Maximum != 0)
            {
                // The fraction is cut to an integer, not rounded, e.g. 1 of 3 gives 33.33 and then
                // 33, and 250 of 1000 gives 25.
                intPercentage = Convert.ToInt64((int)(Convert.ToDouble(Current) / Convert.ToDouble(Maximum) * 100));
            }
            return intPercentage;
            
        }


        /// <summary>
        /// Turns a byte-per-second rate into display text with a unit, or an empty string when the
        /// rate is zero or negative.
        /// </summary>
        private static string GetTransferRate(long TransferRate)
        {
            decimal decDivider;

            decDivider = TransferRate;

            if (decDivider > 0)
            {
                // Above 1048576, which is 1024 times 1024, the rate is shown in MBps to one
                // decimal, e.g. 3145728 gives 3 MBps.
                if (decDivider > 1048576)
                {
                    decDivider = Math.Round((decDivider / 1048576), 1);
                    return decDivider + " MBps";
                }
                else if (decDivider > 1000)
                {
                    // Rates above 1000 but not above 1048576 are divided by 1024, so 1010 is
                    // already shown in KBps and comes out at about 1.0 KBps.
                    decDivider = Math.Round((decDivider / 1024), 1);
                    return decDivider + " KBps";
                }
                else
                {
                    // Rates of 1000 or less stay in bytes, e.g. 500 gives "500 Bps".
                    decDivider = Math.Round(decDivider, 2);
                    return decDivider + " Bps";
                }
            }
            else
            {
                // A zero or negative rate gives an empty string rather than "0 Bps".
                return "";
            }
        }

        #endregion

        #region FTPClient Control Events

        /// <summary>
        /// Keeps the byte position of the file currently being transferred in FTPBytesTransferred,
        /// using the Dart PowerTCP FTP progress event; any exception is swallowed so the handler
        /// never throws back into the FTP component.
        /// </summary>
        private void ftpClient_Progress(object sender, Dart.PowerTCP.Ftp.FtpProgressEventArgs e)
        {
            try
            {
                // Progress for the file named "%session$info.ini" is ignored, so it never changes
                // FTPBytesTransferred.
                if (e.FileName != "%session$info.ini")
                {
                    // The position is recorded only while the transfer is in progress, so other
                    // statuses leave the last value in place.
                    if (e.Status == Dart.PowerTCP.Ftp.FtpFileStatus.ftpInProgress)
                    {
                        FTPBytesTransferred = e.Position;
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        #endregion
      
    }
}
