/*
 * Connects the shared transfer component to the backup server, reconciles prepared and transferred
 * counts, watches for the end of a run, and records the run's totals to the logs and to
 * BCComplete.ini. ConnectFTP configures objTransfer once, while objFTPDetails is still null, loads
 * the server details and connects with the progress timer paused. UpdateBackupStatus first calls
 * UpdateStatus to derive and clamp the counts, then writes the summary, rewrites BCComplete.ini in
 * the client path and updates the audit record for the database type. tmrSynch_Tick polls for
 * BCComplete.ini under the database path, showing its SyncStatus while the file exists and
 * stopping every timer once it is gone. GetTempDBNameforBatch and BatchPrepration_Old find the
 * oldest batch .mdb for a set and extension and build a connection string to it.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Data.OleDb;
using RBSysLibNet82;
using VelreVel;
using System.Runtime.InteropServices;
using ScanLibrary;
using System.Threading;

using System.Net.Sockets;

using System.ServiceProcess;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        /// <summary>
        /// Returns true only when objTransfer.ConnectFTP() reports success. Any exception,
        /// including a failed numeric conversion of gsLevel or sTimeout, is logged and turns into
        /// false. tmr_Progress is re-enabled on every exit path.
        /// </summary>
        private bool ConnectFTP()
        {
            try
            {
                UpdateToolStripStatus("Connecting to " + RKey.ProductName.ToString().Trim() + " Server...");
                lblProgress.Text = "Connecting to " + RKey.ProductName.ToString().Trim() + " Server...";



                // The transfer object is created on demand and kept for later calls.
                // UpdateBackupStatus creates one the same way if it is still null.
                if (objTransfer == null)
                {
                    log.WriteLog("objTransfer : null");
                    objTransfer = new VelreVel.TransferLibrary();
                }

                // This setup runs only until GetFTPDetails returns a table. Later calls reuse both
                // the configured object and the cached details. If GetFTPDetails returns null, the
                // whole block runs again on the next call.
                if (objFTPDetails == null)
                {
                    if (BackupSet_Info.Next_Extension != null)
                    {
                        // Slashes are stripped from the extension to form the subfolder name, so
                        // "/2/" becomes "2". The same stripping is used for the INI keys in
                        // UpdateBackupStatus.
                        objTransfer.SubFolder = BackupSet_Info.Next_Extension.Replace("/", "");
                    }
                    objTransfer.CatalogTemp = false;

                    objTransfer.MDBPath = AppendBS(gsClientPath);
                    objTransfer.MDBName = "backup.mdb";
                    objTransfer.DBType = DBConn.DB_Type;

                    objTransfer.LogLevel = Convert.ToInt32(gsLevel);
                   
                    // Both temp locations point to the same Cache subfolder under the preferred
                    // temp path.
                    objTransfer.TempPathLocation = AppendBS(Preferences.TempPath) + "Cache\\";
                    objTransfer.SR_TemPath = AppendBS(Preferences.TempPath) + "Cache\\";

                    // SQL server name and credentials are passed only for the SQL database type.
                    // For other types these properties are left as they are.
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
                        // The cast applies to the converted value before the multiplication, so
                        // the product is computed as a long and cannot overflow. For example,
                        // 300,000,000 * 8 = 2,400,000,000, which is above Int32.MaxValue, so
                        // Throttle is capped at 2,147,483,647. The else branch multiplies as int,
                        // which is safe because the check has passed.
                        if ((long)Convert.ToInt32(sThrottle) * 8 > Int32.MaxValue)
                        {
                            objTransfer.Throttle = Int32.MaxValue;
                        }
                        else
                        {
                            objTransfer.Throttle = Convert.ToInt32(sThrottle) * 8;
                        }
                    }
                    catch (System.Exception)
                    {
                        // A non-numeric or out-of-range sThrottle falls back to this fixed value
                        // instead of aborting the connection.
                        objTransfer.Throttle = Convert.ToInt32("209715200");
                    }

                    objTransfer.bUsePassive = UsePassive;
                    // Both connection strings get the same DBConn string, whatever the database
                    // type.
                    sConnString_AccessDB = DBConn.ConnectionString;
                    sConnString_SQLDB = DBConn.ConnectionString;
                    objTransfer.ST_LoginRcdID = sLoginRcdID;
                    objTransfer.ST_AltSerialNo = sAltSerialNo;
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
                        objTransfer.ST_FileExt = "";

                    objTransfer.ST_BITBACKUP_TEMPPATH = BITBACKUP_TEMPPATH;

                    // The backup log path is handed over only when one is set; otherwise the
                    // component keeps its own value.
                    if(!string.IsNullOrEmpty(LogWriter.BACKUP_LOG_PATH))
                    {
                        objTransfer.BackupLogPath = LogWriter.BACKUP_LOG_PATH;
                    }
                    
                    objTransfer.ST_LogSize = RKey.LOG_SIZE;
                    objTransfer.ST_ProductName = RKey.ProductName.ToString().Trim();
                    objTransfer.ST_OverrideNGTransfer = DBConn.OverrideNGTransfer;
                    objTransfer.bTransferwithOldClient = DBConn.IsTransferwithOldClient;

                    // bOverrideHS is true only for "true", compared without case after trimming.
                    // Null, empty or any other text gives false.
                    if (string.IsNullOrEmpty(sOverrideHS))
                    {
                        objTransfer.bOverrideHS = false;
                    }
                    else
                    {
                        if (sOverrideHS.ToLower().Trim() == "true")
                            objTransfer.bOverrideHS = true;
                        else
                            objTransfer.bOverrideHS = false;
                    }
                    if (BackupSet_Info.BackupType == (int)ENUM_BACKUPTYPE.BIT_BACKUP)
                    {
                        objTransfer.ST_BitBackup = true;
                    }
                    else
                    {
                        objTransfer.ST_BitBackup = false;
                    }

                    if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ArchiveBit)
                    {
                        objTransfer.ST_ArchieveBit = true;
                    }
                    else
                    {
                        objTransfer.ST_ArchieveBit = false;
                    }

                    objTransfer.ST_PatchMode = Sch_Prop.PatchMode;
                    
                    // The returned table is cached in objFTPDetails, which ends this setup block
                    // for later calls.
                    objFTPDetails = objTransfer.GetFTPDetails();
                }
                // Only the first row is used. The URL, login, password and authentication columns
                // go through the component's DecryptString, while the port is used as stored. An
                // empty table leaves the previous connection values and gsTemPath untouched.
                if (objFTPDetails != null && objFTPDetails.Rows.Count > 0)
                {
                    objTransfer.serverURL = objTransfer.DecryptString(objFTPDetails.Rows[0]["ServerURL"].ToString());
                    objTransfer.ServerPort = objFTPDetails.Rows[0]["FTPPort"].ToString();
                    objTransfer.Username = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPLogin"].ToString());
                    objTransfer.Password = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPPassword"].ToString());
                    objTransfer.AccountGroup = objTransfer.DecryptString(objFTPDetails.Rows[0]["Authentication"].ToString());

                    // gsTemPath comes from the server-side TempPath plus a Cache subfolder, not
                    // from the local preferences used above.
                    gsTemPath = AppendBS(objFTPDetails.Rows[0]["TempPath"].ToString()) + "Cache\\";
                }

                // The progress timer stays off for the duration of the connect call. It is
                // switched back on whatever the result.
                tmr_Progress.Enabled = false;
                if (objTransfer.ConnectFTP())
                {
                    tmr_Progress.Enabled = true;
                    return true;
                }
                else
                {
                    tmr_Progress.Enabled = true;
                    return false;
                }
            }
            catch (System.Exception ex)
            {
                log.WriteLog("Excp(ConnectFTP()). Err --- " + ex.Message);
                tmr_Progress.Enabled = true;
                return false;
            }
        }

        /// <summary>
        /// Derives the not-prepared and error counts from the counters and clamps both at zero. On
        /// cancel the counts are not recomputed, only clamped.
        /// </summary>
        private void UpdateStatus()
        {
            try
            {
                if (IsScanCompleted)
                {
                    if (sBackupProgressStatus.ToUpper() != "CANCEL")
                    {
                        // With a finished scan: not prepared = selected - prepared, and errors =
                        // prepared - transferred. For example, 100 selected, 95 prepared and 90
                        // transferred give 5 not prepared and 5 errors.
                        objPrepSet.FilesNotPrepared = Counter.Files_Inserted - Convert.ToInt32(objPrepSet.FilesPrepared);

                        intErrorCount = Convert.ToInt32(objPrepSet.FilesPrepared) - Convert.ToInt32(intTotalFilesTransferred);
                        log.WriteLog("Files Exceptions Transfer ErrorCount = " + intErrorCount.ToString(), LOG2, BACKUP_LOG);
                        log.WriteLog("Files Exceptions FilesNotPrepared = " + objPrepSet.FilesNotPrepared.ToString(), LOG2, BACKUP_LOG);
                    }
                    if (objPrepSet.FilesNotPrepared < 0)
                    {
                        objPrepSet.FilesNotPrepared = 0;
                    }
                    if (intErrorCount < 0)
                    {
                        intErrorCount = 0;
                    }
                }
                else
                {
                    //// To avoid negative values add this check on cancel case
                    if (sBackupProgressStatus.ToUpper() != "CANCEL")
                    {
                        // Before the scan finishes, only the error count is recomputed, because
                        // the selected total may still grow.
                        intErrorCount = Convert.ToInt32(objPrepSet.FilesPrepared) - Convert.ToInt32(intTotalFilesTransferred);
                        log.WriteLog("Files Exceptions Transfer ErrorCount = " + intErrorCount.ToString(), LOG1, BACKUP_LOG);
                    }
                    if (intErrorCount < 0)
                    {
                        intErrorCount = 0;
                    }
                }

                // When every prepared file was transferred, bytes prepared is raised to the
                // transferred original size if it lags. This keeps the summary from showing fewer
                // bytes stored than transferred.
                if (objPrepSet.FilesPrepared == intTotalFilesTransferred && objPrepSet.BA_BytesPrepared < lngTraOrigSize)
                {
                    objPrepSet.BA_BytesPrepared = lngTraOrigSize;
                }
            }
            catch (System.Exception ex)
            {
                log.WriteLog("Excp(UpdateStatus()) - Ex : " + ex.Message, LOG0, SESSION_LOG, "T");
            }
        }

        /// <summary>
        /// Completion is signalled by the absence of BCComplete.ini under DB_Path. While that file
        /// exists, the tick only refreshes the sync status text.
        /// </summary>
        private void tmrSynch_Tick(object sender, EventArgs e)
        {
            try
            {
                // The auto-close checkbox is locked on every tick. It is not re-enabled anywhere
                // in this method.
                chkCloseBackupFinish.Enabled = false;
                string success = "";

                if (System.IO.File.Exists(AppendBS(DBConn.DB_Path) + "BCComplete.ini"))
                {
                    success = "False";
                }
                else
                {
                    success = "True";
                }

                if (success == "True")
                {
                    if (sBackupProgressStatus.ToUpper() == "CANCEL")
                    {
                        toolStripStatuslblBackup.Text = "Backup Cancelled By User";
                        lblProgress.Text = "Backup Cancelled By User";
                    }
                    else
                    {
                        toolStripStatuslblBackup.Text = "Backup complete...";
                        lblProgress.Text = "Backup completed successfully.";
                    }
                    // The bar is switched to continuous and set to 10 of 10 so it shows as full.
                    progressBar.Style = ProgressBarStyle.Continuous;
                    progressBar.Minimum = 0;
                    progressBar.Maximum = 10;
                    progressBar.Value = 10;

                    // Every related timer and the stopwatch are stopped here, so this is the last
                    // tick that does any work.
                    tmrSynch.Enabled = false;
                    sw1.Stop();
                    tmr_Progress.Enabled = false;
                    tmrStartScan.Enabled = false;
                    tmrPrep.Enabled = false;
                    tmrTransfer.Enabled = false;
                    tmrExeExists.Enabled = false;

                    IsBatchCompleted = true;
                    
                    // With no files selected, all three stage bars and percentages are set
                    // straight to 100%.
                    if (Counter.Files_Inserted == 0)
                    {
                        lblFileSelectedPerct.Text = "100%";
                        lblFilePreparedPerct.Text = "100%";
                        lblFileTransferredPerct.Text = "100%";
                        pgBarScanning.Maximum = 100;
                        pgBarScanning.Value = 100;
                        pgBarPrepared.Maximum = 100;
                        pgBarPrepared.Value = 100;
                        pgBarTransferred.Maximum = 100;
                        pgBarTransferred.Value = 100;
                    }

                    // If auto-close was chosen the form closes. Otherwise the Cancel button
                    // becomes the Close button and Pause is disabled.
                    if (chkCloseBackupFinish.Checked == true)
                    {
                        Close();
                    }
                    else
                    {
                        btnCancel.Text = "Close";
                        btnCancel.Enabled = true;
                        toolTip1.SetToolTip(this.btnCancel, "Close");
                        btnPause.Enabled = false;
                        chkCloseBackupFinish.Enabled = false;
                    }

                }
                else
                {
                    // SyncStatus is read from the copy under gsClientPath. Read errors are ignored
                    // so that polling continues on the next tick.
                    try
                    {
                        INIFile ini = new INIFile(AppendBS(gsClientPath) + "BCComplete.ini");
                        string syncStatus = ini.IniReadValue("BCComplete", "SyncStatus");
                        if (!string.IsNullOrEmpty(syncStatus))
                        {
                            UpdateToolStripStatus(syncStatus.ToString());
                        }
                    }
                    catch (System.Exception)
                    {
                    }

                     // The wait message appears only for a run that was not cancelled, had at
                     // least one file, transferred every selected file with no errors, and did not
                     // exceed the backup window.
                     if (sBackupProgressStatus.ToUpper() != "CANCEL" && Counter.Files_Inserted == intTotalFilesTransferred  && intErrorCount == 0 && Counter.Files_Inserted > 0)
                    {
                        if (!bBackupWindowExcedded)
                        {
                            lblProgress.Text = " Please wait synchronization processing...";
                        }
                    }
                    else if (RKey.gSyncAlways && Sch_Prop.isKLV && sBackupProgressStatus.ToUpper() != "CANCEL" && Counter.Files_Inserted > 0 &&
                        !bBackupWindowExcedded
                        )
                    {
                        lblProgress.Text = " Please wait synchronization processing...";
                    }

                }
            }
            catch (System.Exception ex)
            {
                log.WriteLog("Excp(tmrSynch_Tick()) - Ex : " + ex.Message, LOG0, SESSION_LOG, "T");
            }
        }

        /// <summary>
        /// UpdateStatus runs first so that the logs and the INI get the clamped counts. The INI is
        /// rewritten before the audit update, and any exception skips the remaining steps.
        /// </summary>
        private void UpdateBackupStatus()
        {
            try
            {
                UpdateStatus();

                // Warnings are the preparation warnings plus the scan warnings.
                intWarningCount = Convert.ToInt32(objPrepSet.WarnCount) + intScanWarningCount;

                log.WriteLog("Files Selected          = " + Counter.Files_Inserted.ToString(), LOG2, BACKUP_LOG);
                log.WriteLog("Bytes Selected          = " + ToFormattedThousands(Counter.Bytes_Inserted.ToString()) + " Bytes", LOG2, BACKUP_LOG);
                log.WriteLog("Files Prepared          = " + objPrepSet.FilesPrepared.ToString(), LOG2, BACKUP_LOG);
                log.WriteLog("Files Not Prepared      = " + objPrepSet.FilesNotPrepared.ToString(), LOG2, BACKUP_LOG);
                log.WriteLog("Bytes Prepared          = " + ToFormattedThousands(objPrepSet.BA_BytesPrepared.ToString()) + " Bytes", LOG2, BACKUP_LOG);
                log.WriteLog("Files Transferred       = " + intTotalFilesTransferred.ToString(), LOG2, BACKUP_LOG);
                log.WriteLog("Files Not Transferred   = " + intErrorCount.ToString(), LOG2, BACKUP_LOG);
                log.WriteLog("Bytes Transferred       = " + ToFormattedThousands(lngTraTotOrigSize.ToString()) + " Bytes", LOG2, BACKUP_LOG);
                log.WriteLog("Exceptions Count        = " + intExceptionCount.ToString(), LOG2, BACKUP_LOG);
                log.WriteLog("Warnings Count          = " + intWarningCount.ToString(), LOG2, BACKUP_LOG);
                // A missing destination drive replaces the full summary with a short cancelled
                // notice.
                if (!objPrepSet.IsDriveMissing)
                {
                    if (sBackupProgressStatus.ToUpper() == "CANCEL")
                    {
                        log.WriteLog("CANCEL: " + BackupSet_Info.BackupSetName.ToString() + " Cancelled by User.", LOG0, BACKUP_LOG);
                    }
                    log.WriteLog("==========================================================================================", LOG0, BACKUP_LOG);
                    log.WriteLog("BACKUP * " + BackupSet_Info.BackupSetName.ToString() + " * COMPLETED", LOG0, BACKUP_LOG);
                    log.WriteLog("Files Stored            : " + objPrepSet.FilesPrepared.ToString(), LOG0, BACKUP_LOG);
                    log.WriteLog("Files Transferred       : " + intTotalFilesTransferred.ToString(), LOG0, BACKUP_LOG);
                    log.WriteLog("Bytes Stored            : " + ToFormattedThousands(objPrepSet.BA_BytesPrepared.ToString()) + " Bytes", LOG0, BACKUP_LOG);
                    log.WriteLog("Bytes Transferred       : " + ToFormattedThousands(lngTraTotOrigSize.ToString()) + " Bytes", LOG0, BACKUP_LOG);
                    if (intExceptionCount > 0)
                    {
                        log.WriteLog("                        : " + ToFormattedThousands(intExceptionCount.ToString()) + " File Exception(s)", LOG0, BACKUP_LOG);
                    }
                    if (intWarningCount > 0)
                    {
                        log.WriteLog("                        : " + ToFormattedThousands(intWarningCount.ToString()) + " File Warnings(s)", LOG0, BACKUP_LOG);
                    }
                    log.WriteLog("==========================================================================================", LOG0, BACKUP_LOG);


                    log.WriteLog("==========================================================================================", LOG0, BACKUP_LOG);
                    log.WriteLog("-- Backup Complete ( Date/Time: " + DateTime.Now.ToString() + " ) --", LOG0, BACKUP_LOG);
                }
                else
                {
                    log.WriteLog("==========================================================================================", LOG0, BACKUP_LOG);
                    log.WriteLog("BACKUP CANCELLED : Destination not reachable", LOG0, BACKUP_LOG);
                    log.WriteLog("==========================================================================================", LOG0, BACKUP_LOG);
                }
                log.WriteLog("Calling UpdateBackupStatus()...");

                // The old file is deleted so that keys written only conditionally, such as
                // chkAutoClose and BackupWindowExceeded, cannot linger from an earlier run.
                if (System.IO.File.Exists(AppendBS(gsClientPath) + "BCComplete.ini"))
                {
                    System.IO.File.Delete(AppendBS(gsClientPath) + "BCComplete.ini");
                }
                INIFile ini = new INIFile(AppendBS(gsClientPath) + "BCComplete.ini");
                // The same slash-stripped extension is stored under three keys. A null
                // Next_Extension makes ToString throw here, which skips the rest of the INI and
                // the audit update.
                ini.IniWriteValue("BCComplete", "strSchExt", BackupSet_Info.Next_Extension.ToString().Replace("/", ""));
                ini.IniWriteValue("BCComplete", "intSchSetID", BackupSet_Info.SetNameID.ToString());
                ini.IniWriteValue("BCComplete", "strSchSubfolder", BackupSet_Info.Next_Extension.ToString().Replace("/", ""));
                ini.IniWriteValue("BCComplete", "intSchEncryptMethod", Preferences.EncryptMethod.ToString());
                ini.IniWriteValue("BCComplete", "boolSchLocalBackup", "False");
                ini.IniWriteValue("BCComplete", "strSchOrigSubfolder", BackupSet_Info.Next_Extension.ToString().Replace("/", ""));
                // For BMR sets the full count is the BMR scanned-file count instead of the
                // selected-file count.
                if (BackupSet_Info.BMR)
                {
                    ini.IniWriteValue("BCComplete", "gmFullCount", Counter.BMR_Files_Scanned.ToString());
                }
                else
                {
                    ini.IniWriteValue("BCComplete", "gmFullCount", Counter.Files_Inserted.ToString());
                }
                ini.IniWriteValue("BCComplete", "gmdblBytesSelected", Counter.Bytes_Inserted.ToString());
                ini.IniWriteValue("BCComplete", "gmlngFilesTransferred", intTotalFilesTransferred.ToString());
                ini.IniWriteValue("BCComplete", "gmdblBytesTransferred", lngTraTotOrigSize.ToString());
                ini.IniWriteValue("BCComplete", "gmdblTotalBytesTransferred", lngTraTotPrepSize.ToString());
                ini.IniWriteValue("BCComplete", "gmlngFilesNotTransferred", intErrorCount.ToString());
                ini.IniWriteValue("BCComplete", "gmdblBytesNotTransferred", lngTraErrOrigSize.ToString());
                ini.IniWriteValue("BCComplete", "gmlngFilesPrepared", objPrepSet.FilesPrepared.ToString());
                ini.IniWriteValue("BCComplete", "gmdblTotalBytesPrepared", objPrepSet.BA_BytesPrepared.ToString());
                ini.IniWriteValue("BCComplete", "gmlngFilesNotPrepared", objPrepSet.FilesNotPrepared.ToString());
                // Bytes not prepared is always written as "0".
                ini.IniWriteValue("BCComplete", "gmdblBytesNotPrepared", "0");
                ini.IniWriteValue("BCComplete", "CompBytesTransferred", lngTraTotPrepSize.ToString());
                ini.IniWriteValue("BCComplete", "CompBytesSent", lngTraTotPrepSize.ToString());
                ini.IniWriteValue("BCComplete", "bBackupLoc", Sch_Prop.BackupLocation.ToString());
                ini.IniWriteValue("BCComplete", "iExcpCount", intExceptionCount.ToString());
                ini.IniWriteValue("BCComplete", "iWarnCount", intWarningCount.ToString());
                ini.IniWriteValue("BCComplete", "sRCDID", sLoginRcdID.ToString());
                ini.IniWriteValue("BCComplete", "ScanCompleted", IsScanCompleted.ToString());



                ini.IniWriteValue("BCComplete", "PrepCompleted", IsPrepCompleted.ToString());

                ini.IniWriteValue("BCComplete", "sBackupLogFile", FileNameOnly(LogWriter.BACKUP_LOG_PATH.ToString()));
                // ServerQuotaError is written on every path, as an empty value when there is no
                // error or no transfer object, so the key is always present.
                if (objTransfer != null)
                {
                    if (!string.IsNullOrEmpty(objTransfer.ST_ServerQuotaError))
                    {
                        ini.IniWriteValue("BCComplete", "ServerQuotaError", objTransfer.ST_ServerQuotaError);
                    }
                    else
                    {
                        ini.IniWriteValue("BCComplete", "ServerQuotaError", "");
                    }
                }
                else
                {
                    ini.IniWriteValue("BCComplete", "ServerQuotaError", "");
                }


                // For server backups the compressed bytes transferred is the total prepared size
                // of transferred files. Otherwise it is the compressed bytes prepared.
                if (IsServerBackup)
                    ini.IniWriteValue("BCComplete", "gmdblCompBytesTransferred", lngTraTotPrepSize.ToString());
                else
                    ini.IniWriteValue("BCComplete", "gmdblCompBytesTransferred", objPrepSet.BA_CBytesPrepared.ToString());

                ini.IniWriteValue("BCComplete", "gmdblCompBytesPrepared", objPrepSet.BA_CBytesPrepared.ToString());

                // On cancel, the exception text written later wins. With both a missing drive and
                // an exceeded temp threshold, the result is "Temp space threshold exceeded".
                if (sBackupProgressStatus.ToUpper() == "CANCEL")
                {
                    ini.IniWriteValue("BCComplete", "intBStatus", "7");
                    ini.IniWriteValue("BCComplete", "strException", "Backup was Cancelled by the User");
                    if (objPrepSet.IsDriveMissing)
                    {
                        ini.IniWriteValue("BCComplete", "strException", "Destination not reachable");
                    }
                    if (IsBackupThresoldExceed)
                    {
                        ini.IniWriteValue("BCComplete", "strException", "Temp space threshold exceeded");
                    }
                }
                else if (Counter.Files_Inserted == intTotalFilesTransferred && intErrorCount == 0)
                {
                    ini.IniWriteValue("BCComplete", "intBStatus", "6");
                }
                else
                {
                    ini.IniWriteValue("BCComplete", "intBStatus", "7");                   
                }
                                
                // The BCComplete flag is written after all totals and the status.
                ini.IniWriteValue("BCComplete", "BCComplete", "True");

                if (chkCloseBackupFinish.Checked == true)
                {
                    ini.IniWriteValue("BCComplete", "chkAutoClose", "True");
                }
                int intWinLog = Sch_Prop.WinLogShut;
                ini.IniWriteValue("BCComplete", "intWinLog", intWinLog.ToString());
                if (bBackupWindowExcedded)
                {
                    ini.IniWriteValue("BCComplete", "BackupWindowExceeded", "True");
                }
                ini.IniWriteValue("BCComplete", "strSessionStartTime", dtSessionStart.ToString());
                // A transfer object is created if needed so that the server URL and port lookups
                // below do not throw on null.
                if (objTransfer == null)
                {
                    log.WriteLog("objTransfer : null");
                    objTransfer = new VelreVel.TransferLibrary();
                }
                // The ST_ values are preferred, then the connection values set in ConnectFTP, then
                // an empty string. The port below follows the same order.
                if (!string.IsNullOrEmpty(objTransfer.ST_ServerURL))
                {
                    ini.IniWriteValue("BCComplete", "ST_ServerURL", objTransfer.ST_ServerURL);
                }
                else if (!string.IsNullOrEmpty(objTransfer.serverURL))
                {
                    ini.IniWriteValue("BCComplete", "ST_ServerURL", objTransfer.serverURL);
                }
                else
                {
                    ini.IniWriteValue("BCComplete", "ST_ServerURL", "");
                }
                if (!string.IsNullOrEmpty(objTransfer.ST_Port))
                {
                    ini.IniWriteValue("BCComplete", "ST_Port", objTransfer.ST_Port);
                }
                else if (!string.IsNullOrEmpty(objTransfer.ServerPort))
                {
                    ini.IniWriteValue("BCComplete", "ST_Port", objTransfer.ServerPort);
                }
                else
                {
                    ini.IniWriteValue("BCComplete", "ST_Port", "");
                }

                // The Access 2003 type updates the audit record through the MDB routine; every
                // other type goes through the SQL routine.
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                {
                    Update_BackupAudit_MDB("");
                }
                else
                {
                    Update_BackupAudit_SQL("");
                }

            }
            catch (System.Exception ex)
            {
                log.WriteLog("Excp(UpdateBackupStatus()) - Ex : " + ex.Message, LOG0, SESSION_LOG, "T");
            }
        }

        /// <summary>
        /// Returns the file name of the oldest batch database matching
        /// "{setID}_{ext}_backup_*.mdb", by creation time. For set 12 and extension "A" the pattern
        /// is "12_A_backup_*.mdb". A hit sets intTotalDBFiles to 1.
        /// </summary>
        private string GetTempDBNameforBatch(int iSetID, string sExt, string sDirName)
        {
            string dName = "";
            try
            {
                log.WriteLog("GetTempDBNameforBatch()- iSetID = " + iSetID.ToString(), LOG3, SESSION_LOG, "T");
                log.WriteLog("GetTempDBNameforBatch()- sExt = " + sExt.ToString(), LOG3, SESSION_LOG, "T");
                log.WriteLog("GetTempDBNameforBatch()- sDirName = " + sDirName.ToString(), LOG3, SESSION_LOG, "T");
                DirectoryInfo d = new DirectoryInfo(sDirName);
                // First() throws when nothing matches, so a missing batch file reaches the catch
                // block. A missing directory does the same.
                FileInfo fiDir = d.GetFiles(iSetID.ToString() + "_" + sExt + "_backup_*.mdb").OrderBy(f => f.CreationTime).First();

                if (fiDir != null)
                {
                    dName = fiDir.Name;
                    intTotalDBFiles = 1;
                }
                log.WriteLog("GetTempDBNameforBatch()- intTotalDBFiles = " + intTotalDBFiles.ToString(), LOG3, SESSION_LOG, "T");
                log.WriteLog("GetTempDBNameforBatch()- dName = " + dName.ToString(), LOG3, SESSION_LOG, "T");
                return dName;
            }
            catch (System.Exception ex)
            {
                // With no match, an empty name is returned. intTotalDBFiles drops to 0 once any
                // file has been selected or the scan is done, and a finished scan also clears
                // bPrepTmr. If neither holds, intTotalDBFiles is left unchanged.
                log.WriteLog("GetTempDBNameforBatch()- Counter.Files_Inserted = " + Counter.Files_Inserted.ToString(), LOG3, SESSION_LOG, "T");
                log.WriteLog("GetTempDBNameforBatch()- Exception : " + ex.Message, LOG3, SESSION_LOG, "T");
                if (Counter.Files_Inserted > 0)
                {
                    intTotalDBFiles = 0;
                }

                if (IsScanCompleted)
                {
                    intTotalDBFiles = 0;
                    bPrepTmr = false;
                }

                return dName;
            }
        }

        /// <summary>
        /// Reuses the cached sTempDBName while that file still exists in sDirName; otherwise it
        /// looks up the oldest batch database again. Returns true only when a name is found, after
        /// building sBatchConnStringMDB to that file and setting intBatchDBType to 0.
        /// </summary>
        private bool BatchPrepration_Old(int iSetID, string sExt, string sDirName)
        {
            try
            {
                // With an empty cached name the combined path is the directory itself, which
                // File.Exists reports as false, so the name stays empty and the lookup runs.
                if (!File.Exists(AppendBS(sDirName) + sTempDBName))
                {
                    sTempDBName = "";
                }
                if (sTempDBName == "")
                {
                    sTempDBName = GetTempDBNameforBatch(iSetID, sExt, sDirName);
                }
                log.WriteLog("BatchPrepration () --> sTempDBName - " + sTempDBName);
                log.WriteLog("BatchPrepration () --> iSetID - " + iSetID.ToString());
                log.WriteLog("BatchPrepration () --> sExt - " + sExt);
                log.WriteLog("BatchPrepration () --> sDirName - " + sDirName);
                if (sTempDBName != "")
                {
                    sBatchConnStringMDB = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(sDirName) + sTempDBName + "; Mode=16";
                    log.WriteLog("BatchPrepration () --> sBatchConnStringMDB - " + sBatchConnStringMDB);
                    intBatchDBType = 0;

                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (System.Exception)
            {
                return false;
            }
        }

    }
}
