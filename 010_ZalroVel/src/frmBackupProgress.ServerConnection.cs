/*
 * Sets up the form's shared transfer object, objTransfer, and opens a connection to the backup
 * server through it. Each method creates objTransfer when it is null and fetches the server
 * details table into objFTPDetails only when that field is still null, so later calls reuse the
 * first fetch. The first row's decrypted URL, login, password and authentication, plus its raw
 * port, are copied onto objTransfer, and the connect methods then add path, database, throttle and
 * backup-mode settings before connecting. IsDirExist makes the remote folder named by
 * Next_Extension get created once per form. tmr_Progress is switched off just before each
 * connection attempt and on again after it, and the two bool methods also switch tmrTransfer off
 * on entry.
 */
using System;
using System.Linq;
using System.ServiceProcess;                                //For <ServiceController>
using System.Threading;                                     //For <Thread>
using System.Windows.Forms;
using System.IO;
using System.Net.NetworkInformation;
using Microsoft.Win32;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        /// <summary>
        /// Connects with ConnectFTP and returns nothing, so callers cannot see the outcome. Any
        /// exception is only logged. It never touches tmrTransfer, and it continues even when no
        /// server details row exists, keeping whatever URL and credentials objTransfer already
        /// held.
        /// </summary>
        private void ConnectFTPforBatch()
        {
            log.WriteLog("Calling ConnectFTPforBatch()...", LOG3, SESSION_LOG, "T");
            try
            {
                // The product name from RKey is trimmed and shown in both the tool strip and the
                // progress label.
                UpdateToolStripStatus("Connecting to " + RKey.ProductName.ToString().Trim() + " Server...");
                lblProgress.Text = "Connecting to " + RKey.ProductName.ToString().Trim() + " Server...";

                // objTransfer is shared across calls, so its settings from an earlier call persist
                // unless overwritten below.
                if (objTransfer == null)
                {
                    log.WriteLog("objTransfer : null", LOG0, SESSION_LOG, "");
                    objTransfer = new VelreVel.TransferLibrary();

                }

                // Every slash is stripped, so a Next_Extension of "/ab/c" becomes the SubFolder
                // "abc"; a null Next_Extension leaves SubFolder as it was.
                if (BackupSet_Info.Next_Extension != null)
                    objTransfer.SubFolder = BackupSet_Info.Next_Extension.Replace("/", "");

                objTransfer.CatalogTemp = false;
                objTransfer.MDBPath = AppendBS(gsClientPath);
                objTransfer.MDBName = "backup.mdb";
                objTransfer.DBType = DBConn.DB_Type;

                //2018-07-24 - Added to remove duplicate calls on get ftp details
                if (objFTPDetails == null)
                    objFTPDetails = objTransfer.GetFTPDetails();

                // Only row 0 is read. The URL, login, password and authentication columns go
                // through DecryptString, while FTPPort and TempPath are used as stored. gsTemPath
                // gets "Cache\\" appended after AppendBS.
                if (objFTPDetails != null && objFTPDetails.Rows.Count > 0)
                {
                    //FTP Details
                    objTransfer.serverURL = objTransfer.DecryptString(objFTPDetails.Rows[0]["ServerURL"].ToString());
                    objTransfer.ServerPort = objFTPDetails.Rows[0]["FTPPort"].ToString();
                    objTransfer.Username = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPLogin"].ToString());
                    objTransfer.Password = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPPassword"].ToString());
                    objTransfer.AccountGroup = objTransfer.DecryptString(objFTPDetails.Rows[0]["Authentication"].ToString());
                    gsTemPath = AppendBS(objFTPDetails.Rows[0]["TempPath"].ToString()) + "Cache\\";
                }

                // A gsLevel that Convert.ToInt32 rejects throws here, skips the connection, and
                // ends in the catch below.
                objTransfer.LogLevel = Convert.ToInt32(gsLevel);
                // Both transfer temp paths come from Preferences.TempPath, not from the server
                // row's TempPath that fed gsTemPath.
                objTransfer.TempPathLocation = AppendBS(Preferences.TempPath) + "Cache\\";
                objTransfer.SR_TemPath = AppendBS(Preferences.TempPath) + "Cache\\";

                //Added On 13-Feb-09 for SQL DBase
                if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                {
                    objTransfer.SQLServerName = gsSQLServerName;
                    objTransfer.SQLDBName = gsSQLDBName;
                    objTransfer.SQLUserName = gsSQLUserName;
                    objTransfer.SQLPassword = gsSQLPassword;
                }

                // As with gsLevel, a non-numeric sTimeout aborts the whole method through the
                // outer catch.
                objTransfer.Timeout = Convert.ToInt32(sTimeout);
                // The inner try keeps a bad sThrottle from aborting the connection. "100" gives a
                // throttle of 800, while "abc" makes Convert.ToInt32 throw and the fixed fallback
                // value is used instead.
                try
                {
                    if (Convert.ToInt32(sThrottle) * 8 > int.MaxValue)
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

                // Passive mode is copied here and in ConnectServerFTP, but ConnectServerFTP_Old
                // leaves it unset.
                objTransfer.bUsePassive = UsePassive;

                //Added On 29-Oct-10 To Have DBConn.ConnectionString(For Transfer Log (sConnString_MySQLDB))
                sConnString_AccessDB = DBConn.ConnectionString;
                // The same DBConn connection string is stored in both the Access and SQL fields,
                // whatever the database type.
                sConnString_SQLDB = DBConn.ConnectionString;
                objTransfer.ST_LoginRcdID = sLoginRcdID;
                objTransfer.ST_AltSerialNo = sAltSerialNo;
                objTransfer.ST_LOGFolder = RKey.LOGFolder;
                objTransfer.FTPFileRetry = intFTPFileRetry;
                objTransfer.ST_EnableTrace = bTraceLog;
                objTransfer.bOverrideTransfer = bOverrideTransfer;
                objTransfer.FTPFileRetryAfter = intFTPFileRetryTimeout;
                objTransfer.ST_IntegrityMaxRetry = intIntegrityMaxRetry;

                // ST_FileExt is the text "1" when bNewExt is set and an empty string otherwise.
                if (bNewExt == true)
                    objTransfer.ST_FileExt = "1";
                else
                    objTransfer.ST_FileExt = "";

                objTransfer.ST_BITBACKUP_TEMPPATH = BITBACKUP_TEMPPATH;

                // BackupLogPath is only overwritten when LogWriter has a path, so an empty one
                // keeps the previous value.
                if (!string.IsNullOrEmpty(LogWriter.BACKUP_LOG_PATH))
                    objTransfer.BackupLogPath = LogWriter.BACKUP_LOG_PATH;

                //Added On 24-Oct-12 for client upgrade
                objTransfer.ST_ProductName = RKey.ProductName.ToString().Trim();
                objTransfer.ST_OverrideNGTransfer = DBConn.OverrideNGTransfer;
                objTransfer.bTransferwithOldClient = DBConn.IsTransferwithOldClient;
                objTransfer.ST_LogSize = RKey.LOG_SIZE;

                // Only text equal to "true" after lower-casing and trimming, such as " TRUE",
                // turns the override on. Null, empty or any other text turns it off.
                if (string.IsNullOrEmpty(sOverrideHS))
                    objTransfer.bOverrideHS = false;
                else if (sOverrideHS.ToLower().Trim() == "true")
                    objTransfer.bOverrideHS = true;
                else
                    objTransfer.bOverrideHS = false;


                // Bit backup mode is on only for the BitBackup backup type and is cleared for
                // every other type.
                if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                {
                    objTransfer.ST_BitBackup = true;
                }
                else
                {
                    objTransfer.ST_BitBackup = false;
                }

                // The archive-bit flag follows the Intellisense file selection and is cleared for
                // any other selection.
                if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.Intellisense)
                {
                    objTransfer.ST_ArchieveBit = true;
                }
                else
                {
                    objTransfer.ST_ArchieveBit = false;
                }
                objTransfer.ST_PatchMode = Sch_Prop.PatchMode;

                //Added On for Batch
                tmr_Progress.Enabled = false;

                //Start Connection with FTP server
                if (objTransfer.ConnectFTP() && (!IsDirExist && !string.IsNullOrEmpty(BackupSet_Info.Next_Extension)))
                {
                    // ConnectFTP is always called first, and the folder is made only when it
                    // succeeds, IsDirExist is still false and Next_Extension is non-empty.
                    // IsDirExist is set only when DoMakeDirectory succeeds, so a failed attempt is
                    // repeated on the next call.
                    if (objTransfer.DoMakeDirectory(BackupSet_Info.Next_Extension))
                    {
                        IsDirExist = true;
                    }
                }

                // tmr_Progress is turned back on whether or not the connection or folder creation
                // worked.
                tmr_Progress.Enabled = true;

            }
            catch (Exception ex)
            {
                // tmr_Progress is re-enabled here too, so an exception never leaves progress
                // updates stopped.
                log.WriteLog("Error in ConnectFTPforBatch(). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                tmr_Progress.Enabled = true;
            }
        }

        /// <summary>
        /// Returns true when ConnectHSFTP succeeds. It returns false when no server details row
        /// exists, when the connection fails, or when an exception is thrown. It copies fewer
        /// settings than the other connect methods, with no passive mode, retry, log folder or
        /// trace options. After it makes the remote folder, it runs RCDProcess.
        /// </summary>
        private bool ConnectServerFTP_Old()
        {
            log.WriteLog("Calling ConnectServerFTP()...", LOG0, SESSION_LOG, "");

            // tmrTransfer stays off while connecting. The early return for missing details exits
            // with it still off.
            tmrTransfer.Enabled = false;
            try
            {
                UpdateToolStripStatus("Connecting to " + RKey.ProductName.ToString().Trim() + " Server...");
                lblProgress.Text = "Connecting to " + RKey.ProductName.ToString().Trim() + " Server...";

                if (objTransfer == null)
                {
                    log.WriteLog("objTransfer : null", LOG0, SESSION_LOG, "");
                    objTransfer = new VelreVel.TransferLibrary();

                }

                if (BackupSet_Info.Next_Extension != null)
                    objTransfer.SubFolder = BackupSet_Info.Next_Extension.Replace("/", "");

                objTransfer.CatalogTemp = false;
                objTransfer.MDBPath = AppendBS(gsClientPath);
                objTransfer.MDBName = "backup.mdb";
                objTransfer.DBType = DBConn.DB_Type;

                //2018-07-24 - Added to remove duplicate calls on get ftp details
                if (objFTPDetails == null)
                    objFTPDetails = objTransfer.GetFTPDetails();

                // Unlike ConnectFTPforBatch, a missing or empty details table stops the method
                // here with false.
                if (objFTPDetails != null && objFTPDetails.Rows.Count > 0)
                {
                    //FTP Details
                    objTransfer.serverURL = objTransfer.DecryptString(objFTPDetails.Rows[0]["ServerURL"].ToString());
                    objTransfer.ServerPort = objFTPDetails.Rows[0]["FTPPort"].ToString();
                    objTransfer.Username = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPLogin"].ToString());
                    objTransfer.Password = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPPassword"].ToString());
                    objTransfer.AccountGroup = objTransfer.DecryptString(objFTPDetails.Rows[0]["Authentication"].ToString());
                    gsTemPath = AppendBS(objFTPDetails.Rows[0]["TempPath"].ToString()) + "Cache\\";
                }
                else
                {
                    return false;
                }


                objTransfer.LogLevel = Convert.ToInt32(gsLevel);

                objTransfer.TempPathLocation = AppendBS(Preferences.TempPath) + "Cache\\";
                objTransfer.SR_TemPath = AppendBS(Preferences.TempPath) + "Cache\\";

                //Added On 13-Feb-09 for SQL DBase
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
                    // Same throttle rule as in ConnectFTPforBatch: the value is times eight, and
                    // parse failures use the fixed fallback.
                    if (Convert.ToInt32(sThrottle) * 8 > int.MaxValue)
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

                //Added On 29-Oct-10 To Have DBConn.ConnectionString(For Transfer Log (sConnString_MySQLDB))
                sConnString_AccessDB = DBConn.ConnectionString;
                sConnString_SQLDB = DBConn.ConnectionString;
                objTransfer.ST_LoginRcdID = sLoginRcdID;
                objTransfer.ST_AltSerialNo = sAltSerialNo;

                // Parsed the same way as elsewhere: only "true", ignoring case and surrounding
                // spaces, enables the override.
                if (string.IsNullOrEmpty(sOverrideHS))
                    objTransfer.bOverrideHS = false;
                else if (sOverrideHS.ToLower().Trim() == "true")
                    objTransfer.bOverrideHS = true;
                else
                    objTransfer.bOverrideHS = false;


                if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                {
                    objTransfer.ST_BitBackup = true;
                }
                else
                {
                    objTransfer.ST_BitBackup = false;
                }

                if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.Intellisense)
                {
                    objTransfer.ST_ArchieveBit = true;
                }
                else
                {
                    objTransfer.ST_ArchieveBit = false;
                }
                objTransfer.ST_PatchMode = Sch_Prop.PatchMode;

                //Added On for Batch
                tmr_Progress.Enabled = false;

                //Start Connection with FTP server
                log.WriteLog("ConnectServerFTP() --> Start()", LOG3, SESSION_LOG, "");
                // This path connects with ConnectHSFTP instead of ConnectFTP, and the folder check
                // runs only after it succeeds.
                if (objTransfer.ConnectHSFTP())
                {
                    if ( (!IsDirExist && !string.IsNullOrEmpty(BackupSet_Info.Next_Extension)))
                    {
                        // RCDProcess runs only on the call that actually creates the folder, not
                        // on later calls where IsDirExist is already true.
                        if (objTransfer.DoMakeDirectory(BackupSet_Info.Next_Extension))
                        {
                            IsDirExist = true;
                            RCDProcess();
                        }
                    }

                    // Both timers resume on success and on failure, and the return value alone
                    // tells the caller which happened.
                    tmr_Progress.Enabled = true;
                    tmrTransfer.Enabled = true;
                    return true;

                }
                else
                {
                    tmr_Progress.Enabled = true;
                    tmrTransfer.Enabled = true;
                    return false;
                }

            }
            catch (Exception ex)
            {
                // The exception message is logged with the ConnectServerFTP name. Both timers are
                // restored, and false is returned.
                log.WriteLog("Error in ConnectServerFTP(). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                //Added On for Batch
                tmr_Progress.Enabled = true;
                tmrTransfer.Enabled = true;
                return false;
            }
        }

        /// <summary>
        /// Builds a list of servers from the stored URL and connects to each entry in turn with
        /// ConnectFTP, stopping at the first success. Returns true only if some entry connected.
        /// Every exit path, including the missing-details return and the catch, switches both
        /// timers back on.
        /// </summary>
        private bool ConnectServerFTP()
        {
            log.WriteLog("Calling ConnectServerFTP()...", LOG2, SESSION_LOG, "T");
            // tmrTransfer is paused for the whole attempt. Each branch below re-enables it before
            // returning.
            tmrTransfer.Enabled = false;
            try
            {
                UpdateToolStripStatus("Connecting to " + RKey.ProductName.ToString().Trim() + " Server...");
                lblProgress.Text = "Connecting to " + RKey.ProductName.ToString().Trim() + " Server...";

                if (objTransfer == null)
                {
                    log.WriteLog("objTransfer : null", LOG0, SESSION_LOG, "");
                    objTransfer = new VelreVel.TransferLibrary();

                }

                if (BackupSet_Info.Next_Extension != null)
                    objTransfer.SubFolder = BackupSet_Info.Next_Extension.Replace("/", "");

                objTransfer.CatalogTemp = false;
                objTransfer.MDBPath = AppendBS(gsClientPath);
                objTransfer.MDBName = "backup.mdb";
                objTransfer.DBType = DBConn.DB_Type;

                if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                {
                    objTransfer.SQLServerName = gsSQLServerName;
                    objTransfer.SQLDBName = gsSQLDBName;
                    objTransfer.SQLUserName = gsSQLUserName;
                    objTransfer.SQLPassword = gsSQLPassword;
                }

                //2018-07-24 - Added to remove duplicate calls on get ftp details
                if (objFTPDetails == null)
                    objFTPDetails = objTransfer.GetFTPDetails();

                // These locals hold the decrypted URL and raw port. They are used to build the
                // candidate list and to supply a default port for entries without one.
                string sServerURL = string.Empty;
                string sServerPort = string.Empty;

                if (objFTPDetails != null && objFTPDetails.Rows.Count > 0)
                {
                    log.WriteLog("ConnectServerFTP() -- objFTPDetails.Rows.Count : " + objFTPDetails.Rows.Count, LOG3, SESSION_LOG, "T");

                    objTransfer.serverURL = objTransfer.DecryptString(objFTPDetails.Rows[0]["ServerURL"].ToString());
                    sServerURL = objTransfer.DecryptString(objFTPDetails.Rows[0]["ServerURL"].ToString());

                    objTransfer.ServerPort = objFTPDetails.Rows[0]["FTPPort"].ToString();
                    sServerPort = objFTPDetails.Rows[0]["FTPPort"].ToString();

                    objTransfer.Username = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPLogin"].ToString());
                    objTransfer.Password = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPPassword"].ToString());
                    objTransfer.AccountGroup = objTransfer.DecryptString(objFTPDetails.Rows[0]["Authentication"].ToString());
                    gsTemPath = AppendBS(objFTPDetails.Rows[0]["TempPath"].ToString()) + "Cache\\";

                }
                else
                {
                    // With no details row there is nothing to try, so both timers are restored and
                    // false is returned at once.
                    log.WriteLog("ConnectServerFTP() -- objFTPDetails.Rows.Count : 0", LOG3, SESSION_LOG, "T");
                    tmr_Progress.Enabled = true;
                    tmrTransfer.Enabled = true;
                    return false;
                }

                // A non-numeric gsLevel or sTimeout throws and goes to the catch, which returns
                // false.
                objTransfer.LogLevel = Convert.ToInt32(gsLevel);

                objTransfer.TempPathLocation = AppendBS(Preferences.TempPath) + "Cache\\"; //For TMP Files like Real Time and FL
                objTransfer.SR_TemPath = AppendBS(Preferences.TempPath) + "Cache\\"; //For _SrvRsp and _TmpRsp... 

                objTransfer.Timeout = Convert.ToInt32(sTimeout);
                // A throttle string of "100" becomes 800. Text Convert.ToInt32 cannot parse falls
                // back to the fixed value in the catch.
                try
                {
                    if (Convert.ToInt32(sThrottle) * 8 > int.MaxValue)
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

                //Added On 29-Oct-10 To Have DBConn.ConnectionString(For Transfer Log (sConnString_MySQLDB))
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

                if (bNewExt == true)
                    objTransfer.ST_FileExt = "1";
                else
                    objTransfer.ST_FileExt = "";

                objTransfer.ST_BITBACKUP_TEMPPATH = BITBACKUP_TEMPPATH;

                if (!string.IsNullOrEmpty(LogWriter.BACKUP_LOG_PATH))
                    objTransfer.BackupLogPath = LogWriter.BACKUP_LOG_PATH;

                //Added On 24-Oct-12 for client upgrade
                objTransfer.ST_ProductName = RKey.ProductName.ToString().Trim();
                objTransfer.ST_OverrideNGTransfer = DBConn.OverrideNGTransfer;
                objTransfer.bTransferwithOldClient = DBConn.IsTransferwithOldClient;
                objTransfer.ST_LogSize = RKey.LOG_SIZE;

                //Added On 22-June-15 for Product redirection
                objTransfer.strNpLog = strNpLog;
                objTransfer.Version = RKey.SVERSION; //Added on 21-08-18 for VLTransfer sending RBS

                // Same parse as elsewhere. The result decides below whether the fixed fallback
                // hosts are added to the list.
                if (string.IsNullOrEmpty(sOverrideHS))
                    objTransfer.bOverrideHS = false;
                else if (sOverrideHS.ToLower().Trim() == "true")
                    objTransfer.bOverrideHS = true;
                else
                    objTransfer.bOverrideHS = false;

                log.WriteLog("ConnectServerFTP() -- objTransfer.bOverrideHS : " + objTransfer.bOverrideHS, LOG3, SESSION_LOG, "T");

                if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                {
                    objTransfer.ST_BitBackup = true;
                }
                else
                {
                    objTransfer.ST_BitBackup = false;
                }

                if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.Intellisense)
                {
                    objTransfer.ST_ArchieveBit = true;
                }
                else
                {
                    objTransfer.ST_ArchieveBit = false;
                }
                objTransfer.ST_PatchMode = Sch_Prop.PatchMode;

                //Added On for Batch
                tmr_Progress.Enabled = false;

                // isConnected starts false and becomes true only after ConnectFTP succeeds on one
                // of the entries.
                bool isConnected = false;
                string sColon, sHotsite1_Server, sHotsite2_Server, sFinalURL;
                sColon = ";";
                sHotsite1_Server = "hotsite1.storagehost.example:2774";
                sHotsite2_Server = "hotsite2.storagehost.example:2774";
                // sFinalURL is a semicolon, the first fixed host:port, another semicolon, then the
                // second fixed host:port, ready to append to the stored URL.
                sFinalURL = sColon + sHotsite1_Server + sColon + sHotsite2_Server;

                // When bOverrideHS is false, a stored URL "srv:21" becomes
                // "srv:21;<host1>;<host2>", giving three entries to try in order. When it is true,
                // only the stored URL is used.
                if (!objTransfer.bOverrideHS)
                    sServerURL = sServerURL + sFinalURL;

                log.WriteLog("ConnectServerFTP() -- sServerURL : " + sServerURL, LOG3, SESSION_LOG, "T");
                log.WriteLog("ConnectServerFTP() -- sServerPort : " + sServerPort, LOG3, SESSION_LOG, "T");
                // Splitting on ';' yields at least one entry. An empty stored URL with the
                // fallback added yields a first entry of "".
                string[] strServerURL = sServerURL.Split(';');
                if (strServerURL != null && strServerURL.Length > 0)
                {
                    foreach (string strURL in strServerURL)
                    {
                        log.WriteLog("ConnectServerFTP() -- strURL : " + strURL, LOG3, SESSION_LOG, "T");

                        //[16-May-2017] : Logging Colon Separation
                        string[] sHostAndPort = strURL.Split(':');
                        // Both branches break, so only the first pass runs. "srv:21" sets host srv
                        // and port 21, "srv" takes the port from the FTPPort column, and any parts
                        // after a second colon are ignored.
                        for (int i = 0; i < sHostAndPort.Length; i++)
                        {
                            if (sHostAndPort != null && sHostAndPort.Length > 1)
                            {
                                log.WriteLog("ConnectServerFTP() -- sFinalURL.Length : " + sHostAndPort.Length, LOG3, SESSION_LOG, "T");              //[26-02-2018 : Handling NullRef Exp] : Defaulting Debugging Logs
                                log.WriteLog("ConnectServerFTP() -- ServerURL : " + sHostAndPort[0].ToString(), LOG3, SESSION_LOG, "T");             //[26-02-2018 : Handling NullRef Exp] : Defaulting Debugging Logs
                                log.WriteLog("ConnectServerFTP() -- ServerPort : " + sHostAndPort[1].ToString(), LOG3, SESSION_LOG, "T");            //[26-02-2018 : Handling NullRef Exp] : Defaulting Debugging Logs

                                // serverURL and ServerPort are overwritten per entry, so
                                // ConnectFTP always uses the entry currently being tried.
                                objTransfer.serverURL = sHostAndPort[0].ToString();
                                objTransfer.ServerPort = sHostAndPort[1].ToString();
                                break;
                            }
                            else
                            {
                                log.WriteLog("ConnectServerFTP() -- sFinalURL.Length. : " + sHostAndPort.Length, LOG3, SESSION_LOG, "T");
                                log.WriteLog("ConnectServerFTP() -- ServerURL : " + sHostAndPort[0].ToString(), LOG3, SESSION_LOG, "T");
                                log.WriteLog("ConnectServerFTP() -- ServerPort : " + sServerPort, LOG3, SESSION_LOG, "T");

                                //since it all kinds of child may be created with their local installation for testing so using this variable
                                objTransfer.serverURL = sHostAndPort[0].ToString();
                                // An entry with no colon keeps the port from the details row.
                                objTransfer.ServerPort = sServerPort;
                                break;
                            }
                        }

                        // An empty host, as produced by an empty stored URL, is skipped without
                        // calling ConnectFTP, and the loop moves to the next entry.
                        if (sHostAndPort[0].ToString() != "")
                        {
                            //Start Connection with FTP server
                            if (objTransfer.ConnectFTP())
                            {
                                if ((!IsDirExist && !string.IsNullOrEmpty(BackupSet_Info.Next_Extension)))
                                {
                                    // The folder is made only once per form. Because IsDirExist
                                    // gates it, RCDProcess also runs only on the call that creates
                                    // the folder.
                                    if (objTransfer.DoMakeDirectory(BackupSet_Info.Next_Extension))
                                    {
                                        IsDirExist = true;
                                        RCDProcess();
                                    }
                                }

                                // The break ends the search at the first server that connects, so
                                // later entries are never tried.
                                tmr_Progress.Enabled = true;
                                tmrTransfer.Enabled = true;
                                isConnected = true;
                                break;
                            }
                            else
                            {
                                // On failure the loop continues with the next entry, and
                                // isConnected remains false unless a later one succeeds.
                                tmr_Progress.Enabled = true;
                                tmrTransfer.Enabled = true;
                                isConnected = false;
                            }
                        }
                        else
                        {
                            tmr_Progress.Enabled = true;
                            tmrTransfer.Enabled = true;
                            isConnected = false;
                        }
                    }

                }
                else
                {
                    tmr_Progress.Enabled = true;
                    tmrTransfer.Enabled = true;
                    isConnected = false;
                }

                // After the loop, serverURL and ServerPort are reset to the stored row values
                // whichever entry connected, so objTransfer no longer holds the host:port that was
                // tried last.
                objTransfer.serverURL = objTransfer.DecryptString(objFTPDetails.Rows[0]["ServerURL"].ToString());
                objTransfer.ServerPort = objFTPDetails.Rows[0]["FTPPort"].ToString();

                log.WriteLog("ConnectServerFTP() -- objTransfer.serverURL : " + objTransfer.serverURL, LOG3, SESSION_LOG, "T");
                log.WriteLog("ConnectServerFTP() -- objTransfer.ServerPort : " + objTransfer.ServerPort, LOG3, SESSION_LOG, "T");

                // False here means every entry was empty or failed to connect.
                return isConnected;
            }
            catch (Exception ex)
            {
                // An exception anywhere, including bad numeric settings, is logged, both timers
                // are restored, and false is returned.
                log.WriteLog("Excp(ConnectServerFTP()). Ex --- " + ex.Message, LOG0, SESSION_LOG, "");
                tmr_Progress.Enabled = true;
                tmrTransfer.Enabled = true;
                return false;
            }

        }
        
        /// <summary>
        /// Only acts when the session info file exists in the client folder. It loads the server
        /// details, connects with ConnectFTP, writes the set ID, set name, slash-free extension and
        /// backup location into the file, then sends the file. isSendSessionInfo is set only when
        /// the send succeeds.
        /// </summary>
        private void RCDProcess_LoadEvent()
        {
            log.WriteLog("Calling RCDProcess_LoadEvent()...", LOG3, SESSION_LOG, "");
            try
            {
                // Without this file the method only logs and leaves every setting and flag
                // untouched.
                if (File.Exists(AppendBS(gsClientPath) + "%session$info.ini"))
                {
                    if (objTransfer == null)
                    {
                        log.WriteLog("objTransfer : null", LOG0, SESSION_LOG, "");
                        objTransfer = new VelreVel.TransferLibrary();

                    }

                    //2018-07-24 - Added to remove duplicate calls on get ftp details
                    if (objFTPDetails == null)
                        objFTPDetails = objTransfer.GetFTPDetails();

                    // As in the connect methods, row 0 supplies the decrypted URL and credentials.
                    // A missing row leaves objTransfer's earlier values in place.
                    if (objFTPDetails != null && objFTPDetails.Rows.Count > 0)
                    {
                        //FTP Details
                        objTransfer.serverURL = objTransfer.DecryptString(objFTPDetails.Rows[0]["ServerURL"].ToString());
                        objTransfer.ServerPort = objFTPDetails.Rows[0]["FTPPort"].ToString();
                        objTransfer.Username = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPLogin"].ToString());
                        objTransfer.Password = objTransfer.DecryptString(objFTPDetails.Rows[0]["FTPPassword"].ToString());
                        objTransfer.AccountGroup = objTransfer.DecryptString(objFTPDetails.Rows[0]["Authentication"].ToString());
                        gsTemPath = AppendBS(objFTPDetails.Rows[0]["TempPath"].ToString()) + "Cache\\";
                    }
                    // Only the log level is set here. Throttle, timeout and other transfer options
                    // keep whatever an earlier connect call gave objTransfer.
                    objTransfer.LogLevel = Convert.ToInt32(gsLevel);

                    //Added On for Batch
                    tmr_Progress.Enabled = false;

                    //Start Connection with FTP server
                    if (objTransfer.ConnectFTP())
                    {
                        // The four Session values are written before sending, so the uploaded file
                        // carries the current backup set's details.
                        INIFile ini;
                        ini = new INIFile(AppendBS(gsClientPath) + "%session$info.ini");
                        ini.IniWriteValue("Session", "SetID", BackupSet_Info.SetNameID.ToString());
                        ini.IniWriteValue("Session", "SetName", BackupSet_Info.BackupSetName.ToString());
                        ini.IniWriteValue("Session", "Ext", BackupSet_Info.Next_Extension.Replace("/", ""));
                        ini.IniWriteValue("Session", "BLocation", Sch_Prop.BackupLocation.ToString());
                        // The file is sent under its own name. A failed send leaves
                        // isSendSessionInfo unchanged instead of clearing it.
                        if (objTransfer.SendSessionInfo(AppendBS(gsClientPath) + "%session$info.ini", "%session$info.ini"))
                        {
                            isSendSessionInfo = true;
                        }
                    }
                    // tmr_Progress resumes whether the connection or the send worked or not.
                    tmr_Progress.Enabled = true;
                }
                else
                {
                    log.WriteLog("%session$info.ini is not exist in application directory.", LOG0, SESSION_LOG, "");

                }

            }
            catch (Exception ex)
            {
                // Errors from INI writing, connecting or sending end here, and tmr_Progress is
                // still re-enabled.
                log.WriteLog("Error in RCDProcess_LoadEvent(). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                tmr_Progress.Enabled = true;
            }
        }


    }
}
