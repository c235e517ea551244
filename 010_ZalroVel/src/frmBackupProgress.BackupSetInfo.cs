/*
 * Reads a backup set's settings from the database, works out whether an incremental or
 * differential run must start over as a first run, builds the include, exclude and wildcard lists,
 * prepares the database connection string, and writes a settings header to the backup and session
 * logs. get_BackupSet_Info fills BackupSet_Info from the SetNames row, and the other methods read
 * fields it sets, such as BackupType, AutoSelect and BackupSetName, together with Sch_Prop and
 * RKey. check_Incremental_FirstTime and get_FastPickDate both reset
 * BackupSet_Info.Incremental_FirstTime to false and then set it from the newest matching
 * BackupAudit row. Each method catches and logs its own exceptions, so after a failure the shared
 * fields keep whatever values were assigned before the throw.
 */
using System;
using System.IO;
using System.ServiceProcess;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Data;
using System.Security.Principal;

using Delimon.Win32.IO;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Data.Odbc;
using System.Linq;


using Microsoft.Win32;
using System.Diagnostics;
using Microsoft.VisualBasic;
using Microsoft.Experimental.IO;

using RBSysLibNet82;
using Path = Delimon.Win32.IO.Path;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        /// <summary>
        /// Writes a fixed-width block of the run's settings to BACKUP_LOG at LOG0, between two rows
        /// of '=' characters. It also rewrites an existing session INI file and records the size of
        /// the pre-backup batch file in PreBatchFileSize.
        /// </summary>
        private void log_BackupSet_Info()
        {
            try
            {
                // Any exception from reading the Windows identity or decrypting the FTP user name
                // is swallowed, so the header is still written and shows whatever those fields
                // hold.
                strWindowsUserName = WindowsIdentity.GetCurrent().Name;

                DESBytes.clsDESBytes objDESBytes = new DESBytes.clsDESBytes();
                string sUser = Preferences.FtpUserName;
                // The decrypted text replaces the stored value in Preferences, so any later reader
                // of FtpUserName sees the decrypted form.
                Preferences.FtpUserName = objDESBytes.DecryptBYTES(ref sUser);
            }
            catch (System.Exception)
            {
            }

            log.WriteLog("==========================================================================================", LOG0, BACKUP_LOG, "S");
            log.WriteLog("UserName               : " + Preferences.FtpUserName, LOG0, BACKUP_LOG, "S");

            // SetNameID and Next_Extension tie this header to the audit and session records, and
            // the product name and version close the same line.
            log.WriteLog(string.Format("BackupSet Name         : {0} (SetID: {1}, Ext: {2})\t({3} {4})",
                                        BackupSet_Info.BackupSetName, BackupSet_Info.SetNameID, BackupSet_Info.Next_Extension, RKey.ProductName, RKey.SVERSION), LOG0, BACKUP_LOG, "S");
            // BackupType 3 logs Full, 1 logs Incremental, 2 logs Differential, and any other value
            // is logged as Bit Backup.
            if (BackupSet_Info.BackupType == 3)
                log.WriteLog("Selection Mode         : Full", LOG0, BACKUP_LOG, "S");
            else
            {
                if (BackupSet_Info.BackupType == 1)
                    log.WriteLog("Selection Mode         : Incremental", LOG0, BACKUP_LOG, "S");
                else if (BackupSet_Info.BackupType == 2)
                    log.WriteLog("Selection Mode         : Differential", LOG0, BACKUP_LOG, "S");
                else
                    log.WriteLog("Selection Mode         : Bit Backup", LOG0, BACKUP_LOG, "S");

                if (BackupSet_Info.BackupType != 3)
                {
                    // DisableFirstFull and FastScan are logged only when enabled and only for
                    // non-full types, so their absence from a full backup's header says nothing
                    // about their settings.
                    if (RKey.DisableFirstFull)
                        log.WriteLog("DisableFirstFull       : Enabled", LOG0, BACKUP_LOG, "S");
                    if (RKey.Fast_Scan)
                        log.WriteLog("FastScan               : Enabled", LOG0, BACKUP_LOG, "S");

                    // A FileSelection value that matches none of the three enum members writes no
                    // selection-method line.
                    if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ArchiveBit)
                        log.WriteLog("File Selection Method  : Archive-Bit", LOG0, BACKUP_LOG, "S");
                    else if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ModifiedDate)
                        log.WriteLog("File Selection Method  : Modified-Datetime", LOG0, BACKUP_LOG, "S");
                    else if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.Intellisense)
                        log.WriteLog("File Selection Method  : Fast-Pick", LOG0, BACKUP_LOG, "S");
                }
            }

            // A LOG_LEVEL outside 0 to 2 writes no log-level line.
            if (RKey.LOG_LEVEL == 0)
                log.WriteLog("Log Level              : Standard", LOG0, BACKUP_LOG, "S");
            else if (RKey.LOG_LEVEL == 1)
                log.WriteLog("Log Level              : Detailed", LOG0, BACKUP_LOG, "S");
            else if (RKey.LOG_LEVEL == 2)
                log.WriteLog("Log Level              : Verbose", LOG0, BACKUP_LOG, "S");

            if (bTraceLog) log.WriteLog("Trace Log              : True", LOG0, BACKUP_LOG, "S");
            if (RKey.EnableVSS) log.WriteLog("Open Files             : VSS support Enabled", LOG0, BACKUP_LOG, "S");

            // The comparison is an exact, case-sensitive match with "True", so a value of "true"
            // or "1" is logged as No.
            if (strIsScheduleBackup == "True")
                log.WriteLog("Scheduled Backup       : Yes", LOG0, BACKUP_LOG, "S");
            else
                log.WriteLog("Scheduled Backup       : No", LOG0, BACKUP_LOG, "S");

            log.WriteLog("Windows Version        : " + RKey.OSInfo.ToString(), LOG0, BACKUP_LOG, "S");
            log.WriteLog("Windows User Account   : " + strWindowsUserName, LOG0, BACKUP_LOG, "S");

            // Every DB_Type other than Access2K3DB is logged as SQL, and the SQL version line is
            // added only when gSQLVersion is not empty.
            if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                log.WriteLog("DBType                 : MSAccess", LOG0, BACKUP_LOG, "S");
            else //sqlserver
            {
                log.WriteLog("DBType                 : SQL", LOG0, BACKUP_LOG, "S");
                if (!string.IsNullOrEmpty(RKey.gSQLVersion))
                    log.WriteLog("SQLVersion             : " + RKey.gSQLVersion.ToString(), LOG0, BACKUP_LOG, "S");
            }

            // The branches are checked in order and only the first match is logged. For example,
            // bServer and bCopy2Disk set with nothing else skip every combined branch and end at
            // Server alone, so no Copy-to-disk line appears. Likewise, the three-way server branch
            // takes precedence even when bCopy2Disk is also set.
            if (Sch_Prop.bServer && Sch_Prop.bLocalMirror && Sch_Prop.bCloudService)
            {
                log.WriteLog("Backup Locations       : Server, Local Mirror & Cloud Service", LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Status     : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Path       : " + Sch_Prop.LocalMirror_Path.ToString(), LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Status    : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Path      : " + Sch_Prop.CloudServices_Path.ToString(), LOG0, BACKUP_LOG, "S");
            }
            else if (Sch_Prop.bServer && Sch_Prop.bLocalMirror)
            {
                log.WriteLog("Backup Locations       : Server & Local Mirror", LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Status     : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Path       : " + Sch_Prop.LocalMirror_Path.ToString(), LOG0, BACKUP_LOG, "S");
            }
            else if (Sch_Prop.bServer && Sch_Prop.bCloudService)
            {
                log.WriteLog("Backup Locations       : Server & Cloud Service", LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Status    : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Path      : " + Sch_Prop.CloudServices_Path.ToString(), LOG0, BACKUP_LOG, "S");
            }
            else if (Sch_Prop.bCopy2Disk && Sch_Prop.bLocalMirror && Sch_Prop.bCloudService)
            {
                log.WriteLog("Backup Locations       : Copy-to-disk, Local Mirror & Cloud Service", LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Status     : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Path       : " + Sch_Prop.LocalMirror_Path.ToString(), LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Status    : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Path      : " + Sch_Prop.CloudServices_Path.ToString(), LOG0, BACKUP_LOG, "S");
                log.WriteLog("Copy-to-Disk Status    : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("Copy-to-Disk Path      : " + Sch_Prop.Copy2Disk_Path.ToString(), LOG0, BACKUP_LOG, "S");
            }
            else if (Sch_Prop.bCopy2Disk && Sch_Prop.bCloudService)
            {
                log.WriteLog("Backup Locations       : Copy-to-disk & Cloud Service", LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Status    : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Path      : " + Sch_Prop.CloudServices_Path.ToString(), LOG0, BACKUP_LOG, "S");
                log.WriteLog("Copy-to-Disk Status    : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("Copy-to-Disk Path      : " + Sch_Prop.Copy2Disk_Path.ToString(), LOG0, BACKUP_LOG, "S");
            }
            else if (Sch_Prop.bCopy2Disk && Sch_Prop.bLocalMirror)
            {
                log.WriteLog("Backup Locations       : Copy-to-disk & Local Mirror", LOG0, BACKUP_LOG, "S");
                log.WriteLog("Copy-to-Disk Status    : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("Copy-to-Disk Path      : " + Sch_Prop.Copy2Disk_Path.ToString(), LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Status     : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Path       : " + Sch_Prop.LocalMirror_Path.ToString(), LOG0, BACKUP_LOG, "S");
            }
            else if (Sch_Prop.bCloudService && Sch_Prop.bLocalMirror)
            {
                log.WriteLog("Backup Locations       : Local Mirror & Cloud Service", LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Status     : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Path       : " + Sch_Prop.LocalMirror_Path.ToString(), LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Status    : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Path      : " + Sch_Prop.CloudServices_Path.ToString(), LOG0, BACKUP_LOG, "S");
            }
            else if (Sch_Prop.bServer)
                log.WriteLog("Backup Locations       : Server", LOG0, BACKUP_LOG, "S");
            else if (Sch_Prop.bLocalMirror)
            {
                log.WriteLog("Backup Locations       : Local Mirror", LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Status     : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("LocalMirror Path       : " + Sch_Prop.LocalMirror_Path.ToString(), LOG0, BACKUP_LOG, "S");
            }
            else if (Sch_Prop.bCloudService)
            {
                log.WriteLog("Backup Locations       : Cloud Service", LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Status    : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("CloudService Path      : " + Sch_Prop.CloudServices_Path.ToString(), LOG0, BACKUP_LOG, "S");
            }
            else if (Sch_Prop.bCopy2Disk)
            {
                log.WriteLog("Backup Locations       : Copy-to-disk", LOG0, BACKUP_LOG, "S");
                log.WriteLog("Copy-to-Disk Status    : True", LOG0, BACKUP_LOG, "S");
                log.WriteLog("Copy-to-Disk Path      : " + Sch_Prop.Copy2Disk_Path.ToString(), LOG0, BACKUP_LOG, "S");
            }

            // Only EncryptionMethod 1 adds a line, and other methods add nothing to the header.
            if (RKey.EncryptionMethod == 1)
                log.WriteLog("No Encryption & No Compression : True", LOG0, BACKUP_LOG, "S");

            // The session INI is written only when it already exists in the client folder. Ext is
            // stored with every '/' removed, so a value such as "a/b" is saved as "ab". The
            // confirmation goes out at LOG2, so it appears only when that level is written.
            if (System.IO.File.Exists(AppendBS(gsClientPath) + "%session$info.ini"))
            {
                INIFile objSessionIni = new INIFile(AppendBS(gsClientPath) + "%session$info.ini");
                objSessionIni.IniWriteValue("Session", "SetName", BackupSet_Info.BackupSetName.ToString());
                objSessionIni.IniWriteValue("Session", "Ext", BackupSet_Info.Next_Extension.Replace("/", ""));
                objSessionIni.IniWriteValue("Session", "BackupType", BackupSet_Info.BackupType.ToString());
                objSessionIni.IniWriteValue("Session", "Window", Sch_Prop.Window.ToString());
                objSessionIni.IniWriteValue("Session", "BLocation", Sch_Prop.BackupLocation.ToString());

                log.WriteLog("%session$info.ini created successfully.", LOG2, BACKUP_LOG, "S");
            }

            log.WriteLog("==========================================================================================", LOG0, BACKUP_LOG, "S");

            // A set-specific "pre-<BackupSetName>.bat" takes precedence over the shared
            // PRE_BACKUP_BATCH_FILE, and the shared file is checked only when the set-specific one
            // is missing. If neither file exists, PreBatchFileSize keeps its earlier value.
            if (System.IO.File.Exists(AppendBS(gsClientPath) + "pre-" + BackupSet_Info.BackupSetName.ToString() + ".bat"))
            {
                PreBatchFileSize = new System.IO.FileInfo(AppendBS(gsClientPath) + "pre-" + BackupSet_Info.BackupSetName.ToString() + ".bat").Length;
                // An empty batch file still sets PreBatchFileSize to 0, but the SHELL line and its
                // separator are written only for a file with content.
                if (PreBatchFileSize > 0)
                {
                    log.WriteLog("SHELL: " + AppendBS(gsClientPath) + "pre-" + BackupSet_Info.BackupSetName.ToString() + ".bat", LOG0, BACKUP_LOG, "S");
                    log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                }
            }
            else if (System.IO.File.Exists(AppendBS(gsClientPath) + PRE_BACKUP_BATCH_FILE))
            {
                PreBatchFileSize = new System.IO.FileInfo(AppendBS(gsClientPath) + PRE_BACKUP_BATCH_FILE).Length;
                if (PreBatchFileSize > 0)
                {
                    log.WriteLog("SHELL: " + AppendBS(gsClientPath) + PRE_BACKUP_BATCH_FILE, LOG0, BACKUP_LOG, "S");
                    log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                }
            }
        }

        /// <summary>
        /// Lists the excluded files, the auto-select exclusions and the virtual wildcard folders in
        /// SESSION_LOG, each under its own heading and only when that list has entries. Nothing is
        /// written when RKey.OVERRIDE_INCLUDE is set. If one list is null, its Count throws, and
        /// the catch logs the error and skips the sections that follow.
        /// </summary>
        public void get_DetailedLog_Info()
        {
            try
            {
                if (!RKey.OVERRIDE_INCLUDE)
                {
                    if (lstExcludedFiles.Count > 0)
                    {
                        log.WriteLog("", LOG0, SESSION_LOG, "");
                        log.WriteLog("Excluded File(s)...", LOG0, SESSION_LOG, "");
                        log.WriteLog("-------------------", LOG0, SESSION_LOG, "");
                        // Excluded_Files entries are logged by their Filepath, while the other two
                        // lists hold plain strings that are logged as they are.
                        foreach (Excluded_Files sExcFile in lstExcludedFiles)
                        {
                            log.WriteLog(sExcFile.Filepath.ToString(), LOG0, SESSION_LOG, "");
                        }
                    }

                    if (lstFileExclusions.Count > 0)
                    {
                        log.WriteLog("", LOG0, SESSION_LOG, "");
                        log.WriteLog("Auto-Select Exclusion(s)...", LOG0, SESSION_LOG, "");
                        log.WriteLog("---------------------------", LOG0, SESSION_LOG, "");
                        foreach (String sExcFile in lstFileExclusions)
                        {
                            log.WriteLog(sExcFile, LOG0, SESSION_LOG, "");
                        }
                    }

                    if (lstWILDCARD_VIRTUAL.Count > 0)
                    {
                        log.WriteLog("", LOG0, SESSION_LOG, "");
                        log.WriteLog("WILDCARD Virtual Folder(s)...", LOG0, SESSION_LOG, "");
                        log.WriteLog("-----------------------------", LOG0, SESSION_LOG, "");
                        foreach (String sVirtFolder in lstWILDCARD_VIRTUAL)
                        {
                            log.WriteLog(sVirtFolder, LOG0, SESSION_LOG, "");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Builds DBConn.ConnectionString for the configured database type. Any type other than
        /// Access2K3DB or SQLDB leaves the existing string unchanged.
        /// </summary>
        private void Initiate_Connection()
        {
            try
            {
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                {
                    // Uses the Jet 4.0 OLE DB provider on DB_Path plus DB_Name_OLDB. Mode=16 is
                    // the share-deny-none mode, so other processes may open the same database
                    // file.
                    DBConn.ConnectionString = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(DBConn.DB_Path) + DBConn.DB_Name_OLDB + "; Mode=16";
                }
                else if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                {
                    // Conn_Timeout is appended straight after the database name with no separator,
                    // so it must be empty or begin with its own ';'.
                    DBConn.ConnectionString = "Server=" + DBConn.DB_Server + ";Integrated security=SSPI;database=" + DBConn.DB_Name_SQL + DBConn.Conn_Timeout;
                    // Windows integrated security is the default, and the whole string is replaced
                    // by a SQL login only when both DB_User and DB_Pass are non-empty. With only
                    // one of them set, integrated security stays.
                    if (!string.IsNullOrEmpty(DBConn.DB_User) && !string.IsNullOrEmpty(DBConn.DB_Pass))
                    {
                        DBConn.ConnectionString = "Server=" + DBConn.DB_Server + ";database=" + DBConn.DB_Name_SQL + ";uid=" + DBConn.DB_User +
                                                        ";pwd=" + DBConn.DB_Pass + ";Trusted_Connection=False" + DBConn.Conn_Timeout;
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(Initiate_Connection) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Sets BackupSet_Info.Incremental_FirstTime to true when no earlier completed run exists
        /// for this set. For archive-bit incremental or differential runs, it is also set when the
        /// last run selected or transferred nothing. The flag is cleared first, so an exception
        /// before the query leaves it false.
        /// </summary>
        private void check_Incremental_FirstTime()
        {
            DataTable dtBkpAudit = new DataTable();
            try
            {
                BackupSet_Info.Incremental_FirstTime = false;
                string sQuery = "";
                // Status 6 alone counts as a completed run. Status 7 is also accepted when
                // IncPartialCheck is on, or when an incremental or differential run uses
                // archive-bit selection.
                string sBkpStatus = " ([Status] = 6) ";
                if (RKey.IncPartialCheck)
                {
                    sBkpStatus = " ([Status] = 6 Or [Status] = 7) ";
                }
                if (BackupSet_Info.BackupType == 1 || BackupSet_Info.BackupType == 2)
                {
                    if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ArchiveBit)
                        sBkpStatus = " ([Status] = 6 Or [Status] = 7) ";
                }

                log.WriteLog("Calling check_Incremental_FirstTime()...", LOG3, SESSION_LOG, "S");
                // For Bit Backup the audit row must also have a matching Patch row for the same
                // SetNameID, so audit rows without patch data do not count.
                if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                {
                    sQuery = "SELECT Top 1 * FROM [BackupAudit] B, Patch P WHERE B.SetNameID = P.SetNameID AND "
                                + sBkpStatus + " AND B.SetNameID = " + BackupSet_Info.SetNameID;
                }
                else
                {
                    sQuery = "SELECT Top 1 * FROM [BackupAudit] WHERE " + sBkpStatus + " AND SetNameID = " + BackupSet_Info.SetNameID;
                }
                // The two providers need different null tests: Access gets '<> null' and SQL
                // Server gets 'IS NOT NULL'. Both versions keep only rows with non-zero Selected
                // and Transferred and take the newest by DateStamp.
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                    sQuery += " AND [Selected] <> 0 AND [Transferred] <> 0 AND [Selected] <> null AND [Transferred] <> null ORDER BY [DateStamp] Desc";
                else
                    sQuery += " AND [Selected] <> 0 AND [Transferred] <> 0 AND [Selected] IS NOT NULL AND [Transferred] IS NOT NULL ORDER BY [DateStamp] Desc";

                log.WriteLog("Query - " + sQuery, LOG3, SESSION_LOG, "S");
                dtBkpAudit = TeldeLioDAL.get_Data(sQuery, "check_Incremental_FirstTime");
                if (dtBkpAudit != null)
                {
                    // No matching row means no earlier run, so the next run is treated as a first
                    // run.
                    if (dtBkpAudit.Rows.Count == 0)
                        BackupSet_Info.Incremental_FirstTime = true;
                    else if (dtBkpAudit.Rows.Count == 1 && (BackupSet_Info.BackupType == 1 || BackupSet_Info.BackupType == 2)
                        && Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ArchiveBit)
                    {
                        long lngSelected = 0;
                        long lngTransferred = 0;

                        try
                        {
                            // A DBNull becomes 0, and a value outside the Int32 range makes
                            // Convert throw. The catch then zeroes both counts, which forces a
                            // first run.
                            lngSelected = (dtBkpAudit.Rows[0]["Selected"] == System.DBNull.Value ? 0 : Convert.ToInt32(dtBkpAudit.Rows[0]["Selected"]));
                            lngTransferred = (dtBkpAudit.Rows[0]["Transferred"] == System.DBNull.Value ? 0 : Convert.ToInt32(dtBkpAudit.Rows[0]["Transferred"]));
                            log.WriteLog("lngSelected - " + lngSelected, LOG3, SESSION_LOG, "S");
                        }
                        catch { lngSelected = 0; lngTransferred = 0; }

                        // For example, Selected 120 and Transferred 0 sets the flag to true, while
                        // 120 and 118 leave it false.
                        if (lngSelected == 0 || lngTransferred == 0)
                        {
                            log.WriteLog("0 files selected/transferred in last backup, so run full backup again now.", LOG0, SESSION_LOG, "S");
                            BackupSet_Info.Incremental_FirstTime = true;
                        }
                    }
                }
                else
                {
                    log.WriteLog("No entries found in BackupAudit(null).", LOG0, SESSION_LOG, "S");
                    BackupSet_Info.Incremental_FirstTime = true;
                }
                try
                {
                    // When get_Data returned null, dtBkpAudit is null here, and the empty catch
                    // swallows the NullReferenceException so the result is still logged.
                    dtBkpAudit.Dispose();
                }
                catch (Exception exDT) { }

                // The outcome goes to both the session and the backup log, so the backup header
                // records why a full selection may follow.
                log.WriteLog("Incremental FirstTime - " + BackupSet_Info.Incremental_FirstTime, LOG0, SESSION_LOG, "S");
                log.WriteLog("Incremental FirstTime - " + BackupSet_Info.Incremental_FirstTime, LOG0, BACKUP_LOG, "S");
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(check_Incremental_FirstTime) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Sets BackupSet_Info.FastPickDate from the newest completed BackupAudit row for this set
        /// and marks a first run when no usable date exists. FastPickDate keeps its earlier value
        /// whenever no date is read. Unlike check_Incremental_FirstTime, this query does not filter
        /// on the Selected or Transferred counts.
        /// </summary>
        private void get_FastPickDate()
        {
            DataTable dtModifiedDate = new DataTable();
            try
            {
                log.WriteLog("Calling get_FastPickDate()...", LOG3, SESSION_LOG, "S");

                BackupSet_Info.Incremental_FirstTime = false;     //default value
                // Status 6 counts as completed, and status 7 is also accepted only when
                // IncPartialCheck is on.
                string sBkpStatus = " ([Status] = 6) ";
                if (RKey.IncPartialCheck)
                {
                    sBkpStatus = " ([Status] = 6 Or [Status] = 7) ";
                }

                string sQuery = "SELECT TOP 1 [DateStamp], StartTimeStamp FROM [BackupAudit] WHERE SetNameID = " + BackupSet_Info.SetNameID + " AND "
                                + sBkpStatus + " ORDER BY DateStamp DESC";

                dtModifiedDate = TeldeLioDAL.get_Data(sQuery, "getFiles_ModifiedDate");
                if (dtModifiedDate != null)
                {
                    if (dtModifiedDate.Rows.Count > 0)
                    {
                        // Convert.ToString turns DBNull into an empty string, so a row with no
                        // StartTimeStamp falls back to DateStamp. If both are empty, the run is
                        // marked as a first run.
                        string sDateStamp = Convert.ToString(dtModifiedDate.Rows[0]["StartTimeStamp"]);
                        if (string.IsNullOrEmpty(sDateStamp))
                            sDateStamp = Convert.ToString(dtModifiedDate.Rows[0]["DateStamp"]);

                        try
                        {
                            if (!string.IsNullOrEmpty(sDateStamp))
                            {
                                // A stamp that Convert.ToDateTime cannot parse lands in the catch
                                // below and marks a first run for any backup type.
                                BackupSet_Info.FastPickDate = Convert.ToDateTime(sDateStamp);
                                log.WriteLog("FastPict Date - " + BackupSet_Info.FastPickDate.ToString(), LOG0, SESSION_LOG, "");
                            }
                            else
                            {
                                log.WriteLog("Unable to get FastPick date.", LOG0, SESSION_LOG, "");
                                BackupSet_Info.Incremental_FirstTime = true;
                            }
                        }
                        catch (Exception exFP)
                        {
                            log.WriteLog("Error in get_FastPickDate() - " + exFP.Message, LOG3, SESSION_LOG, "S");
                            BackupSet_Info.Incremental_FirstTime = true;
                        }
                    }
                    else
                    {
                        // With no audit rows, or a null table, only incremental (1) and
                        // differential (2) types become first runs, so full and bit backups keep
                        // false.
                        if (BackupSet_Info.BackupType == 1 || BackupSet_Info.BackupType == 2)
                            BackupSet_Info.Incremental_FirstTime = true;
                    }
                }
                else
                {
                    if (BackupSet_Info.BackupType == 1 || BackupSet_Info.BackupType == 2)
                        BackupSet_Info.Incremental_FirstTime = true;
                }

                if (BackupSet_Info.Incremental_FirstTime) { log.WriteLog("Incremental/Differential FirstTime - True", LOG0, SESSION_LOG, ""); }
                // A null table makes Dispose throw, and the empty catch ignores it.
                try { dtModifiedDate.Dispose(); } catch (Exception exDT) { }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error in get_FastPickDate() - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            // These two lines run even after an exception, so the session log always shows the
            // final flag and date.
            log.WriteLog("IncFT - " + BackupSet_Info.Incremental_FirstTime, LOG3, SESSION_LOG, "S");
            log.WriteLog("FPD - " + BackupSet_Info.FastPickDate, LOG3, SESSION_LOG, "S");
        }

        /// <summary>
        /// Looks up the newest Catalog entry, the one with the highest ID, for one filename in this
        /// set. lstModifiedDate ends up empty or holding exactly one Included_Files with that
        /// entry's modified date, with an empty extension and a size of 0.
        /// </summary>
        private void get_Files_ModifiedDate_FileByFile_Old(string sFilename)
        {
            DataTable dtModifiedDate = new DataTable();
            lstModifiedDate.Clear();
            try
            {
                // Single quotes are doubled for the SQL literal, so a name like O'Neil.txt is
                // matched as 'O''Neil.txt'.
                string sQuery = "SELECT Top 1 Filename, ModifiedDate FROM [Catalog] WHERE SetNameID = " + BackupSet_Info.SetNameID + " AND [Filename] = '" + sFilename.Replace("'", "''") + "' ORDER By [ID] Desc;";

                dtModifiedDate = TeldeLioDAL.get_Data(sQuery, "getFiles_ModifiedDate");
                if (dtModifiedDate != null && dtModifiedDate.Rows.Count > 0)
                {
                    // The list is replaced by a new one rather than filled in place. A DBNull
                    // ModifiedDate makes Convert.ToDateTime throw before the assignment, so the
                    // list cleared above stays empty.
                    lstModifiedDate = (from DataRow dr in dtModifiedDate.Rows
                                       select new Included_Files()
                                       {
                                           Filepath = dr["Filename"].ToString(),
                                           Extension = "",
                                           ModifiedDate = Convert.ToDateTime(dr["ModifiedDate"]),
                                           FileSize = 0
                                       }).ToList();
                }
                try { dtModifiedDate.Dispose(); } catch (Exception exDT) { }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(get_Files_ModifiedDate_FileByFile) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Reads the set's special BackupSet rows (USER_TYPE, HKEY_CLASSES_ROOT and WILDCARDS) into
        /// the inclusion, exclusion and wildcard lists. Rows are processed only when AutoSelect is
        /// on. Each list is replaced only when something was collected for it, so a list with no
        /// new entries keeps its earlier contents.
        /// </summary>
        private void get_Other_Exclusionss()
        {
            try
            {
                log.WriteLog("Process Other types...", LOG0, SESSION_LOG, "");
                DataTable dtOtherTypes = new DataTable();
                string sInc = "";
                string sExc = "";
                string sWFile = "";
                string sWFold = "";
                string sWVirt = "";
                // FilePath acts as a row-type marker here, not a real path, and these three
                // markers select the non-file rows.
                string sTypeFilter = " AND (FilePath = 'USER_TYPE' Or FilePath = 'HKEY_CLASSES_ROOT' Or FilePath = 'WILDCARDS') ";

                string sQuery = "SELECT ID, FilePath, FileName, FileExt, Type, Status FROM BackupSet WHERE SetNameID = " + BackupSet_Info.SetNameID + sTypeFilter + " ORDER BY FilePath, FileName, Type";
                dtOtherTypes = TeldeLioDAL.get_Data(sQuery, "Others");
                if (dtOtherTypes != null && dtOtherTypes.Rows.Count > 0 && BackupSet_Info.AutoSelect)
                {
                    for (int c = 0; c < dtOtherTypes.Rows.Count; c++)
                    {
                        // Each row has its own try, so one bad row is logged and skipped while the
                        // rest are still processed.
                        try
                        {
                            if (Convert.ToString(dtOtherTypes.Rows[c]["FilePath"]) == "USER_TYPE" ||
                                Convert.ToString(dtOtherTypes.Rows[c]["FilePath"]) == "HKEY_CLASSES_ROOT")
                            {
                                if (BackupSet_Info.AutoSelect)
                                {
                                    log.WriteLog("AutoSelect : Enabled.", LOG0, SESSION_LOG, "");
                                    // Status "2" puts the row's FileExt on the inclusion side, and
                                    // any other status puts it on the exclusion side. Values are
                                    // joined with spaces and split again at the end, so an
                                    // extension containing a space becomes two entries.
                                    if (Convert.ToString(dtOtherTypes.Rows[c]["Status"]) == "2")
                                    {
                                        if (!string.IsNullOrEmpty(sInc))
                                            sInc = sInc + " ";

                                        sInc = sInc + Convert.ToString(dtOtherTypes.Rows[c]["FileExt"]);
                                    }
                                    else
                                    {
                                        if (!string.IsNullOrEmpty(sExc))
                                            sExc = sExc + " ";

                                        sExc = sExc + Convert.ToString(dtOtherTypes.Rows[c]["FileExt"]);
                                    }
                                }
                                else
                                {
                                    log.WriteLog("AutoSelect is disabled.", LOG0, SESSION_LOG, "");
                                }
                            }
                            else if (Convert.ToString(dtOtherTypes.Rows[c]["FilePath"]) == "WILDCARDS")
                            {
                                string sFile = Convert.ToString(dtOtherTypes.Rows[c]["FileName"]);

                                if (!string.IsNullOrEmpty(sFile))
                                {
                                    // WILDCARDS rows are sorted by their delimiters. '%Docs%' goes
                                    // to the virtual list with the percent signs trimmed ('Docs').
                                    // '?temp?' goes to the folder list with its question marks
                                    // kept. Anything else, such as '*.bak', goes to the file list.
                                    if (sFile.StartsWith("%") && sFile.EndsWith("%"))
                                    {
                                        // Virtual names are joined with '*' while folder and file
                                        // patterns are joined with ':', so a pattern that contains
                                        // its own list's separator is split into several entries.
                                        if (!string.IsNullOrEmpty(sWVirt)) { sWVirt += "*"; }
                                        sWVirt += sFile.Trim(new char[] { '%' });
                                    }
                                    else if (sFile.StartsWith("?") && sFile.EndsWith("?"))
                                    {
                                        if (!string.IsNullOrEmpty(sWFold)) { sWFold += ":"; }
                                        sWFold += sFile;
                                    }
                                    else
                                    {
                                        if (!string.IsNullOrEmpty(sWFile)) { sWFile += ":"; }
                                        sWFile += sFile;
                                    }
                                }
                            }
                        }
                        catch (Exception inEx)
                        {
                            log.WriteLog("Error - " + inEx.Message, LOG3, SESSION_LOG, "S");
                        }
                    }
                }

                // For example, inclusion extensions 'doc' and 'xls' build sInc = 'doc xls', which
                // becomes a list of two entries.
                if (!string.IsNullOrEmpty(sInc))
                    lstFileInclusions = (sInc.Split(' ')).ToList();

                if (!string.IsNullOrEmpty(sExc))
                    lstFileExclusions = (sExc.Split(' ')).ToList();

                if (!string.IsNullOrEmpty(sWFile))
                    lstWILDCARD_FILE = (sWFile.Split(':')).ToList();

                if (!string.IsNullOrEmpty(sWFold))
                    lstWILDCARD_FOLDER = (sWFold.Split(':')).ToList();

                if (!string.IsNullOrEmpty(sWVirt))
                    lstWILDCARD_VIRTUAL = (sWVirt.Split('*')).ToList();

                log.WriteLog("Prepared Other types list.", LOG0, SESSION_LOG, "");

                try { dtOtherTypes.Dispose(); } catch (Exception exDT) { }
                dtOtherTypes = null;
            }
            catch (Exception ex)
            {
                log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Makes sure the Catalog table has a ProcessStage column. If it is missing, the column is
        /// added with a Text(1) and a Varchar(1) type and an empty default, and every existing row
        /// is then set to "4".
        /// </summary>
        private void add_ProcessStage()
        {
            DataTable dtCatalog = new DataTable();
            string sResult = "";
            try
            {
                // This assigns the form-level sQuery field rather than a local variable, so the
                // field holds this query afterwards.
                sQuery = "SELECT Top 1 * FROM [Catalog]";
                dtCatalog = TeldeLioDAL.get_Data(sQuery, "Catalog");
                if (dtCatalog != null)
                {
                    // A null result from CheckColumnExists is treated as a missing column. The
                    // single-row read is there to get the table's columns for that check.
                    sResult = TeldeLioDAL.CheckColumnExists(dtCatalog, "ProcessStage");
                    if (sResult == null)
                    {
                        TeldeLioDAL.AddFieldsWithDefault("Catalog", "ProcessStage", "Text(1)", "Varchar(1)", "");

                        try //update existing catalog files
                        {
                            // A failed update is logged, but the success message below is still
                            // written, so that message only confirms the column was added.
                            TeldeLioDAL.UpdateFieldsWithDefault("Catalog", "ProcessStage", "4");
                        }
                        catch (Exception exUp)
                        {
                            log.WriteLog("Error(add_ProcessStage) - " + exUp.Message, LOG3, SESSION_LOG, "S");
                        }
                        log.WriteLog("Column ProcessStage added successfully to Catalog table.", LOG0, SESSION_LOG, "");
                    }
                }
                try { dtCatalog.Dispose(); } catch (Exception exDT) { }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(add_ProcessStage) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Loads the SetNames row whose ID is BackupSet_Info.SetNameID into BackupSet_Info: the
        /// name, the image-backup flag, the backup type, the auto-select flag and the decrypted SQL
        /// instance credentials. When no row matches, those fields keep their earlier values.
        /// </summary>
        public void get_BackupSet_Info()
        {
            DataTable dtSet = new DataTable();
            try
            {
                string sQuery = "SELECT * FROM SetNames WHERE ID = " + BackupSet_Info.SetNameID;
                dtSet = TeldeLioDAL.get_Data(sQuery, "BackupSet");
                if (dtSet != null)
                {
                    if (dtSet.Rows.Count > 0)
                    {
                        BackupSet_Info.BackupSetName = Convert.ToString(dtSet.Rows[0]["Name"]);
                        // BMR is set only for an exact, case-sensitive match with "Full Image
                        // Backup".
                        if (BackupSet_Info.BackupSetName == "Full Image Backup")
                            BackupSet_Info.BMR = true;
                        else
                            BackupSet_Info.BMR = false;

                        BackupSet_Info.BackupType = Convert.ToInt16(dtSet.Rows[0]["BUType"]);
                        // Convert.ToBoolean throws on a DBNull AutoSelect, and the outer catch
                        // then logs it, leaving SQL_Instance, the SQL credentials and BackupAudit
                        // unassigned for this call.
                        BackupSet_Info.AutoSelect = Convert.ToBoolean(dtSet.Rows[0]["AutoSelect"]);
                        BackupSet_Info.SQL_Instance = Convert.ToString(dtSet.Rows[0]["SQLInstance"]);
                        BackupSet_Info.SQL_User = Convert.ToString(dtSet.Rows[0]["SQLUser"]);
                        BackupSet_Info.SQL_Pass = Convert.ToString(dtSet.Rows[0]["SQLPass"]);
                        // BackupAudit is reset to false each time a row is loaded.
                        BackupSet_Info.BackupAudit = false;

                        // SQL_User and SQL_Pass are read in encrypted form and replaced in place
                        // by their decrypted text.
                        cCryptoSys cDec = new cCryptoSys();
                        BackupSet_Info.SQL_User = cDec.stringDecrypt(BackupSet_Info.SQL_User, "SYS_KEY_PLACEHOLDER");
                        BackupSet_Info.SQL_Pass = cDec.stringDecrypt(BackupSet_Info.SQL_Pass, "SYS_KEY_PLACEHOLDER");
                    }

                    try
                    {
                        // This sits outside the row-count check, so when no row matched it uses
                        // whatever BackupType was already set. Any exception from add_LastBaseName
                        // is ignored.
                        if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)//patch audit
                            add_LastBaseName();
                    }
                    catch
                    { }
                }
                try { dtSet.Dispose(); } catch (Exception exDT) { }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(get_BackupSet_Info) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            // The table is released and the reference cleared even when the load failed, since
            // this line is outside the try.
            dtSet = null;
        }
    }
}
