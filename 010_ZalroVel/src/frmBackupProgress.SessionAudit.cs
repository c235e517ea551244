/*
 * Keeps a backup session's progress in step across three stores: a local session ini file, a
 * server copy reached through objTransfer, and the BackupAudit row for the current extension in an
 * Access or SQL Server database. RCDProcess configures objTransfer from form fields and creates
 * the session ini if it is absent. It then connects and, if the server reports a failed session,
 * merges counts from BackupProgress.ini or the BackupAudit row into a downloaded copy and uploads
 * it. After that it uploads the current session ini and fetches back a record id.
 * Update_BackupAudit_Ini and AppendFileSizetoIni write the form's counters into the two ini files,
 * and the Update_BackupAudit methods turn those counters and completion flags into a status and an
 * UPDATE. Apart from ToSqlNumber, each method runs its work inside try blocks that log exceptions
 * and do not rethrow them.
 */
using System;
using System.IO;
using System.Data;
using System.Globalization;
using System.Windows.Forms;
using System.Threading;
using System.Security.AccessControl;
using Microsoft.Win32;
using VelreVel;
using ScanLibrary;
using VssLibrary;

namespace ZalroVel
{
    public partial class frmBackupProgress : System.Windows.Forms.Form
    {
        /// <summary>
        /// Configures the shared objTransfer, makes sure the local session ini exists, then uses
        /// the server connection to recover or publish session info and refresh the BackupAudit
        /// row. It is built to be called more than once: objTransfer, objFTPDetails, isFBChecked,
        /// isFailedBackup and intRCDID carry state from one call to the next. Most of the work
        /// depends on that state. The progress timer is off while the server work runs and is
        /// switched back on before the method returns, on the normal path and in the outer catch.
        /// </summary>
        private void RCDProcess()
        {
            log.WriteLog("Calling RCDProcess()...", LOG3, SESSION_LOG, "");

            try
            {
                // Setup failures are logged, and the method goes on. Whether the server work below runs
                // depends only on the session info file existing, not on every property having
                // been set.
                try
                {
                    // objTransfer is created only on the first call; later calls reuse the same
                    // instance and overwrite its properties below.
                    if (objTransfer == null) { objTransfer = new VelreVel.TransferLibrary(); }

                    // The extension is stored as the subfolder with every "/" removed, so an
                    // extension such as "a/b" becomes "ab". A null extension leaves SubFolder as
                    // it was.
                    if (BackupSet_Info.Next_Extension != null)
                    {
                        objTransfer.SubFolder = BackupSet_Info.Next_Extension.Replace("/", "");
                    }

                    // The assignments run in order inside one try, so a throw from a conversion
                    // further down (gsLevel, sTimeout) leaves every property after it unset for
                    // this call. The setup catch logs it, and the server phase still runs if the
                    // session ini already exists.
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
                    objTransfer.CatalogTemp = this.bCatalogTemp;

                    // FTP details are fetched once and cached in objFTPDetails. An empty table is
                    // still non-null, so it is not fetched again, and the server URL, port,
                    // credentials and gsTemPath then stay as they were.
                    if (objFTPDetails == null)
                    {
                        objFTPDetails = objTransfer.GetFTPDetails();
                    }

                    if ((objFTPDetails != null) && (objFTPDetails.Rows.Count > 0))
                    {
                        // Only the first row is used. The URL, login, password and authentication
                        // value pass through DecryptString, while the port and the temp path are
                        // used as stored.
                        objTransfer.serverURL = objTransfer.DecryptString(objFTPDetails.Rows[0]["ServerURL"].ToString());
                        objTransfer.ServerPort = objFTPDetails.Rows[0]["FTPPort"].ToString();
                        objTransfer.Username = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPLogin"].ToString());
                        objTransfer.Password = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPPassword"].ToString());
                        objTransfer.AccountGroup = objTransfer.DecryptString(objFTPDetails.Rows[0]["Authentication"].ToString());
                        // gsTemPath comes from the server record's TempPath plus a Cache folder.
                        // The transfer object's own temp locations below come from
                        // Preferences.TempPath instead.
                        gsTemPath = AppendBS(objFTPDetails.Rows[0]["TempPath"].ToString()) + "Cache\\";
                    }

                    // Convert.ToInt32 returns 0 for a null string but throws on text that is not a
                    // number. Such a throw ends the setup block here.
                    objTransfer.LogLevel = Convert.ToInt32(gsLevel);
                    objTransfer.Version = RKey.SVERSION.ToString();
                    objTransfer.TempPathLocation = AppendBS(Preferences.TempPath) + "Cache\\";
                    objTransfer.SR_TemPath = AppendBS(Preferences.TempPath) + "Cache\\";
                    // Only the exact string "2" marks preparation as complete. Null, "", " 2" or
                    // any other value gives false.
                    if (ST_PrepStatus == "2"){
                        objTransfer.isPrepCompleted = true;
                    }else{
                        objTransfer.isPrepCompleted = false;
                    }

                    objTransfer.FTPQueueLimit = RKey.QueueLimit;
                    // BackupType 2 is the only value that sets the differential flag. Every other
                    // value clears it, because the instance is reused and would otherwise keep the
                    // flag from a previous call.
                    if (BackupSet_Info.BackupType == 2)
                    {
                        objTransfer.ST_IsDifferential = true;
                    }
                    else
                    {
                        objTransfer.ST_IsDifferential = false;
                    }

                    // SQL credentials are copied only for a SQL database. For other types the
                    // transfer object keeps whatever SQL values it already had.
                    if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                    {
                        objTransfer.SQLServerName = this.gsSQLServerName;
                        objTransfer.SQLDBName = this.gsSQLDBName;
                        objTransfer.SQLUserName = this.gsSQLUserName;
                        objTransfer.SQLPassword = this.gsSQLPassword;
                    }

                    objTransfer.Timeout = Convert.ToInt32(sTimeout);
                    try
                    {
                        // int times uint is computed as long, so the product cannot wrap before
                        // the comparison. For example, sThrottle "300000000" gives 2,400,000,000,
                        // which is above Int32.MaxValue (2,147,483,647), so Throttle is clamped.
                        // "1000" gives 8000. Non-numeric text throws FormatException and falls to
                        // the default in the catch.
                        if (Convert.ToInt32(sThrottle) * (uint)8 > Int32.MaxValue)
                        {
                            objTransfer.Throttle = Int32.MaxValue;
                        }
                        else
                        {
                            objTransfer.Throttle = Convert.ToInt32(sThrottle) * 8;
                        }
                    }
                    catch (Exception)
                    {
                        //use 200 mbps assume by default
                        objTransfer.Throttle = Convert.ToInt32("209715200");
                    }

                    objTransfer.bUsePassive = UsePassive;

                    // Both connection-string fields get the same DBConn.ConnectionString whatever
                    // the database type. The branching on Access or SQL happens later, when the
                    // audit row is written.
                    sConnString_AccessDB = DBConn.ConnectionString;
                    sConnString_SQLDB = DBConn.ConnectionString;

                    objTransfer.ST_LoginRcdID = sLoginRcdID;
                    objTransfer.ST_AltSerialNo = sAltSerialNo;

                    // The override flag is true only for text that reads "true" after trimming and
                    // lowercasing. For example, " TRUE " gives true, while "yes", "1" or an empty
                    // value give false.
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

                    if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                    {
                        objTransfer.ST_BitBackup = true;
                    }
                    else
                    {
                        objTransfer.ST_BitBackup = false;
                    }
                    // This is a separate test from BackupType: the archive-bit flag follows the
                    // schedule's file-selection mode, not the backup type.
                    if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ArchiveBit)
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
                    objTransfer.bOverrideTransfer = this.bOverrideTransfer;
                    objTransfer.FTPFileRetryAfter = intFTPFileRetryTimeout;
                    objTransfer.ST_IntegrityMaxRetry = intIntegrityMaxRetry;

                    // The file-extension setting is the string "1" when bNewExt is true and an
                    // empty string otherwise.
                    if (bNewExt==true)
                    {
                        objTransfer.ST_FileExt = "1";
                    }
                    else
                    {
                        objTransfer.ST_FileExt = "";
                    }

                    objTransfer.ST_BITBACKUP_TEMPPATH = BITBACKUP_TEMPPATH;

                    // BackupLogPath is assigned only when the writer has a non-empty path.
                    // Otherwise the transfer object keeps its earlier value.
                    if (string.IsNullOrEmpty(LogWriter.BACKUP_LOG_PATH) == false)
                        objTransfer.BackupLogPath = LogWriter.BACKUP_LOG_PATH;

                    objTransfer.ST_LogSize = RKey.LOG_SIZE;
                    objTransfer.ST_ProductName = RKey.ProductName.ToString().Trim();
                    objTransfer.ST_OverrideNGTransfer = DBConn.OverrideNGTransfer;
                    objTransfer.ST_OverrideNGTransfer = DBConn.OverrideNGTransfer;
                    objTransfer.strNpLog = strNpLog;
                    objTransfer.ST_LogSize = RKey.LOG_SIZE;

                    // The session ini is created only when it is missing. An existing file is left
                    // as it is, so its keys, including counts and RcdID, carry into the server
                    // phase below.
                    if (!File.Exists(AppendBS(gsClientPath) + "%session$info.ini"))
                    {
                        // sLoginRCDID stays empty unless objTransfer has a login record id. In
                        // that case RcdID is written as the last key of the new file.
                        string sLoginRCDID = "";
                        INIFile objSessionIni = new INIFile(AppendBS(gsClientPath) + "%session$info.ini");
                        objSessionIni.IniWriteValue("Session", "Version", RKey.SVERSION.ToString());
                        objSessionIni.IniWriteValue("Session", "OFAStatus", "NotAvailable");
                        objSessionIni.IniWriteValue("Session", "AutoUpdate", strAutoUpdate.ToString());
                        objSessionIni.IniWriteValue("Session", "UpdateInfo", strUpdateInfo.ToString());
                        objSessionIni.IniWriteValue("Session", "ConnCount", "1");
                        objSessionIni.IniWriteValue("Session", "Completed", "False");
                        objSessionIni.IniWriteValue("Session", "SetID", BackupSet_Info.SetNameID.ToString());
                        objSessionIni.IniWriteValue("Session", "SetName", BackupSet_Info.BackupSetName.ToString());
                        // The Ext key stores the extension with "/" removed, the same form
                        // AppendFileSizetoIni writes to BackupProgress.ini. The recovery path
                        // compares these two values.
                        objSessionIni.IniWriteValue("Session", "Ext", BackupSet_Info.Next_Extension.Replace("/", ""));
                        objSessionIni.IniWriteValue("Session", "Status", "3");
                        objSessionIni.IniWriteValue("Session", "BackupType", BackupSet_Info.BackupType.ToString());
                        objSessionIni.IniWriteValue("Session", "Window", Sch_Prop.Window.ToString());
                        objSessionIni.IniWriteValue("Session", "SessionStart", strSessionStart.ToString());
                        objSessionIni.IniWriteValue("Session", "ServerTime", strSessionStart.ToString());

                        if (string.IsNullOrEmpty(objTransfer.ST_LoginRcdID) == false)
                        {
                            sLoginRCDID = objTransfer.ST_LoginRcdID;
                        }

                        // This fills the count and completion keys of the same ini through a
                        // separate INIFile object. It comes between the identity keys above and
                        // the environment keys below.
                        this.Update_BackupAudit_Ini();

                        objSessionIni.IniWriteValue("Session", "AvgBps", "0");
                        objSessionIni.IniWriteValue("Session", "WindowsVersion", RKey.OSInfo.ToString());
                        objSessionIni.IniWriteValue("Session", "DBType", DBConn.DB_Type.ToString());
                        // SQLVersion is written only for a SQL database with a known version
                        // string. Otherwise the key is left out of the file.
                        if (DBConn.DB_Type == (int)DBTypes.SQLDB && string.IsNullOrEmpty(RKey.gSQLVersion) == false)
                        {
                            objSessionIni.IniWriteValue("Session", "SQLVersion", RKey.gSQLVersion.ToString());
                        }
                        objSessionIni.IniWriteValue("Session", "PatchMDB", "False");
                        objSessionIni.IniWriteValue("Session", "BLocation", Sch_Prop.BackupLocation.ToString());

                        if (!string.IsNullOrEmpty(sLoginRCDID))
                        {
                            objSessionIni.IniWriteValue("Session", "RcdID", sLoginRCDID);
                        }
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(RCDProcess(setup)). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                }

                // The server phase is gated on the session ini existing. A failed setup that still
                // created the file lets this phase run, while a setup that failed before creating
                // it skips the phase entirely.
                if (File.Exists(AppendBS(gsClientPath) + "%session$info.ini"))
                {
                    tmr_Progress.Enabled = false;

                    // If the connection fails, the method only logs, and nothing is recovered,
                    // uploaded or written to the database on this call.
                    if (objTransfer.ConnectFTP())
                    {
                        log.WriteLog("RCDProcess() --> ConnectFTP : true", LOG3, SESSION_LOG, "");
                        //If only resuming last failed backup check session info and load failed ext
                        if (this.IsResumeLast)
                        {
                            this.isFBChecked = true;
                            this.isFailedBackup = false;
                        }

                        // The server check runs once. After isFBChecked is set, later calls reuse
                        // the stored isFailedBackup value instead of asking the server again.
                        if (!this.isFBChecked)
                        {
                            // When the server reports existing session info, this session is
                            // treated as a failed backup that needs recovery before its own info
                            // is uploaded.
                            if (objTransfer.CheckSessionInfo("%session$info.ini"))
                            {
                                this.isFBChecked = true;
                                this.isFailedBackup = true;
                            }
                            else
                            {
                                this.isFBChecked = true;
                                this.isFailedBackup = false;
                            }
                        }

                        if (isFailedBackup)
                        {
                            // The server's session info is downloaded into temp.ini for merging.
                            // If the download fails, nothing in this block runs and isFailedBackup
                            // stays true, so the normal upload below is also skipped on this call.
                            if (objTransfer.DownloadSessionInfo("%session$info.ini", AppendBS(gsClientPath) + "temp.ini"))
                            {
                                string sSessionExt = "";
                                INIFile objIni = new INIFile(AppendBS(gsClientPath) + "temp.ini");
                                objIni.IniReadValue("Session", "RcdID");
                                // sSessionExt is the extension recorded in the server copy. It
                                // later picks the matching BackupProgress.ini snapshot or
                                // BackupAudit row and names the server folder the merged file goes
                                // to.
                                sSessionExt = objIni.IniReadValue("Session", "Ext");
                                // The merged copy is marked not completed and given an exception
                                // note before the counts are copied into it.
                                objIni.IniWriteValue("Session", "Completed", "False");
                                objIni.IniWriteValue("Session", "Exception", "Session.Info updated upon recovery");

                                string sFilesSelected, sBytesSelected, strExt;
                                string sFilesTransferred, sBytesTransferred;
                                string sFilesNotTransferred, sBytesNotTransferred;
                                string sFilesPrepared, sBytesPrepared;
                                string sBytesNotPrepared;
                                string sCompBytesTransferred, sCompBytesPrepared;
                                string sExcpCount, sWarnCount;

                                strExt = "";
                                sFilesSelected = ""; sBytesSelected = "";
                                sFilesTransferred = ""; 
                                sFilesPrepared = "";

                                // The counts come from the local BackupProgress.ini when that file
                                // exists, and from the BackupAudit table only when it does not.
                                if (File.Exists(AppendBS(gsClientPath) + "BackupProgress.ini"))
                                {
                                    INIFile objTempIni = new INIFile(AppendBS(gsClientPath) + "BackupProgress.ini");

                                    strExt = objTempIni.IniReadValue("Session", "Ext");

                                    // The snapshot is used only if it belongs to the same
                                    // extension as the server copy. On a mismatch nothing is
                                    // copied or written to the database, but temp.ini is still
                                    // uploaded with just the Completed and Exception changes.
                                    if (strExt == sSessionExt)
                                    {
                                        sFilesSelected = objTempIni.IniReadValue("Session", "FilesSelected");
                                        sBytesSelected = objTempIni.IniReadValue("Session", "BytesSelected");

                                        sFilesTransferred = objTempIni.IniReadValue("Session", "FilesTransferred");
                                        sBytesTransferred = objTempIni.IniReadValue("Session", "BytesTransferred");

                                        sFilesNotTransferred = objTempIni.IniReadValue("Session", "FilesNotTransferred");
                                        sBytesNotTransferred = objTempIni.IniReadValue("Session", "BytesNotTransferred");

                                        sFilesPrepared = objTempIni.IniReadValue("Session", "FilesPrepared");
                                        sBytesPrepared = objTempIni.IniReadValue("Session", "BytesPrepared");

                                        sBytesNotPrepared = objTempIni.IniReadValue("Session", "BytesNotPrepared");
                                        sCompBytesTransferred = objTempIni.IniReadValue("Session", "CompBytesTransferred");
                                        sCompBytesPrepared = objTempIni.IniReadValue("Session", "CompBytesPrepared");

                                        sExcpCount = objTempIni.IniReadValue("Session", "ExcpCount");
                                        sWarnCount = objTempIni.IniReadValue("Session", "WarnCount");

                                        // All eleven values are copied into temp.ini as raw text,
                                        // including empty ones. Numeric checks apply only to the
                                        // database update below.
                                        objIni.IniWriteValue("Session", "FilesSelected", sFilesSelected);
                                        objIni.IniWriteValue("Session", "BytesSelected", sBytesSelected);

                                        objIni.IniWriteValue("Session", "FilesTransferred", sFilesTransferred);
                                        objIni.IniWriteValue("Session", "BytesTransferred", sBytesTransferred);

                                        objIni.IniWriteValue("Session", "FilesNotTransferred", sFilesNotTransferred);
                                        objIni.IniWriteValue("Session", "BytesNotTransferred", sBytesNotTransferred);

                                        objIni.IniWriteValue("Session", "FilesPrepared", sFilesPrepared);
                                        objIni.IniWriteValue("Session", "BytesPrepared", sBytesPrepared);

                                        objIni.IniWriteValue("Session", "BytesNotPrepared", sBytesNotPrepared);
                                        objIni.IniWriteValue("Session", "CompBytesTransferred", sCompBytesTransferred);
                                        objIni.IniWriteValue("Session", "CompBytesPrepared", sCompBytesPrepared);

                                        objIni.IniWriteValue("Session", "ExcpCount", sExcpCount);
                                        objIni.IniWriteValue("Session", "WarnCount", sWarnCount);

                                        sQuery = "";

                                        // Each of the eight counts used in the UPDATE is
                                        // normalised. Unparseable text becomes null, so only text
                                        // that parsed as a number is spliced into the statement.
                                        string nFilesTransferred = ToSqlNumber(sFilesTransferred);
                                        string nFilesPrepared = ToSqlNumber(sFilesPrepared);
                                        string nFilesSelected = ToSqlNumber(sFilesSelected);
                                        string nBytesSelected = ToSqlNumber(sBytesSelected);
                                        string nBytesPrepared = ToSqlNumber(sBytesPrepared);
                                        string nBytesTransferred = ToSqlNumber(sBytesTransferred);
                                        string nBytesNotTransferred = ToSqlNumber(sBytesNotTransferred);
                                        string nFilesNotTransferred = ToSqlNumber(sFilesNotTransferred);

                                        // All eight counts must parse, or the update is skipped
                                        // and logged. For example, FilesSelected "120" with an
                                        // empty BytesSelected gives a null, so no row changes.
                                        // BytesNotPrepared and the compressed sizes are not part
                                        // of this check.
                                        if (nFilesTransferred != null && nFilesPrepared != null && nFilesSelected != null &&
                                            nBytesSelected != null && nBytesPrepared != null && nBytesTransferred != null &&
                                            nBytesNotTransferred != null && nFilesNotTransferred != null)
                                        {
                                            // Status 7 is written only here. The row is found by
                                            // extension alone, with single quotes doubled so the
                                            // value stays inside its SQL literal. Rows whose
                                            // Status is 6 (the value set when isTransCompleted is
                                            // true) are never overwritten.
                                            sQuery = "UPDATE [BackupAudit] SET [Status]  = 7, " +
                                                "Transferred = " + nFilesTransferred + ", " +
                                                "Prepared = " + nFilesPrepared + ", " +
                                                "Selected = " + nFilesSelected + ", " +
                                                "SelectedBytes = " + nBytesSelected + ", " +
                                                "PreparedBytes = " + nBytesPrepared + ", " +
                                                "TransferredBytes = " + nBytesTransferred + ", " +
                                                "NotStoredBytes = " + nBytesNotTransferred + ", " +
                                                "NotStored = " + nFilesNotTransferred + " " +
                                                "WHERE Extension = '" + (strExt ?? "").Replace("'", "''") + "' And [Status] <> 6";

                                            // Any database type other than Access2K3DB goes
                                            // through the SQL Server path. A non-empty sQuery
                                            // makes either method run this text as it stands,
                                            // without parameters.
                                            if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                                            {
                                                //MDB Scenario
                                                this.Update_BackupAudit_MDB(sQuery);
                                            }
                                            else
                                            {
                                                //SQL Scenario
                                                this.Update_BackupAudit_SQL(sQuery);
                                            }
                                        }
                                        else
                                        {
                                            log.WriteLog("Excp(RCDProcess(BackupProgress.ini)). Err --- non-numeric count value", LOG0, SESSION_LOG, "");
                                        }
                                    }
                                }
                                else
                                {
                                    // Without a progress file, the counts come from the
                                    // BackupAudit row for the server copy's extension. Only the
                                    // first matching row is used, and nothing is written when no
                                    // row matches.
                                    DataTable dt_ExceptionCount = new DataTable();
                                    try
                                    {
                                        string sqExpCount = "SELECT * FROM [BackupAudit] WHERE [Extension]='" + (sSessionExt ?? "").Replace("'", "''") + "'";
                                        dt_ExceptionCount = TeldeLioDAL.get_Data(sqExpCount, "BackupAudit");

                                        if (dt_ExceptionCount != null) { 
                                            if (dt_ExceptionCount.Rows.Count > 0) {
                                                sFilesSelected = dt_ExceptionCount.Rows[0]["Selected"].ToString();
                                                sBytesSelected = dt_ExceptionCount.Rows[0]["SelectedBytes"].ToString();

                                                sFilesPrepared = dt_ExceptionCount.Rows[0]["Prepared"].ToString();
                                                sBytesPrepared = dt_ExceptionCount.Rows[0]["PreparedBytes"].ToString();

                                                sFilesTransferred = dt_ExceptionCount.Rows[0]["Transferred"].ToString();
                                                sBytesTransferred = dt_ExceptionCount.Rows[0]["TransferredBytes"].ToString();

                                                sFilesNotTransferred = dt_ExceptionCount.Rows[0]["NotStored"].ToString();
                                                sBytesNotTransferred = dt_ExceptionCount.Rows[0]["NotStoredBytes"].ToString();

                                                // The column names differ from the ini keys: Skipped
                                                // fills ExcpCount, SkippedBytes fills
                                                // BytesNotPrepared, and Warnings fills WarnCount.
                                                // The compressed-size keys are not set on this path.
                                                sExcpCount = dt_ExceptionCount.Rows[0]["Skipped"].ToString();
                                                sBytesNotPrepared = dt_ExceptionCount.Rows[0]["SkippedBytes"].ToString();
                                                sWarnCount = dt_ExceptionCount.Rows[0]["Warnings"].ToString();

                                                objIni.IniWriteValue("Session", "FilesSelected", sFilesSelected);
                                                objIni.IniWriteValue("Session", "BytesSelected", sBytesSelected);

                                                objIni.IniWriteValue("Session", "FilesTransferred", sFilesTransferred);
                                                objIni.IniWriteValue("Session", "BytesTransferred", sBytesTransferred);

                                                objIni.IniWriteValue("Session", "FilesNotTransferred", sFilesNotTransferred);
                                                objIni.IniWriteValue("Session", "BytesNotTransferred", sBytesNotTransferred);

                                                objIni.IniWriteValue("Session", "FilesPrepared", sFilesPrepared);
                                                objIni.IniWriteValue("Session", "BytesPrepared", sBytesPrepared);

                                                objIni.IniWriteValue("Session", "BytesNotPrepared", sBytesNotPrepared);

                                                objIni.IniWriteValue("Session", "ExcpCount", sExcpCount);
                                                objIni.IniWriteValue("Session", "WarnCount", sWarnCount);
                                            }
                                        }
                                        // Disposal errors are ignored so they cannot reach the
                                        // catch below and be logged as a read failure.
                                        try { dt_ExceptionCount.Dispose(); }
                                        catch (Exception) { }
                                    }
                                    catch (Exception ex)
                                    {
                                        log.WriteLog("Excp(RCDProcess(iniNew)). ex --- " + ex.Message, LOG0, SESSION_LOG, "");
                                    }
                                }

                                // The merged file goes to a server path under the recovered
                                // extension's folder, not to the top-level session file that the
                                // normal upload uses.
                                if (objTransfer.SendSessionInfo(AppendBS(gsClientPath) + "temp.ini", AppendBS(sSessionExt) + "%session$info.ini"))
                                {
                                    // After the upload the connection is closed and reopened, so
                                    // the normal upload below starts on a fresh connection.
                                    objTransfer.DisConnectFTP();
                                    objTransfer.ConnectFTP();

                                    try
                                    {
                                        if (File.Exists(AppendBS(gsClientPath) + "temp.ini"))
                                        {
                                            File.Delete(AppendBS(gsClientPath) + "temp.ini");
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        log.WriteLog("Excp(RCDProcess(SendSessionInfo)). exxx --- " + ex.Message, LOG0, SESSION_LOG, "");
                                    }

                                    // Recovery ends only after a successful upload. Clearing the
                                    // flag lets the normal upload run in this same call. If the
                                    // upload fails, the flag stays set and the recovery branch
                                    // runs again on the next call.
                                    isFailedBackup = false;
                                }
                            }
                        }

                        if (!isFailedBackup)
                        {
                            // This reader is opened on the session ini path, which the download
                            // below overwrites with the server copy. The RcdID read afterwards
                            // therefore comes from that path.
                            INIFile objIni = new INIFile(AppendBS(gsClientPath) + "%session$info.ini");

                            if (objTransfer.SendSessionInfo(AppendBS(gsClientPath) + "%session$info.ini", "%session$info.ini"))
                            {
                                log.WriteLog("RCDProcess() --> SendSessionInfo : true", LOG3, SESSION_LOG, "");
                                // A record id is fetched only while intRCDID is 0. Once a non-zero
                                // id has been stored, later calls upload but do not download.
                                if (intRCDID == 0)
                                {
                                    if (objTransfer.DownloadSessionInfo("%session$info.ini", AppendBS(gsClientPath) + "%session$info.ini"))
                                    {
                                        log.WriteLog("RCDProcess() --> DownloadSessionInfo : true", LOG3, SESSION_LOG, "");
                                        string sCurRCDID = "";

                                        sCurRCDID = objIni.IniReadValue("Session", "RcdID");

                                        if (!string.IsNullOrEmpty(sCurRCDID))
                                        {
                                            // Convert.ToInt32 throws on a non-numeric RcdID. That
                                            // throw reaches the outer catch, which logs it and
                                            // restarts the timer. The audit update below is then
                                            // skipped for this call.
                                            intRCDID = Convert.ToInt32(sCurRCDID);
                                            // The same id is copied into the login id, the
                                            // HostRcdID value written to BackupAudit, and back
                                            // into the ini.
                                            this.sLoginRcdID = sCurRCDID;
                                            this.BA_HostRcdID = intRCDID;
                                            log.WriteLog("RCDProcess() --> intRCDID : " + intRCDID.ToString(), LOG3, SESSION_LOG, "");
                                            objIni.IniWriteValue("Session", "RcdID", intRCDID.ToString());
                                        }
                                    }
                                }
                            }

                            // The session ini counts are refreshed from the in-memory counters and
                            // the BackupAudit row is updated. The empty query makes the update
                            // methods build their standard statement. This runs even when the
                            // upload above failed.
                            this.Update_BackupAudit_Ini();
        
                            if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                            {
                                //MDB Scenario
                                this.Update_BackupAudit_MDB("");
                            }
                            else
                            {
                                //SQL Scenario
                                this.Update_BackupAudit_SQL("");
                            }
                        }
                    }
                    else
                    {
                        log.WriteLog("RCDProcess() --> ConnectFTP : false", LOG3, SESSION_LOG, "");
                    }
                }

                // The timer is switched back on after the server phase, whether or not it ran.
                tmr_Progress.Enabled = true;

                try
                {
                    // The SQL log is shrunk only after the scan is complete and only for
                    // non-Access databases. Its own catch keeps a failure here from being reported
                    // as a general RCDProcess error.
                    if (IsScanCompleted)
                    {
                        if (DBConn.DB_Type != (int)DBTypes.Access2K3DB)
                        {
                            ShrinkLog(DBConn.DB_Server, DBConn.DB_Name_SQL, DBConn.DB_User, DBConn.DB_Pass);
                        }
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(RCDProcess()). Err1 --- " + ex.Message, LOG0, SESSION_LOG, "");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(RCDProcess()). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                tmr_Progress.Enabled = true;
            }
        }

        /// <summary>
        /// Writes the audit row for the current extension and set to the Access database, either
        /// with the caller's query or with an UPDATE built from the BA_ fields. Failures to open,
        /// prepare or execute are logged, and the caller is not told.
        /// </summary>
        private void Update_BackupAudit_MDB(string sQuery)
        {
            log.WriteLog("Calling Update_BackupAudit_MDB()...", LOG3, SESSION_LOG, "");

            try
            {
                // Resuming the last backup sets the shared IsScanCompleted flag to true as a side
                // effect. Other code reading that flag sees the change, including the log-shrink
                // check in RCDProcess.
                if (IsResumeLast)
                {
                    this.IsScanCompleted = true;
                }

                // The status is derived in order of precedence: transfer complete gives 6,
                // otherwise scan complete gives 4, otherwise 1. For example, a resumed backup
                // whose transfer is unfinished gets 4.
                if (this.isTransCompleted)
                {
                    this.BA_Status = 6;
                }
                else if (this.IsScanCompleted)
                {
                    this.BA_Status = 4;
                }
                else
                {
                    this.BA_Status = 1;
                }

                using (System.Data.OleDb.OleDbConnection conn = new System.Data.OleDb.OleDbConnection(DBConn.ConnectionString))
                {
                    string strSQL = "";

                    // A caller-supplied query replaces the built statement entirely. The status
                    // just derived is then stored in BA_Status but not written by this call.
                    if (sQuery != "")
                    {
                        strSQL = sQuery;
                    }
                    else
                    {
                        // Plugins is written only when BA_Plugins has text. With an empty value
                        // the column keeps its stored content.
                        if (string.IsNullOrEmpty(this.BA_Plugins))
                        {
                            // Numeric fields are concatenated as text, and BA_Permanent goes in as
                            // the bool's own text. The extension is the only parameter in this
                            // form. The Status <> 6 filter keeps a completed row from being
                            // changed.
                            strSQL = "UPDATE [BackupAudit] SET [Status]  = " + this.BA_Status +
                                    ", Transferred = " + this.BA_Transferred +
                                    ", Skipped = " + this.BA_Skipped +
                                    ", Prepared = " + this.BA_Prepared +
                                    ", Warnings = " + this.BA_Warnings +
                                    ", NotStored = " + this.BA_NotStored +
                                    ", Permanent = " + this.BA_Permanent +
                                    ", Selected = " + this.BA_Selected +
                                    ", SelectedBytes = " + this.BA_SelectedBytes +
                                    ", PreparedBytes = " + this.BA_PreparedBytes +
                                    ", TransferredBytes = " + this.BA_TransferredBytes +
                                    ", SkippedBytes = " + this.BA_SkippedBytes +
                                    ", NotStoredBytes = " + this.BA_NotStoredBytes +
                                    ", HostRcdID = " + this.BA_HostRcdID +
                                    ", ExchBackupType = " + BA_ExchBackupType +
                                    " WHERE Extension = ?" +
                                    " And [SetNameID] = " + BackupSet_Info.SetNameID + " And [Status]  <> 6";
                        }
                        else
                        {
                            strSQL = "UPDATE [BackupAudit] SET [Status]  = " + this.BA_Status +
                                    ", Transferred = " + this.BA_Transferred +
                                    ", Skipped = " + this.BA_Skipped +
                                    ", Prepared = " + this.BA_Prepared +
                                    ", Warnings = " + this.BA_Warnings +
                                    ", NotStored = " + this.BA_NotStored +
                                    ", Permanent = " + this.BA_Permanent +
                                    ", Selected = " + this.BA_Selected +
                                    ", SelectedBytes = " + this.BA_SelectedBytes +
                                    ", PreparedBytes = " + this.BA_PreparedBytes +
                                    ", TransferredBytes = " + this.BA_TransferredBytes +
                                    ", SkippedBytes = " + this.BA_SkippedBytes +
                                    ", NotStoredBytes = " + this.BA_NotStoredBytes +
                                    ", HostRcdID = " + this.BA_HostRcdID +
                                    ", Plugins = ?" +
                                    ", ExchBackupType = " + BA_ExchBackupType +
                                    " WHERE Extension = ?" +
                                    " And [SetNameID] = " + BackupSet_Info.SetNameID + " And [Status]  <> 6";
                        }
                    }

                    conn.Open();

                    try
                    {
                        // OleDb binds "?" markers by position, so Plugins must be added before
                        // Extension to match their order in the statement.
                        using (System.Data.OleDb.OleDbCommand cmd = new System.Data.OleDb.OleDbCommand(strSQL, conn))
                        {
                            // Parameters are added only for the built statement. A caller query
                            // has no markers and runs as given.
                            if (sQuery == "")
                            {
                                if (!string.IsNullOrEmpty(this.BA_Plugins))
                                {
                                    cmd.Parameters.AddWithValue("?", this.BA_Plugins);
                                }
                                // A null extension is bound as an empty string, so the update
                                // targets rows with an empty Extension rather than failing on a
                                // null parameter.
                                cmd.Parameters.AddWithValue("?", BackupSet_Info.Next_Extension ?? "");
                            }

                            try
                            {
                                cmd.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Excp(Update_BackupAudit_MDB(ExecuteNonQuery)). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        log.WriteLog("Excp(Update_BackupAudit_MDB(command)). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                    }
                    finally
                    {
                        conn.Close();
                        conn.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Update_BackupAudit_MDB()). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
            }
        }

        /// <summary>
        /// The SQL Server counterpart of the Access update: the same status rule, the same columns
        /// and the same filters. It uses named parameters and writes the Permanent flag as a bit
        /// literal. Failures are logged and swallowed.
        /// </summary>
        private void Update_BackupAudit_SQL(string sQuery)
        {
            log.WriteLog("Calling Update_BackupAudit_SQL()...", LOG3, SESSION_LOG, "T");

            try
            {
                // As in the Access method, resuming sets the shared IsScanCompleted flag before
                // the status is derived.
                if (IsResumeLast)
                {
                    this.IsScanCompleted = true;
                }
                if (this.isTransCompleted)
                {
                    this.BA_Status = 6;
                }
                else if (this.IsScanCompleted)
                {
                    this.BA_Status = 4;
                }
                else
                {
                    this.BA_Status = 1;
                }

                // T-SQL has no True or False literals, so the bool is written as 1 or 0. The
                // Access statement keeps the bool's own text.
                string BA_PERMANENT = "";
                if (this.BA_Permanent)
                {
                    BA_PERMANENT = "1";
                }
                else
                {
                    BA_PERMANENT = "0";
                }

                using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(DBConn.ConnectionString))
                {
                    string strSQL = "";

                    if (sQuery != "")
                    {
                        strSQL = sQuery;
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(this.BA_Plugins))
                        {
                            // Plugins is included only when it has text, as in the Access
                            // statement, so an empty value leaves the stored value unchanged.
                            strSQL = "UPDATE [BackupAudit] SET [Status]  = " + this.BA_Status +
                                    ", Transferred = " + this.BA_Transferred +
                                    ", Skipped = " + this.BA_Skipped +
                                    ", Prepared = " + this.BA_Prepared +
                                    ", Warnings = " + this.BA_Warnings +
                                    ", NotStored = " + this.BA_NotStored +
                                    ", Permanent = " + BA_PERMANENT +
                                    ", Selected = " + this.BA_Selected +
                                    ", SelectedBytes = " + this.BA_SelectedBytes +
                                    ", PreparedBytes = " + this.BA_PreparedBytes +
                                    ", TransferredBytes = " + this.BA_TransferredBytes +
                                    ", SkippedBytes = " + this.BA_SkippedBytes +
                                    ", NotStoredBytes = " + this.BA_NotStoredBytes +
                                    ", HostRcdID = " + this.BA_HostRcdID +
                                    ", ExchBackupType = " + BA_ExchBackupType +
                                    " WHERE Extension = @Extension" +
                                    " And [SetNameID] = " + BackupSet_Info.SetNameID + " And [Status]  <> 6";
                        }
                        else
                        {
                            strSQL = "UPDATE [BackupAudit] SET [Status]  = " + this.BA_Status +
                                    ", Transferred = " + this.BA_Transferred +
                                    ", Skipped = " + this.BA_Skipped +
                                    ", Prepared = " + this.BA_Prepared +
                                    ", Warnings = " + this.BA_Warnings +
                                    ", NotStored = " + this.BA_NotStored +
                                    ", Permanent = " + BA_PERMANENT +
                                    ", Selected = " + this.BA_Selected +
                                    ", SelectedBytes = " + this.BA_SelectedBytes +
                                    ", PreparedBytes = " + this.BA_PreparedBytes +
                                    ", TransferredBytes = " + this.BA_TransferredBytes +
                                    ", SkippedBytes = " + this.BA_SkippedBytes +
                                    ", NotStoredBytes = " + this.BA_NotStoredBytes +
                                    ", HostRcdID = " + this.BA_HostRcdID +
                                    ", Plugins = @Plugins" +
                                    ", ExchBackupType = " + BA_ExchBackupType +
                                    " WHERE Extension = @Extension" +
                                    " And [SetNameID] = " + BackupSet_Info.SetNameID + " And [Status]  <> 6";
                        }
                    }

                    conn.Open();

                    try
                    {
                        using (System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand(strSQL, conn))
                        {
                            if (sQuery == "")
                            {
                                // Named parameters bind by name, so the order in which Plugins and
                                // Extension are added does not matter here.
                                if (!string.IsNullOrEmpty(this.BA_Plugins))
                                {
                                    cmd.Parameters.AddWithValue("@Plugins", this.BA_Plugins);
                                }
                                // A null extension is bound as an empty string, as in the Access
                                // method.
                                cmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension ?? "");
                            }

                            try
                            {
                                cmd.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Excp(Update_BackupAudit_SQL(ExecuteNonQuery)). Err. : " + ex.Message, LOG0, SESSION_LOG, "");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        log.WriteLog("Excp(Update_BackupAudit_SQL(command)). Err. : " + ex.Message, LOG0, SESSION_LOG, "");
                    }
                    finally
                    {
                        conn.Close();
                        conn.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Update_BackupAudit_SQL()). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
            }
        }

        /// <summary>
        /// Overwrites the count and completion keys in the local session ini with the form's
        /// current counters. It is called when the file is first created and again before each
        /// audit update in RCDProcess. If a counter source such as objPrepSet is null, the throw is
        /// logged and only the keys written before it stay updated.
        /// </summary>
        private void Update_BackupAudit_Ini()
        {
            log.WriteLog("Calling Update_BackupAudit_Ini()...", LOG3, SESSION_LOG, "");

            try
            {
                INIFile objIni = new INIFile(AppendBS(gsClientPath) + "%session$info.ini");
                objIni.IniWriteValue("Session", "FilesSelected", Counter.Files_Inserted.ToString());
                objIni.IniWriteValue("Session", "BytesSelected", Counter.Bytes_Inserted.ToString());

                objIni.IniWriteValue("Session", "FilesTransferred", this.intTotalFilesTransferred.ToString());
                objIni.IniWriteValue("Session", "BytesTransferred", this.lngTraTotOrigSize.ToString());

                objIni.IniWriteValue("Session", "FilesNotTransferred", this.intErrorCount.ToString());
                objIni.IniWriteValue("Session", "BytesNotTransferred", this.lngTraErrOrigSize.ToString());

                objIni.IniWriteValue("Session", "FilesPrepared", this.objPrepSet.FilesPrepared.ToString());
                objIni.IniWriteValue("Session", "BytesPrepared", this.objPrepSet.BA_BytesPrepared.ToString());

                // BytesNotPrepared is always written empty, and the exception and warning counts
                // are reset to "0" on every call. Counts recovered into temp.ini are not affected.
                objIni.IniWriteValue("Session", "BytesNotPrepared", "");

                // Both compressed-size keys take the same value, lngTraTotPrepSize.
                objIni.IniWriteValue("Session", "CompBytesTransferred", this.lngTraTotPrepSize.ToString());
                objIni.IniWriteValue("Session", "CompBytesPrepared", this.lngTraTotPrepSize.ToString());

                objIni.IniWriteValue("Session", "ExcpCount", "0");
                objIni.IniWriteValue("Session", "WarnCount", "0");

                // The completion flags are written as the bool's text, "True" or "False".
                objIni.IniWriteValue("Session", "ScanCompleted", IsScanCompleted.ToString());
                objIni.IniWriteValue("Session", "PrepCompleted", IsPrepCompleted.ToString());
            }
            catch (Exception ex)
            {
                log.WriteLog("Error in Update_BackupAudit_Ini(). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
            }
        }

        /// <summary>
        /// Writes a progress snapshot to BackupProgress.ini: the set's identity, the extension
        /// without "/", the given record id, the current counters and the backup location.
        /// RCDProcess reads this file during recovery and uses it only when its Ext equals the
        /// server copy's extension. A null sRCDID or extension throws, and the catch logs it,
        /// leaving the keys written before the throw.
        /// </summary>
        private void AppendFileSizetoIni(string sRCDID)
        {
            log.WriteLog("Calling AppendFileSizetoIni()...", LOG3, SESSION_LOG, "");

            try
            {
                INIFile objIni = new INIFile(AppendBS(gsClientPath) + "BackupProgress.ini"); 

                objIni.IniWriteValue("Session", "SetID", BackupSet_Info.SetNameID.ToString());
                objIni.IniWriteValue("Session", "SetName", BackupSet_Info.BackupSetName.ToString());
                objIni.IniWriteValue("Session", "Ext", BackupSet_Info.Next_Extension.Replace("/", ""));
                objIni.IniWriteValue("Session", "RcdID", sRCDID.ToString());

                objIni.IniWriteValue("Session", "FilesSelected", Counter.Files_Inserted.ToString());
                objIni.IniWriteValue("Session", "BytesSelected", Counter.Bytes_Inserted.ToString());

                objIni.IniWriteValue("Session", "FilesTransferred", this.intTotalFilesTransferred.ToString());
                objIni.IniWriteValue("Session", "BytesTransferred", this.lngTraTotOrigSize.ToString());

                objIni.IniWriteValue("Session", "FilesNotTransferred", this.intErrorCount.ToString());
                objIni.IniWriteValue("Session", "BytesNotTransferred", this.lngTraErrOrigSize.ToString());

                objIni.IniWriteValue("Session", "FilesPrepared", this.objPrepSet.FilesPrepared.ToString());
                objIni.IniWriteValue("Session", "BytesPrepared", this.objPrepSet.BA_BytesPrepared.ToString());

                objIni.IniWriteValue("Session", "BytesNotPrepared", "");

                objIni.IniWriteValue("Session", "CompBytesTransferred", this.lngTraTotPrepSize.ToString());
                objIni.IniWriteValue("Session", "CompBytesPrepared", this.lngTraTotPrepSize.ToString());

                objIni.IniWriteValue("Session", "BLocation", Sch_Prop.BackupLocation.ToString());

                // As in the session ini, the exception and warning counts are written as "0" and
                // BytesNotPrepared as empty. During recovery these values are copied into temp.ini
                // unchecked.
                objIni.IniWriteValue("Session", "ExcpCount", "0");
                objIni.IniWriteValue("Session", "WarnCount", "0");
            }
            catch (Exception ex)
            {
                log.WriteLog("Error in AppendFileSizetoIni(). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
            }
        }

        /// <summary>
        /// Returns the value as an invariant-culture number string, or null when it does not parse.
        /// NumberStyles.Float accepts surrounding spaces, a sign, a decimal point and an exponent,
        /// but not thousands separators. For example, " 42 " gives "42", "-3.5" gives "-3.5", while
        /// "1,234", "", "abc" and null all give null.
        /// </summary>
        private static string ToSqlNumber(string sValue)
        {
            decimal dValue;
            if (decimal.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, out dValue))
            {
                return dValue.ToString(CultureInfo.InvariantCulture);
            }
            return null;
        }

        /// <summary>
        /// Marks the current extension's audit row in the Access database as status 4 without
        /// touching counts or BA_Status. Rows already at 6 are left alone. Open failures reach the
        /// outer catch, and command failures are logged inside it.
        /// </summary>
        private void Scan_Update_BackupAudit_MDB()
        {
            log.WriteLog("Calling Scan_Update_BackupAudit_MDB()...", LOG3, SESSION_LOG, "T");

            try
            {
                using (System.Data.OleDb.OleDbConnection conn = new System.Data.OleDb.OleDbConnection(DBConn.ConnectionString))
                {
                    string strSQL = "";

                    strSQL = "UPDATE [BackupAudit] SET [Status] = 4 WHERE Extension = ?" +
                            " And [SetNameID] = " + BackupSet_Info.SetNameID + " And [Status]  <> 6";

                    conn.Open();

                    try
                    {
                        using (System.Data.OleDb.OleDbCommand cmd = new System.Data.OleDb.OleDbCommand(strSQL, conn))
                        {
                            // The extension is the only positional parameter. A null extension is
                            // bound as an empty string, as in the other update methods.
                            cmd.Parameters.AddWithValue("?", BackupSet_Info.Next_Extension ?? "");

                            try
                            {
                                cmd.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Error in Scan_Update_BackupAudit_MDB(). Err. : " + ex.Message, LOG0, SESSION_LOG, "");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        log.WriteLog("Excp(Scan_Update_BackupAudit_MDB(command)). Err. : " + ex.Message, LOG0, SESSION_LOG, "");
                    }
                    finally
                    {
                        conn.Close();
                        conn.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error in Scan_Update_BackupAudit_MDB(). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
            }
        }
    }
}
