/*
 * Runs the preparation stage of a backup from timer ticks on the progress form. Each tick reads
 * registry switches and copies schedule, preference and audit settings into a shared
 * ScanLibrary.ScanEngine. When a temporary catalog exists and BatchPrepration succeeds, the tick
 * also starts the engine's preparation thread. The form fields bPrepTmr, IsPrepCompleted,
 * isFBChecked, isPrep_Resume and sTempDBName carry state from one tick to the next. The engine's
 * own PrepTmr flag feeds back into bPrepTmr, so a new batch is set up only after the engine raises
 * it. Beside the timer handlers, a per-file pass counts files for the copy-to-disk folder, and a
 * report routine turns audit-log rows for the current set into an INI file opened in Notepad.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Data;
using System.Security.Cryptography;
using Microsoft.Win32;
using System.Security.Principal;
using System.ServiceProcess;
using Delimon.Win32.IO;
using RBSysLibNet82;

namespace ZalroVel
{
    public partial class frmBackupProgress : System.Windows.Forms.Form
    {
        /// <summary>
        /// Walks the given files once. For each file it makes sure the destination folder for the
        /// next subfolder under the copy-to-disk path exists, adds the file to the run's transfer
        /// totals, logs its path and hands that path to ResetArchieveBit.
        /// </summary>
        private void NoEnc_NoComp(List<Included_Files> lstSource)
        {
            try
            {
                // Modifying a List while a foreach runs over it makes the enumerator throw.
                // Enumerating a copy keeps the loop independent of any change made to lstSource
                // while it runs.
                List<Included_Files> lstTemp = new List<Included_Files>();
                lstTemp.AddRange(lstSource);

                foreach (Included_Files ifile in lstTemp)
                {
                    try
                    {
                        // The folder is checked per file rather than once, so a folder removed
                        // mid-run is created again. If creation throws, the catch below records
                        // the file as failed before either counter has moved.
                        if (!System.IO.Directory.Exists(AppendBS(Sch_Prop.Copy2Disk_Path) + BackupSet_Info.Next_SubFolder ))
                        {
                            System.IO.Directory.CreateDirectory(AppendBS(Sch_Prop.Copy2Disk_Path) + BackupSet_Info.Next_SubFolder);
                        }
                        // Counters advance only after the folder step succeeds. Example: three
                        // files of 100, 200 and 300 bytes raise intTotalFilesTransferred by 3 and
                        // lngTraTotOrigSize by 600.
                        intTotalFilesTransferred++;
                        lngTraTotOrigSize += ifile.FileSize;
                        log.WriteLog("NoEnc_NoComp - FilePath : " + ifile.Filepath.ToString(), LOG0, SESSION_LOG, "");
                        // This is the last step for a file. An exception here still leaves that
                        // file counted, and also sends it to the failure record below.
                        ResetArchieveBit(ifile.Filepath.ToString());
                    }
                    catch (Exception ex)
                    {
                        // A failed file is written to the process stage with an empty completion
                        // time and a status of "0". The _SQL variant is used when DB_Type is SQLDB
                        // and the _OLDB variant otherwise, and the loop then moves on to the next
                        // file.
                        string completionTime = "";
                        log.WriteLog("Error(NoEnc_NoComp) - " + ex.Message, LOG0, SESSION_LOG, "");
                        if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                        {
                            UpdateProcessStage_SQL(completionTime.ToString(), ifile.Filepath.ToString(), BackupSet_Info.Next_Extension.ToString(), "0");
                        }
                        else
                        {
                            UpdateProcessStage_OLDB(completionTime.ToString(), ifile.Filepath.ToString(), BackupSet_Info.Next_Extension.ToString(), "0");
                        }
                    }
                }
            }
            catch (Exception exce)
            {
                // Reached only for failures outside the per-file handler, such as a null lstSource
                // rejected by AddRange. These are logged at LOG3 with the "S" flag rather than at
                // LOG0.
                log.WriteLog("Error(NoEnc_NoComp) - " + exce.Message, LOG3, SESSION_LOG, "S");
            }
        }

        public string BackupTypeDescription(int intType)
        {
            return "";
        }

        /// <summary>
        /// Builds a readable report of the audit entries recorded for the current set and extension
        /// and opens it in Notepad. It falls back to the backup log when there is nothing to show
        /// or anything fails.
        /// </summary>
        public void get_Exception_Info()
        {
            int Count = 0;
            System.Data.DataTable dt_Exceptions = new System.Data.DataTable();

            string Exception_INIFile = "";
            string QueryString = "";

            // The report always lives in the client folder under the fixed name Exceptions.ini.
            Exception_INIFile = AppendBS(gsClientPath) + "Exceptions.ini";
            INIFile ExceptionINI = new INIFile(Exception_INIFile);

            try
            {
                // Removing the previous report first means sections from an earlier run cannot
                // remain beside a shorter new list. For example, Excp5 from a run with five
                // entries cannot survive next to a new list of two.
                if (System.IO.File.Exists(Exception_INIFile))
                {
                    System.IO.File.Delete(Exception_INIFile);
                }
                // Slashes are stripped from the extension and single quotes are doubled before it
                // is embedded in the SQL string literal. SetNameID is concatenated as it stands.
                QueryString = "SELECT [ID], [DateStamp], [Filename], [Exception], [ExcepCode] FROM [BackupAuditLog] WHERE [SetNameID]=" + BackupSet_Info.SetNameID + " AND [Extension]='" + BackupSet_Info.Next_Extension.Replace("/", "").Replace("'", "''") + "'";
                dt_Exceptions = TeldeLioDAL.get_Data(QueryString, "BackupAuditLog");

                if (dt_Exceptions != null)
                {
                    if (dt_Exceptions.Rows.Count > 0)
                    {
                        // Count starts at 0 and is incremented before use, so sections are
                        // numbered from Excp1. Three rows yield Excp1, Excp2 and Excp3, each
                        // holding Filename, Error Code and Message keys taken from the Filename,
                        // ExcepCode and Exception columns.
                        for (int i = 0; i < dt_Exceptions.Rows.Count; i++)
                        {
                            Count += 1;
                            ExceptionINI.IniWriteValue("Excp" + Count, "Filename", dt_Exceptions.Rows[i]["Filename"].ToString());
                            ExceptionINI.IniWriteValue("Excp" + Count, "Error Code", dt_Exceptions.Rows[i]["ExcepCode"].ToString());
                            ExceptionINI.IniWriteValue("Excp" + Count, "Message", dt_Exceptions.Rows[i]["Exception"].ToString());
                        }
                    }
                    // With no matching rows no INI file is written, so the backup log is shown
                    // instead.
                    if (dt_Exceptions.Rows.Count > 0)
                    {
                        System.Diagnostics.Process.Start("notepad.exe",Exception_INIFile);
                    }
                    else
                    {
                        System.Diagnostics.Process.Start("notepad.exe", LogWriter.BACKUP_LOG_PATH);
                    }
               }
                else
                {
                    // A null table from get_Data is treated like an empty result and opens the
                    // backup log.
                    System.Diagnostics.Process.Start("notepad.exe", LogWriter.BACKUP_LOG_PATH);
                }
                // Disposal has its own empty catch, so a null table left by get_Data fails quietly
                // here. Otherwise the outer handler would run and open Notepad a second time.
                try
                {
                    dt_Exceptions.Dispose();
                }
                catch (Exception)
                {

                }
                ExceptionINI = null;
            }
            catch (Exception exce)
            {
                // Any earlier failure, such as a failed query or INI write, still shows the user
                // the backup log before the error is logged.
                System.Diagnostics.Process.Start("notepad.exe", LogWriter.BACKUP_LOG_PATH);
                log.WriteLog("Error(get_Exception_Info) - " + exce.Message, LOG3, SESSION_LOG, "S");
            }
            dt_Exceptions = null;
        }

        /// <summary>
        /// Timer handler that configures the shared ScanEngine and sets up one preparation batch.
        /// It acts only when preparation is not disabled in the registry, bPrepTmr is set and the
        /// engine's TransTmr is false.
        /// </summary>
        private void tmrPrep_Tick_Backup_Before_DBTemp(object sender, EventArgs e)
        {
            try
            {
                log.WriteLog("tmrPrep_Tick() bPrepTmr : " + bPrepTmr.ToString(), LOG3, SESSION_LOG, "P");
                // The value is compared below as the exact string "False", casing included. Any
                // other stored text disables preparation for this tick.
                string bDisPrep = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DisPrep", "False");
                log.WriteLog("tmrPrep_Tick() bDisPrep : " + bDisPrep.ToString(), LOG3, SESSION_LOG, "P");
                // The engine is created on the first tick and reused afterwards, so every setting
                // assigned to it persists across ticks.
                if (objPrepSet == null)
                {
                    objPrepSet = new ScanLibrary.ScanEngine();
                }
                // These settings are refreshed on every tick. A failure, such as Convert.ToInt32
                // throwing on a non-numeric gsLevel, is only logged, and the assignments after it
                // in this block are skipped for this tick.
                try
                {
                    objPrepSet.IsServerTrans = Sch_Prop.bServer;
                    objPrepSet.IsLocalTrans = Sch_Prop.bLocalMirror;
                    objPrepSet.IsCloudTrans = Sch_Prop.bCloudService;
                    objPrepSet.IsC2DTrans = Sch_Prop.bCopy2Disk;
                    objPrepSet.BackupProgressStatus = sBackupProgressStatus;
                    objPrepSet.iLogLevel = Convert.ToInt32(gsLevel);
                    objPrepSet.sNPLog = strNpLog;
                    // BatchCount from the INI threshold is overwritten with 10 or RKey.QueueLimit
                    // once a batch is set up, so the INI value holds only until then.
                    objPrepSet.BatchCount = BackupSetUp_INI_Info.BackupThreshold;
                    objPrepSet.TempSpaces = BackupSetUp_INI_Info.TempSpaceThreshold_Bytes;
                    objPrepSet.IsResumeLast = IsResumeLast;
                }
                catch (Exception exce)
                {
                    log.WriteLog("tmrPrep_Tick() Object Initialization : " + exce.Message, LOG3, SESSION_LOG, "P");
                }

                if (bDisPrep == "False" && bPrepTmr == true)
                {
                    log.WriteLog("tmrPrep_Tick() objPrepSet.TransTmr : " + objPrepSet.TransTmr.ToString(), LOG3, SESSION_LOG, "P");
                    if (objPrepSet.TransTmr == false)
                    {
                        // Cleared before the setup so that the outer catch, which sets it back to
                        // true, re-arms a retry if anything below throws.
                        bPrepTmr = false;
                        objPrepSet.BackupLog = LogWriter.BACKUP_LOG_PATH;
                        objPrepSet.SessionLog = LogWriter.SESSION_LOG_PATH;
                        objPrepSet.LogLevel = RKey.LOG_LEVEL;
                        objPrepSet.Version = RKey.SVERSION;
                        objPrepSet.QueueLimit = RKey.QueueLimit;
                        objPrepSet.StoreNameChars = RKey.StoreNameChars;
                        objPrepSet.SetID = BackupSet_Info.SetNameID;
                        objPrepSet.Extension = BackupSet_Info.Next_Extension;
                        objPrepSet.SecureKey = Preferences.EncryptPW;
                        objPrepSet.EncryptMethod = Preferences.EncryptMethod;
                        objPrepSet.schType = BackupSet_Info.BackupType;
                        objPrepSet.TempPathLocation = Preferences.TempPath;
                        objPrepSet.BitBackupTemp = Preferences.PatchRefPath;
                        objPrepSet.VssTempPath = Preferences.TempPath + @"\VssTemp";
                        if (IsC2D)
                        {
                            objPrepSet.TempPathLocation_C2D = AppendBS(sC2DPath);
                            objPrepSet.TempLocation_C2D = AppendBS(sC2DPath);
                        }
                        else
                        {
                            objPrepSet.TempPathLocation_C2D = "";
                        }

                        // A BackupType of 2 marks the batch as differential, and every other type
                        // clears the flag.
                        if (BackupSet_Info.BackupType == 2)
                        {
                            objPrepSet.IsDifferential = true;
                        }
                        else
                        {
                            objPrepSet.IsDifferential = false;
                        }

                        objPrepSet.UnsecureKey = DBConn.Prep_UKey;
                        objPrepSet.HexKey = DBConn.Prep_HKey;
                        objPrepSet.ThresholdSize = BackupAudit.PatchThreshold;
                        objPrepSet.NumOfPatches = BackupAudit.PatchNumber;
                        objPrepSet.SetFirstBackupOverride = getBackupauditdtls(BackupSet_Info.SetNameID);
                        objPrepSet.FileSelection = BackupAudit.FileSelection;
                        objPrepSet.PrepBatch = intScanSize;
                        objPrepSet.CatalogTemp = bCatalogTemp;
                        // BatchPrepration receives the set ID, the extension and the transaction
                        // database folder. Only when it returns true is the engine pointed at that
                        // folder and at sTempDBName.
                        if (BatchPrepration(BackupSet_Info.SetNameID, BackupSet_Info.Next_Extension, AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder)))
                        {
                            log.WriteLog("tmrPrep_Tick() BatchPreparaton Status : True", LOG3, SESSION_LOG, "P");
                            objPrepSet.DBPath_MDB = AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder);
                            objPrepSet.DBName_MDB = sTempDBName;
                            log.WriteLog("tmrPrep_Tick() BatchPreparaton : objPrepSet.DBPath_MDB = " + objPrepSet.DBPath_MDB.ToString(), LOG3, SESSION_LOG, "P");
                            log.WriteLog("tmrPrep_Tick() BatchPreparaton : objPrepSet.DBName_MDB = " + objPrepSet.DBName_MDB.ToString(), LOG3, SESSION_LOG, "P");
                            log.WriteLog("tmrPrep_Tick() BatchPreparaton : IsResumeLast = " + IsResumeLast.ToString(), LOG3, SESSION_LOG, "P");
                            log.WriteLog("tmrPrep_Tick() BatchPreparaton : tmrTransfer.Enabled = " + tmrTransfer.Enabled.ToString(), LOG3, SESSION_LOG, "P");
                            log.WriteLog("tmrPrep_Tick() BatchPreparaton : tmrTransfer.Interval = " + tmrTransfer.Interval.ToString(), LOG3, SESSION_LOG, "P");
                            // On a resumed run, the first successful batch gets a BatchCount of 10
                            // and sets isPrep_Resume, so later batches use RKey.QueueLimit. A
                            // fresh run uses QueueLimit from the first batch.
                            if (IsResumeLast == true)
                            {
                                if (isPrep_Resume == false)
                                {
                                    objPrepSet.BatchCount = 10;
                                    isPrep_Resume = true;
                                }
                                else
                                {
                                    objPrepSet.BatchCount = RKey.QueueLimit;
                                }
                            }
                            else
                            {
                                objPrepSet.BatchCount = RKey.QueueLimit;
                            }
                            objPrepSet.Active_TransDB_Name = DBConn.Active_TransDB_Name;
                            // The scan state is copied only at batch setup, so the engine sees it
                            // as of this tick.
                            objPrepSet.IsScanCompleted = IsScanCompleted;
                            log.WriteLog("tmrPrep_Tick() BatchPreparaton : objPrepSet.Active_TransDB_Name = " + objPrepSet.Active_TransDB_Name.ToString(), LOG3, SESSION_LOG, "P");
                            log.WriteLog("tmrPrep_Tick() BatchPreparaton : objPrepSet.IsScanCompleted = " + objPrepSet.IsScanCompleted.ToString(), LOG3, SESSION_LOG, "P");
                            log.WriteLog("tmrPrep_Tick() BatchPreparaton : objPrepSet.PreprationStatus = " + objPrepSet.PreprationStatus.ToString(), LOG3, SESSION_LOG, "P");
                            // The thread starts only when the engine reports exactly "Ready". Any
                            // other status skips the start, yet bPrepTmr is still cleared just
                            // after.
                            if (objPrepSet.PreprationStatus == "Ready")
                            {

                                log.WriteLog("tmrPrep_Tick() Invoke StartPreparationThread", LOG3, SESSION_LOG, "P");
                                try 
                                {
                                    objPrepSet.StartPreprationThread();
                                }  
                                catch (Exception exce)
                                { 
                                    log.WriteLog("tmrPrep_Tick() Invoke StartPreparationThread Error : " + exce.InnerException.ToString(), LOG3, SESSION_LOG, "P");
                                }
                            }
                            bPrepTmr = false;
                        }
                        else
                        {
                            // A failed BatchPrepration re-arms both bPrepTmr and the engine's
                            // TransTmr gate, so the next tick repeats the whole setup.
                            log.WriteLog("tmrPrep_Tick() BatchPreparaton Status : False", LOG3, SESSION_LOG, "P");
                            log.WriteLog("tmrPrep_Tick-Check bPrepTmr =True - 5", LOG3, SESSION_LOG, "P");
                            bPrepTmr = true;
                            objPrepSet.TransTmr = false;
                        }
                    }
                }

            }
            catch (Exception)
            {
                // Any unhandled error re-arms bPrepTmr, so the next tick tries again.
                log.WriteLog("tmrPrep_Tick-Check bPrepTmr =True - 6", LOG3, SESSION_LOG, "P");
                bPrepTmr = true;
            }
        }

        /// <summary>
        /// Copies a subset of the engine settings when bPrepTmr is set and the engine has not
        /// started scanning. It neither calls BatchPrepration nor starts a thread, and it uses
        /// fixed log paths and a fixed version string.
        /// </summary>
        private void tmrPrep_Tick_Old(object sender, EventArgs e)
        {
            try
            {
                // A null objPrepSet makes this condition throw. The empty catch swallows that and
                // every other error, so a tick can end with only some settings applied or none at
                // all.
                if(bPrepTmr == true && objPrepSet.IsStartScan ==  false)
                {

                    objPrepSet.BackupLog = @"C:\Program Files (x86)\QuadaVio\testBackup.log";
                    objPrepSet.SessionLog = @"C:\Program Files (x86)\QuadaVio\TestSessionLog.txt";
                    objPrepSet.LogLevel = RKey.LOG_LEVEL;
                    objPrepSet.Version = "11.12.000";
                    objPrepSet.QueueLimit = RKey.QueueLimit;
                    objPrepSet.StoreNameChars = RKey.StoreNameChars;
                    objPrepSet.SetID = BackupSet_Info.SetNameID;
                    objPrepSet.Extension = BackupSet_Info.Next_Extension;
                    objPrepSet.SecureKey = Preferences.EncryptPW;
                    objPrepSet.EncryptMethod = Preferences.EncryptMethod;
                    objPrepSet.schType = BackupSet_Info.BackupType;
                    objPrepSet.TempPathLocation = Preferences.TempPath;
                    objPrepSet.BitBackupTemp = Preferences.PatchRefPath;
                    objPrepSet.VssTempPath = Preferences.TempPath + @"\VssTemp";
                    // Here the copy-to-disk temp paths depend on bMDBC2D rather than on IsC2D.
                    // When it is false, only TempPathLocation_C2D is cleared and TempLocation_C2D
                    // keeps its earlier value.
                    if (bMDBC2D == true)
                    {
                        objPrepSet.TempPathLocation_C2D = AppendBS(sC2DPath);
                        objPrepSet.TempLocation_C2D = AppendBS(sC2DPath);
                    }
                    else
                    {
                        objPrepSet.TempPathLocation_C2D = "";
                    }
                    // Fixed key strings are assigned here rather than the DBConn values.
                    objPrepSet.UnsecureKey = "1";
                    objPrepSet.HexKey = "31";
                    objPrepSet.ThresholdSize = BackupAudit.PatchThreshold;
                    objPrepSet.NumOfPatches = BackupAudit.PatchNumber;
                    objPrepSet.SetFirstBackupOverride = getBackupauditdtls(BackupSet_Info.SetNameID);
                    objPrepSet.FileSelection = BackupAudit.FileSelection;  
                }
                
            }
            catch (Exception )
            {
            }
        }

        /// <summary>
        /// Copies settings to the engine based on its PrepTmr. With PrepTmr false, it also needs
        /// bPrepTmr and no scan started. With PrepTmr true, it needs only that scanning has not
        /// started, and only that second path sets PrepBatch.
        /// </summary>
        private void tmrPrep_Tick_Old1(object sender, EventArgs e)
        {
            try
            {
                // Like the other handlers here, it assumes objPrepSet already exists. A null
                // engine throws on this line and the empty catch ends the tick silently.
                if (objPrepSet.PrepTmr == false)
                {
                    if (bPrepTmr == true && objPrepSet.IsStartScan == false)
                    {

                        objPrepSet.BackupLog = @"C:\Program Files (x86)\QuadaVio\testBackup.log";
                        objPrepSet.SessionLog = @"C:\Program Files (x86)\QuadaVio\TestSessionLog.txt";
                        objPrepSet.LogLevel = RKey.LOG_LEVEL;
                        objPrepSet.Version = "11.12.000";
                        objPrepSet.QueueLimit = RKey.QueueLimit;
                        objPrepSet.StoreNameChars = RKey.StoreNameChars;
                        objPrepSet.SetID = BackupSet_Info.SetNameID;
                        objPrepSet.Extension = BackupSet_Info.Next_Extension;
                        objPrepSet.SecureKey = Preferences.EncryptPW;
                        objPrepSet.EncryptMethod = Preferences.EncryptMethod;
                        objPrepSet.schType = BackupSet_Info.BackupType;
                        objPrepSet.TempPathLocation = Preferences.TempPath;
                        objPrepSet.BitBackupTemp = Preferences.PatchRefPath;
                        objPrepSet.VssTempPath = Preferences.TempPath + @"\VssTemp";
                        if (bMDBC2D == true)
                        {
                            objPrepSet.TempPathLocation_C2D = AppendBS(sC2DPath);
                            objPrepSet.TempLocation_C2D = AppendBS(sC2DPath);
                        }
                        else
                        {
                            objPrepSet.TempPathLocation_C2D = "";
                        }
                        objPrepSet.UnsecureKey = "1";
                        objPrepSet.HexKey = "31";
                        objPrepSet.ThresholdSize = BackupAudit.PatchThreshold;
                        objPrepSet.NumOfPatches = BackupAudit.PatchNumber;
                        objPrepSet.SetFirstBackupOverride = getBackupauditdtls(BackupSet_Info.SetNameID);
                        objPrepSet.FileSelection = BackupAudit.FileSelection;
                        objPrepSet.CatalogTemp = bCatalogTemp;

                    }
                  }
                  else if (objPrepSet.IsStartScan == false)
                    {
                        objPrepSet.BackupLog = @"C:\Program Files (x86)\QuadaVio\testBackup.log";
                        objPrepSet.SessionLog = @"C:\Program Files (x86)\QuadaVio\TestSessionLog.txt";
                        objPrepSet.LogLevel = RKey.LOG_LEVEL;
                        objPrepSet.Version = "11.12.000";
                        objPrepSet.QueueLimit = RKey.QueueLimit;
                        objPrepSet.StoreNameChars = RKey.StoreNameChars;
                        objPrepSet.SetID = BackupSet_Info.SetNameID;
                        objPrepSet.Extension = BackupSet_Info.Next_Extension;
                        objPrepSet.SecureKey = Preferences.EncryptPW;
                        objPrepSet.EncryptMethod = Preferences.EncryptMethod;
                        objPrepSet.schType = BackupSet_Info.BackupType;
                        objPrepSet.TempPathLocation = Preferences.TempPath;
                        objPrepSet.BitBackupTemp = Preferences.PatchRefPath;
                        objPrepSet.VssTempPath = Preferences.TempPath + @"\VssTemp";
                        if (bMDBC2D == true)
                        {
                            objPrepSet.TempPathLocation_C2D = AppendBS(sC2DPath);
                            objPrepSet.TempLocation_C2D = AppendBS(sC2DPath);
                        }
                        else
                        {
                            objPrepSet.TempPathLocation_C2D = "";
                        }
                        objPrepSet.UnsecureKey = "1";
                        objPrepSet.HexKey = "31";
                        objPrepSet.ThresholdSize = BackupAudit.PatchThreshold;
                        objPrepSet.NumOfPatches = BackupAudit.PatchNumber;
                        objPrepSet.SetFirstBackupOverride = getBackupauditdtls(BackupSet_Info.SetNameID);
                        objPrepSet.FileSelection = BackupAudit.FileSelection;
                        objPrepSet.PrepBatch = intScanSize;
                        objPrepSet.CatalogTemp = bCatalogTemp;
                  }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Main preparation timer handler. Each tick applies the registry switches and the pause
        /// state to the engine. Unless preparation is disabled, cancelled or blocked by a missing
        /// drive, it sets up a new batch once bPrepTmr and isFBChecked are both true. It also
        /// decides when IsPrepCompleted becomes true.
        /// </summary>
        private void tmrPrep_Tick(object sender, EventArgs e)
        {
            try
            {
                log.WriteLog("tmrPrep_Tick() bPrepTmr : " + bPrepTmr.ToString(), LOG3, SESSION_LOG, "P");

                string bDisPrep = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DisPrep", "False");
                log.WriteLog("tmrPrep_Tick() bDisPrep : " + bDisPrep.ToString(), LOG3, SESSION_LOG, "P");
                // A DisTrans value of exactly "True" stops the transfer timer on each tick.
                // Nothing in this handler enables it again, so changing the registry value
                // afterwards does not restart it from here.
                string bDisTrans = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DisTrans", "False");
                log.WriteLog("tmrPrep_Tick() bDisTrans : " + bDisTrans.ToString(), LOG3, SESSION_LOG, "P");


                // The engine is created lazily and then shared by every later tick, so values set
                // on it in earlier ticks remain until overwritten.
                if (objPrepSet == null)
                {
                    objPrepSet = new ScanLibrary.ScanEngine();
                }
                if (bDisTrans == "True")
                {
                    tmrTransfer.Enabled = false;
                }
                
                try
                {
                    objPrepSet.IsServerTrans = Sch_Prop.bServer;
                    objPrepSet.IsLocalTrans = Sch_Prop.bLocalMirror;
                    objPrepSet.IsCloudTrans = Sch_Prop.bCloudService;
                    objPrepSet.IsC2DTrans = Sch_Prop.bCopy2Disk;
                    objPrepSet.BackupProgressStatus = sBackupProgressStatus;
                    //PausePrepration
                    if (sBackupProgressStatus == "")
                    {
                        if (IsBackupThresoldExceed == true)
                        {
                            log.WriteLog("Backup Preparation Status 1 : " + IsBackupThresoldExceed.ToString(), LOG3, SESSION_LOG, "P");
                            objPrepSet.PausePrepration = true;
                            objPrepSet.BackupProgressStatus = "Pause";
                        }
                        else
                        {
                            log.WriteLog("Backup Preparation Status 2 : " + IsBackupThresoldExceed.ToString(), LOG3, SESSION_LOG, "P");
                            objPrepSet.PausePrepration = false;
                            objPrepSet.BackupProgressStatus = sBackupProgressStatus;
                        }
                    }
                    else
                    {
                        // With an explicit status, "pause" in any casing pauses the engine. Other
                        // statuses are passed through without touching PausePrepration, so the
                        // engine keeps whatever pause state it already had.
                        log.WriteLog("Backup Preparation Status 3 : " + IsBackupThresoldExceed.ToString(), LOG3, SESSION_LOG, "P");
                        if (sBackupProgressStatus.ToLower() == "pause")
                        {
                            objPrepSet.PausePrepration = true;

                        }
                        objPrepSet.BackupProgressStatus = sBackupProgressStatus;
                    }

                    // These values are copied on every tick, so changes to the log level or the
                    // thresholds reach the engine between batches. BatchCount is overwritten again
                    // once a batch is set up.
                    objPrepSet.iLogLevel = Convert.ToInt32(gsLevel);
                    objPrepSet.sNPLog = strNpLog;
                    objPrepSet.BatchCount = BackupSetUp_INI_Info.BackupThreshold;
                    objPrepSet.TempSpaces = BackupSetUp_INI_Info.TempSpaceThreshold_Bytes;
                    objPrepSet.IsResumeLast = IsResumeLast;
                }
                catch (Exception exce)
                {
                    log.WriteLog("tmrPrep_Tick() Object Initialization : " + exce.Message, LOG0, SESSION_LOG, "P");
                }

                log.WriteLog("tmrPrep_Tick() objPrepSet.PrepTmr = " + objPrepSet.PrepTmr.ToString(), LOG3, SESSION_LOG, "P");
                // bPrepTmr is only ever raised from the engine's PrepTmr here, never lowered. A
                // true value left by a retry path in an earlier tick is kept.
                try
                {
                    if (bPrepTmr == false)
                    {
                        bPrepTmr = objPrepSet.PrepTmr;
                    }
                }
                catch (Exception)
                {
                }
                log.WriteLog("tmrPrep_Tick() bPrepTmr = " + bPrepTmr.ToString(), LOG3, SESSION_LOG, "P");
                // Only the exact string "False" lets preparation logic run. With any other value
                // the tick ends after the settings copy above.
                if (bDisPrep == "False")
                {

                    // Cancel the Preparation
                    if (sBackupProgressStatus.ToUpper() == "CANCEL")
                    {
                        log.WriteLog("tmrPrep_Tick() IsPrepCompleted-True : Backup Canceled by User", LOG3, SESSION_LOG, "P");
                        IsPrepCompleted = true;
                    }
                    else
                    {
                        // When the engine reports a missing drive, the run becomes a cancellation:
                        // sBackupProgressStatus is set to "Cancel", which the cancel check above
                        // catches on later ticks.
                        if(objPrepSet.IsDriveMissing == false)
                        { 
                            // A resumed run marks the failed-backup check as done and not failed,
                            // so it never waits on that check.
                            if (IsResumeLast == true)
                            {
                                isFBChecked = true;
                                isFailedBackup = false;
                            }

                            // Both flags are required. Until isFBChecked is true, no batch is set
                            // up and the else branch only watches for a finished scan that
                            // inserted nothing.
                            if (bPrepTmr == true && isFBChecked == true)
                            {
                                log.WriteLog("tmrPrep_Tick() Assign Initalization to objPrepSet ", LOG3, SESSION_LOG, "P");
                                // Cleared before setup. After a successful batch it stays false
                                // until the engine's PrepTmr raises it again at the top of a later
                                // tick.
                                bPrepTmr = false;
                                objPrepSet.BackupLog = LogWriter.BACKUP_LOG_PATH;
                                objPrepSet.SessionLog = LogWriter.SESSION_LOG_PATH;
                                objPrepSet.LogLevel = RKey.LOG_LEVEL;
                                objPrepSet.Version = RKey.SVERSION;
                                objPrepSet.QueueLimit = RKey.QueueLimit;
                                objPrepSet.StoreNameChars = RKey.StoreNameChars;
                                objPrepSet.SetID = BackupSet_Info.SetNameID;
                                objPrepSet.Extension = BackupSet_Info.Next_Extension;
                                objPrepSet.SecureKey = Preferences.EncryptPW;
                                objPrepSet.EncryptMethod = Preferences.EncryptMethod;
                                objPrepSet.schType = BackupSet_Info.BackupType;
                                objPrepSet.TempPathLocation = Preferences.TempPath;
                                objPrepSet.BitBackupTemp = Preferences.PatchRefPath;
                                objPrepSet.VssTempPath = Preferences.TempPath + @"\VssTemp";
                                if (IsC2D)
                                {
                                    objPrepSet.TempPathLocation_C2D = AppendBS(sC2DPath);
                                    objPrepSet.TempLocation_C2D = AppendBS(sC2DPath);
                                }
                                else
                                {
                                    objPrepSet.TempPathLocation_C2D = "";
                                }
                                if (BackupSet_Info.BackupType == 2)
                                {
                                    objPrepSet.IsDifferential = true;
                                }
                                else
                                {
                                    objPrepSet.IsDifferential = false;
                                }

                                objPrepSet.UnsecureKey = DBConn.Prep_UKey;
                                objPrepSet.HexKey = DBConn.Prep_HKey;
                                objPrepSet.ThresholdSize = BackupAudit.PatchThreshold;
                                objPrepSet.NumOfPatches = BackupAudit.PatchNumber;
                                objPrepSet.SetFirstBackupOverride = getBackupauditdtls(BackupSet_Info.SetNameID);
                                objPrepSet.FileSelection = BackupAudit.FileSelection;
                                objPrepSet.PrepBatch = intScanSize;
                                objPrepSet.CatalogTemp = bCatalogTemp;
                                // The temp catalog name is derived only when it is not already
                                // known, and it is kept only if that file exists under
                                // DBConn.DBTempPath. For SetNameID 7 and extension "E" the name is
                                // "DBTemp_7_E.mdb". If the file is absent, the name is reset to
                                // empty and derived again on the next pass.
                                if (string.IsNullOrEmpty(sTempDBName))
                                {
                                    sTempDBName = "DBTemp_" + BackupSet_Info.SetNameID.ToString() + "_" + BackupSet_Info.Next_Extension + ".mdb";
                                    if (System.IO.File.Exists(AppendBS(DBConn.DBTempPath) + sTempDBName) == false)
                                    {
                                        sTempDBName = "";
                                    }
                                }

                                log.WriteLog("tmrPrep_Tick() Calling BatchPreparation ", LOG3, SESSION_LOG, "P");
                                // With no temp catalog and no resume there is nothing to prepare
                                // yet. A finished scan means preparation is complete, and a
                                // started scan re-arms bPrepTmr to check again. If the scan has
                                // not started, the next attempt depends on the engine's PrepTmr.
                                if (string.IsNullOrEmpty(sTempDBName) && IsResumeLast == false)
                                {
                                    log.WriteLog("tmrPrep_Tick() sTempDBName= " + sTempDBName.ToString(), LOG3, SESSION_LOG, "P");
                                    log.WriteLog("tmrPrep_Tick() IsResumeLast= " + IsResumeLast.ToString(), LOG3, SESSION_LOG, "P");
                                    log.WriteLog("tmrPrep_Tick() IsScanCompleted= " + IsScanCompleted.ToString(), LOG3, SESSION_LOG, "P");
                                    if (IsScanCompleted == true)
                                    {
                                         log.WriteLog("tmrPrep_Tick() IsPrepCompleted-True : TempDB Not Found", LOG3, SESSION_LOG, "P");
                                        IsPrepCompleted = true;
                                    }
                                    else
                                    {
                                        if (bIsScanStarted)
                                        {
                                            bPrepTmr = true;
                                        }
                                    }
                                }
                                else if (BatchPrepration(BackupSet_Info.SetNameID, BackupSet_Info.Next_Extension, AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder)))
                                {
                                    log.WriteLog("tmrPrep_Tick() BatchPreparaton Status : True", LOG3, SESSION_LOG, "P");
                                    objPrepSet.DBPath_MDB = AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder);
                                    // The engine's database name and Active_TransDB_Name come from
                                    // sPrepTempDBName, while sTempDBName only decides whether this
                                    // step is reached.
                                    objPrepSet.DBName_MDB = sPrepTempDBName;
                                    log.WriteLog("tmrPrep_Tick() BatchPreparaton : objPrepSet.DBPath_MDB = " + objPrepSet.DBPath_MDB.ToString(), LOG3, SESSION_LOG, "P");
                                    log.WriteLog("tmrPrep_Tick() BatchPreparaton : objPrepSet.DBName_MDB = " + objPrepSet.DBName_MDB.ToString(), LOG3, SESSION_LOG, "P");
                                    log.WriteLog("tmrPrep_Tick() BatchPreparaton : IsResumeLast = " + IsResumeLast.ToString(), LOG3, SESSION_LOG, "P");
                                    log.WriteLog("tmrPrep_Tick() BatchPreparaton : tmrTransfer.Enabled = " + tmrTransfer.Enabled.ToString(), LOG3, SESSION_LOG, "P");
                                    log.WriteLog("tmrPrep_Tick() BatchPreparaton : tmrTransfer.Interval = " + tmrTransfer.Interval.ToString(), LOG3, SESSION_LOG, "P");
                                    // A resumed run gets a first batch with BatchCount 10, then
                                    // RKey.QueueLimit for every later batch. A fresh run uses
                                    // QueueLimit from the first batch.
                                    if (IsResumeLast == true)
                                    {
                                        if (isPrep_Resume == false)
                                        {
                                            objPrepSet.BatchCount = 10;
                                            isPrep_Resume = true;
                                        }
                                        else
                                        {
                                            objPrepSet.BatchCount = RKey.QueueLimit;
                                        }
                                    }
                                    else
                                    {
                                        objPrepSet.BatchCount = RKey.QueueLimit;
                                    }
                                    objPrepSet.Active_TransDB_Name = sPrepTempDBName;
                                    objPrepSet.IsScanCompleted = IsScanCompleted;
                                    // Call AuditSettsup here;
                                    if (bSetAudit == false && Sch_Prop.bServer == false)
                                    {
                                        set_Backup_Audit();
                                    }
                                   

                                    if (BackupSet_Info.BackupType == 2)
                                    {
                                        objPrepSet.IsDifferential = true;
                                    }
                                    else
                                    {
                                        objPrepSet.IsDifferential = false;
                                    }
                                    // BitBackup and ArchieveBit are recomputed for every batch
                                    // from the backup type and the schedule's file selection.
                                    if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                                    {
                                        objPrepSet.BitBackup = true;
                                    }
                                    else
                                    {
                                        objPrepSet.BitBackup = false;
                                    }

                                    if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ArchiveBit)
                                    {
                                        objPrepSet.ArchieveBit = true;
                                    }
                                    else
                                    {
                                        objPrepSet.ArchieveBit = false;
                                    }

                                    objPrepSet.PatchMode = Sch_Prop.PatchMode;
                                    objPrepSet.BITBACKUP_TEMPPATH = BITBACKUP_TEMPPATH;
                                    // Raised after every successful batch setup, before the keys
                                    // are handed over.
                                    bResetQLimit = true;


                                    // The keys stored in DBConn are decrypted here and replace the
                                    // raw values assigned earlier. They are copied into locals
                                    // because DecryptBYTES takes ref arguments, so DBConn is never
                                    // written through them. If decryption throws, the engine keeps
                                    // the raw DBConn values.
                                    DESBytes.clsDESBytes objDesByts = new DESBytes.clsDESBytes();

                                    string str_NP_UKey = "";
                                    string str_NP_HKey = "";

                                    try
                                    {
                                        // Only placeholders are logged, never key material.
                                        log.WriteLog("tmrPrep_Tick() [DBConn.Prep_UKey] = (hidden)", LOG3, SESSION_LOG, "P");
                                        log.WriteLog("tmrPrep_Tick() [DBConn.Prep_HKey] = (hidden)", LOG3, SESSION_LOG, "P");
                                        string strUkey = DBConn.Prep_UKey;
                                        str_NP_UKey = objDesByts.DecryptBYTES(ref strUkey);
                                        string strHKey = DBConn.Prep_HKey;
                                        str_NP_HKey = objDesByts.DecryptBYTES(ref strHKey);
                                        objPrepSet.UnsecureKey = str_NP_UKey;
                                        objPrepSet.HexKey = str_NP_HKey;
                                        log.WriteLog("tmrPrep_Tick() [str_NP_UKey] = (hidden)", LOG3, SESSION_LOG, "P");
                                        log.WriteLog("tmrPrep_Tick() [str_NP_HKey] = (hidden)", LOG3, SESSION_LOG, "P");
                                    }
                                    catch (Exception exce)
                                    {
                                        log.WriteLog("tmrPrep_Tick() DecryptString Error : " + exce.InnerException.ToString(), LOG0, SESSION_LOG, "P");
                                    }


                                    log.WriteLog("tmrPrep_Tick() BatchPreparaton : objPrepSet.Active_TransDB_Name = " + objPrepSet.Active_TransDB_Name.ToString(), LOG3, SESSION_LOG, "P");
                                    log.WriteLog("tmrPrep_Tick() BatchPreparaton : objPrepSet.IsScanCompleted = " + objPrepSet.IsScanCompleted.ToString(), LOG3, SESSION_LOG, "P");
                                    log.WriteLog("tmrPrep_Tick() BatchPreparaton : objPrepSet.PreprationStatus = " + objPrepSet.PreprationStatus.ToString(), LOG3, SESSION_LOG, "P");
                                    // The thread starts only on an exact "Ready" status. Otherwise
                                    // the batch stays set up but unstarted.
                                    if (objPrepSet.PreprationStatus == "Ready")
                                    {
                                        log.WriteLog("tmrPrep_Tick() Invoke StartPreparationThread", LOG3, SESSION_LOG, "P");
                                        try
                                        { 
                                            objPrepSet.StartPreprationThread(); 
                                        }
                                        catch (Exception exce) 
                                        { 
                                            log.WriteLog("tmrPrep_Tick() Invoke StartPreparationThread Error : " + exce.InnerException.ToString(), LOG0, SESSION_LOG, "P"); 
                                        }
                                    }
                                    // Cleared whether or not the thread started, so the next batch
                                    // waits for the engine's PrepTmr.
                                    bPrepTmr = false;
                                }
                                else
                                {
                                    // A failed BatchPrepration re-arms bPrepTmr, so the next tick
                                    // tries again with the same sTempDBName.
                                    log.WriteLog("tmrPrep_Tick() BatchPreparaton Status : False", LOG3, SESSION_LOG, "P");
                                    log.WriteLog("tmrPrep_Tick-Check bPrepTmr =True - 5", LOG3, SESSION_LOG, "P");
                                    bPrepTmr = true;
                                }
                            }
                            else
                            {
                                log.WriteLog("tmrPrep_Tick-False Check [IsScanCompleted] = " + IsScanCompleted.ToString(), LOG3, SESSION_LOG, "P");
                                log.WriteLog("tmrPrep_Tick-False Check [Counter.Files_Inserted] = " + Counter.Files_Inserted.ToString(), LOG3, SESSION_LOG, "P");
                                log.WriteLog("tmrPrep_Tick-False Check [IsPrepCompleted] = " + IsPrepCompleted.ToString(),LOG3, SESSION_LOG, "P");
                                // A finished scan that inserted no files has nothing to prepare,
                                // so preparation is marked complete even though no batch ran.
                                if (IsScanCompleted == true && Counter.Files_Inserted == 0)
                                {
                                    IsPrepCompleted = true;
                                }
                            }
                        }
                        else
                        {
                            // The run is cancelled, and preparation is marked complete in the same
                            // tick.
                            sBackupProgressStatus = "Cancel";
                            IsPrepCompleted = true;
                        }
                    }
                }

            }
            catch (Exception)
            {
                // Any error in the tick re-arms bPrepTmr, so a failure after bPrepTmr was cleared
                // at the start of setup does not stall preparation.
                log.WriteLog("tmrPrep_Tick-Check bPrepTmr =True - 6", LOG0, SESSION_LOG, "P");
                bPrepTmr = true;
            }
        }
    }
}
