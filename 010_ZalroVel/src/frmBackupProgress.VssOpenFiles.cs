/*
 * Runs the open-file snapshot stage of a backup for the progress form and records how each open
 * file fared. The 32-bit method launches the rbVssLibrary.exe helper and follows it through an INI
 * file, which GetVssStatus reads into the shared isVssBackupRunning and isVssBackupSuccess
 * strings. The 64-bit method drives an in-process vssLib64 client instead. In both, a loop over
 * mcPrepSet state starts the snapshot on one pass, sets VssOpenFileBackupStarted and waits for it
 * to stop. The next pass calls UpdateVssOpenFileList and tallies each file into Counter,
 * lstVSSCompletedFiles and, through WriteExcp_VSS, the audit table. Smaller helpers delete files,
 * detect 64-bit mode and build catalog entries.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

using Microsoft.Win32;
using VssLibrary;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        /// <summary>
        /// 32-bit path: it reads any leftover helper status, takes the open-file list from
        /// mcPrepSet and runs the start/result loop below. Every branch taken once the snapshot is
        /// marked started ends in a break, so the loop ends on the pass after the launch at the
        /// latest. An exception outside the per-file blocks ends the method and is logged with the
        /// phase reached.
        /// </summary>
        public void BCVssOpenFilesProcess32()
        {
            strPrepareProgress = "Scanning Open File.. Please Wait...";
            string PluginPath = string.Empty;
            // The INI file beside the executable links this method and the helper. The file list
            // and status keys are written into it here, and GetVssStatus reads the status back.
            PluginPath = AppendBS(Application.StartupPath) + "rbvssfiles.ini";
            // Loads the shared status strings before the first pass. The result branch later
            // converts isVssBackupRunning with Convert.ToBoolean, so it must hold boolean text by
            // then.
            GetVssStatus(PluginPath);
            // iPhase marks how far the method got. It is written to the session log at each step
            // and included in the outer catch's message, so a failure can be placed.
            Int32 iPhase = 0;
            try
            {
                // mcPrepSet is created only when absent. An existing instance is reused together
                // with its started and finished flags, so a snapshot already marked started goes
                // straight to the result branch.
                if (mcPrepSet == null)
                {
                    mcPrepSet = new cPrepSet();
                }

                Dictionary<string, cFile> VSSList = new Dictionary<string, cFile>();
                iPhase = 1;
                log.WriteLog("BCVssOpenFilesProcess32 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                // One cFile per open file. The count read from this dictionary sizes sFiles and
                // gates every pass of the loop.
                VSSList = mcPrepSet.VSSOpenFilesList();

                Int64 iVssCount = VSSList.Count;
                // With no open files the method returns before the loop, so the reset of
                // strPrepareProgress at the end is not reached on this path.
                if (iVssCount <= 0)
                {
                    return;
                }
                string[] sFiles;
                // The count is at least 1 here, so both branches give one slot per file: 3 files
                // give a 3-slot array and 1 file gives a 1-slot array.
                if (iVssCount > 1)
                {
                    sFiles = new string[iVssCount];
                }
                else
                {
                    sFiles = new string[1];
                }

                while (true)
                {
                    iPhase = 2;
                    log.WriteLog("BCVssOpenFilesProcess32 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                    // Leaves the loop when mcPrepSet needs no files or the list is empty.
                    // iVssCount keeps the value read above for the whole loop.
                    if (!(mcPrepSet.VssRequiredFileCount > 0 && iVssCount > 0))
                    {
                        break;
                    }

                    // The snapshot was started on an earlier pass or before this call, so its
                    // outcome is read instead of starting another.
                    if (mcPrepSet.VssOpenFileBackupStarted == true)
                    {
                        iPhase = 3;
                        log.WriteLog("BCVssOpenFilesProcess32 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                        iPhase = 31;
                        // isVssBackupRunning was last set by GetVssStatus. Convert.ToBoolean
                        // accepts "True" or "False" in any case and throws on other text, which
                        // the outer catch logs with phase 31.
                        bool IsProcessRunning = Convert.ToBoolean(isVssBackupRunning.ToString());
                        if (IsProcessRunning == true)
                        {
                            iPhase = 4;
                            log.WriteLog("BCVssOpenFilesProcess32 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                            // Still running: on cancel the helper is told to stop, the stage is
                            // marked finished, and every required file counts as a copy error (5
                            // required files give an error count of 5). Either way the loop ends
                            // here without reading per-file results.
                            if (bCanceled == true)
                            {
                                vssLib.CancelBackup();
                                mcPrepSet.VssOpenFileBackupFinished = true;
                                mcPrepSet.VssFileCopyErrorCount = mcPrepSet.VssRequiredFileCount;
                                break;
                            }
                            break;
                        }
                        else
                        {
                            iPhase = 5;
                            log.WriteLog("BCVssOpenFilesProcess32 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                            // The == comparison with the INI text is ordinal and case-sensitive,
                            // unlike the Convert.ToBoolean check above, so "true" in lower case
                            // takes the else branch.
                            if (isVssBackupSuccess == "True")
                            {
                                iPhase = 51;
                                // Marks the stage finished, then lets mcPrepSet fold the results
                                // into mColOpenFiles. The loop below walks mColOpenFiles rather
                                // than VSSList.
                                mcPrepSet.VssOpenFileBackupFinished = true;
                                mcPrepSet.UpdateVssOpenFileList(VSSList);
                                iPhase = 52;
                                if (!(mcPrepSet.mColOpenFiles.Count > 0))
                                {
                                    break;
                                }
                                iPhase = 53;

                                foreach (KeyValuePair<string, cFile> eFile in mcPrepSet.mColOpenFiles)
                                {
                                    try
                                    {
                                        iPhase = 54;
                                        cFile Vssfile = eFile.Value;
                                        // 528 is the only ErrorNumber treated as a failure. Every
                                        // other value counts as a success and puts the file on
                                        // lstVSSCompletedFiles.
                                        if (Vssfile.ErrorNumber == 528)
                                        {
                                            iPhase = 55;
                                            Counter.VSS_Failed++;
                                            DataTable dtCheckFile = new DataTable();
                                            dtCheckFile = null;
                                            // Looks for an audit row already written for this file
                                            // in this backup set. Single quotes in the name are
                                            // doubled for the SQL literal, so a'b.txt becomes
                                            // 'a''b.txt'.
                                            string sCheckFile = "SELECT * FROM [BackupAuditLog] WHERE [SetNameID] = " + BackupSet_Info.SetNameID + " And [FileName] = '" + (Vssfile.OriginalName.ToString()).Replace("'", "''") + "'  ORDER BY [ID]";
                                            dtCheckFile = TeldeLioDAL.get_Data(sCheckFile, "BackupAuditLog");
                                            // A matching row means this file was already reported,
                                            // so only the phase changes. With no row, or with a
                                            // null table, the failure is written to the audit
                                            // table and the backup log, and the not-prepared count
                                            // goes up.
                                            if (dtCheckFile != null && dtCheckFile.Rows.Count > 0)
                                            {
                                                iPhase = 56;
                                            }
                                            else
                                            {
                                                iPhase = 57;
                                                WriteExcp_VSS(Vssfile.OriginalName.ToString(), Vssfile.ErrorString.ToString(), 528);
                                                iPhase = 58;
                                                log.WriteLog("WARN(VSS): " + Vssfile.ErrorString.ToString() + " for File : " + Vssfile.OriginalName.ToString(), LOG0, BACKUP_LOG, "S");

                                                if (mcPrepSet != null)
                                                {
                                                    mcPrepSet.IncrementFilesNotPrepared();
                                                }
                                            }
                                            // An exception from Dispose is swallowed here rather
                                            // than reaching the per-file catch, so it leaves no
                                            // log line.
                                            try
                                            {
                                                dtCheckFile.Dispose();
                                            }
                                            catch (System.Exception exVssc) { }
                                        }
                                        else
                                        {
                                            iPhase = 59;
                                            Counter.VSS_Success++;
                                            lstVSSCompletedFiles.Add(Vssfile);
                                            log.WriteLog("VSS-Success - " + Vssfile.OriginalName.ToString(), LOG1, BACKUP_LOG, "S");
                                        }
                                    }
                                    catch (System.Exception exVss)
                                    {
                                        // A failure on one file is logged with its phase, and the
                                        // loop goes on to the next file, so the tallies still
                                        // cover the rest.
                                        log.WriteLog("Excp(BCVssOpenFilesProcess32) - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                                    }
                                }
                                // Results are tallied once, then the outer loop ends.
                                break;
                            }
                            else
                            {
                                // The helper did not report success. The per-file tally is the
                                // same as in the success branch, with numThreads set to 1 first.
                                iPhase = 6;
                                log.WriteLog("BCVssOpenFilesProcess32 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                                numThreads = 1;
                                mcPrepSet.VssOpenFileBackupFinished = true;
                                mcPrepSet.UpdateVssOpenFileList(VSSList);
                                iPhase = 61;
                                if (!(mcPrepSet.mColOpenFiles.Count > 0))
                                {
                                    break;
                                }
                                iPhase = 62;
                                // Walks the mColOpenFiles refreshed just above, the same way as
                                // the success branch.
                                foreach (KeyValuePair<string, cFile> eFile in mcPrepSet.mColOpenFiles)
                                {
                                    try
                                    {
                                        iPhase = 63;
                                        cFile Vssfile = eFile.Value;
                                        if (Vssfile.ErrorNumber == 528)
                                        {
                                            iPhase = 64;
                                            Counter.VSS_Failed++;
                                            DataTable dtCheckFile = new DataTable();
                                            dtCheckFile = null;
                                            string sCheckFile = "SELECT * FROM [BackupAuditLog] WHERE [SetNameID] = " + BackupSet_Info.SetNameID + " And [FileName] = '" + (Vssfile.OriginalName.ToString()).Replace("'", "''") + "'  ORDER BY [ID]";
                                            dtCheckFile = TeldeLioDAL.get_Data(sCheckFile, "BackupAuditLog");
                                            if (dtCheckFile != null && dtCheckFile.Rows.Count > 0)
                                            {
                                                iPhase = 65;
                                            }
                                            else
                                            {
                                                iPhase = 66;
                                                WriteExcp_VSS(Vssfile.OriginalName.ToString(), Vssfile.ErrorString.ToString(), 528);
                                                log.WriteLog("WARN(VSS): " + Vssfile.ErrorString.ToString() + " for File : " + Vssfile.OriginalName.ToString(), LOG0, BACKUP_LOG, "S");

                                                if (mcPrepSet != null)
                                                {
                                                    mcPrepSet.IncrementFilesNotPrepared();
                                                }

                                            }
                                            try
                                            {
                                                dtCheckFile.Dispose();
                                            }
                                            catch (System.Exception exVssc) { }
                                        }
                                        else
                                        {
                                            iPhase = 67;
                                            Counter.VSS_Success++;
                                            lstVSSCompletedFiles.Add(Vssfile);
                                            log.WriteLog("VSS-Success - " + Vssfile.OriginalName.ToString(), LOG1, BACKUP_LOG, "S");
                                        }
                                    }
                                    catch (System.Exception exVss)
                                    {
                                        log.WriteLog("Excp(BCVssOpenFilesProcess32) - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                                    }
                                }
                                break;
                            }
                        }
                    }
                    else
                    {
                        // First pass: a fresh snapshot is started, and arrVssCompItems gets a new
                        // empty list for this run.
                        arrVssCompItems = new ArrayList();
                        iPhase = 7;
                        log.WriteLog("BCVssOpenFilesProcess32 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                        iPhase = 8;
                        log.WriteLog("BCVssOpenFilesProcess32 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                        // A cancel before launch marks every required file as a copy error. The
                        // steps below still run.
                        if (bCanceled == true)
                        {
                            mcPrepSet.VssFileCopyErrorCount = mcPrepSet.VssRequiredFileCount;
                        }

                        // The temp folder is created if absent, because its path is the helper's
                        // only argument.
                        string VssFolder = AppendBS(VssTempFolder);
                        if (!Directory.Exists(VssFolder))
                        {
                            Directory.CreateDirectory(VssFolder);
                        }

                        log.WriteLog("[Open File] - VssTempFolder - " + VssFolder, LOG1, BACKUP_LOG, "S");

                        iPhase = 9;
                        log.WriteLog("BCVssOpenFilesProcess32 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                        int iVssLoopCount = 1;
                        bOpenFilesBackupInProgress = false;
                        if (bOpenFilesBackupInProgress)
                        {
                            break;
                        }

                        string VSSFileFilter = string.Empty;
                        // The helper's INI file is opened here to receive the file list and the
                        // start-up status keys.
                        INIFile strFileNames = new INIFile(PluginPath);

                        if (VSSList.Count > 0)
                        {
                            // Each file takes the next sFiles slot, the first file at index 0. Its
                            // name is also appended to a semicolon-separated list: C:\a.txt then
                            // C:\b.txt give "C:\a.txt;C:\b.txt".
                            foreach (KeyValuePair<string, cFile> eFile in VSSList)
                            {
                                try
                                {
                                    cFile openFile = eFile.Value;
                                    sFiles[iVssLoopCount - 1] = openFile.OriginalName;
                                    if (string.IsNullOrEmpty(VSSFileFilter))
                                    {
                                        VSSFileFilter = openFile.OriginalName.ToString();
                                    }
                                    else
                                    {
                                        VSSFileFilter = VSSFileFilter + ";" + openFile.OriginalName.ToString();
                                    }
                                    log.WriteLog("[Open File] File added for VSS Snapshot backup - " + Convert.ToString(iVssLoopCount) + "-" + openFile.OriginalName, LOG1, BACKUP_LOG, "S");
                                    // The counter only advances after a file is added. A file that
                                    // throws before this line leaves its slot to be overwritten by
                                    // the next file.
                                    iVssLoopCount++;
                                }
                                catch (System.Exception exVss)
                                {
                                    log.WriteLog("Excp(BCVssOpenFilesProcess32) - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                                }
                            }
                        }
                        // The joined list goes into the OFA section of the INI file before the
                        // helper starts, so it is already in place when the process launches.
                        strFileNames.WriteSection("OFA", VSSFileFilter);
                        log.WriteLog("[Open File] Starting VSS Snapshot Backup.", LOG1, BACKUP_LOG, "S");

                        bOpenFilesBackupInProgress = true;

                        string VssExe = string.Empty;
                        string Arguments = string.Empty;
                        string tempFolder = string.Empty;
                        tempFolder = AppendBS(VssTempFolder);
                        // The helper executable is taken from the application's own startup
                        // folder.
                        VssExe = AppendBS(Application.StartupPath) + "rbVssLibrary.exe";
                        Arguments = " " + tempFolder;
                        // The status keys are reset to running and not successful before launch,
                        // so a result left by an earlier run cannot be read as this run's outcome.
                        strFileNames.IniWriteValue("VSSBackup", "BackupRunning", "True");
                        strFileNames.IniWriteValue("VSSBackup", "BackupSuccess", "False");

                        // Starts the helper with no window, passing the temp folder as its
                        // argument, and blocks this thread until the process exits.
                        Process VssProc = new Process();
                        VssProc.StartInfo.FileName = VssExe;
                        VssProc.StartInfo.Arguments = Arguments;
                        VssProc.StartInfo.CreateNoWindow = true;
                        VssProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                        VssProc.Start();
                        VssProc.WaitForExit();
                        // Set after the helper exits, so the next loop pass takes the result
                        // branch.
                        mcPrepSet.VssOpenFileBackupStarted = true;

                        bool IsProcessRunning;
                        try
                        {
                            IsProcessRunning = false;
                            // Check to see if the backup is in progress
                            do
                            {
                                // Polls the INI status until it stops saying running. GetVssStatus
                                // also reports not running once no rbVssLibrary process is open,
                                // so a helper that exited without rewriting the file still ends
                                // the loop.
                                GetVssStatus(PluginPath);
                                IsProcessRunning = Convert.ToBoolean(isVssBackupRunning);
                            } while (IsProcessRunning);
                        }
                        catch (System.Exception ex)
                        {
                            // A failed status read is logged, and the outer loop moves on to its
                            // next pass, which reads the result.
                            log.WriteLog("Excp(VSS) - " + ex.Message, LOG0, SESSION_LOG, "S");
                        }
                    }
                }
            }
            catch (System.Exception xvVss)
            {
                // Any unhandled failure ends the whole stage. The message carries the last phase
                // reached.
                log.WriteLog("(Excp(BCVssOpenFilesProcess32()) - " + xvVss.Message + " in Phase " + Convert.ToString(iPhase), LOG0, BACKUP_LOG, "S");
            }
            // Clears the progress text once the loop has ended or an exception has been logged.
            strPrepareProgress = "";
        }

        /// <summary>
        /// 64-bit path: the same start/result loop as the 32-bit method, except that the vssLib64
        /// client object runs the snapshot. Its isBackupRunning and BackupSuccess properties take
        /// the place of the INI file and the process check.
        /// </summary>
        public void BCVssOpenFilesProcess64()
        {
            Int32 iPhase = 0;
            strPrepareProgress = "Scanning Open File.. Please Wait...";
            try
            {
                if (mcPrepSet == null)
                {
                    mcPrepSet = new cPrepSet();
                }
                string QtcFolder;

                Dictionary<string, cFile> VSSList = new Dictionary<string, cFile>();
                iPhase = 1;
                VSSList = mcPrepSet.VSSOpenFilesList();
                Int64 iVssCount = VSSList.Count;

                log.WriteLog("BCVssOpenFilesProcess64 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");

                if (iVssCount <= 0)
                {
                    return;
                }
                string[] sFiles;
                if (iVssCount > 1)
                {
                    sFiles = new string[iVssCount];
                }
                else
                {
                    sFiles = new string[1];
                }

                while (true)
                {
                    iPhase = 2;
                    log.WriteLog("BCVssOpenFilesProcess64 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                    if (!(mcPrepSet.VssRequiredFileCount > 0 && iVssCount > 0))
                    {
                        break;
                    }

                    if (mcPrepSet.VssOpenFileBackupStarted == true)
                    {
                        iPhase = 3;
                        log.WriteLog("BCVssOpenFilesProcess64 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                        // A started snapshot with no client to ask ends the loop without tallying
                        // any results.
                        if (vssLib64 == null)
                        {
                            break;
                        }
                        iPhase = 31;
                        // The client's own flag replaces the INI status read in the 32-bit method.
                        bool IsProcessRunning = vssLib64.isBackupRunning;
                        if (IsProcessRunning == true)
                        {
                            iPhase = 4;
                            log.WriteLog("BCVssOpenFilesProcess64 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                            // On cancel the running client backup is stopped and all required
                            // files count as copy errors. The loop ends whether or not a cancel
                            // was requested.
                            if (bCanceled == true)
                            {
                                vssLib64.CancelBackup();
                                mcPrepSet.VssOpenFileBackupFinished = true;
                                mcPrepSet.VssFileCopyErrorCount = mcPrepSet.VssRequiredFileCount;
                                break;
                            }
                            break;
                        }
                        else
                        {
                            iPhase = 5;
                            log.WriteLog("BCVssOpenFilesProcess64 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                            // This branch runs when the client reports BackupSuccess as false. It
                            // marks the stage finished and tallies each file in mColOpenFiles. The
                            // else branch does the same after setting numThreads to 1.
                            if (vssLib64.BackupSuccess == false)
                            {
                                iPhase = 51;
                                mcPrepSet.VssOpenFileBackupFinished = true;
                                mcPrepSet.UpdateVssOpenFileList(VSSList);
                                iPhase = 52;
                                if (!(mcPrepSet.mColOpenFiles.Count > 0))
                                {
                                    break;
                                }
                                iPhase = 53;

                                // Walks mColOpenFiles as filled by UpdateVssOpenFileList, applying
                                // the same 528 test as the 32-bit method.
                                foreach (KeyValuePair<string, cFile> eFile in mcPrepSet.mColOpenFiles)
                                {
                                    try
                                    {
                                        iPhase = 54;
                                        cFile Vssfile = eFile.Value;
                                        if (Vssfile.ErrorNumber == 528)
                                        {
                                            iPhase = 55;
                                            Counter.VSS_Failed++;
                                            DataTable dtCheckFile = new DataTable();
                                            dtCheckFile = null;
                                            string sCheckFile = "SELECT * FROM [BackupAuditLog] WHERE [SetNameID] = " + BackupSet_Info.SetNameID + " And [FileName] = '" + (Vssfile.OriginalName.ToString()).Replace("'", "''") + "'  ORDER BY [ID]";
                                            dtCheckFile = TeldeLioDAL.get_Data(sCheckFile, "BackupAuditLog");
                                            // This is the negation of the existence test used in
                                            // the other branches: no table or no rows means the
                                            // failure is recorded now.
                                            if (dtCheckFile == null || dtCheckFile.Rows.Count <= 0)
                                            {
                                                iPhase = 56;
                                                WriteExcp_VSS(Vssfile.OriginalName.ToString(), Vssfile.ErrorString.ToString(), 528);
                                                log.WriteLog("WARN(VSS): " + Vssfile.ErrorString.ToString() + " for File : " + Vssfile.OriginalName.ToString(), LOG0, BACKUP_LOG, "S");

                                                if (mcPrepSet != null)
                                                {
                                                    mcPrepSet.IncrementFilesNotPrepared();
                                                }
                                            }
                                            try
                                            {
                                                dtCheckFile.Dispose();
                                            }
                                            catch (System.Exception exVssc) { }
                                        }
                                        else
                                        {
                                            iPhase = 57;
                                            Counter.VSS_Success++;
                                            lstVSSCompletedFiles.Add(Vssfile);
                                            log.WriteLog("VSS-Success - " + Vssfile.OriginalName.ToString(), LOG1, BACKUP_LOG, "S");
                                        }
                                    }
                                    catch (System.Exception exVss)
                                    {
                                        log.WriteLog("Excp(BCVssOpenFilesProcess64) - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                                    }
                                }
                                break;
                            }
                            else
                            {
                                iPhase = 6;
                                log.WriteLog("BCVssOpenFilesProcess64 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                                numThreads = 1;
                                mcPrepSet.VssOpenFileBackupFinished = true;
                                mcPrepSet.UpdateVssOpenFileList(VSSList);
                                iPhase = 61;
                                if (!(mcPrepSet.mColOpenFiles.Count > 0))
                                {
                                    break;
                                }
                                iPhase = 62;
                                // Same per-file tally as the branch above, reached when
                                // BackupSuccess is true.
                                foreach (KeyValuePair<string, cFile> eFile in mcPrepSet.mColOpenFiles)
                                {
                                    try
                                    {
                                        iPhase = 63;
                                        cFile Vssfile = eFile.Value;
                                        if (Vssfile.ErrorNumber == 528)
                                        {
                                            iPhase = 64;
                                            Counter.VSS_Failed++;
                                            DataTable dtCheckFile = new DataTable();
                                            dtCheckFile = null;
                                            string sCheckFile = "SELECT * FROM [BackupAuditLog] WHERE [SetNameID] = " + BackupSet_Info.SetNameID + " And [FileName] = '" + (Vssfile.OriginalName.ToString()).Replace("'", "''") + "'  ORDER BY [ID]";
                                            dtCheckFile = TeldeLioDAL.get_Data(sCheckFile, "BackupAuditLog");
                                            if (dtCheckFile != null && dtCheckFile.Rows.Count > 0)
                                            {
                                                iPhase = 65;
                                            }
                                            else
                                            {
                                                iPhase = 66;
                                                WriteExcp_VSS(Vssfile.OriginalName.ToString(), Vssfile.ErrorString.ToString(), 528);
                                                log.WriteLog("WARN(VSS): " + Vssfile.ErrorString.ToString() + " for File : " + Vssfile.OriginalName.ToString(), LOG0, BACKUP_LOG, "S");

                                                if (mcPrepSet != null)
                                                {
                                                    mcPrepSet.IncrementFilesNotPrepared();
                                                }
                                            }
                                            try
                                            {
                                                dtCheckFile.Dispose();
                                            }
                                            catch (System.Exception exVssc) { }
                                        }
                                        else
                                        {
                                            iPhase = 67;
                                            Counter.VSS_Success++;
                                            lstVSSCompletedFiles.Add(Vssfile);
                                            log.WriteLog("VSS-Success - " + Vssfile.OriginalName.ToString(), LOG1, BACKUP_LOG, "S");
                                        }
                                    }
                                    catch (System.Exception exVss)
                                    {
                                        log.WriteLog("Excp(BCVssOpenFilesProcess64) - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                                    }
                                }
                                break;
                            }
                        }
                    }
                    else
                    {
                        iPhase = 7;
                        log.WriteLog("BCVssOpenFilesProcess64 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                        // The client is created on first use and kept in the field, so the result
                        // branch on the next pass can query it.
                        if (vssLib64 == null)
                        {
                            vssLib64 = new RemoteExchClient.VssClient();
                        }
                        iPhase = 8;
                        log.WriteLog("BCVssOpenFilesProcess64 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                        // A cancel before launch calls CancelBackup on the client and marks every
                        // required file as a copy error. The launch below still runs.
                        if (bCanceled == true)
                        {
                            vssLib64.CancelBackup();
                            mcPrepSet.VssFileCopyErrorCount = mcPrepSet.VssRequiredFileCount;
                        }

                        QtcFolder = AppendBS(VssTempFolder);
                        if (!Directory.Exists(QtcFolder))
                        {
                            Directory.CreateDirectory(QtcFolder);
                        }

                        log.WriteLog("[Open File] - VssTempFolder - " + QtcFolder, LOG1, BACKUP_LOG, "S");

                        iPhase = 9;
                        log.WriteLog("BCVssOpenFilesProcess64 - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                        int iVssLoopCount = 1;
                        bOpenFilesBackupInProgress = false;
                        if (bOpenFilesBackupInProgress)
                        {
                            break;
                        }

                        if (VSSList.Count > 0)
                        {
                            foreach (KeyValuePair<string, cFile> eFile in VSSList)
                            {
                                try
                                {
                                    cFile openFile = eFile.Value;
                                    // Fills sFiles in list order, slot 0 first. The N0 size format
                                    // adds group separators, so 1234567 logs as 1,234,567 under a
                                    // culture that uses commas.
                                    sFiles[iVssLoopCount - 1] = openFile.OriginalName;
                                    log.WriteLog("[Open File] File added for VSS Snapshot backup - " + Convert.ToString(iVssLoopCount) + "-" + openFile.OriginalName + " (Orig.Size: " + openFile.OriginalSize.ToString("N0") + " Bytes)", LOG1, BACKUP_LOG, "S");
                                    iVssLoopCount++;
                                }
                                catch (System.Exception exVss)
                                {
                                    log.WriteLog("Excp(BCVssOpenFilesProcess64) - Phase - " + iPhase, LOG3, SESSION_LOG, "S");
                                }
                            }
                        }

                        bOpenFilesBackupInProgress = true;
                        // Hands the temp folder, the "Full" argument and the sFiles array to the
                        // client. In this path the array, not a joined string, carries the file
                        // list.
                        vssLib64.PerformVSSVolumeBackup(QtcFolder, "Full", QtcFolder, sFiles, "");
                        // Set once the call returns, so the next pass reads the result.
                        mcPrepSet.VssOpenFileBackupStarted = true;

                        bool IsProcessRunning;
                        try
                        {
                            IsProcessRunning = false;
                            // Check to see if the backup is in progress
                            do
                            {
                                // Loops on the client's isBackupRunning until it turns false. An
                                // exception from the property is logged, and the outer loop goes
                                // on to its next pass.
                                IsProcessRunning = vssLib64.isBackupRunning;
                            } while (IsProcessRunning);
                        }
                        catch (System.Exception ex)
                        {
                            log.WriteLog("Excp(VSS) - " + ex.Message, LOG0, SESSION_LOG, "S");
                        }
                    }
                }
            }
            catch (System.Exception xvVss)
            {
                // Same outer handler as the 32-bit method: the stage ends and the last phase is
                // logged.
                log.WriteLog("Excp(BCVssOpenFilesProcess64()) - " + xvVss.Message + " in Phase " + Convert.ToString(iPhase), LOG0, BACKUP_LOG, "S");
            }
            strPrepareProgress = "";
        }

        /// <summary>
        /// Adds one BackupAuditLog row for a file: the current time, the set's SetNameID and
        /// Next_Extension, the file name in both File and Filename, the message and the code.
        /// DBConn.DB_Type picks OleDb for the Access type and SqlClient otherwise. Every failure is
        /// logged at LOG3 and not rethrown, so the caller carries on.
        /// </summary>
        private void WriteExcp_VSS(string sFileName, string sErrorMessage, long sErrorCode)
        {
            try
            {
                log.WriteLog("Calling WriteExcp_VSS()...", LOG3, SESSION_LOG, "S");
                
                string sql = "INSERT INTO [BackupAuditLog] ([DateStamp], [SetNameID], [Extension], [File], [Filename], [Exception], [ExcepCode])  VALUES " +
                                "(@DateStamp, @SetNameID, @Extension, @File, @Filename, @Exception, @ExcepCode)";
                
                // One SQL text with @ placeholders serves both providers.
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                {
                    using (OleDbConnection objOLEConnWEE = new OleDbConnection(DBConn.ConnectionString))
                    {
                        objOLEConnWEE.Open();

                        try
                        {
                            using (OleDbCommand objOLECmdWEE = new OleDbCommand(sql, objOLEConnWEE))
                            {
                                try
                                {
                                    // OleDb binds parameters by position, so they must be added in
                                    // the same order as the VALUES list. The time is sent as text
                                    // here but as a DateTime on the SqlClient branch.
                                    objOLECmdWEE.Parameters.AddWithValue("@DateStamp", DateTime.Now.ToString());
                                    objOLECmdWEE.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    objOLECmdWEE.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    objOLECmdWEE.Parameters.AddWithValue("@File", sFileName);
                                    objOLECmdWEE.Parameters.AddWithValue("@Filename", sFileName);
                                    objOLECmdWEE.Parameters.AddWithValue("@Exception", sErrorMessage);
                                    objOLECmdWEE.Parameters.AddWithValue("@ExcepCode", sErrorCode);
                                    objOLECmdWEE.ExecuteNonQuery();
                                }
                                catch (System.Exception exc)
                                {
                                    log.WriteLog("Excp(WriteExcp_VSS) - " + exc.Message, LOG3, SESSION_LOG, "S");
                                }
                                objOLECmdWEE.Dispose();
                            }
                        }
                        catch (System.Exception excp)
                        {
                            log.WriteLog("Excp(WriteExcp_VSS) - " + excp.Message, LOG3, SESSION_LOG, "S");
                        }
                        finally
                        {
                            objOLEConnWEE.Close();
                            objOLEConnWEE.Dispose();
                        }
                    }
                }
                else
                {
                    using (SqlConnection objSQLConnWEE = new SqlConnection(DBConn.ConnectionString))
                    {
                        objSQLConnWEE.Open();
                        try
                        {
                            using (SqlCommand objSQLCmdWEE = new SqlCommand(sql, objSQLConnWEE))
                            {
                                try
                                {
                                    // SqlClient matches parameters by name, and DateTime.Now goes
                                    // in as a typed DateTime value.
                                    objSQLCmdWEE.Parameters.AddWithValue("@DateStamp", DateTime.Now);
                                    objSQLCmdWEE.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    objSQLCmdWEE.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    objSQLCmdWEE.Parameters.AddWithValue("@File", sFileName);
                                    objSQLCmdWEE.Parameters.AddWithValue("@Filename", sFileName);
                                    objSQLCmdWEE.Parameters.AddWithValue("@Exception", sErrorMessage);
                                    objSQLCmdWEE.Parameters.AddWithValue("@ExcepCode", sErrorCode);
                                    objSQLCmdWEE.ExecuteNonQuery();
                                }
                                catch (System.Exception exc)
                                {
                                    log.WriteLog("Excp(WriteExcp_VSS) - " + exc.Message, LOG3, SESSION_LOG, "S");
                                }
                                objSQLCmdWEE.Dispose();
                            }
                        }
                        catch (System.Exception excp)
                        {
                            log.WriteLog("Excp(WriteExcp_VSS) - " + excp.Message, LOG3, SESSION_LOG, "S");
                        }
                        finally
                        {
                            objSQLConnWEE.Close();
                            objSQLConnWEE.Dispose();
                        }
                    }
                }
            }
            catch (System.Exception exc)
            {
                log.WriteLog("Excp(WriteExcp_VSS) - " + exc.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Removes a file if it exists, clearing its attributes first because File.Delete throws on
        /// a read-only file. If the file is still present after the first delete, one more attempt
        /// is made. The success message is written only when the first attempt removed the file,
        /// and any exception is logged rather than thrown.
        /// </summary>
        public void DeleteFile(string target_file)
        {
            try
            {
                if (File.Exists(target_file))
                {
                    File.SetAttributes(target_file, FileAttributes.Normal);
                    File.Delete(target_file);
                    if (File.Exists(target_file))
                    {
                        File.SetAttributes(target_file, FileAttributes.Normal);
                        File.Delete(target_file);
                    }
                    else
                    {
                        log.WriteLog("DeleteFile() - File Removed - " + target_file.ToString(), LOG3, SESSION_LOG, "S");
                    }
                }
            }
            catch (System.Exception exc)
            {
                log.WriteLog("Excp(DeleteFile()) - " + exc.Message, LOG3, SESSION_LOG, "S");
            }

        }

        /// <summary>
        /// Sets the shared isVssBackupRunning and isVssBackupSuccess strings from the VSSBackup
        /// section of the helper's INI file, or to "False" when the file is absent.
        /// </summary>
        private void GetVssStatus(string filepath)
        {
            try
            {
                if (File.Exists(filepath))
                {
                    INIFile strFileNames = new INIFile(filepath);
                    isVssBackupRunning = strFileNames.IniReadValue("VSSBackup", "BackupRunning");
                    isVssBackupSuccess = strFileNames.IniReadValue("VSSBackup", "BackupSuccess");
                }
                else
                {
                    isVssBackupRunning = "False";
                    isVssBackupSuccess = "False";
                }

                // A running flag is only believed while a process named rbVssLibrary is open.
                // Otherwise both values drop to "False", so a helper that exited without rewriting
                // the file counts as stopped.
                if (isVssBackupRunning == "True")
                {
                    bool bProcessRunning = false;
                    bProcessRunning = IsProcessOpen("rbVssLibrary");

                    if (!bProcessRunning)
                    {
                        isVssBackupRunning = "False";
                        isVssBackupSuccess = "False";
                    }
                }
            }
            catch (System.Exception exc)
            {
                log.WriteLog("Excp(GetVssStatus()) - " + exc.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Sets RKey.Is64Bit from the 64Bit value under the plugin's registry key, trying the
        /// native path first and the Wow6432Node path second. The flag becomes true when that value
        /// is true or the service named in the call is running, and false otherwise. With neither
        /// key present it is left unchanged, and any exception, such as a non-boolean value, is
        /// swallowed.
        /// </summary>
        private void check_64Bit()
        {
            try
            {
                // The key is opened with write access requested, the second argument being true.
                RegistryKey save_params = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", true);
                if (save_params == null)
                {
                    save_params = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", true);
                }

                if (save_params != null)
                {
                    RKey.Is64Bit = Convert.ToBoolean(save_params.GetValue("64Bit", "False"));
                    if (RKey.Is64Bit == true || isServiceRunning("Exchange Backup Agent"))
                    {
                        RKey.Is64Bit = true;
                    }
                    else
                    {
                        RKey.Is64Bit = false;
                    }
                }
            }
            catch (Exception excp)
            {
            }
        }

        /// <summary>
        /// Reports whether the named Windows service is in the Running state. StartPending, Paused
        /// and other states give false. A service that does not exist makes Status throw, which
        /// also returns false.
        /// </summary>
        public bool isServiceRunning(string servicename)
        {
            log.WriteLog("[Debug Prep] - isServiceRunning: Begin", LOG3, DEBUG_LOG, "S");
            try
            {
                System.ServiceProcess.ServiceController sc = new System.ServiceProcess.ServiceController(servicename);

                if (sc.Status == System.ServiceProcess.ServiceControllerStatus.Running)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception exc)
            {
                return false;
            }
        }

        /// <summary>
        /// Builds one BitBackup entry per path in lstVSSFiles from that path's Delimon FileInfo and
        /// passes it to Append_Catalog_BitBkup_VSS, with LPathID 0 for every entry. A path that
        /// fails is logged and skipped, so the rest are still cataloged.
        /// </summary>
        private void process_BitBkup_VSS()
        {
            try
            {
                log.WriteLog("process_BitBkup_VSS()...", LOG3, SESSION_LOG, "S");
                if (lstVSSFiles.Count > 0)
                {
                    for (int i = 0; i < lstVSSFiles.Count; i++)
                    {
                        try
                        {
                            string sMyLongFileName = lstVSSFiles[i].ToString();
                            Delimon.Win32.IO.FileInfo fRF = new Delimon.Win32.IO.FileInfo(sMyLongFileName);
                            // objBitBkup is a shared field, replaced with a new object for each
                            // file before its values are filled in.
                            objBitBkup = new BitBackup();
                            objBitBkup.FileName = fRF.FullName;
                            objBitBkup.FileExt = fRF.Extension;
                            objBitBkup.ModifiedDate = fRF.LastWriteTimeUtc;
                            // ToUniversalTime returns a Utc-kind value unchanged. A Local or
                            // Unspecified value would be shifted by the local offset.
                            objBitBkup.ModifiedDate = objBitBkup.ModifiedDate.ToUniversalTime();
                            objBitBkup.LPathID = 0;
                            objBitBkup.FileSize = fRF.Length;
                            Append_Catalog_BitBkup_VSS(objBitBkup);
                        }
                        catch (System.Exception excx)
                        {
                            log.WriteLog("Excp(process_BitBkup_VSS) - " + excx.Message, LOG0, BACKUP_LOG, "S");
                        }
                    }
                }
            }
            catch (System.Exception exc)
            {
                log.WriteLog("Excp(process_BitBkup_VSS) - " + exc.Message, LOG0, BACKUP_LOG, "S");
            }
        }
    }
}
