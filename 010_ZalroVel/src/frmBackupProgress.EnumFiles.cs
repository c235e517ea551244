/*
 * Scans backup sources and decides which files go on the backup list. enum_Files_Delimon takes
 * either one file or the immediate files of one directory and applies the excluded-path, extension
 * and auto-select inclusion rules. It hands each surviving file to Filter_Data_Delimon and then
 * runs Process_Data or Process_Data_BB for that file. Filter_Data_Delimon applies further filters
 * and picks files by the schedule's selection mode before adding them to lstIncludedFiles.
 * process_LongPath_Delimon copies a file into the Long_Path folder and records it to get an ID.
 * All three share the form's lists, counters and cancel state, and they catch failures instead of
 * throwing them.
 */
using System;
using System.Drawing.Printing;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

using System.Linq;

using System.Security.Cryptography.X509Certificates;


namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        /// <summary>
        /// Works in two modes. When IsIncl is true, each candidate file is checked against the
        /// exclusion lists and then filtered and processed at once. When IsIncl is false, each file
        /// is only recorded as excluded. With IsFile set, sDir is one file path; otherwise only the
        /// files directly inside sDir are visited.
        /// </summary>
        private void enum_Files_Delimon(string sDir, bool IsFile = false, bool IsIncl = true)
        {
            try
            {
                // Folder exclusions match as case-insensitive substrings anywhere in sDir, so an
                // entry "\temp" also matches "\temporary\a.txt". A match returns here only when
                // sDir names a single file.
                if (lstExcludedFolders.Any(x => sDir.ToLower().Contains(x.ToLower())) == true)
                {
                    if (IsFile == true)
                    {
                        log.WriteLog("SKIPPED(Folder excluded) - " + sDir, LOG2, BACKUP_LOG, "S");
                        return;
                    }
                }
                if (IsFile == true)
                {
                    try
                    {
                        // The FileInfo is built inside its own try, so an unreadable file logs an
                        // Access Denied line and the call ends quietly.
                        var Fi = new Delimon.Win32.IO.FileInfo(sDir);
                        if (IsIncl == true)
                        {
                            // The current file name is set before any skip decision, so it is
                            // updated even for files that are then skipped.
                            Counter.Scan_Current_Filename = Fi.FullName.ToString();

                            // Matches against lstExcludedFiles are exact full-path comparisons
                            // that ignore case.
                            if (lstExcludedFiles.Any(x => x.Filepath.ToLower() == Fi.FullName.ToLower()))
                            {
                                log.WriteLog("SKIPPED(File excluded) - " + Fi.FullName.ToString(), LOG2, BACKUP_LOG, "S");
                            }
                            else if (lstFileExclusions.Any(x => x.ToLower() == Fi.Extension.ToLower()))
                            {
                                // Extension rules compare against Extension, which keeps its
                                // leading dot, so list entries must look like ".tmp". These skips
                                // go to the session log at LOG0, while the other skips go to the
                                // backup log.
                                log.WriteLog("SKIPPED(File Exclusion) - " + Fi.FullName.ToString(), LOG0, SESSION_LOG, "S");
                            }
                            else if (BackupSet_Info.AutoSelect == true)
                            {
                                // In auto-select mode, lstFileInclusions works both ways. With
                                // inclusions {".doc"}, a.doc is processed and a.txt is ignored
                                // when SkipASInclusions is false; when it is true, a.doc is
                                // ignored and a.txt is processed.
                                if (this.SkipASInclusions == false)
                                {
                                    if (lstFileInclusions.Any(x => x.ToLower() == Fi.Extension.ToLower()))
                                    {
                                        // An empty path makes Filter_Data_Delimon read the path,
                                        // extension, dates and size from Fi itself, so the
                                        // DateTime.Now and 0 arguments are replaced there.
                                        Filter_Data_Delimon(Fi, "", "", DateTime.Now, DateTime.Now, 0);

                                        // Files_Scanned counts every file handed to the filter,
                                        // whether or not the filter adds it to lstIncludedFiles.
                                        Counter.Files_Scanned = Counter.Files_Scanned + 1;

                                        // Processing runs per file, right after filtering.
                                        // BitBackup sets use Process_Data_BB and all other types
                                        // use Process_Data.
                                        if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                                            Process_Data_BB();
                                        else
                                            Process_Data();
                                    }
                                }
                                else
                                {
                                    // Inverted rule: with SkipASInclusions set, only extensions
                                    // absent from lstFileInclusions are filtered and processed.
                                    if (lstFileInclusions.Any(x => x.ToLower() == Fi.Extension.ToLower()) == false)
                                    {
                                        Filter_Data_Delimon(Fi, "", "", DateTime.Now, DateTime.Now, 0);

                                        Counter.Files_Scanned = Counter.Files_Scanned + 1;

                                        if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                                            Process_Data_BB();
                                        else
                                            Process_Data();
                                    }
                                }
                            }
                            else
                            {
                                Filter_Data_Delimon(Fi, "", "", DateTime.Now, DateTime.Now, 0);

                                Counter.Files_Scanned = Counter.Files_Scanned + 1;

                                if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                                    Process_Data_BB();
                                else
                                    Process_Data();
                            }
                        }
                        else
                        {
                            // An exclusion pass records the file with a false flag. A later pass
                            // with IsIncl true then finds this path in lstExcludedFiles and skips
                            // it, so the exclusion pass has to run first to take effect.
                            lstExcludedFiles.Add(new Excluded_Files(Fi.FullName, Fi.Extension, false));
                        }
                    }
                    catch (Exception Ex)
                    {
                        // Only the exception message is logged here, not sDir.
                        log.WriteLog("SKIPPED(Access Denied) - " + Ex.Message, LOG2, BACKUP_LOG, "S");
                    }
                }
                else
                {
                    try
                    {
                        // Attributes are read before any listing so that links are caught before
                        // their contents are enumerated.
                        var fAtt = Delimon.Win32.IO.File.GetAttributes(sDir);
                        // Junctions and other reparse points are not entered. The skip is logged
                        // only on include passes, and none of the link's files are visited.
                        if (fAtt.HasFlag(Delimon.Win32.IO.FileAttributes.ReparsePoint))
                        {
                            if (IsIncl == true)
                            {
                                log.WriteLog("SKIPPED(Directory Junction) - " + sDir, LOG2, BACKUP_LOG, "S");
                            }

                            return;
                        }

                        // Only the files directly in sDir are listed. Subfolders are not descended
                        // into by this method.
                        foreach (string sFiles in Delimon.Win32.IO.Directory.GetFiles(sDir))
                        {
                            // Checked before each file: a status of "cancel" in any letter case,
                            // or a reached session quota, stops the loop. Files handled earlier
                            // stay processed.
                            if (this.sBackupProgressStatus.ToUpper() == "CANCEL" || bSessionQuotaLimitReached == true)
                            {
                                break;
                            }

                            // A failure on one file is logged and the loop goes on with the next
                            // file.
                            try
                            {
                                var Fi = new Delimon.Win32.IO.FileInfo(sFiles);
                                if (IsIncl == true)
                                {
                                    Counter.Scan_Current_Filename = Fi.FullName.ToString();

                                    if (lstExcludedFiles.Any(x => x.Filepath.ToLower() == Fi.FullName.ToLower()))
                                    {
                                        log.WriteLog("SKIPPED(File excluded) - " + Fi.FullName.ToString(), LOG2, BACKUP_LOG, "S");
                                    }
                                    else if (lstFileExclusions.Any(x => x.ToLower() == Fi.Extension.ToLower()))
                                    {
                                        log.WriteLog("SKIPPED(File Exclusion) - " + Fi.FullName.ToString(), LOG0, SESSION_LOG, "S");
                                    }
                                    else if (BackupSet_Info.AutoSelect == true)
                                    {
                                        if (this.SkipASInclusions == false)
                                        {
                                            if (lstFileInclusions.Any(x => x.ToLower() == Fi.Extension.ToLower()))
                                            {
                                                Filter_Data_Delimon(Fi, "", "", DateTime.Now, DateTime.Now, 0);

                                                Counter.Files_Scanned = Counter.Files_Scanned + 1;

                                                if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                                                    Process_Data_BB();
                                                else
                                                    Process_Data();
                                            }
                                        }
                                        else
                                        {
                                            if (lstFileInclusions.Any(x => x.ToLower() == Fi.Extension.ToLower()) == false)
                                            {
                                                Filter_Data_Delimon(Fi, "", "", DateTime.Now, DateTime.Now, 0);

                                                Counter.Files_Scanned = Counter.Files_Scanned + 1;

                                                if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                                                    Process_Data_BB();
                                                else
                                                    Process_Data();
                                            }
                                        }
                                    }
                                    else
                                    {
                                        Filter_Data_Delimon(Fi, "", "", DateTime.Now, DateTime.Now, 0);

                                        Counter.Files_Scanned = Counter.Files_Scanned + 1;

                                        if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                                            Process_Data_BB();
                                        else
                                            Process_Data();
                                    }
                                }
                                else
                                {
                                    // Same exclusion-pass recording as in the single-file case.
                                    lstExcludedFiles.Add(new Excluded_Files(Fi.FullName, Fi.Extension, false));
                                }
                            }
                            catch (Exception Ex)
                            {
                                log.WriteLog("SKIPPED(Access Denied) - " + Ex.Message.Trim(), LOG2, BACKUP_LOG, "S");
                            }
                        }
                    }
                    catch (Exception Ex)
                    {
                        // If reading attributes or listing the directory fails, the whole
                        // directory is skipped with one log line.
                        log.WriteLog("SKIPPED(Access Denied) - " + Ex.Message, LOG2, BACKUP_LOG, "S");
                    }
                }
            }
            catch (Exception Ex)
            {
                // Anything escaping the inner handlers is logged to the session log, and the call
                // returns normally.
                log.WriteLog("Excp(enum_Files_Delimon)" + Ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Decides whether one file goes on lstIncludedFiles. When sFilePath is empty, the file's
        /// facts come from fi; otherwise the passed values are used, and fi is still read for the
        /// Archive attribute. Returning early at any point simply leaves the file off the list.
        /// </summary>
        private void Filter_Data_Delimon(Delimon.Win32.IO.FileInfo fi, string sFilePath, string sExt, DateTime dateCreated, DateTime lastModified, Int64 lFileSize)
        {
            // iPhaseNo is written only to the debug log, to show how far the method got before
            // stopping or failing.
            int iPhaseNo = 0;
            try
            {
                // Honors the same cancel and quota stop as the enumerator, so no file is added
                // after a stop.
                if (this.sBackupProgressStatus.ToUpper() == "CANCEL" || bSessionQuotaLimitReached == true)
                {
                    return;
                }

                iPhaseNo = 1; //Debug Only
                log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                bool blnIsPath255 = false;
                // Fills path, extension, dates and size from fi. The creation and write times are
                // taken in UTC.
                if (string.IsNullOrEmpty(sFilePath))
                {
                    sFilePath = fi.FullName;
                    sExt = fi.Extension;
                    dateCreated = fi.CreationTimeUtc;
                    dateCreated = dateCreated.ToUniversalTime();

                    lastModified = fi.LastWriteTimeUtc;
                    // Write times older than the fixed floor value are raised to it.
                    // Convert.ToDateTime parses that string with the current culture.
                    if (lastModified < Convert.ToDateTime("01/01/1900 11:59:00 AM"))
                    {
                        lastModified = Convert.ToDateTime("01/01/1900 11:59:00 AM");
                    }
                    lastModified = lastModified.ToUniversalTime();

                    lFileSize = fi.Length;
                }

                iPhaseNo = 2; //Debug Only
                log.WriteLog("FDD(Phase) - " + iPhaseNo + " - " + sFilePath, LOG3, DEBUG_LOG, "S");

                // Paths longer than Counter.LongPathFile_CharLimit are flagged, and the flag is
                // stored with the included entry. If the limit were 255, a 256-character path
                // would set it.
                if (sFilePath.Length > Counter.LongPathFile_CharLimit)
                {
                    blnIsPath255 = true;
                }

                // The first matching rule ends the call. Only the global-filter and shortcut skips
                // raise Files_Skipped; the two list exclusions do not.
                if (lstExcludedFiles.Any(x => x.Filepath.ToLower() == sFilePath.ToLower()))
                {
                    log.WriteLog("SKIPPED(File excluded) - " + sFilePath, LOG2, BACKUP_LOG, "S");
                    return;
                }
                else if (lstFileExclusions.Any(x => x.ToLower() == sExt.ToLower()))
                {
                    log.WriteLog("SKIPPED(File Exclusion) - " + sFilePath, LOG0, SESSION_LOG, "S");
                    return;
                }
                else if (CheckGlobalFilters(sFilePath) == true)
                {
                    log.WriteLog("SKIPPED(GlobalFilters) - " + sFilePath, LOG2, BACKUP_LOG, "S");
                    Counter.Files_Skipped++;
                    return;
                }
                else if (sExt.ToLower() == ".lnk")
                {
                    log.WriteLog("SKIPPED(Shortcut(lnk) - " + sFilePath, LOG2, BACKUP_LOG, "S");
                    Counter.Files_Skipped++;
                    return;
                }
                else if (BackupSet_Info.BackupType == 3 && SpecialFilters(sFilePath, lFileSize) == true)
                {
                    // For type 3, SpecialFilters runs here and a true result drops the file. For
                    // other types it runs later, only after the date or archive rule has picked
                    // the file.
                    return;
                }

                if (String.IsNullOrEmpty(sFilePath) == false)
                {
                    log.WriteLog("Filter_Data_Delimon() - " + sFilePath, LOG3, SESSION_LOG, "S");

                    // Type 3 adds every file that passed the filters above, with no date or
                    // archive test.
                    if (BackupSet_Info.BackupType == 3)
                    {
                        lstIncludedFiles.Add(new Included_Files(sFilePath, sExt, lastModified, lFileSize, blnIsPath255));
                    }
                    else
                    {
                        iPhaseNo = 3; //Debug Only
                        log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                        // A first incremental run has its own rules, depending on whether a first
                        // full run is disabled.
                        if (BackupSet_Info.Incremental_FirstTime == true)
                        {
                            iPhaseNo = 4; //Debug Only
                            log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                            // With the first full run enabled, every file that SpecialFilters does
                            // not drop is taken.
                            if (RKey.DisableFirstFull == false)
                            {
                                iPhaseNo = 5; //Debug Only
                                log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                                if (SpecialFilters(sFilePath, lFileSize) == true)
                                {
                                    return;
                                }

                                lstIncludedFiles.Add(new Included_Files(sFilePath, sExt, lastModified, lFileSize, blnIsPath255));
                            }
                            else if (RKey.DisableFirstFull == true)
                            {
                                iPhaseNo = 6; //Debug Only
                                log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                                // With the first full run disabled, archive-bit selection takes
                                // only files whose Archive attribute is set.
                                if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ArchiveBit)
                                {
                                    if (fi.Attributes.HasFlag(Delimon.Win32.IO.FileAttributes.Archive))
                                    {
                                        if (SpecialFilters(sFilePath, lFileSize) == true)
                                        {
                                            return;
                                        }

                                        lstIncludedFiles.Add(new Included_Files(sFilePath, sExt, lastModified, lFileSize, blnIsPath255));
                                    }
                                    else
                                    {
                                        log.WriteLog("SKIPPED - ArchiveBit not reset - " + sFilePath, LOG3, BACKUP_LOG, "S");
                                    }
                                }
                                else
                                {
                                    iPhaseNo = 7; //Debug Only
                                    log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                                    // Either date can qualify a file. A file with a creation time
                                    // after DisableFirstFull_ModifiedDate is taken even if its
                                    // write time is older, for example an old document copied in
                                    // recently.
                                    if (dateCreated > BackupSetUp_INI_Info.DisableFirstFull_ModifiedDate || lastModified > BackupSetUp_INI_Info.DisableFirstFull_ModifiedDate)
                                    {
                                        if (SpecialFilters(sFilePath, lFileSize) == true)
                                        {
                                            return;
                                        }

                                        lstIncludedFiles.Add(new Included_Files(sFilePath, sExt, lastModified, lFileSize, blnIsPath255));
                                    }
                                    else
                                    {
                                        log.WriteLog("SKIPPED - File not modified - " + sFilePath, LOG3, BACKUP_LOG, "S");
                                    }
                                }
                            }
                        }
                        else
                        {
                            iPhaseNo = 8; //Debug Only
                            log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                            // Later runs in this mode take files created or written after
                            // FastPickDate.
                            if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.Intellisense)
                            {
                                if (dateCreated > BackupSet_Info.FastPickDate || lastModified > BackupSet_Info.FastPickDate)
                                {
                                    if (SpecialFilters(sFilePath, lFileSize) == true)
                                    {
                                        return;
                                    }

                                    lstIncludedFiles.Add(new Included_Files(sFilePath, sExt, lastModified, lFileSize, blnIsPath255));
                                }
                                else
                                {
                                    log.WriteLog("SKIPPED - File not modified - " + sFilePath, LOG3, BACKUP_LOG, "S");
                                }
                            }
                            else
                            {
                                // Later runs in archive-bit or modified-date mode. Any other
                                // FileSelection value adds nothing in this branch.
                                iPhaseNo = 9; //Debug Only
                                log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                                if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ArchiveBit)
                                {
                                    // A set Archive attribute marks the file as changed, so it is
                                    // taken without a date test.
                                    if (fi.Attributes.HasFlag(Delimon.Win32.IO.FileAttributes.Archive))
                                    {
                                        iPhaseNo = 10; //Debug Only
                                        log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                                        if (SpecialFilters(sFilePath, lFileSize) == true)
                                        {
                                            return;
                                        }
                                        lstIncludedFiles.Add(new Included_Files(sFilePath, sExt, lastModified, lFileSize, blnIsPath255));
                                    }
                                    else
                                    {
                                        iPhaseNo = 11; //Debug Only
                                        log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                                        // Without FastScan, a file with a cleared Archive
                                        // attribute is skipped. With FastScan, it gets a second
                                        // chance through FastPickDate.
                                        if (BackupSetUp_INI_Info.FastScan == false)
                                        {
                                            log.WriteLog("SKIPPED - ArchiveBit not reset - " + sFilePath, LOG3, BACKUP_LOG, "S");
                                        }
                                        else
                                        {
                                            iPhaseNo = 12; //Debug Only
                                            log.WriteLog("FDD(Phase) - " + iPhaseNo + ", FPD - " + BackupSet_Info.FastPickDate, LOG3, DEBUG_LOG, "S");

                                            // When FastPickDate is MinValue, the file is neither
                                            // added nor logged.
                                            if (BackupSet_Info.FastPickDate != DateTime.MinValue) //Incase of Fast Scan, already remaining files from Fast Pick
                                            {
                                                if (dateCreated > BackupSet_Info.FastPickDate || lastModified > BackupSet_Info.FastPickDate)
                                                {
                                                    if (SpecialFilters(sFilePath, lFileSize) == true)
                                                    {
                                                        return;
                                                    }

                                                    lstIncludedFiles.Add(new Included_Files(sFilePath, sExt, lastModified, lFileSize, blnIsPath255));
                                                }
                                                else
                                                {
                                                    log.WriteLog("SKIPPED - File not modified(FS) - " + sFilePath, LOG3, BACKUP_LOG, "S");
                                                }
                                            }
                                        }
                                    }
                                }
                                else if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.ModifiedDate)
                                {
                                    iPhaseNo = 13; //Debug Only
                                    log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                                    // Fills lstModifiedDate for this path, and the list is read
                                    // straight after.
                                    get_Files_ModifiedDate_FileByFile(sFilePath);

                                    if (lstModifiedDate.Count > 0)
                                    {
                                        // The stored record is found by an exact, case-sensitive
                                        // path comparison.
                                        if (lstModifiedDate.Exists(x => x.Filepath == sFilePath))
                                        {
                                            iPhaseNo = 14; //Debug Only
                                            log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                                            // Times are compared as strings formatted to whole
                                            // seconds, so write times that differ only in
                                            // milliseconds count as unchanged. A different second
                                            // counts as modified.
                                            if (lstModifiedDate.Exists(x => x.Filepath == sFilePath && x.ModifiedDate.ToString("MM/dd/yyyy HH:mm:ss") == lastModified.ToString("MM/dd/yyyy HH:mm:ss")) == false)
                                            {
                                                if (SpecialFilters(sFilePath, lFileSize) == true)
                                                {
                                                    return;
                                                }

                                                lstIncludedFiles.Add(new Included_Files(sFilePath, sExt, lastModified, lFileSize, blnIsPath255));
                                            }
                                            else
                                            {
                                                log.WriteLog("SKIPPED - File not modified - " + sFilePath, LOG3, BACKUP_LOG, "S");
                                            }
                                            // Returns so that a file with a record is never
                                            // treated as new below.
                                            return;
                                        }
                                    }

                                    iPhaseNo = 15; //Debug Only
                                    log.WriteLog("FDD(Phase) - " + iPhaseNo, LOG3, DEBUG_LOG, "S");

                                    // A file with no stored record is treated as newly added and
                                    // taken, unless SpecialFilters drops it.
                                    log.WriteLog("NEW FILE(May be newly added) - " + sFilePath, LOG3, BACKUP_LOG, "S");

                                    if (SpecialFilters(sFilePath, lFileSize) == true)
                                    {
                                        return;
                                    }

                                    lstIncludedFiles.Add(new Included_Files(sFilePath, sExt, lastModified, lFileSize, blnIsPath255));
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                // An exception leaves the file off the list and is logged to the session log.
                log.WriteLog("Excp(Filter_Data) - " + Ex.Message, LOG3, SESSION_LOG, "S");
            }
            finally
            {
                fi = null;
                sFilePath = null;
                sExt = null;
            }
        }

        /// <summary>
        /// Copies the file at sSPath into the Long_Path folder under a short name. It returns that
        /// name in sLPName and the ID recorded for it in iLPathID.
        /// </summary>
        private void process_LongPath_Delimon(string sSPath, string sExt, out int iLPathID, out string sLPName, string sLUName = "")
        {
            // The out values are set before the try, so on failure the caller sees ID 0 and an
            // empty name, or the name if it was already chosen.
            iLPathID = 0;
            sLPName = "";
            try
            {
                log.WriteLog("Calling process_LongPath_Delimon()...", LOG3, SESSION_LOG, "S");

                // Without a supplied name, a new GUID plus the extension is used. For example,
                // ".docx" gives a name such as "<guid>.docx". A supplied sLUName is used as given.
                if (string.IsNullOrEmpty(sLUName))
                {
                    sLPName = Guid.NewGuid().ToString() + sExt;
                }
                else
                {
                    sLPName = sLUName;
                }
                string sFName = sSPath.Substring(sSPath.LastIndexOf("\\") + 1);

                // The destination is the Long_Path folder combined with the chosen name.
                string sDFile = AppendBS(BackupSet_Info.Long_Path) + sLPName;
                
                log.WriteLog("sSPath - " + sSPath, LOG3, SESSION_LOG, "S");
                log.WriteLog("sDFile - " + sDFile, LOG3, SESSION_LOG, "S");

                //Create directory if does not exists
                try
                {
                    // Errors while creating the folder are swallowed. A copy into a folder that is
                    // still missing then fails and is logged by the outer catch.
                    if (Directory.Exists(BackupSet_Info.Long_Path) == false)
                        Directory.CreateDirectory(BackupSet_Info.Long_Path);
                }
                catch (Exception) { }

                //Delete file if already exists
                if (System.IO.File.Exists(sDFile))
                    System.IO.File.Delete(sDFile);

                //If file does not exists
                if (System.IO.File.Exists(sDFile) == false)
                {
                    // An older file of the same name has been deleted above, so this copy is
                    // fresh. Overwrite is still requested.
                    Delimon.Win32.IO.File.Copy(sSPath, sDFile, true);

                    // The ID is looked up by name only when Append_LongPath returns more than
                    // zero. Otherwise iLPathID stays 0, although the copy remains in the folder.
                    if (Append_LongPath(sSPath, sLPName) > 0)
                    {
                        iLPathID = get_LongPath_ID(sLPName);
                    }
                }
            }
            catch (Exception Ex)
            {
                // Copy and recording errors end here, so the caller must check iLPathID rather
                // than expect an exception.
                log.WriteLog("Error(process_LongPath_Delimon) - " + Ex.Message, LOG3, SESSION_LOG, "S");
            }
        }
    }
}
