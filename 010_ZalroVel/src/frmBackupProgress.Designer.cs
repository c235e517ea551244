using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Threading;
using System.Windows.Forms;

using System.Data.SqlTypes;
using System.IO;


namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        #region "Catalog_Temp | Catalog processing"

        /// <summary>
        /// Function to insert Records from Catalog_Temp to Catalog tables for MBD based backup
        /// </summary>
        /// <returns></returns>
        private bool InsertCatalogfromTemp_MDB()
        {
            try
            {
                using (OleDbConnection conn = new OleDbConnection(DBConn.ConnectionString))
                {
                    DataTable dtCatalog = new DataTable();
                    dtCatalog = GetCatalogTempRecords();

                    string sqlInsert = "";

                    if (dtCatalog != null && dtCatalog.Rows.Count > 0)
                    {
                        sqlInsert = "INSERT INTO [Catalog] " +
                                     "([DateStamp], [SetNameID], [Extension], [File], " +
                                     "[Restore], [Status], [Attributes], " +
                                     "[Filename], [StoreMethod], [StoreName], " +
                                     "[LongPathID], [OrigSize], [PrepSize], " +
                                     "[PrepResult], [TrfResult], [EncryptMethod], [SubFolder], " +
                                     "[Patch], [FullPFolder], [BackupLocation], " + //G04
                                     "[DependentFolder], [DependentSN], "  + //G05 
                                     "[ModifiedDate], [PatchResult], " +
                                     "[LPathID], [PartialPurge], " +
                                     "[ProcessStage]) " +
                                     "Values (@DateStamp, @SetNameID, @Extension, @File, " +
                                             "@Restore, @Status, @Attributes, @Filename, " +
                                             "@StoreMethod, @StoreName, @LongPathID, @OrigSize, " +
                                             "@PrepSize, @PrepResult, @TrfResult, @EncryptMethod, " +
                                             "@SubFolder, @Patch, @FullPFolder, @BackupLocation, " + 
                                             "@DependentFolder, @DependentSN, @ModifiedDate, " +
                                             "@PatchResult, @LPathID, @PartialPurge, @ProcessStage)";

                        conn.Open();
                        try
                        {
                            for (int i = 0; i < dtCatalog.Rows.Count; i++)
                            {
                                using (OleDbCommand command = new OleDbCommand(sqlInsert, conn))
                                {
                                    try
                                    {
                                        command.Parameters.AddWithValue("@DateStamp", dtCatalog.Rows[i]["DateStamp"].ToString());
                                        if (dtCatalog.Rows[i]["SetNameID"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@SetNameID", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@SetNameID", Convert.ToInt32(dtCatalog.Rows[i]["SetNameID"].ToString()));
                                        }
                                        command.Parameters.AddWithValue("@Extension", dtCatalog.Rows[i]["Extension"].ToString());
                                        command.Parameters.AddWithValue("@File", dtCatalog.Rows[i]["File"].ToString());
                                        command.Parameters.AddWithValue("@Restore", 0);
                                        if (dtCatalog.Rows[i]["Status"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@Status", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@Status", Convert.ToInt32(dtCatalog.Rows[i]["Status"].ToString()));
                                        }
                                        command.Parameters.AddWithValue("@Attributes", dtCatalog.Rows[i]["Attributes"].ToString());
                                        command.Parameters.AddWithValue("@Filename", dtCatalog.Rows[i]["Filename"].ToString());
                                        if (dtCatalog.Rows[i]["StoreMethod"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@StoreMethod", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@StoreMethod", Convert.ToInt32(dtCatalog.Rows[i]["StoreMethod"].ToString()));
                                        }
                                        command.Parameters.AddWithValue("@StoreName", dtCatalog.Rows[i]["StoreName"].ToString());
                                        if (dtCatalog.Rows[i]["LongPathID"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@LongPathID", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@LongPathID", Convert.ToInt32(dtCatalog.Rows[i]["LongPathID"].ToString()));
                                        }
                                        if (dtCatalog.Rows[i]["OrigSize"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@OrigSize", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@OrigSize", Convert.ToInt64(dtCatalog.Rows[i]["OrigSize"].ToString()));
                                        }
                                        if (dtCatalog.Rows[i]["PrepSize"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@PrepSize", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@PrepSize", Convert.ToInt64(dtCatalog.Rows[i]["PrepSize"].ToString()));
                                        }
                                        if (dtCatalog.Rows[i]["PrepResult"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@PrepResult", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@PrepResult", Convert.ToInt32(dtCatalog.Rows[i]["PrepResult"].ToString()));
                                        }
                                        if (dtCatalog.Rows[i]["TrfResult"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@TrfResult", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@TrfResult", Convert.ToInt32(dtCatalog.Rows[i]["TrfResult"].ToString()));
                                        }
                                        if (dtCatalog.Rows[i]["EncryptMethod"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@EncryptMethod", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@EncryptMethod", Convert.ToInt32(dtCatalog.Rows[i]["EncryptMethod"].ToString()));
                                        }
                                        command.Parameters.AddWithValue("@SubFolder", dtCatalog.Rows[i]["SubFolder"].ToString());
                                        if (dtCatalog.Rows[i]["Patch"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@Patch", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@Patch", Convert.ToInt32(dtCatalog.Rows[i]["Patch"].ToString()));
                                        }
                                        command.Parameters.AddWithValue("@FullPFolder", dtCatalog.Rows[i]["FullPFolder"].ToString());
                                        command.Parameters.AddWithValue("@BackupLocation", dtCatalog.Rows[i]["BackupLocation"].ToString());

                                        command.Parameters.AddWithValue("@DependentFolder", dtCatalog.Rows[i]["DependentFolder"].ToString());
                                        command.Parameters.AddWithValue("@DependentSN", dtCatalog.Rows[i]["DependentSN"].ToString());

                                        command.Parameters.AddWithValue("@ModifiedDate", dtCatalog.Rows[i]["ModifiedDate"].ToString());
                                        if (dtCatalog.Rows[i]["PatchResult"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@PatchResult", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@PatchResult", Convert.ToInt32(dtCatalog.Rows[i]["PatchResult"].ToString()));
                                        }
                                        if (dtCatalog.Rows[i]["LPathID"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@LPathID", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@LPathID", Convert.ToInt32(dtCatalog.Rows[i]["LPathID"].ToString()));
                                        }
                                        command.Parameters.AddWithValue("@PartialPurge", dtCatalog.Rows[i]["PartialPurge"].ToString());
                                        command.Parameters.AddWithValue("@ProcessStage", dtCatalog.Rows[i]["ProcessStage"].ToString());
                                        command.ExecuteNonQuery();
                                    }
                                    catch (Exception e)
                                    {
                                        log.WriteLog("Excp(InsertCatalogfromTemp(ExecuteNonQuery)). Err --- " + e.Message, LOG0, SESSION_LOG, "");
                                    } // catch (Exception e)
                                    command.Dispose();
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            log.WriteLog("Excp(InsertCatalogfromTemp(command)). Err --- " + e.Message, LOG0, SESSION_LOG, "");
                        }
                        finally
                        {
                            conn.Close();
                            conn.Dispose();
                        }

                        try
                        {
                            dtCatalog.Dispose();
                        }
                        catch (Exception)
                        {
                        }
                    } // if (dtCatalog != null && dtCatalog.Rows.Count > 0)
                }
                return true;
            }
            catch (Exception e)
            {
                log.WriteLog("Excp(InsertCatalogfromTemp()). Err --- " + e.Message, LOG0, SESSION_LOG, "");
                return false;
            }
        }

        /// <summary>
        /// Function to clear (temp) catalog records fom Catalog_Temp table for MBD based backup
        /// </summary>
        /// <returns></returns>
        private bool ClearTempCatalog_MDB()
        {
            try
            {
                using (OleDbConnection conn = new OleDbConnection(DBConn.ConnectionString))
                {
                    string sqlInsert = "";

                    sqlInsert = "DELETE FROM [Catalog_Temp] WHERE [ProcessStage] = '4'";

                    conn.Open();
                    try
                    {
                        using (OleDbCommand command = new OleDbCommand(sqlInsert, conn))
                        {
                            try
                            {
                                command.ExecuteNonQuery();
                            }
                            catch (Exception e)
                            {
                                log.WriteLog("Excp(ClearTempCatalog(ExecuteNonQuery)) - Ex : " + e.Message, LOG0, SESSION_LOG, "T");
                            } // catch (Exception e)
                            command.Dispose();
                        }
                    }
                    catch (Exception e)
                    {
                        log.WriteLog("Excp(ClearTempCatalog(command)) - Ex : " + e.Message, LOG0, SESSION_LOG, "T");
                    }// catch (Exception e)
                    finally
                    {
                        conn.Close();
                        conn.Dispose();
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                log.WriteLog("Excp(ClearTempCatalog()) - Ex : " + e.Message, LOG0, SESSION_LOG, "T");
                return false;
            }
        }
        #endregion "Catalog_Temp Data Processing"

        #region "C2D Engine"

        // Transfer file to C2D Location

        private void TransferC2D()
        {
            try
            {
                log.WriteLog("TransferC2D -- DBConn.DB_Path : " + DBConn.DB_Path.ToString(), LOG3, SESSION_LOG, "T");
                log.WriteLog("TransferC2D -- sTrans_DB_Folder : " + sTrans_DB_Folder.ToString(), LOG3, SESSION_LOG, "T");
                log.WriteLog("TransferC2D -- sT_TempDBName : " + sT_TempDBName.ToString(), LOG3, SESSION_LOG, "T");
                if (objTransfer != null)
                {
                    log.WriteLog("TransferC2D -- objTransfer.BatchStatus-1 : " + objTransfer.BatchStatus.ToString(), LOG3, SESSION_LOG, "T");
                }
                log.WriteLog("TransferC2D -- intTotalDBFiles-1 : " + intTotalDBFiles.ToString(), LOG3, SESSION_LOG, "T");

                tmrTransfer.Interval = 1000;

                if (File.Exists(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + sT_TempDBName))
                {

                    if (!bSetAudit)
                    {
                        set_Backup_Audit();
                    }
                    if (objTransfer == null)
                    {
                        log.WriteLog("objTransfer : null", LOG0, SESSION_LOG, "");
                        objTransfer = new VelreVel.TransferLibrary();
                    }
                    if (intRCDID == 0 && !string.IsNullOrEmpty(objTransfer.ST_LoginRcdID))
                    {
                        INIFile iniFileCheck = new INIFile(AppendBS(gsClientPath) + "%session$info.ini");
                        iniFileCheck.IniWriteValue("Session", "SetID", BackupSet_Info.SetNameID.ToString());
                        iniFileCheck.IniWriteValue("Session", "SetName", BackupSet_Info.BackupSetName.ToString());
                        iniFileCheck.IniWriteValue("Session", "Ext", BackupSet_Info.Next_Extension.Replace("/", ""));
                        iniFileCheck.IniWriteValue("Session", "BLocation", Sch_Prop.BackupLocation.ToString());
                        intRCDID = Convert.ToInt32(objTransfer.ST_LoginRcdID);
                        sLoginRcdID = objTransfer.ST_LoginRcdID;
                       
                        BA_HostRcdID = intRCDID; 
                        log.WriteLog("RCDProcess(..) --> intRCDID : " + intRCDID.ToString(), LOG0, SESSION_LOG, "");
                        
                        if (intRCDID > 0)
                        {
                            RCDProcess();
                        }
                      
                    }
                    log.WriteLog("TransferC2D -- objTransfer.BatchStatus : " + objTransfer.BatchStatus.ToString(), LOG3, SESSION_LOG, "T");
                    log.WriteLog("TransferC2D -- intTotalDBFiles : " + intTotalDBFiles.ToString(), LOG3, SESSION_LOG, "T");

                    if (objTransfer.BatchStatus == "Ready")
                    {
                        RCDProcess();
                        if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                        {
                            objTransfer.SQLServerName = gsSQLServerName;
                            objTransfer.SQLDBName = gsSQLDBName;
                            objTransfer.SQLUserName = gsSQLUserName;
                            objTransfer.SQLPassword = gsSQLPassword;
                        }
                        objTransfer.SetID = BackupSet_Info.SetNameID;
                        objTransfer.LogLevel = Convert.ToInt32(gsLevel);
                        objTransfer.CatalogTemp = false;
                        objTransfer.MDBPath = AppendBS(gsClientPath);
                        objTransfer.MDBName = "backup.mdb";
                        objTransfer.DBType = DBConn.DB_Type;
                        objTransfer.Version = RKey.SVERSION.ToString();
                        if (BackupSet_Info.Next_Extension != null)
                        {
                            objTransfer.SubFolder = BackupSet_Info.Next_Extension.Replace("/", "");
                        }
                        objTransfer.ST_LoginRcdID = sLoginRcdID;
                        objTransfer.ST_AltSerialNo = sAltSerialNo;
                        if (string.IsNullOrEmpty(sOverrideHS))
                        {
                            objTransfer.bOverrideHS = false;
                        }
                        else
                        {
                            if (sOverrideHS.ToLower().Trim() == "true")
                            {
                                objTransfer.bOverrideHS = true;
                            }
                            else
                            {
                                objTransfer.bOverrideHS = false;
                            }
                        }
                        if ((BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup))
                        {
                            objTransfer.ST_BitBackup = true;
                        }
                        else
                        {
                            objTransfer.ST_BitBackup = false;
                        }

                        if ((Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ArchiveBit))
                        {
                            objTransfer.ST_ArchieveBit = true;
                        }
                        else
                        {
                            objTransfer.ST_ArchieveBit = false;
                        }


                        objTransfer.ST_PatchMode = Sch_Prop.PatchMode;
                        objTransfer.ST_VerifyEach = bVerifyEach;
                        objTransfer.ST_VerifyBaseFileinServer = bVerifyBaseFileinServer;
                        objTransfer.ST_VerifyFileinServer = bVerifyFileinServer;
                        objTransfer.ST_LOGFolder = RKey.LOGFolder;
                        objTransfer.FTPFileRetry = intFTPFileRetry;
                        objTransfer.ST_EnableTrace = bTraceLog;
                        objTransfer.bOverrideTransfer = bOverrideTransfer;
                        objTransfer.FTPFileRetryAfter = intFTPFileRetryTimeout;
                        objTransfer.ST_IntegrityMaxRetry = intIntegrityMaxRetry;
                        if (bNewExt)
                        {
                            objTransfer.ST_FileExt = "1";
                        }
                        else
                        {
                            objTransfer.ST_FileExt = "";
                        }
                        objTransfer.ST_BITBACKUP_TEMPPATH = BITBACKUP_TEMPPATH;

                        if (ST_PrepStatus == "2")
                        {
                            objTransfer.isPrepCompleted = true;
                        }
                        else
                        {
                            objTransfer.isPrepCompleted = false;
                        }
                        objTransfer.FTPQueueLimit = RKey.QueueLimit;
                        objTransfer.SR_TempDBLocation = AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder);
                        objTransfer.SR_TempDBName = sT_TempDBName;
                        objTransfer.ST_DBTempConnString = DBConn.ConnString_DBTemp;
                        if (!string.IsNullOrEmpty(LogWriter.BACKUP_LOG_PATH))
                        {
                            objTransfer.BackupLogPath = LogWriter.BACKUP_LOG_PATH;
                        }
                        objTransfer.ST_LogSize = RKey.LOG_SIZE;
                        objTransfer.ST_ProductName = RKey.ProductName.ToString().Trim();
                        objTransfer.ST_OverrideNGTransfer = DBConn.OverrideNGTransfer;
                        objTransfer.bTransferwithOldClient = DBConn.IsTransferwithOldClient;
                        if (objFTPDetails == null)
                        {
                            objFTPDetails = objTransfer.GetFTPDetails();
                        }
                        if (objFTPDetails != null && objFTPDetails.Rows.Count > 0)
                        {
                            objTransfer.serverURL = objTransfer.DecryptString(objFTPDetails.Rows[0]["ServerURL"].ToString());
                            objTransfer.ServerPort = objFTPDetails.Rows[0]["FTPPort"].ToString();
                            objTransfer.Username = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPLogin"].ToString());
                            objTransfer.Password = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPPassword"].ToString());
                            objTransfer.AccountGroup = objTransfer.DecryptString(objFTPDetails.Rows[0]["Authentication"].ToString());
                            gsTemPath = AppendBS(objFTPDetails.Rows[0]["TempPath"].ToString()) + "Cache\\";
                        }
                        objTransfer.TempPathLocation = AppendBS(Preferences.TempPath) + "Cache\\";
                        objTransfer.SR_TemPath = AppendBS(Preferences.TempPath) + "Cache\\";
                        if (isFBChecked || IsResumeLast)
                        {
                            objTransfer.TransferBatchProcess(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder), sT_TempDBName);
                        }

                    }
                    else if (objTransfer.BatchStatus == "Completed")
                    {
                        RCDProcess();
                        objTransfer.BatchStatus = "Ready";
                    }
                    else if (objTransfer.BatchStatus == "Error")
                    {
                        objTransfer.BatchStatus = "Ready";
                    }
                }
                else
                {
                    sT_TempDBName = "";
                }
                if (intTotalDBFiles == 0 && !isTransCompleted)
                {
                    isTransCompleted = true;
                    log.WriteLog("TransferC2D -- Counter.Files_Inserted : " + Counter.Files_Inserted.ToString(), LOG3, SESSION_LOG, "T");
                    log.WriteLog("TransferC2D -- intTotalFilesTransferred : " + intTotalFilesTransferred.ToString(), LOG3, SESSION_LOG, "T");
                    log.WriteLog("TransferC2D -- intErrorCount : " + intErrorCount.ToString(), LOG3, SESSION_LOG, "T");

                    ConnectFTPforBatch();

                    CallSyncProcess();
                }
            }
            catch (Exception e)
            {
                log.WriteLog("Excp(TransferC2D()). Err --- " + e.Message, LOG0, SESSION_LOG, "");
            }
        }//end TransferC2D

        #endregion "C2D Engine"

        #region "Client to Server"

        private void ServerTransfer()
        {
            try
            {

                if (objTransfer == null)
                {
                    log.WriteLog("objTransfer : null", LOG0, SESSION_LOG, "");
                    objTransfer = new VelreVel.TransferLibrary();
                }

                if (intRCDID == 0 && !string.IsNullOrEmpty(objTransfer.ST_LoginRcdID))
                {
                    INIFile iniFileCheck = new INIFile(AppendBS(gsClientPath) + "%session$info.ini");
                    iniFileCheck.IniWriteValue("Session", "SetID", BackupSet_Info.SetNameID.ToString());
                    iniFileCheck.IniWriteValue("Session", "SetName", BackupSet_Info.BackupSetName.ToString());
                    iniFileCheck.IniWriteValue("Session", "Ext", BackupSet_Info.Next_Extension.Replace("/", ""));
                    iniFileCheck.IniWriteValue("Session", "BLocation", Sch_Prop.BackupLocation.ToString());
                    intRCDID = Convert.ToInt32(objTransfer.ST_LoginRcdID);
                    sLoginRcdID = objTransfer.ST_LoginRcdID;
                    
                   
                    BA_HostRcdID = intRCDID;
                    log.WriteLog("RCDProcess(..) --> intRCDID : " + intRCDID.ToString(), LOG0, SESSION_LOG, "");
                }

                log.WriteLog("ServerTransfer() --> HostRcdID : " + sLoginRcdID, LOG3, SESSION_LOG, "");

                log.WriteLog("ServerTransfer() --> objTransfer.TransCompleted : " + objTransfer.TransCompleted, LOG3, SESSION_LOG, "T");
                log.WriteLog("ServerTransfer() --> sT_TempDBName : " + sT_TempDBName, LOG3, SESSION_LOG, "T");
                log.WriteLog("ServerTransfer() --> objTransfer.BatchStatus : " + objTransfer.BatchStatus, LOG3, SESSION_LOG, "T");
                log.WriteLog("ServerTransfer() --> objTransfer.ST_TransferStatus : " + objTransfer.ST_TransferStatus, LOG3, SESSION_LOG, "T");
                
                log.WriteLog("ServerTransfer() --> intErrorCount : " + intErrorCount, LOG3, SESSION_LOG, "T");
                log.WriteLog("ServerTransfer() --> lngTraErrOrigSize : " + lngTraErrOrigSize, LOG3, SESSION_LOG, "T");
                log.WriteLog("ServerTransfer() --> intTotalFilesTransferred : " + intTotalFilesTransferred, LOG3, SESSION_LOG, "T");
                log.WriteLog("ServerTransfer() --> lngTraTotOrigSize : " + lngTraTotOrigSize, LOG3, SESSION_LOG, "T");
                log.WriteLog("ServerTransfer() --> lngTraTotPrepSize : " + lngTraTotPrepSize, LOG3, SESSION_LOG, "T");
                if (objTransfer.ST_TransferStatus == "Disconnected" || objTransfer.ST_ServerStatus.ToLower() == "connecting to server...")
                {
                    lblProgress.Text = "Connecting to " + RKey.ProductName.ToString().Trim() + " Server...";
                    UpdateToolStripStatus("Connecting to " + RKey.ProductName.ToString().Trim() +" Server...");
                }
                tmrTransfer.Interval = 1000;
                intTotalFilesTransferred = Convert.ToInt32(objTransfer.FilesTransferred);
                lngTraTotOrigSize = objTransfer.BytesTransferred + objTransfer.FTPBytesTransferred;
                lngTraTotPrepSize = objTransfer.BytesPrepared;
                //errors
                intErrorCount = Convert.ToInt32(objTransfer.FilesNotTransferred);
                lngTraErrOrigSize = objTransfer.BytesNotTransferred;

                if (File.Exists(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + sT_TempDBName))
                {
                    if (objTransfer.TransCompleted)
                    {
                        objTransfer.TransCompleted = false;
                        objTransfer.BatchStatus = "Ready";
                        objTransfer.ST_TransferStatus = "Ready";
                        RCDProcess();
                    }
                    else if (objTransfer.ST_TransferStatus == "Ready" || objTransfer.ST_TransferStatus == "Completed"
                                || objTransfer.ST_TransferStatus == "Disconnected")
                    {
                        tmrTransfer.Enabled = false;
                        // Ready
                        RCDProcess();
                        if (BackupSet_Info.Next_Extension != null)
                        {
                            objTransfer.SubFolder = BackupSet_Info.Next_Extension.Replace("/", "");
                        }
                        objTransfer.DBType = DBConn.DB_Type;
                        objTransfer.SetID = BackupSet_Info.SetNameID;
                        objTransfer.MDBPath = AppendBS(gsClientPath);
                        objTransfer.MDBName = "backup.mdb";
                        objTransfer.SR_TempDBLocation = AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder);
                        objTransfer.SR_TempDBName = sT_TempDBName;
                        objTransfer.ST_DBTempConnString = DBConn.ConnString_DBTemp;
                        objTransfer.IsC2D = Sch_Prop.bCopy2Disk;
                        objTransfer.sC2DPath = sC2DPath;
                        objTransfer.IsCloudBackup = Sch_Prop.bCloudService;
                        objTransfer.sCloudPath = sCloudPath;
                        objTransfer.IsLocalBackup = Sch_Prop.bLocalMirror;
                        objTransfer.sLocalPath = sLocalPath;
                        objTransfer.IsServerBackup = Sch_Prop.bServer;
                        objTransfer.CatalogTemp = bCatalogTemp;
                        if (objFTPDetails == null)
                        {
                            objFTPDetails = objTransfer.GetFTPDetails();
                        }
                        if (objFTPDetails != null && objFTPDetails.Rows.Count > 0)
                        {
                            objTransfer.serverURL = objTransfer.DecryptString(objFTPDetails.Rows[0]["ServerURL"].ToString());
                            objTransfer.ServerPort = objFTPDetails.Rows[0]["FTPPort"].ToString();
                            objTransfer.Username = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPLogin"].ToString());
                            objTransfer.Password = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPPassword"].ToString());
                            objTransfer.AccountGroup = objTransfer.DecryptString(objFTPDetails.Rows[0]["Authentication"].ToString());
                            gsTemPath = AppendBS(objFTPDetails.Rows[0]["TempPath"].ToString()) + "Cache\\";
                        }
                        objTransfer.LogLevel = Convert.ToInt32(gsLevel);
                        objTransfer.Version = RKey.SVERSION.ToString();
                        objTransfer.TempPathLocation = AppendBS(Preferences.TempPath) + "Cache\\";
                        objTransfer.SR_TemPath = AppendBS(Preferences.TempPath) + "Cache\\";
                        if (ST_PrepStatus == "2")
                        {
                            objTransfer.isPrepCompleted = true;
                        }
                        else
                        {
                            objTransfer.isPrepCompleted = false;
                        }
                        objTransfer.FTPQueueLimit = RKey.QueueLimit;
                        if ((BackupSet_Info.BackupType == 2))
                        {
                            objTransfer.ST_IsDifferential = true;
                        }
                        else
                        {
                            objTransfer.ST_IsDifferential = false;
                        }
                        if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                        {
                            objTransfer.SQLServerName = gsSQLServerName;
                            objTransfer.SQLDBName = gsSQLDBName;
                            objTransfer.SQLUserName = gsSQLUserName;
                            objTransfer.SQLPassword = gsSQLPassword;
                        }
                        objTransfer.Timeout = Convert.ToInt32(sTimeout);
                        try
                        {
                            if ((long)Convert.ToInt32(sThrottle) * 8 > int.MaxValue)
                            {
                                objTransfer.Throttle = int.MaxValue;
                            }
                            else
                            {
                                objTransfer.Throttle = Convert.ToInt32(sThrottle) * 8;
                            }
                        }
                        catch (Exception)
                        {
                            objTransfer.Throttle = Convert.ToInt32("209715200");
                        }
                        objTransfer.bUsePassive = UsePassive;
                        sConnString_AccessDB = DBConn.ConnectionString;
                        sConnString_SQLDB = DBConn.ConnectionString;
                        objTransfer.ST_LoginRcdID = sLoginRcdID;
                        objTransfer.ST_AltSerialNo = sAltSerialNo;
                        if (string.IsNullOrEmpty(sOverrideHS))
                        {
                            objTransfer.bOverrideHS = false;
                        }
                        else
                        {
                            if (sOverrideHS.ToLower().Trim() == "true")
                            {
                                objTransfer.bOverrideHS = true;
                            }
                            else
                            {
                                objTransfer.bOverrideHS = false;
                            }
                        }

                        if ((BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup))
                        {
                            objTransfer.ST_BitBackup = true;
                        }
                        else
                        {
                            objTransfer.ST_BitBackup = false;
                        }

                        if ((Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ArchiveBit))
                        {
                            objTransfer.ST_ArchieveBit = true;
                        }
                        else
                        {
                            objTransfer.ST_ArchieveBit = false;
                        }


                        objTransfer.ST_PatchMode = Sch_Prop.PatchMode;
                        objTransfer.ST_VerifyEach = bVerifyEach;
                        objTransfer.ST_VerifyBaseFileinServer = bVerifyBaseFileinServer;
                        objTransfer.ST_VerifyFileinServer = bVerifyFileinServer;
                        objTransfer.ST_LOGFolder = RKey.LOGFolder;
                        objTransfer.FTPFileRetry = intFTPFileRetry;
                        objTransfer.ST_EnableTrace = bTraceLog;
                        objTransfer.bOverrideTransfer = bOverrideTransfer;
                        objTransfer.FTPFileRetryAfter = intFTPFileRetryTimeout;
                        objTransfer.ST_IntegrityMaxRetry = intIntegrityMaxRetry;
                        if (bNewExt)
                        {
                            objTransfer.ST_FileExt = "1";
                        }
                        else
                        {
                            objTransfer.ST_FileExt = "";
                        }
                        objTransfer.ST_BITBACKUP_TEMPPATH = BITBACKUP_TEMPPATH;

                        if (!string.IsNullOrEmpty(LogWriter.BACKUP_LOG_PATH))
                        {
                            objTransfer.BackupLogPath = LogWriter.BACKUP_LOG_PATH;
                        }

                        objTransfer.ST_LogSize = RKey.LOG_SIZE;
                        objTransfer.ST_ProductName = RKey.ProductName.ToString().Trim();
                        objTransfer.ST_OverrideNGTransfer = DBConn.OverrideNGTransfer;
                        objTransfer.ST_OverrideNGTransfer = DBConn.OverrideNGTransfer;
                        objTransfer.bTransferwithOldClient = DBConn.IsTransferwithOldClient;
                        if (!bSetAudit)
                        {
                            set_Backup_Audit();
                        }
                        if (!string.IsNullOrEmpty(sT_TempDBName))
                        {
                            if (isFBChecked || IsResumeLast)
                            {
                                objTransfer.StartTransferThread();
                            }
                        }

                        tmrTransfer.Enabled = true;

                    }
                }
                else
                {
                    sT_TempDBName = "";
                    objTransfer.BatchStatus = "Ready";
                    objTransfer.ST_TransferStatus = "Ready";
                }

                log.WriteLog("ServerTransfer() -- intTotalDBFiles : " + intTotalDBFiles.ToString(), LOG3, SESSION_LOG, "T");
                log.WriteLog("ServerTransfer() -- isTransCompleted : " + isTransCompleted.ToString(), LOG3, SESSION_LOG, "T");

                if (intTotalDBFiles == 0 && !isTransCompleted)
                {
                    isTransCompleted = true;

                    log.WriteLog("ServerTransfer() -- Counter.Files_Inserted : " + Counter.Files_Inserted.ToString(), LOG3, SESSION_LOG, "T");
                    log.WriteLog("ServerTransfer() -- intTotalFilesTransferred : " + intTotalFilesTransferred.ToString(), LOG3, SESSION_LOG, "T");
                    log.WriteLog("ServerTransfer() -- intErrorCount : " + intErrorCount.ToString(), LOG3, SESSION_LOG, "T");

                    CallSyncProcess();
                }
            }
            catch (Exception e)
            {
                log.WriteLog("Excp(ServerTransfer()). Err --- " + e.Message, LOG0, SESSION_LOG, "");
            }
        } // Trasfer to Server
        #endregion "Client to Server"
    }
}
