/*
 * Runs the scan phase of a backup. It reads the include and exclude rows of the current backup set
 * from the BackupSet table and walks the drives, folders and files they name. Files that pass the
 * exclusion filter are written into numbered transaction databases. get_ExcludedFiless fills
 * lstExcludedFiles and lstExcludedFolders, and get_IncludedFiles reads both, in its filter and
 * through the folder walk, so exclusions apply only if it runs second. Results travel through
 * shared form fields such as lstIncludedFiles, lstExcludedFiles, lstFinalList, lpTop and lpSub
 * rather than through return values alone. Most steps poll sBackupProgressStatus for "CANCEL", and
 * most failures are logged and swallowed so the scan carries on.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Linq;
using System.Diagnostics;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Experimental.IO;
using Microsoft.Win32;
using System.ServiceProcess;
using System.Runtime.InteropServices;
using System.Security.Principal;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        /// <summary>
        /// Drives the include pass and the scan summary. It loads the include rows, enumerates
        /// them, drops excluded paths and writes the survivors to a fresh transaction database. It
        /// then handles queued VSS files for BitBackup, re-queued failed files, cancellation, the
        /// audit update and the closing log lines. An exception that escapes the inner handlers is
        /// logged to the session log and ends the pass, so in that case the summary lines are not
        /// written.
        /// </summary>
        private void get_IncludedFiles()
        {
            DataTable dt = new DataTable();
            string sQry;
            List<Included_Files> lstfinal, lstMain, lstMI;

            try
            {
                log.WriteLog("Process Included files...", LOG2, SESSION_LOG, "S");

                // Only rows with Status 2 for this set are read, and the four pseudo paths are
                // left out, so Process_Included_Files never sees them. Ordering by path, name and
                // type fixes the order in which the roots are walked.
                sQry = "SELECT ID, FilePath, FileName, FileExt, Type FROM BackupSet WHERE Status = 2 " +
                       "AND SetNameID = " + BackupSet_Info.SetNameID + " " +
                       "AND FilePath <> 'USER_TYPE' AND FilePath <> 'ADDED_PLUGINS' " +
                       "AND FilePath <> 'HKEY_CLASSES_ROOT' AND FilePath <> 'WILDCARDS'  " +
                       "ORDER BY FilePath, FileName, Type";

                log.WriteLog("Query - " + sQry, LOG3, SESSION_LOG, "S");
                dt = TeldeLioDAL.get_Data(sQry, "Include");

                // lpAllDirs is emptied before any enumeration, so nothing gathered by an earlier
                // pass carries over into this one.
                lpAllDirs.Clear();

                if (dt != null)
                {
                    if (dt.Rows.Count > 0)
                    {
                        log.WriteLog("Included files - " + dt.Rows.Count.ToString(), LOG2, SESSION_LOG, "S");
                        // With auto-select on, drive info is gathered only when RKey.OverrideAS is
                        // false and lstFileInclusions has entries, and SkipASInclusions records
                        // that this happened. In every other case auto-select is switched off on
                        // BackupSet_Info for the rest of the run.
                        if (BackupSet_Info.AutoSelect == true)
                        {
                            if (RKey.OverrideAS == false && lstFileInclusions.Count > 0)
                            {
                                get_Drives_Info();
                                SkipASInclusions = true;
                            }
                            else
                            {
                                BackupSet_Info.AutoSelect = false;
                            }
                        }

                        // Process_Included_Files returns the shared lstIncludedFiles field, so
                        // this assignment keeps that same list object.
                        lstIncludedFiles = Process_Included_Files(dt);

                        // A cancelled scan and a BitBackup run both skip the filter and the
                        // catalog write. For BitBackup only the VSS block below acts in this
                        // method. The cancel test uses ToUpper, so "cancel" and "Cancel" match
                        // too.
                        if (sBackupProgressStatus.ToUpper() != "CANCEL" && BackupSet_Info.BackupType != (int)BPCentral_BackupType.BitBackup)
                        {
                            // Keeps an included entry only if no excluded entry has exactly the
                            // same Filepath, compared as case-sensitive strings. The check is a
                            // nested scan, so 10,000 files against 500 exclusions can take up to
                            // 5,000,000 comparisons.
                            lstfinal = lstIncludedFiles.Where(x => !lstExcludedFiles.Any(y => x.Filepath == y.Filepath)).ToList();
                            lstIncludedFiles = lstfinal;

                            if (lstfinal.Count > 0)
                            {
                                // gen_Trans_DB runs before the catalog write, so a new numbered
                                // database exists and DBConn points at it when Append_Catalog is
                                // called.
                                gen_Trans_DB();

                                // The survivors are copied into a separate list before
                                // Append_Catalog. lstfinal and lstIncludedFiles are now one object
                                // and are cleared right after the call, which would also empty a
                                // list passed by reference.
                                lstMain = new List<Included_Files>();
                                lstMain.AddRange(lstfinal);

                                Append_Catalog(lstMain);
                                lstfinal.Clear();
                                lstIncludedFiles.Clear();
                            }

                            // lstFinalList is reset whether or not anything was written, so later
                            // steps do not see entries left in it.
                            lstFinalList.Clear();
                        }
                    }
                    else if (BackupSet_Info.AutoSelect == true && RKey.OverrideAS == false)
                    {
                        if (lstFileInclusions.Count > 0)
                        {
                            get_Drives_Info();
                        }

                        if (BackupSet_Info.BackupType != (int)BPCentral_BackupType.BitBackup)
                        {
                            lstMI = lstIncludedFiles.Where(x => !lstExcludedFiles.Any(y => x.Filepath == y.Filepath)).ToList();
                            lstIncludedFiles = lstMI;

                            if (lstMI.Count > 0)
                            {
                                gen_Trans_DB();

                                lstMain = new List<Included_Files>();
                                lstMain.AddRange(lstMI);

                                Append_Catalog(lstMain);
                                lstMI.Clear();
                                lstIncludedFiles.Clear();
                            }

                            lstFinalList.Clear();
                        }

                    }
                    //Process VSS files
                    if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup && lstVSSFiles.Count > 0)
                    {
                        // Entered only for BitBackup runs with queued VSS files, and only when the
                        // include query returned a table. RKey.Is64Bit picks the 64-bit or the
                        // 32-bit handler. If the handler throws, the error is logged and whatever
                        // lstVSSCompletedFiles holds at that point is still processed below.
                        log.WriteLog("VSS Files Count - " + lstVSSFiles.Count, LOG3, SESSION_LOG, "S");
                        if (RKey.Is64Bit == true)
                        {
                            log.WriteLog("VSS - 64Bit OS", LOG3, SESSION_LOG, "S");
                        }
                        else
                        {
                            log.WriteLog("VSS - 32Bit OS", LOG3, SESSION_LOG, "S");
                        }
                        try
                        {
                            if (RKey.Is64Bit == true)
                            {
                                BCVssOpenFilesProcess64();
                            }
                            else
                            {
                                BCVssOpenFilesProcess32();
                            }

                        }
                        catch (Exception ex)
                        {
                            log.WriteLog("Excp(VSS process) - " + ex.Message, LOG3, SESSION_LOG, "S");
                        }

                        log.WriteLog("VSS Completed Files Count - " + lstVSSCompletedFiles.Count, LOG3, SESSION_LOG, "S");

                        if (lstVSSCompletedFiles.Count > 0)
                        {
                            // Each completed VSS file is passed to process_BitBackup_File_Delimon
                            // with an empty string as its first argument.
                            foreach (cFile cf in lstVSSCompletedFiles)
                            {
                                process_BitBackup_File_Delimon("", cf);
                            }
                        }
                    }
                }

                //If RBScanFailed.txt available, then process failed files into trans DB
                if (File.Exists(RBScanFailed) == true)
                {
                    // Runs whether or not the include query returned data. lstFinalList is read
                    // right after get_Failed_Files_Collection. A non-zero count starts a new
                    // transaction database, sets bRBScanFailed and calls the parameterless
                    // Append_Catalog.
                    log.WriteLog("RBScanFailed.txt file exists.", LOG0, SESSION_LOG, "S");

                    get_Failed_Files_Collection();

                    log.WriteLog("Files_Inserted count - " + Counter.Files_Inserted, LOG0, SESSION_LOG, "S");
                    log.WriteLog("RBScanFailed count - " + lstFinalList.Count, LOG0, SESSION_LOG, "S");

                    if (lstFinalList.Count > 0)
                    {
                        gen_Trans_DB();
                        bRBScanFailed = true;
                        Append_Catalog();
                    }
                }

                // Cancel is tested only after all writes above, and the summary below still runs
                // once CancelBackup returns.
                if (sBackupProgressStatus.ToUpper() == "CANCEL")
                {
                    log.WriteLog("Backup cancelled.", LOG0, BACKUP_LOG, "S");
                    //Cancel backup
                    CancelBackup();
                }

                if (bSessionQuotaLimitReached == true)
                {
                    log.WriteLog("Backup completed - Session quota limit reached.", LOG0, BACKUP_LOG, "S");
                }

                // IsScanCompleted is a field, so the test below sees any change the two DBTemp
                // calls make to it. UpdateCount_DBTemp is also the call gen_Trans_DB makes for
                // every database after the first.
                IsScanCompleted = true;
                UpdateCount_DBTemp();
                Check_ZeroCountRecords_DBTemp();

                if (IsScanCompleted == true)
                {
                    // DBConn.DB_Type picks the audit update: the MDB routine for Access 2003
                    // databases and the SQL routine for any other type.
                    if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                    {
                        Scan_Update_BackupAudit_MDB();
                    }
                    else
                    {
                        Scan_Update_BackupAudit_SQL();
                    }
                }

                // The separator above the totals appears only when at least one file was found.
                // The session-log line adds Files_Scanned in brackets, so 40 inserted out of 55
                // scanned logs "Identified 40(55) files to Transfer."
                if (Counter.Files_Inserted > 0)
                {
                    log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                }
                log.WriteLog("SCAN: Identified " + Counter.Files_Inserted + " files to Transfer.", LOG0, BACKUP_LOG, "S");
                log.WriteLog("SCAN: Identified " + Counter.Files_Inserted + "(" + Counter.Files_Scanned + ") files to Transfer.", LOG0, SESSION_LOG, "S");
                log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                log.WriteLog("Skipped files Count    : " + Counter.Files_Skipped, LOG2, BACKUP_LOG, "S");
                log.WriteLog("LongPath files Count   : " + Counter.LongPath_Files_Count, LOG2, BACKUP_LOG, "S");
                // The VSS count line is written only when some VSS files were counted, and the
                // failed line only when some of them also failed.
                if (Counter.VSS_Count > 0)
                {
                    log.WriteLog("VSS files Count        : " + Counter.VSS_Count, LOG2, BACKUP_LOG, "S");
                    if (Counter.VSS_Failed > 0)
                    {
                        log.WriteLog("VSS failed Count       : " + Counter.VSS_Failed, LOG2, BACKUP_LOG, "S");
                    }
                }
                log.WriteLog("Excluded Files Count   : " + lstExcludedFiles.Count, LOG2, BACKUP_LOG, "S");
                log.WriteLog("Files Exclusions Count : " + lstFileExclusions.Count, LOG2, BACKUP_LOG, "S");
                if (Counter.Files_Inserted_Excp > 0)
                {
                    log.WriteLog("File Exceptions Count  : " + Counter.Files_Inserted_Excp, LOG2, BACKUP_LOG, "S");
                }

                log.WriteLog("------------------------------------------------------------------------------------------", LOG2, BACKUP_LOG, "S");

                // dt is null when get_Data returned null. Dispose then throws a
                // NullReferenceException, which the empty catch absorbs.
                try
                {
                    dt.Dispose();
                }
                catch (Exception ex)
                {
                }
                dt = null;

            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(get_IncludedFiles) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Walks the include rows, joining FilePath and FileName with AppendBS into one path and
        /// enumerating it through EnumFiles_Included. That method returns the shared
        /// lstIncludedFiles field on every path, so the value returned here is that field even for
        /// an empty table.
        /// </summary>
        private List<Included_Files> Process_Included_Files(DataTable dtSource)
        {
            string sPath = "";

            // lstMainArray is cleared at the start of every pass.
            lstMainArray.Clear();

            try
            {
                log.WriteLog("Calling Process_Included_Files()...", LOG3, SESSION_LOG, "S");
                log.WriteLog("Scanning in progress...", LOG3, SESSION_LOG, "S");

                for (int i = 0; i < dtSource.Rows.Count; i++)
                {
                    // A row that throws is dropped without a log line, and the remaining rows are
                    // still walked.
                    try
                    {
                        // ADDED_PLUGINS rows are skipped here as well, although the include query
                        // already leaves them out. After a cancel the loop still runs to the last
                        // row but does no more work.
                        if (Convert.ToString(dtSource.Rows[i]["FilePath"]) != "ADDED_PLUGINS" && sBackupProgressStatus.ToUpper() != "CANCEL")
                        {
                            sPath = AppendBS(Convert.ToString(dtSource.Rows[i]["FilePath"])) + Convert.ToString(dtSource.Rows[i]["FileName"]);
                            log.WriteLog("Process_Included_Files - " + sPath, LOG0, SESSION_LOG, "S");

                            lstIncludedFiles = EnumFiles_Included(sPath);
                        }
                    }
                    catch
                    {
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Process_Included_Files) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            return lstIncludedFiles;
        }

        /// <summary>
        /// Sorts the exclude rows into three kinds. Plugin rows whose FileName ends in .rbsql (any
        /// case) become Excluded_Files entries as they stand. Type 2 rows become folder paths in
        /// lstExcludedFolders. All other rows are enumerated through EnumFiles_Exclude, which
        /// returns the shared lstExcludedFiles field. A row that throws is skipped without a log
        /// line.
        /// </summary>
        private List<Excluded_Files> Process_Excluded_Files(DataTable dtSource)
        {
            string sPath = "";

            try
            {
                for (int i = 0; i < dtSource.Rows.Count; i++)
                {
                    try
                    {
                        // ADDED_PLUGINS rows reach this method because the exclude query does not
                        // filter them out. A plugin FileName that does not end in .rbsql adds
                        // nothing.
                        if (Convert.ToString(dtSource.Rows[i]["FilePath"]) == "ADDED_PLUGINS")
                        {
                            sPath = Convert.ToString(dtSource.Rows[i]["FileName"]);
                            if (sPath.ToLower().EndsWith(".rbsql") == true)
                            {
                                lstExcludedFiles.Add(new Excluded_Files(sPath, ".rbsql", false));
                            }
                        }
                        else if (Convert.ToInt16(dtSource.Rows[i]["Type"]) == 2)    //Struckture type to exclude level1(Folders)
                        {
                            // Folder paths are joined with a literal backslash, not AppendBS, so
                            // FilePath "C:\Data" and FileName "Temp" give "C:\Data\Temp".
                            // enum_Dirs_Delimon matches these by exact, case-sensitive equality,
                            // so the stored form must match the enumerated path form. A null Type
                            // makes Convert.ToInt16 throw, and the catch then skips the row.
                            lstExcludedFolders.Add(Convert.ToString(dtSource.Rows[i]["FilePath"]) + @"\" + Convert.ToString(dtSource.Rows[i]["FileName"]));
                        }
                        else
                        {
                            // Same path join as for include rows, so a trailing backslash on
                            // FilePath is not doubled.
                            sPath = AppendBS(Convert.ToString(dtSource.Rows[i]["FilePath"])) + Convert.ToString(dtSource.Rows[i]["FileName"]);

                            // EnumFiles_Exclude returns the shared lstExcludedFiles field, so this
                            // assignment keeps the same list object across rows.
                            lstExcludedFiles = EnumFiles_Exclude(sPath);
                        }
                    }
                    catch
                    {
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Process_Excluded_Files) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            return lstExcludedFiles;
        }

        //Backup master set files in trans table and reset to build trans DB (1000 & 5000)
        private void Process_Data()
        {
            // Flushes lstIncludedFiles into transaction databases once it holds at least
            // iScan_Rec_Per_Batch entries, and does nothing after a cancel or when the session
            // quota is reached. For a first incremental run and for other backup types, every
            // flush starts a new database and raises the threshold. The first flush happens at
            // whatever threshold is set on entry, the second at 1000, the third at 5000 and each
            // later one at 40000.
            List<Included_Files> lstins;

            try
            {
                if (sBackupProgressStatus.ToUpper() == "CANCEL" || bSessionQuotaLimitReached == true)
                {
                    return;
                }

                // For backup types 1 and 2 after their first run the threshold is forced to 1, so
                // every call with at least one queued file flushes.
                if (BackupSet_Info.BackupType == 1 || BackupSet_Info.BackupType == 2)
                {
                    if (BackupSet_Info.Incremental_FirstTime == false)
                    {
                        iScan_Rec_Per_Batch = 1;
                    }
                }

                log.WriteLog("lstIncludedFiles - " + lstIncludedFiles.Count, LOG3, SESSION_LOG, "S");
                if (lstIncludedFiles.Count >= iScan_Rec_Per_Batch)  //Batch insert files
                {
                    // The same exact Filepath exclusion filter as in get_IncludedFiles. lstins
                    // then becomes the queue itself.
                    lstins = lstIncludedFiles.Where(x => !lstExcludedFiles.Any(y => x.Filepath == y.Filepath)).ToList();
                    lstIncludedFiles = lstins;

                    if (lstins.Count > 0)
                    {
                        log.WriteLog("lstFilter - " + lstins.Count, LOG3, SESSION_LOG, "S");

                        if (BackupSet_Info.BackupType == 1 || BackupSet_Info.BackupType == 2)
                        {
                            if (BackupSet_Info.Incremental_FirstTime == false)
                            {
                                // A new database starts on the first flush, and later only when
                                // Files_Inserted plus Files_Inserted_Excp is exactly 100, 600,
                                // 1600, 6600 or 11600. With the sum at 600 a new database is made;
                                // at 601 the files go into the current one. The sum must land
                                // exactly on one of these values.
                                if (iTrans_DB_Count == 0)
                                {
                                    gen_Trans_DB();

                                    // In this branch files are written through lstFinalList and
                                    // the parameterless Append_Catalog, and lstFinalList is
                                    // cleared after the flush.
                                    lstFinalList.AddRange(lstins);
                                    Append_Catalog();
                                }
                                else
                                {
                                    if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 100)
                                    {
                                        gen_Trans_DB();

                                        lstFinalList.AddRange(lstins);
                                        Append_Catalog();
                                    }
                                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 600)
                                    {
                                        gen_Trans_DB();

                                        lstFinalList.AddRange(lstins);
                                        Append_Catalog();
                                    }
                                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 1600)
                                    {
                                        gen_Trans_DB();

                                        lstFinalList.AddRange(lstins);
                                        Append_Catalog();
                                    }
                                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 6600)
                                    {
                                        gen_Trans_DB();

                                        lstFinalList.AddRange(lstins);
                                        Append_Catalog();
                                    }
                                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 11600)
                                    {
                                        gen_Trans_DB();

                                        lstFinalList.AddRange(lstins);
                                        Append_Catalog();
                                    }
                                    else
                                    {
                                        lstFinalList.AddRange(lstins);
                                        Append_Catalog();
                                    }
                                }
                            }
                            else
                            {
                                // First incremental run: database 1 and then threshold 1000,
                                // database 2 and then 5000, and after that a new database on every
                                // flush with threshold 40000. With 1,200 files queued after the
                                // first flush, the next call starts database 2 and the one after
                                // waits for 5,000.
                                if (iTrans_DB_Count == 0)
                                {
                                    gen_Trans_DB();

                                    List<Included_Files> lstMain = new List<Included_Files>();
                                    lstMain.AddRange(lstins);
                                    Append_Catalog(lstMain);

                                    // The raised threshold applies from the next call, so up to
                                    // 1000 entries can build up before the second database is
                                    // made.
                                    iScan_Rec_Per_Batch = 1000;

                                }
                                else if (iTrans_DB_Count == 1)
                                {
                                    gen_Trans_DB();

                                    List<Included_Files> lstMain = new List<Included_Files>();
                                    lstMain.AddRange(lstins);
                                    Append_Catalog(lstMain);

                                    iScan_Rec_Per_Batch = 5000;
                                }
                                else
                                {
                                    // Both inner branches call gen_Trans_DB, so every flush after
                                    // the second gets a database of its own.
                                    if (iTrans_DB_Count == 2)
                                    {
                                        gen_Trans_DB();
                                    }
                                    else
                                    {
                                        gen_Trans_DB();
                                    }

                                    List<Included_Files> lstMain = new List<Included_Files>();
                                    lstMain.AddRange(lstins);
                                    Append_Catalog(lstMain);

                                    iScan_Rec_Per_Batch = 40000;
                                }
                            }

                        }
                        else
                        {
                            // Backup types other than 1 and 2 follow the same 1000, 5000, 40000
                            // scheme, with a new database on every flush.
                            if (iTrans_DB_Count == 0)
                            {
                                gen_Trans_DB();

                                List<Included_Files> lstMain = new List<Included_Files>();
                                lstMain.AddRange(lstins);
                                Append_Catalog(lstMain);

                                iScan_Rec_Per_Batch = 1000;

                            }
                            else if (iTrans_DB_Count == 1)
                            {
                                gen_Trans_DB();

                                List<Included_Files> lstMain = new List<Included_Files>();
                                lstMain.AddRange(lstins);
                                Append_Catalog(lstMain);

                                iScan_Rec_Per_Batch = 5000;
                            }
                            else
                            {
                                if (iTrans_DB_Count == 2)
                                {
                                    gen_Trans_DB();
                                }
                                else
                                {
                                    gen_Trans_DB();
                                }

                                List<Included_Files> lstMain = new List<Included_Files>();
                                lstMain.AddRange(lstins);
                                Append_Catalog(lstMain);

                                iScan_Rec_Per_Batch = 40000;
                            }

                        }

                        //Reset array and count
                        lstins.Clear();
                        // lstins and lstIncludedFiles are one object here, so clearing either
                        // empties the queue. The lstMain copies and the lstFinalList entries
                        // handed to Append_Catalog are not affected.
                        lstIncludedFiles.Clear();
                    }
                    //Reset Final list
                    lstFinalList.Clear();
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Process_Data) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Starts the next transaction database. It bumps iTrans_DB_Count, then calls gen_DBTemp
        /// for the first database and UpdateCount_DBTemp for later ones. It copies the template at
        /// sTrans_DB_Path to a numbered .mdb under DBConn.DB_Path and sTrans_DB_Folder and points
        /// DBConn at the copy. The name joins SetNameID, Next_Extension, "backup" and the count, so
        /// set 12 with extension 3 on the third call gives 12_3_backup_3.mdb.
        /// </summary>
        private void gen_Trans_DB()
        {
            string sDBName = "";

            try
            {
                //Common
                iTrans_DB_Count++;
                // The count rises before the copy, so a failed copy still uses up its number and
                // the next call moves on to the following one.
                if (iTrans_DB_Count == 1)
                {
                    gen_DBTemp();
                }
                else
                {
                    UpdateCount_DBTemp();
                }

                sDBName = BackupSet_Info.SetNameID + "_" + BackupSet_Info.Next_Extension + "_backup_" + iTrans_DB_Count + ".mdb";

                log.WriteLog("Reset Trans_DB : " + sDBName + ", Count - " + (Counter.Files_Inserted + Counter.Files_Inserted_Excp) + "(" + Counter.Files_Scanned + ")", LOG2, SESSION_LOG, "S");

                //gen_Trans_DB_Name
                try
                {
                    // An existing file of the same name is deleted first because File.Copy without
                    // overwrite throws when the target already exists.
                    log.WriteLog("sTrans_DB_Folder - " + sTrans_DB_Folder, LOG3, SESSION_LOG, "S");
                    log.WriteLog("sDBName - " + sDBName, LOG3, SESSION_LOG, "S");
                    //Delete files, before copy.
                    if (File.Exists(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + sDBName) == true)
                    {
                        File.Delete(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + sDBName);
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp 2.1 - " + ex.ToString(), LOG3, SESSION_LOG, "S");
                }

                //gen_Trans_DB_Path
                try
                {
                    // A missing template is only logged here. File.Copy then throws, the catch
                    // logs it, and the existence check below decides the outcome.
                    log.WriteLog("sTrans_DB_Path - " + sTrans_DB_Path, LOG3, SESSION_LOG, "S");
                    if (File.Exists(sTrans_DB_Path) == false)
                    {
                        log.WriteLog("Transaction DB file not exists - " + sTrans_DB_Path, LOG3, SESSION_LOG, "S");
                    }

                    // The copy is a fresh file made from the template, so each numbered database
                    // starts from the same contents.
                    File.Copy(sTrans_DB_Path, AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + sDBName);
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp 2.2 - " + ex.ToString(), LOG3, SESSION_LOG, "S");
                }
                //Common, Active DB Connection string and Name update
                if (File.Exists(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + sDBName) == true)
                {
                    // On success DBConn.ConnString_TransDB gets a Jet 4.0 OLE DB string for the
                    // new file, and Append_DBTemp records its name. On any failure both DBConn
                    // fields are emptied, so an earlier database does not stay active.
                    DBConn.ConnString_TransDB = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + sDBName + "; Mode=16";
                    DBConn.Active_TransDB_Name = sDBName;
                    Append_DBTemp(sDBName);
                }
                else
                {
                    log.WriteLog("Transaction DB file not exists - " + sTrans_DB_Path, LOG3, SESSION_LOG, "S");
                    DBConn.ConnString_TransDB = "";
                    DBConn.Active_TransDB_Name = "";
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(gen_Trans_DB) - " + ex.Message, LOG3, SESSION_LOG, "S");

                DBConn.ConnString_TransDB = "";
                DBConn.Active_TransDB_Name = "";
            }
        }

        /// <summary>
        /// Loads the Status 1 rows of the set and turns them into lstExcludedFiles and
        /// lstExcludedFolders through Process_Excluded_Files. With a null table or no rows the
        /// lists keep whatever they already held. The logged count covers lstExcludedFiles only,
        /// not the folder list.
        /// </summary>
        private void get_ExcludedFiless()
        {
            try
            {
                log.WriteLog("Process Excluded files...", LOG0, SESSION_LOG, "");
                DataTable dt = new DataTable();
                // ADDED_PLUGINS rows are not filtered out of this query, and
                // Process_Excluded_Files turns their .rbsql entries into exclusions.
                string sQry = "SELECT ID, FilePath, FileName, FileExt, Type FROM BackupSet " +
                              "WHERE Status = 1 AND SetNameID = " + BackupSet_Info.SetNameID + " " +
                              "AND FilePath <> 'USER_TYPE' AND FilePath <> 'HKEY_CLASSES_ROOT' AND FilePath <> 'WILDCARDS'  " +
                              "ORDER BY FilePath, FileName, Type";

                dt = TeldeLioDAL.get_Data(sQry, "Exclude");
                if (dt != null && dt.Rows.Count > 0)
                {
                    lstExcludedFiles = Process_Excluded_Files(dt);
                }
                log.WriteLog("Prepared Excluded list - " + lstExcludedFiles.Count, LOG0, SESSION_LOG, "");

                // The same null-table case as in get_IncludedFiles: Dispose on null throws and the
                // empty catch absorbs it.
                try
                {
                    dt.Dispose();
                }
                catch (Exception ex)
                {
                }
                dt = null;
            }
            catch (Exception ex)
            {
                log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Enumerates one include root and returns the shared lstIncludedFiles field on every path.
        /// A "DISKDRIVE\" prefix marks a whole drive, so "DISKDRIVE\D:\" becomes "D:\". Drives and
        /// folders have their own files listed and their subfolders walked. A single existing file
        /// is listed alone. Junctions and missing paths are logged and skipped.
        /// </summary>
        private List<Included_Files> EnumFiles_Included(string sFilePath)
        {
            Boolean IsDrive = false, IsDir = false, IsJunc = false;
            Delimon.Win32.IO.FileAttributes attrDel;
            System.IO.FileAttributes attr;

            try
            {
                if (sFilePath.StartsWith("DISKDRIVE") == true)
                {
                    // The drive is dropped when any excluded folder, compared in lower case,
                    // occurs anywhere in the still-prefixed path. For example, an entry "d:\"
                    // matches "DISKDRIVE\D:\".
                    if (lstExcludedFolders.Any(x => sFilePath.ToLower().Contains(x.ToLower())) == true)
                    {
                        log.WriteLog("SKIPPED(Drive excluded) - " + sFilePath.Replace(@"DISKDRIVE\", ""), LOG2, BACKUP_LOG, "S");
                        return lstIncludedFiles;
                    }
                    sFilePath = sFilePath.Replace(@"DISKDRIVE\", "");
                    IsDrive = true;
                }

                try
                {
                    // Attributes come from the Delimon API first. If it throws, System.IO is
                    // tried, and if that throws too the outer catch logs it. Directory is checked
                    // before ReparsePoint, so a directory that is also a reparse point counts as a
                    // directory here and is not skipped as a junction at this level.
                    attrDel = Delimon.Win32.IO.File.GetAttributes(sFilePath);

                    if (attrDel.HasFlag(Delimon.Win32.IO.FileAttributes.Directory))
                        IsDir = true;
                    else if (attrDel.HasFlag(Delimon.Win32.IO.FileAttributes.ReparsePoint))
                        IsJunc = true;
                }
                catch (Exception ex)
                {
                    ///Handle trailing space on folder/ file.
                    attr = System.IO.File.GetAttributes(sFilePath);
                    if (attr.HasFlag(System.IO.FileAttributes.Directory))
                        IsDir = true;
                    else if (attr.HasFlag(System.IO.FileAttributes.ReparsePoint))
                        IsJunc = true;
                }

                // A non-directory reparse point is reported in the backup log and contributes
                // nothing.
                if (IsJunc == true)
                {
                    log.WriteLog("SKIPPED(Directory Junction) - " + sFilePath, LOG2, BACKUP_LOG, "S");
                    return lstIncludedFiles;
                }

                // Drive and folder roots are handled alike: enum_Files_Delimon lists the root's
                // own files, then enum_Dirs_Delimon walks everything below. The second argument of
                // enum_Files_Delimon is true only for the single-file case. The third matches the
                // IsIncl flag that enum_Dirs_Delimon passes along.
                if (IsDrive == true)
                {
                    enum_Files_Delimon(sFilePath, false, true);
                    enum_Dirs_Delimon(sFilePath, null);
                }
                else if (IsDir == true)
                {
                    enum_Files_Delimon(sFilePath, false, true);
                    enum_Dirs_Delimon(sFilePath, null);
                }
                else if (Delimon.Win32.IO.File.Exists(sFilePath) == true)
                {
                    enum_Files_Delimon(sFilePath, true, true);
                }
                else
                {
                    // A path that exists neither as a folder nor as a file is only logged and adds
                    // nothing to the list.
                    log.WriteLog("SKIPPED(Path not exists, either deleted or renamed) - " + sFilePath, LOG0, BACKUP_LOG, "S");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(EnumFiles_Included(2)) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            return lstIncludedFiles;
        }

        /// <summary>
        /// The exclusion counterpart of EnumFiles_Included, with the include flag false in every
        /// call, and it returns the shared lstExcludedFiles field. ReparsePoint is tested first, so
        /// a junction is skipped even when it is also a directory. There is no System.IO fallback,
        /// so a path whose attributes cannot be read is logged and adds nothing. Drive paths are
        /// not checked against lstExcludedFolders here.
        /// </summary>
        private List<Excluded_Files> EnumFiles_Exclude(string sFilePath)
        {
            try
            {
                Boolean IsDrive = false;
                if (sFilePath.StartsWith("DISKDRIVE") == true)
                {
                    // The DISKDRIVE prefix is stripped in the same way as for includes, so
                    // "DISKDRIVE\E:\" is walked as "E:\".
                    sFilePath = sFilePath.Replace(@"DISKDRIVE\", "");
                    IsDrive = true;
                }

                Delimon.Win32.IO.FileAttributes attr = Delimon.Win32.IO.File.GetAttributes(sFilePath);

                if (attr.HasFlag(Delimon.Win32.IO.FileAttributes.ReparsePoint))
                {
                    log.WriteLog("SKIPPED(Directory Junction) - " + sFilePath, LOG2, BACKUP_LOG, "S");
                    return lstExcludedFiles;
                }
                if (IsDrive == true)
                {
                    enum_Files_Delimon(sFilePath, false, false);
                    enum_Dirs_Delimon(sFilePath, null, false);
                }
                else if (attr.HasFlag(Delimon.Win32.IO.FileAttributes.Directory))
                {
                    enum_Files_Delimon(sFilePath, false, false);
                    enum_Dirs_Delimon(sFilePath, null, false);
                }
                else
                {
                    enum_Files_Delimon(sFilePath, true, false);
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(EnumFiles_Exclude) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }

            return lstExcludedFiles;
        }

        /// <summary>
        /// Walks the folders below a root, listing each folder's files through enum_Files_Delimon;
        /// the root's own files are left to the caller. With a non-empty sPath it lists the root's
        /// children and grandchildren, then recurses with coll set to each child's subfolder list.
        /// With an empty sPath it walks coll, lists the files of each entry's children and recurses
        /// on those lists. For root C:\A it lists C:\A\B and C:\A\B\C, and recursion covers
        /// C:\A\B\C\D and below. Junctions are skipped and logged only when IsIncl is true.
        /// </summary>
        private void enum_Dirs_Delimon(string sPath, IEnumerable<string> coll, Boolean IsIncl = true)
        {
            // SubDirStatus is set once per call and never reset, so once any grandchild is listed,
            // later top-level folders also recurse into their lpSub.
            Boolean SubDirStatus = false;

            Delimon.Win32.IO.FileAttributes attr;

            try
            {
                if (string.IsNullOrEmpty(sPath) == false)
                {
                    attr = Delimon.Win32.IO.File.GetAttributes(sPath);
                    if (attr.HasFlag(Delimon.Win32.IO.FileAttributes.ReparsePoint) == true)
                    {
                        if (IsIncl == true)
                        {
                            log.WriteLog("SKIPPED(Directory Junction) - " + sPath, LOG2, BACKUP_LOG, "S");
                        }
                        return;
                    }
                    // Exact, case-sensitive match against lstExcludedFolders. A skipped folder
                    // takes its whole subtree with it, and a differently cased path is not treated
                    // as excluded here.
                    if (lstExcludedFolders.Exists(x => x == sPath) == true)
                    {
                        return;
                    }
                    // lpTop and lpSub are shared fields. A foreach keeps the collection it started
                    // with, so recursive calls that reassign lpSub do not disturb the loops
                    // running in this call.
                    lpTop = Delimon.Win32.IO.Directory.GetDirectories(sPath);
                    foreach (string sVal in lpTop)
                    {
                        if (sBackupProgressStatus.ToUpper() == "CANCEL" || bSessionQuotaLimitReached == true)
                        {
                            break;
                        }
                        try
                        {
                            attr = Delimon.Win32.IO.File.GetAttributes(sVal);
                            if (attr.HasFlag(Delimon.Win32.IO.FileAttributes.ReparsePoint) == true)
                            {
                                if (IsIncl == true)
                                {
                                    log.WriteLog("SKIPPED(Directory Junction) - " + sVal, LOG2, BACKUP_LOG, "S");
                                }
                            }
                            else
                            {
                                try
                                {
                                    if (lstExcludedFolders.Exists(x => x == sVal) == false)
                                    {
                                        // The child's own files are listed before its subfolders
                                        // are read, so if reading the subfolders fails, the files
                                        // are already listed and the failure is logged as access
                                        // denied.
                                        enum_Files_Delimon(sVal, false, IsIncl);

                                        lpSub = Delimon.Win32.IO.Directory.GetDirectories(sVal);
                                        foreach (string sSub in lpSub)
                                        {
                                            if (sBackupProgressStatus.ToUpper() == "CANCEL" || bSessionQuotaLimitReached == true)
                                            {
                                                break;
                                            }
                                            try
                                            {
                                                // Each grandchild gets the same junction and
                                                // exclusion checks as its parent before its files
                                                // are listed.
                                                attr = Delimon.Win32.IO.File.GetAttributes(sSub);
                                                if (attr.HasFlag(Delimon.Win32.IO.FileAttributes.ReparsePoint) == true)
                                                {
                                                    if (IsIncl == true)
                                                    {
                                                        log.WriteLog("SKIPPED(Directory Junction) - " + sSub, LOG2, BACKUP_LOG, "S");
                                                    }
                                                }
                                                else
                                                {
                                                    if (lstExcludedFolders.Exists(x => x == sSub) == false)
                                                    {
                                                        enum_Files_Delimon(sSub, false, IsIncl);
                                                        SubDirStatus = true;
                                                    }
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                // Any exception here is logged as access denied,
                                                // whatever its type, and the loop moves on to the
                                                // next folder.
                                                log.WriteLog("SKIPPED(Access Denied) - " + ex.Message, LOG2, BACKUP_LOG, "S");
                                            }
                                        }

                                        // Recursion goes one level deeper with this child's
                                        // subfolder list, and only if some grandchild in this call
                                        // has been listed.
                                        if (SubDirStatus == true)
                                        {
                                            enum_Dirs_Delimon("", lpSub, IsIncl);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    log.WriteLog("SKIPPED(Access Denied) - " + ex.Message, LOG2, BACKUP_LOG, "S");
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            log.WriteLog("SKIPPED(Access Denied) - " + ex.Message, LOG2, BACKUP_LOG, "S");
                        }
                    }
                }
                else
                {
                    // With an empty sPath the call walks coll, the subfolder list from the level
                    // above. A null coll throws and is logged by the outer catch. This loop over
                    // coll has no cancel or quota check of its own; the loop inside it does.
                    Boolean status = false;

                    foreach (string SubDir in coll)
                    {
                        try
                        {
                            attr = Delimon.Win32.IO.File.GetAttributes(SubDir);
                            if (attr.HasFlag(Delimon.Win32.IO.FileAttributes.ReparsePoint) == true)
                            {
                                if (IsIncl == true)
                                {
                                    log.WriteLog("SKIPPED(Directory Junction) - " + SubDir, LOG2, BACKUP_LOG, "S");
                                }
                            }
                            else
                            {
                                if (lstExcludedFolders.Exists(x => x == SubDir) == false)
                                {
                                    // Reads the next level down for this entry; a failure here
                                    // skips the entry and its subtree and is logged as access
                                    // denied.
                                    lpSub = Delimon.Win32.IO.Directory.GetDirectories(SubDir);
                                    foreach (string sVal in lpSub)
                                    {
                                        if (sBackupProgressStatus.ToUpper() == "CANCEL" || bSessionQuotaLimitReached == true)
                                        {
                                            break;
                                        }
                                        try
                                        {
                                            attr = Delimon.Win32.IO.File.GetAttributes(sVal);
                                            if (attr.HasFlag(Delimon.Win32.IO.FileAttributes.ReparsePoint) == true)
                                            {
                                                if (IsIncl == true)
                                                {
                                                    log.WriteLog("SKIPPED(Directory Junction) - " + sVal, LOG2, BACKUP_LOG, "S");
                                                }
                                            }
                                            else
                                            {
                                                if (lstExcludedFolders.Exists(x => x == sVal) == false)
                                                {
                                                    enum_Files_Delimon(sVal, false, IsIncl);
                                                    status = true;
                                                }
                                            }
                                        }
                                        catch (Exception ex)
                                        {
                                            log.WriteLog("SKIPPED(Access Denied) - " + ex.Message, LOG2, BACKUP_LOG, "S");
                                        }
                                    }

                                    // status is also set once per call and stays true for later
                                    // entries of coll, so they recurse too.
                                    if (status == true)
                                    {
                                        enum_Dirs_Delimon("", lpSub, IsIncl);
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            log.WriteLog("SKIPPED(Access Denied) - " + ex.Message, LOG2, BACKUP_LOG, "S");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Enum_Dirs_Delimon) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }
    }
}
