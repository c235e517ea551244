/*
 * Reads and updates the backup catalog for the transfer stage of a backup run and drives that
 * stage from a form timer. The query helpers build SELECT text in the shared sQuery field, open
 * the connection through Initiate_Connection, and pass the text to getData_SQL or getData_OLDB
 * depending on DBConn.DB_Type. The update helpers change a file's ProcessStage with parameterised
 * commands. The loaders fill transfer settings from the registry with a fallback for each value,
 * and the tick handlers copy those settings onto objTransfer before starting a server or C2D
 * transfer. The flags IsBatchCompleted, IsScanCompleted and IsPrepCompleted and the transTMR
 * counter are shared by the timer and the query methods, so the order in which ticks and queries
 * set them decides when the next batch starts.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Threading;
using Microsoft.VisualBasic;


namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        #region -- Get Data --

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal, so O'Neil
        /// becomes O''Neil. Convert.ToString turns a null object into an empty string, so null
        /// yields an empty literal.
        /// </summary>
        private static string EscapeSqlText(object value)
        {
            return Convert.ToString(value).Replace("'", "''");
        }

        /// <summary>
        /// Gets the prepared files of the current backup set from the catalog table
        /// </summary>
        /// <param name="NoofFiles">Quey Limit</param>
        /// <returns>DataTable objFileDetails</returns>
        private DataTable GetPreparedFiles(string NoofFiles)
        {
            // Returns up to NoofFiles stage-2 rows for the current set and extension. If there are
            // none, it falls back to stage-3 rows. On an Access database with nothing left, it
            // also merges the temp catalog and closes the batch.
            log.WriteLog("GetPreparedFiles() start...");
            DataTable objFileDetails = new DataTable();
            // Because the variable starts as null, the catch returns null rather than an empty
            // table. Callers must test for null as well as for zero rows.
            objFileDetails = null;
            try
            {

                // strTableName is a form field. Once bCatalogTemp switches it to [Catalog_Temp],
                // it stays switched for every later query that reads it, including
                // GetPreparedFiles_Error.
                if (bCatalogTemp == true)
                {
                    strTableName = "[Catalog_Temp]";
                }
                // Convert.ToInt32 throws on a non-numeric NoofFiles, which lands in the catch and
                // returns null. For example, "500" gives SELECT TOP 500, and ORDER BY [FileName]
                // keeps the rows of each batch in a stable order.
                sQuery = "SELECT TOP " + Convert.ToInt32(NoofFiles) + " ID, SetNameID, Extension, [File], [FileName], StoreName, " +
                    "OrigSize, PrepSize, SubFolder, BackupLocation, ProcessStage FROM " + strTableName +
                    " WHERE ProcessStage = '2' AND SetNameID = " + BackupSet_Info.SetNameID +
                    " AND Extension = '" + EscapeSqlText(BackupSet_Info.Next_Extension) + "'" +
                    " ORDER BY [FileName]";
                log.WriteLog("GetPreparedFiles -- > sQuery : " + sQuery);

                Initiate_Connection();
                if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                {
                    // The name without brackets, such as Catalog_Temp, is passed as the table name
                    // for the returned DataTable.
                    objFileDetails = getData_SQL(sQuery, strTableName.Replace("[", "").Replace("]", ""));
                }
                else
                {
                    objFileDetails = getData_OLDB(sQuery, strTableName.Replace("[", "").Replace("]", ""));
                }


                // A null result from a failed query skips the fallback. Only an empty table
                // triggers the stage-3 query, whose rows then replace the empty result.
                if (objFileDetails != null)
                {
                    if (objFileDetails.Rows.Count == 0)
                        objFileDetails = GetPreparedFiles_Error(NoofFiles);
                }

                // Only the Access 2003 path closes a batch here, and only when both the stage-2
                // and stage-3 queries came back empty.
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB) // for MDB
                {
                    log.WriteLog("GetPreparedFiles -- > Step 1");
                    if (objFileDetails != null)
                    {
                        if (objFileDetails.Rows.Count == 0)
                        {
                            log.WriteLog("GetPreparedFiles -- > Step 2");
                            // TransTmr acts as a one-shot latch. It is cleared before the merge,
                            // so later empty results do not repeat the merge or the batch close
                            // until something sets it back to true.
                            if (objPrepSet.TransTmr == true)
                            {
                                log.WriteLog("GetPreparedFiles -- > Step 3");
                                log.WriteLog(" objPrepSet.TransTmr = false - 2...", LOG3, SESSION_LOG, "T");
                                objPrepSet.TransTmr = false;


                                // Stage-4 rows are copied from the temp catalog into [Catalog]
                                // before the temp table is cleared. Clearing runs only if the copy
                                // reports success, so the temp rows are not dropped after a copy
                                // that returned false.
                                if (InsertCatalogfromTemp_MDB())
                                {
                                    log.WriteLog("GetPreparedFiles -- > Step 4");
                                    if (ClearTempCatalog_MDB())
                                    {
                                        log.WriteLog("GetPreparedFiles -- > Step 5");
                                        objPrepSet.IsStartScan = true;
                                        // IsScanCompleted is raised only on the final batch, and
                                        // only after both the merge and the clear succeeded.
                                        if (IsFinalBatch)
                                        {
                                            log.WriteLog("GetPreparedFiles -- > Step 6");
                                            IsScanCompleted = true;
                                        }
                                    }
                                }
                                log.WriteLog("GetPreparedFiles -- > Step 7");
                                // IsBatchCompleted is set whether or not the merge and clear
                                // succeeded. tmrTransfer_Tick then treats the batch as in progress
                                // until the library status lowers the flag.
                                IsBatchCompleted = true;
                            }
                        }
                    }
                }
                log.WriteLog("GetPreparedFiles -- > Step 8");
                return objFileDetails;
            }
            catch (Exception e)
            {
                log.WriteLog("Excp(GetPreparedFiles()). Err --- " + e.Message);
                return objFileDetails;
            }
        }

        /// <summary>
        /// Gets the files of the current backup set that are at process stage 3
        /// </summary>
        /// <param name="NoofFiles">Quey Limit</param>
        /// <returns>DataTable objFileDetails</returns>
        private DataTable GetPreparedFiles_Error(string NoofFiles)
        {
            // Runs the same query as GetPreparedFiles with ProcessStage '3' in place of '2', using
            // the same table choice and TOP limit. It returns null if the query or the NoofFiles
            // conversion throws.
            DataTable objFileDetails = new DataTable();
            objFileDetails = null;
            try
            {

                if (bCatalogTemp == true)
                {
                    strTableName = "[Catalog_Temp]";
                }
                sQuery = "SELECT TOP " + Convert.ToInt32(NoofFiles) + " ID, SetNameID, Extension, [File], [FileName], StoreName, " +
                    "OrigSize, PrepSize, SubFolder, BackupLocation, ProcessStage FROM " + strTableName +
                    " WHERE ProcessStage = '3' AND SetNameID = " + BackupSet_Info.SetNameID +
                    " AND Extension = '" + EscapeSqlText(BackupSet_Info.Next_Extension) + "'" +
                    " ORDER BY [FileName]";

                Initiate_Connection();
                if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                {
                    objFileDetails = getData_SQL(sQuery, strTableName.Replace("[", "").Replace("]", ""));
                }
                else
                {
                    objFileDetails = getData_OLDB(sQuery, strTableName.Replace("[", "").Replace("]", ""));
                }

                return objFileDetails;
            }
            catch (Exception e)
            {
                // Errors here are logged under the GetPreparedFiles name, so a log entry alone
                // does not show which of the two stage queries failed.
                log.WriteLog("Excp(GetPreparedFiles()). Err --- " + e.Message);
                return objFileDetails;
            }
        }



        /// <summary>
        /// Gets the sizes of the transferred files of the current backup set
        /// </summary>
        /// <returns>DataTable objTransDetails</returns>
        private DataTable GetFileTransferred()
        {

            // Returns OrigSize and PrepSize of the stage-4 rows in [Catalog] for the current set
            // whose Extension equals BackupSet_Info.Next_SubFolder. It always reads [Catalog],
            // never the temp table, has no TOP limit, and returns null on failure.
            log.WriteLog("GetFileTransferred() start...");
            DataTable objTransDetails = new DataTable();
            objTransDetails = null;
            try
            {
                sQuery = "SELECT OrigSize, PrepSize FROM [Catalog] WHERE ProcessStage = '4' AND SetNameID = " + BackupSet_Info.SetNameID + " And Extension = '" + EscapeSqlText(BackupSet_Info.Next_SubFolder) + "'";

                Initiate_Connection();
                if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                {
                    objTransDetails = getData_SQL(sQuery, "Catalog");
                }
                else
                {
                    objTransDetails = getData_OLDB(sQuery, "Catalog");
                }

                return objTransDetails;

            }
            catch (Exception e)
            {
                log.WriteLog("Excp(GetFileTransferred()). Err --- " + e.Message);
                return objTransDetails;
            }
        }


        /// <summary>
        /// Sets ProcessStage through OleDb for the [Catalog] rows that match store name, file name
        /// and extension. Failures are logged and never thrown, so callers cannot tell whether a
        /// row changed. Null arguments are sent as empty strings, which match only rows with empty
        /// values.
        /// </summary>
        private void UpdateProcessStage_OLDB(string sStoreName, string sFilepath, string sExtension, string sValue)
        {

            try
            {
                using (System.Data.OleDb.OleDbConnection MyConnection = new System.Data.OleDb.OleDbConnection(DBConn.ConnectionString))
                {


                    // OleDb binds ? placeholders by position, not by name. The three AddWithValue
                    // calls must therefore stay in the order StoreName, Filename, Extension used
                    // in the WHERE clause. sValue is written into the text as given and unquoted;
                    // only the three match values are bound.
                    string sql = "UPDATE [Catalog] SET ProcessStage  = " + sValue +
                                        " WHERE StoreName = ? And [Filename] = ? And [Extension] = ?";
                    MyConnection.Open();
                    try
                    {
                        using (System.Data.OleDb.OleDbCommand MyCommand = new System.Data.OleDb.OleDbCommand(sql, MyConnection))
                        {
                            MyCommand.Parameters.AddWithValue("@StoreName", sStoreName ?? "");
                            MyCommand.Parameters.AddWithValue("@Filename", sFilepath ?? "");
                            MyCommand.Parameters.AddWithValue("@Extension", sExtension ?? "");
                            try
                            {
                                // This inner catch logs an execution failure, so disposal and the
                                // connection close still run.
                                MyCommand.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Error in UpdateProcessStage_OLDB(ExecuteNonQuery). Err. : " + ex.Message);
                            }
                            MyCommand.Dispose();

                        }
                    }
                    catch (Exception e)
                    {
                        log.WriteLog("Excp(UpdateProcessStage_OLDB(command)). Err. : " + e.Message);
                    }
                    finally
                    {
                        // The finally block closes the connection even after a command error; the
                        // enclosing using block disposes it as well.
                        MyConnection.Close();
                        MyConnection.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(UpdateProcessStage_OLDB()). Err. : " + ex.Message);
            }
        }


        /// <summary>
        /// This is the SQL Server counterpart of UpdateProcessStage_OLDB, with the same matching
        /// rule, null-to-empty handling and logging. Here the parameters bind by name, so the order
        /// of the AddWithValue calls does not matter.
        /// </summary>
        private void UpdateProcessStage_SQL(string sStoreName, string sFilepath, string sExtension, string sValue)
        {
            try
            {

                using (System.Data.SqlClient.SqlConnection MyConnection = new System.Data.SqlClient.SqlConnection(DBConn.ConnectionString))
                {

                    // As in the OleDb version, sValue goes into the statement text unquoted while
                    // the three match values are passed as parameters.
                    string sql = "UPDATE [Catalog] SET ProcessStage  = " + sValue +
                                " WHERE StoreName = @StoreName And [Filename] = @Filename And [Extension] = @Extension";
                    MyConnection.Open();
                    try
                    {

                        using (System.Data.SqlClient.SqlCommand MyCommand = new System.Data.SqlClient.SqlCommand(sql, MyConnection))
                        {
                            MyCommand.Parameters.AddWithValue("@StoreName", sStoreName ?? "");
                            MyCommand.Parameters.AddWithValue("@Filename", sFilepath ?? "");
                            MyCommand.Parameters.AddWithValue("@Extension", sExtension ?? "");

                            try
                            {
                                MyCommand.ExecuteNonQuery();
                            }
                            catch (Exception e)
                            {
                                log.WriteLog("Excp(UpdateProcessStage_SQL(ExecuteNonQuery)). Err -- " + e.Message);
                            }
                            MyCommand.Dispose();

                        }
                    }
                    catch (Exception e)
                    {
                        log.WriteLog("Excp(UpdateProcessStage_SQL(command)). Err -- " + e.Message);
                    }
                    finally
                    {
                        MyConnection.Close();
                        MyConnection.Dispose();
                    }
                }
            }
            catch (Exception e)
            {
                log.WriteLog("Excp(UpdateProcessStage_SQL()). Err -- " + e.Message);
            }
        }

        /// <summary>
        /// Loads the transfer settings straight from a LocalMachine registry key into form fields,
        /// with a fallback for each optional value. ClientDB, LogLevel and, for SQL Server, the
        /// four DB values are read outside any inner try. If the key or one of those values is
        /// missing, the exception goes to the outer catch and every setting after it keeps its
        /// previous value.
        /// </summary>
        private void LoadTransferDetails_Old()
        {
            try
            {
                gsTemPath = "C:\\Temp\\RBackup\\\\Cache";
                Microsoft.Win32.RegistryKey userReg = Microsoft.Win32.Registry.LocalMachine;
                Microsoft.Win32.RegistryKey r2Reg = userReg.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");

                gsClientPath = r2Reg.GetValue("ClientDB").ToString();
                // objTransfer must already exist here. A null objTransfer also sends the method to
                // the outer catch, which skips every setting below.
                objFTPDetails = objTransfer.GetFTPDetails();
                gsLevel = r2Reg.GetValue("LogLevel").ToString();

                // An empty LogLevel becomes "0" so that Convert.ToInt32(gsLevel) in the tick
                // handlers does not fail on empty text.
                if (gsLevel == "")
                {
                    gsLevel = "0";
                }

                if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                {

                    gsSQLServerName = r2Reg.GetValue("DBServer").ToString();
                    gsSQLDBName = r2Reg.GetValue("DBName").ToString();
                    gsSQLUserName = r2Reg.GetValue("DBUser").ToString();
                    gsSQLPassword = r2Reg.GetValue("DBPass").ToString();
                }

                // transfer selection
                try
                {
                    sTransferSelection = r2Reg.GetValue("TransferSelection").ToString();
                }
                catch (Exception)
                {
                    sTransferSelection = "1000";
                }

                // throttle time
                try
                {
                    sThrottle = r2Reg.GetValue("BufferSize").ToString();
                }
                catch (Exception)
                {
                    sThrottle = "6553600";
                }

                // timeout time
                try
                {
                    // Passing the value through Convert.ToInt32 sends non-numeric text to the
                    // catch and its "30" fallback, so bad text is never stored.
                    sTimeout = Convert.ToInt32(r2Reg.GetValue("Timeout").ToString()).ToString();
                }
                catch (Exception)
                {
                    sTimeout = "30";
                }

                // A missing or non-numeric timeout is 30 (above); timeouts outside 15 to 6000
                // seconds become 60.
                if (Convert.ToInt32(sTimeout) < 15 || Convert.ToInt32(sTimeout) > 6000)
                    sTimeout = "60"; // we don;t want to open the connection for too long

                // The timeout is stored in milliseconds. A value of 30 becomes "30000", and an
                // out-of-range 5 becomes 60 and then "60000".
                sTimeout = (Convert.ToInt32(sTimeout) * 1000).ToString();


                try
                {
                    bUsePassive = r2Reg.GetValue("UsePassive").ToString();
                }
                catch (Exception)
                {
                    bUsePassive = "True";
                }

                try
                {
                    bForcePassive = r2Reg.GetValue("ForcePassive").ToString();
                }
                catch (Exception)
                {
                    bForcePassive = "False";
                }
                // UsePassive is only ever switched on here, never off. A "False" setting leaves
                // the field at whatever value it already had.
                if (bUsePassive.ToLower() == "true")
                    UsePassive = true;

                // ForcePassive overrides UsePassive. When it reads "true" in any letter case,
                // passive mode is turned on and the text flag is rewritten to "True" to match.
                if (bForcePassive.ToLower() == "true")
                {
                    UsePassive = true;
                    bUsePassive = "True";
                }
                // transfer interval
                try
                {
                    sTransferInterval = r2Reg.GetValue("TransferInterval").ToString();
                }
                catch (Exception)
                {
                    sTransferInterval = "60";
                }

                // c2d backup path
                try
                {
                    sC2DPath = r2Reg.GetValue("C2DPath").ToString();
                }
                catch (Exception)
                {
                    sC2DPath = "";
                }

                // Cloud transfer path
                try
                {
                    sCloudPath = r2Reg.GetValue("CSPath").ToString();
                }
                catch (Exception)
                {
                    sCloudPath = "";
                }

                // Local transfer path
                try
                {
                    sLocalPath = r2Reg.GetValue("LocalTransferPath").ToString();
                }
                catch (Exception)
                {
                    sLocalPath = "";
                }

                //AlterNativeSerino
                try
                {
                    sAltSerialNo = r2Reg.GetValue("AltSer").ToString();
                }
                catch (Exception)
                {
                    sAltSerialNo = "";
                }

                try
                {
                    sOverrideHS = r2Reg.GetValue("OverrideHS").ToString();
                }
                catch (Exception)
                {
                    sOverrideHS = "";
                }

            }
            catch (Exception e)
            {
                log.WriteLog("Error in LoadTransferDetails(). Err --- " + e.Message);
            }
        }

        /// <summary>
        /// Loads the same settings as LoadTransferDetails_Old through GetRegKeyValue, passing each
        /// fallback as the third argument. Every read has its own try, so one bad value falls back
        /// on its own instead of ending the method. GetFTPDetails runs outside an inner try, so an
        /// exception there skips every setting after it.
        /// </summary>
        private void LoadTransferDetails()
        {
            try
            {
                // The cache path is a fixed value and is not read from the registry.
                gsTemPath = "C:\\Temp\\RBackup\\\\Cache";

                try
                {
                    gsClientPath = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "ClientDB", "");
                }
                catch (Exception)
                {
                    gsClientPath = "";
                }

                objFTPDetails = objTransfer.GetFTPDetails();
                try
                {
                    gsLevel = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "LogLevel", "0");
                }
                catch (Exception)
                {
                    // A failed LogLevel read gives an empty string, which the next check turns
                    // into "0". The default argument covers a missing value.
                    gsLevel = "";
                }

                if (gsLevel == "")
                {
                    gsLevel = "0";
                }

                if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                {

                    try
                    {
                        gsSQLServerName = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DBServer", "");
                    }
                    catch (Exception)
                    {
                        gsSQLServerName = "";
                    }

                    try
                    {
                        gsSQLDBName = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DBName", "");
                    }
                    catch (Exception)
                    {
                        gsSQLDBName = "";
                    }

                    try
                    {
                        gsSQLUserName = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DBUser", "");
                    }
                    catch (Exception)
                    {
                        gsSQLUserName = "";
                    }

                    try
                    {
                        gsSQLPassword = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DBPass", "");
                    }
                    catch (Exception)
                    {
                        gsSQLPassword = "";
                    }
                }

                // transfer selection
                try
                {
                    sTransferSelection = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "TransferSelection", "1000");
                }
                catch (Exception)
                {
                    sTransferSelection = "1000";
                }

                // throttle time
                try
                {
                    sThrottle = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BufferSize", "6553600");
                }
                catch (Exception)
                {
                    sThrottle = "6553600";
                }

                // timeout time
                try
                {
                    sTimeout = Convert.ToInt32(GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "Timeout", "30")).ToString();
                }
                catch (Exception)
                {
                    sTimeout = "30";
                }

                // Same as in the registry-based loader: a missing or non-numeric timeout is 30,
                // and one outside 15 to 6000 seconds becomes 60.
                if (Convert.ToInt32(sTimeout) < 15 || Convert.ToInt32(sTimeout) > 6000)
                    sTimeout = "60"; // we don;t want to open the connection for too long

                // sTimeout ends up in milliseconds, so 45 seconds becomes "45000".
                sTimeout = (Convert.ToInt32(sTimeout) * 1000).ToString();


                try
                {
                    bUsePassive = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "UsePassive", "True");
                }
                catch (Exception)
                {
                    bUsePassive = "True";
                }

                try
                {
                    bForcePassive = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "ForcePassive", "False");
                }
                catch (Exception)
                {
                    bForcePassive = "False";
                }

                if (bUsePassive.ToLower() == "true")
                    UsePassive = true;

                if (bForcePassive.ToLower() == "true")
                {
                    UsePassive = true;
                    bUsePassive = "True";
                }

                // transfer interval
                try
                {
                    sTransferInterval = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "TransferInterval", "60");
                }
                catch (Exception)
                {
                    sTransferInterval = "60";
                }

                // c2d backup path
                try
                {
                    sC2DPath = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "C2DPath", "");
                }
                catch (Exception)
                {
                    sC2DPath = "";
                }

                // Cloud transfer path
                try
                {
                    sCloudPath = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "CSPath", "");
                }
                catch (Exception)
                {
                    sCloudPath = "";
                }

                // Local transfer path
                try
                {
                    sLocalPath = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "LocalTransferPath", "");
                }
                catch (Exception)
                {
                    sLocalPath = "";
                }

                //AlterNativeSerino
                try
                {
                    sAltSerialNo = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "AltSer", "");
                }
                catch (Exception)
                {
                    sAltSerialNo = "";
                }

                try
                {
                    sOverrideHS = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "OverrideHS", "");
                }
                catch (Exception)
                {
                    sOverrideHS = "";
                }

            }
            catch (Exception e)
            {
                log.WriteLog("Excp(LoadTransferDetails()). Err --- " + e.Message);
            }
        }

        /// <summary>
        /// Timer handler that copies the form's settings onto objTransfer on every tick and counts
        /// ticks in transTMR. After the start delay, it runs a server or C2D transfer on each tick
        /// while IsBatchCompleted is false. Once the flag is set, it stops the progress, scan,
        /// prepare and transfer timers and the prepare loop.
        /// </summary>
        private void tmrTransfer_Tick_Old(object sender, EventArgs e)
        {
            #region -- Transfer Region --
            log.WriteLog("tmrTransfer_Tick -- transTMR : " + transTMR.ToString(), LOG3, SESSION_LOG, "T");
            log.WriteLog("tmrTransfer_Tick -- IsBatchCompleted : " + IsBatchCompleted.ToString(), LOG3, SESSION_LOG, "T");
            if (objTransfer == null)
            {
                objTransfer = new VelreVel.TransferLibrary();
            }
            if (!String.IsNullOrEmpty(LogWriter.BACKUP_LOG_PATH))
                objTransfer.BackupLogPath = LogWriter.BACKUP_LOG_PATH;

            objTransfer.ST_LogSize = RKey.LOG_SIZE;

            objTransfer.ST_ProductName = RKey.ProductName.ToString().Trim();

            objTransfer.ST_OverrideNGTransfer = DBConn.OverrideNGTransfer;

            objTransfer.bTransferwithOldClient = DBConn.IsTransferwithOldClient;

            objTransfer.FTPFileRetry = intFTPFileRetry;

            objTransfer.ST_EnableTrace = bTraceLog;

            objTransfer.bOverrideTransfer = bOverrideTransfer;

            objTransfer.FTPFileRetryAfter = intFTPFileRetryTimeout;

            objTransfer.ST_IntegrityMaxRetry = intIntegrityMaxRetry;

            // bNewExt selects the file-extension mode passed to the transfer library: "1" when it
            // is set, empty otherwise.
            if (bNewExt == true)
            {
                objTransfer.ST_FileExt = "1";
            }
            else
            {
                objTransfer.ST_FileExt = "";
            }
            objTransfer.ST_BITBACKUP_TEMPPATH = BITBACKUP_TEMPPATH;

            objTransfer.BackupProgressStatus = sBackupProgressStatus;

            objTransfer.strNpLog = strNpLog;

            // The loaders replace an empty LogLevel with "0" so this conversion does not fail on
            // empty text.
            objTransfer.LogLevel = Convert.ToInt32(gsLevel);

            transTMR++;

            try
            {
                // Once transTMR passes 30 it is pinned at 50, so this check acts as a start delay
                // and every later tick goes straight through. If the counter starts at 0, the
                // first transfer runs on the 31st tick.
                if (transTMR > 30)
                {
                    transTMR = 50;

                    // Transfer Section Start
                    if (!IsBatchCompleted)
                    {
                        objTransfer.strNpLog = strNpLog;
                        // This handler does not raise IsBatchCompleted before the call, so every
                        // tick past the delay calls the transfer again while the flag is false.
                        if (IsServerBackup)
                        {
                            ServerTransfer();
                        }
                        else
                        {
                            TransferC2D();     // Step 1 : Start Transfer
                        }
                    }

                    else
                    {
                        log.WriteLog("tmrTransfer_Tick() --> IsBatchCompleted : " + IsBatchCompleted.ToString(), LOG3, SESSION_LOG, "T");
                        // Closing a batch stops all four timers, including this one, so no further
                        // ticks run until another part of the form enables them again.
                        tmr_Progress.Enabled = false;
                        tmrStartScan.Enabled = false;
                        tmrPrep.Enabled = false;
                        tmrTransfer.Enabled = false;
                        bPrepTmr = false; //To stop prepare process
                    }

                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error in tmrTransfer_Tick(). Err --- " + ex.Message, LOG3, SESSION_LOG, "");
            }
        }
            #endregion

        /// <summary>
        /// Timer handler that runs transfers one batch at a time. IsBatchCompleted works as a busy
        /// flag: it is raised before a transfer starts and lowered when the library reports Ready,
        /// Completed or Disconnected. Between those points, each tick copies the library's counters
        /// into the form's totals. Setup errors are logged and do not stop the transfer section.
        /// </summary>
        private void tmrTransfer_Tick(object sender, EventArgs e)
        {
            try
            {
                // Region Transfer Initialize Code
                if (objTransfer == null)
                {
                    objTransfer = new VelreVel.TransferLibrary();
                }
                // objPrepSet is created if missing because the comparison below reads its
                // FilesPrepared count.
                if (objPrepSet == null)
                {
                    objPrepSet = new ScanLibrary.ScanEngine();
                }
                if (!String.IsNullOrEmpty(LogWriter.BACKUP_LOG_PATH))
                    objTransfer.BackupLogPath = LogWriter.BACKUP_LOG_PATH;
                objTransfer.ST_LogSize = RKey.LOG_SIZE;
                objTransfer.ST_ProductName = RKey.ProductName.ToString().Trim();
                objTransfer.ST_OverrideNGTransfer = DBConn.OverrideNGTransfer;
                objTransfer.bTransferwithOldClient = DBConn.IsTransferwithOldClient;
                objTransfer.FTPFileRetry = intFTPFileRetry;
                objTransfer.ST_EnableTrace = bTraceLog;
                objTransfer.bOverrideTransfer = bOverrideTransfer;
                objTransfer.FTPFileRetryAfter = intFTPFileRetryTimeout;
                objTransfer.ST_IntegrityMaxRetry = intIntegrityMaxRetry;
                if (bNewExt == true)
                {
                    objTransfer.ST_FileExt = "1";
                }
                else
                {
                    objTransfer.ST_FileExt = "";
                }
                objTransfer.ST_BITBACKUP_TEMPPATH = BITBACKUP_TEMPPATH;
                objTransfer.BackupProgressStatus = sBackupProgressStatus;
                objTransfer.strNpLog = strNpLog;
                // A non-numeric gsLevel throws here. The catch logs it, and the transfer section
                // still runs with the settings copied so far.
                objTransfer.LogLevel = Convert.ToInt32(gsLevel);

                log.WriteLog("tmrTransfer_Tick() --> sBackupProgressStatus : " + sBackupProgressStatus.ToString(), LOG3, SESSION_LOG, "T");
                log.WriteLog("tmrTransfer_Tick() --> IsBatchCompleted : " + IsBatchCompleted.ToString(), LOG3, SESSION_LOG, "T");
                log.WriteLog("tmrTransfer_Tick() --> objTransfer.ST_TransferStatus : " + objTransfer.ST_TransferStatus.ToString(), LOG3, SESSION_LOG, "T");
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(tmrTransfer_Tick(Initialize)). Err --- " + ex.Message, LOG0, SESSION_LOG, "T");
            }
            transTMR++;
            // Region Transfer
            try
            {
                // This is the same start delay as in tmrTransfer_Tick_Old: the counter is pinned
                // at 50 once it passes 30.
                if (transTMR > 30)
                {
                    transTMR = 50;

                    // Main Transfer Part 
                    if (!IsBatchCompleted)
                    {
                        // Raising the flag before the transfer call stops later ticks from
                        // starting a second transfer while this one runs. Inside this branch, the
                        // flag is lowered again only when no temp database name is available.
                        IsBatchCompleted = true;
                        // An empty temp database name puts the flag back to false, so the next
                        // tick tries again.
                        sT_TempDBName = ST_TempdbNameforTransfer();
                        if (!String.IsNullOrEmpty(sT_TempDBName))
                        {
                            log.WriteLog("tmrTransfer_Tick() --> sT_TempDBName : " + sT_TempDBName.ToString(), LOG3, SESSION_LOG, "T");
                            objTransfer.strNpLog = strNpLog;
                            // Work remains when the scanner has prepared more files than the
                            // library has transferred, or when the prepared and transferred labels
                            // show different text. For example, 120 prepared against 100
                            // transferred starts a transfer.
                            if (objPrepSet.FilesPrepared > objTransfer.FilesTransferred || lblFilePrepared.Text != lblFileTransferred.Text)
                            {
                                log.WriteLog("tmrTransfer_Tick() --> bResetQLimit : " + bResetQLimit.ToString(), LOG3, SESSION_LOG, "T");
                                if (IsServerBackup)
                                {
                                    ServerTransfer();
                                }
                                else
                                {
                                    // For a C2D backup, a transfer here runs only when
                                    // bResetQLimit is set. Otherwise the flag stays raised until
                                    // the status check below lowers it on a later tick.
                                    if (bResetQLimit)
                                        TransferC2D();                          // Call Transfer Method
                                }
                            }
                            else if (IsPrepCompleted)
                            {
                                // When the counts match but preparation has finished, a transfer
                                // still runs, without the bResetQLimit check.
                                if (IsServerBackup)
                                {
                                    ServerTransfer();
                                }
                                else
                                {
                                    TransferC2D();                          // Call Transfer Method
                                }
                            }
                            else
                            {
                                // While preparation is still running and the counts are equal, no
                                // transfer starts. IsBatchCompleted stays true until the status
                                // check lowers it on a later tick.
                                log.WriteLog("tmrTransfer_Tick() --> objPrepSet.FilesPrepared : " + objPrepSet.FilesPrepared.ToString(), LOG3, SESSION_LOG, "T");
                                log.WriteLog("tmrTransfer_Tick() --> objTransfer.FilesTransferred : " + objTransfer.FilesTransferred.ToString(), LOG3, SESSION_LOG, "T");
                            }
                        }
                        else
                        {
                            IsBatchCompleted = false;
                            log.WriteLog("tmrTransfer_Tick() --> sT_TempDBName : IsNullOrEmpty", LOG3, SESSION_LOG, "T");
                        }
                    }
                    else if(objTransfer.ST_TransferStatus == "Ready" || objTransfer.ST_TransferStatus == "Completed" || objTransfer.ST_TransferStatus == "Disconnected")
                    {
                        // Any of these three statuses reopens the batch, so the next tick can
                        // start another transfer. Any other status counts as still running.
                        IsBatchCompleted = false;
                    }
                    else
                    {
                        // While a transfer runs, each tick refreshes the form's totals from the
                        // library. The original-size total adds BytesTransferred and
                        // FTPBytesTransferred, so 700 plus 300 gives 1000.
                        intTotalFilesTransferred = Convert.ToInt32(objTransfer.FilesTransferred);
                        lngTraTotOrigSize = objTransfer.BytesTransferred + objTransfer.FTPBytesTransferred;
                        lngTraTotPrepSize = objTransfer.BytesPrepared;
                        intErrorCount = Convert.ToInt32(objTransfer.FilesNotTransferred);
                        lngTraErrOrigSize = objTransfer.BytesNotTransferred;
                    }

                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(tmrTransfer_Tick()). Err --- " + ex.Message, LOG3, SESSION_LOG, "T");
            }
        }

        /// <summary>
        /// Clears the Archive attribute of the file and keeps all its other attributes, except when
        /// BackupType is 2. A missing file or an access error is logged and ignored.
        /// </summary>
        private void ResetArchieveBit(string filePath)
        {
            try
            {
                if (BackupSet_Info.BackupType != 2)
                    System.IO.File.SetAttributes(filePath, System.IO.File.GetAttributes(filePath) & ~(System.IO.FileAttributes.Archive));
            }
            catch (Exception e)
            {
                log.WriteLog("Error in ResetArchieveBit(). Err --- " + e.Message);
            }
        }

        /// <summary>
        /// Computes the next subfolder name from the last segment of sCurrFolder, stores it in
        /// BackupSet_Info.Next_SubFolder and also returns it.
        /// </summary>
        private string IncrementFolder_old(string sCurrFolder, bool bflag)
        {
            int intInc = 0;
            int intChar = 0;

            string sInc = null;
            string sFldID = null;
            string sFldPath = null;

            byte[] chrAscII = null;

            // remove the file name and extension and keep the correct folder names

            if (sCurrFolder.LastIndexOf("\\") > 0)
            {
                // The path keeps everything up to and including the last backslash, and the ID is
                // the rest, so "D:\B\XYZ" gives the path "D:\B\" and the ID "XYZ". A backslash at
                // index 0 fails the > 0 test, so the branches below handle that value.
                sFldPath = Strings.Left(sCurrFolder, sCurrFolder.LastIndexOf("\\") + 1);
                sFldID = Strings.Right(sCurrFolder, sCurrFolder.Length - sCurrFolder.LastIndexOf("\\") - 1);
            }
            else if (Strings.Left(sCurrFolder, 1) == "/")
            {
                // A value starting with "/" keeps "/" as the path and drops it from the ID. Any
                // other value is used whole as the ID with an empty path.
                sFldPath = "/";
                sFldID = Strings.Right(sCurrFolder, sCurrFolder.Length - 1);
            }
            else
            {
                sFldPath = "";
                sFldID = sCurrFolder;

            }
            // check if it has been incremented once
            if (sFldID.Length == 3)
                sFldID = sFldID + "A01";
            else
            {
                // A three-character ID gets the first suffix, so "XYZ" becomes "XYZA01". A longer
                // ID has its last two characters parsed as a number, which throws if they are not
                // digits.
                intInc = Convert.ToInt32(sFldID.Substring((sFldID.Length - 2), 2));
                intInc = intInc + 1;

                // Past 99, the letter at index 3 moves to the next ASCII character and the counter
                // restarts, so "XYZA99" becomes "XYZB01". Otherwise the counter is padded to two
                // digits, so "XYZA05" becomes "XYZA06".
                if (intInc > 99)
                {
                    // add the 01, but first need to change B to C
                    sInc = sFldID.Substring(3, 1);
                    chrAscII = System.Text.Encoding.ASCII.GetBytes(sInc);
                    intChar = Convert.ToInt16(chrAscII[0]);
                    intChar = intChar + 1;
                    sFldID = Strings.Left(sFldID, 3) + Convert.ToChar(intChar).ToString() + "01";
                }
                else
                {
                    // just add the current value which is saved in Intinc.
                    sFldID = Strings.Left(sFldID, 4) + Strings.Format(intInc, "00");
                }
            }

            // The new value is also written to the shared BackupSet_Info, so GetFileTransferred's
            // next query filters on it.
            BackupSet_Info.Next_SubFolder = sFldPath + sFldID;
            return sFldPath + sFldID;
        }

        /// <summary>
        /// Copies every stage-4 row of [Catalog_Temp] into [Catalog] for all sets, since the WHERE
        /// clause has no SetNameID filter. It returns false only when creating or opening the
        /// connection throws. An error while running the INSERT is swallowed, and the method still
        /// returns true.
        /// </summary>
        private bool InsertCatalogfromTemp_MDB_Old()
        {
            try
            {
                using (System.Data.OleDb.OleDbConnection MyConnection = new System.Data.OleDb.OleDbConnection(DBConn.ConnectionString))
                {
                    string sqlCmd = "";

                    // The two column lists must stay in the same order, because INSERT ... SELECT
                    // pairs columns by position, not by name.
                    sqlCmd = "INSERT INTO [Catalog] ([DateStamp], [SetNameID], [Extension], [File], [Restore], [Status], [Attributes], [Filename], [StoreMethod], [StoreName], [LongPathID], [OrigSize], [PrepSize], [PrepResult], [TrfResult], [EncryptMethod], [SubFolder], [Patch], [FullPFolder], [BackupLocation], [DependentFolder], [DependentSN], [ModifiedDate], [PatchResult], [LPathID], [PartialPurge], [ProcessStage]) Select [DateStamp], [SetNameID], [Extension], [File], [Restore], [Status], [Attributes], [Filename], [StoreMethod], [StoreName], [LongPathID], [OrigSize], [PrepSize], [PrepResult], [TrfResult], [EncryptMethod], [SubFolder], [Patch], [FullPFolder], [BackupLocation], [DependentFolder], [DependentSN], [ModifiedDate], [PatchResult], [LPathID], [PartialPurge], [ProcessStage] from [Catalog_Temp] Where [ProcessStage] = '4'";
                    MyConnection.Open();
                    try
                    {
                        using (System.Data.OleDb.OleDbCommand MyCommand = new System.Data.OleDb.OleDbCommand(sqlCmd, MyConnection))
                        {
                            try
                            {
                                MyCommand.ExecuteNonQuery();
                            }
                            catch (Exception) { }
                            MyCommand.Dispose();
                        }
                    }
                    catch (Exception) { }
                    finally
                    {
                        MyConnection.Close();
                        MyConnection.Dispose();
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                log.WriteLog("Error in InsertCatalogfromTemp(). Err --- " + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Returns all columns of the stage-4 rows in [Catalog_Temp] for the current set, using the
        /// SQL or OleDb helper for the active database type. It returns null if the query throws.
        /// </summary>
        private DataTable GetCatalogTempRecords()
        {
            log.WriteLog("GetCatalogTempRecords() start...");
            DataTable objTransDetails = new DataTable();
            objTransDetails = null;
            try
            {
                sQuery = "SELECT * FROM [Catalog_Temp] WHERE [ProcessStage] = '4' AND [SetNameID] = " + BackupSet_Info.SetNameID;

                Initiate_Connection();
                if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                {
                    objTransDetails = getData_SQL(sQuery, "Catalog_Temp");
                }
                else
                {
                    objTransDetails = getData_OLDB(sQuery, "Catalog_Temp");
                }

                return objTransDetails;

            }
            catch (Exception e)
            {
                log.WriteLog("Excp(GetCatalogTempRecords()). Err --- " + e.Message);
                return objTransDetails;
            }
        }

        #endregion
    }
}
