/*
 * Prepares the file lists for a backup scan and writes its settings to the logs, on a form that
 * shares state through fields such as lstModifiedDate, lstIncludedFiles, lstExcludedFiles,
 * lstFinalList, Counter and BackupSet_Info. Include and exclude entries are read from the
 * BackupSet table by Status: 2 for the include log and 1 for excludes. Catalog and LongPaths256
 * queries give a file's last recorded modified date and its long-path IDs. Paths that fail a scan
 * are appended one per line to the RBScanFailed text file, then read back into lstFinalList, so
 * the writes must come before the read. Small helpers split file names, map special-folder labels,
 * detect shortcuts and pick the next destination subfolder name.
 */
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Diagnostics;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Data.OleDb;
using GetDirectorySize;
using Microsoft.VisualBasic;

namespace ZalroVel
{
    public partial class frmBackupProgress : System.Windows.Forms.Form
    {
        /// <summary>
        /// Looks up the newest catalog row (highest ID) for one file in the current backup set and
        /// leaves at most one entry in lstModifiedDate. The query depends on both the database type
        /// and the path length, and the single row found is turned into a full name and a date.
        /// </summary>
        private void get_Files_ModifiedDate_FileByFile(String sFilename)
        {
            DataTable dt_Final = new DataTable();
            // The list is cleared before the try block, so a failed query or a file with no
            // catalog row leaves lstModifiedDate empty rather than holding the previous file's
            // date.
            lstModifiedDate.Clear();
            try
            {
                string sQry = "";
                // Single quotes are doubled so the name can sit inside a SQL string literal. This
                // happens before the length check, so the escaped length is what gets compared:
                // "O'Brien.txt" (11 chars) becomes "O''Brien.txt" (12 chars).
                sFilename = sFilename.Replace("'", "''");
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                {
                    // Names over Counter.LongPathFile_CharLimit are matched against LongPaths256,
                    // where the path is stored as SourceFolder and SourceFile and rebuilt as
                    // SourceFolder + '\' + SourceFile. Both branches return the same five columns,
                    // filling the unused ones with '', so the row-reading code below works for
                    // either.
                    if (sFilename.Length > Counter.LongPathFile_CharLimit) //  Long path name needs to be checked
                        sQry = "SELECT Top 1 '' As Filename, ModifiedDate, C.LPathID,  SourceFolder, SourceFile "
                                + " FROM [Catalog] C "
                                + " LEFT JOIN LongPaths256 L ON C.SetNameID = L.SetNameID AND C.LPathID = L.LPathID AND C.Extension = L.Extension " 
                                + " WHERE C.SetNameID = " + BackupSet_Info.SetNameID 
                                + " AND ((L.SourceFolder + '\\' + L.SourceFile) = '" + sFilename + "')"
                                + " ORDER By [ID] Desc";
                    else                            // Need to check the file without long-path
                        sQry = "SELECT Top 1 Filename, ModifiedDate, C.LPathID,  '' As SourceFolder, '' As SourceFile " 
                                + " FROM [Catalog] C " 
                                + " WHERE C.SetNameID = " + BackupSet_Info.SetNameID + " AND C.Filename = '" + sFilename + "' ORDER By [ID] Desc";
                }
                else if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                {
                    // Same two queries as the Access branch, except the file name literal carries
                    // the N prefix so SQL Server compares it as a Unicode string.
                    if (sFilename.Length > Counter.LongPathFile_CharLimit) //  Long path name needs to be checked
                        sQry = "SELECT Top 1 '' As Filename, ModifiedDate, C.LPathID,  SourceFolder, SourceFile " 
                                + " FROM [Catalog] C " 
                                + " LEFT OUTER JOIN LongPaths256 L ON C.SetNameID = L.SetNameID AND C.LPathID = L.LPathID AND C.Extension = L.Extension " 
                                + " WHERE C.SetNameID = " + BackupSet_Info.SetNameID 
                                + " AND ((L.SourceFolder + '\\' + L.SourceFile) = N'" + sFilename + "') ORDER By [ID] Desc"
                                ;
                    else                            // Need to check the file without long-path
                        sQry = "SELECT Top 1 Filename, ModifiedDate, C.LPathID,  '' As SourceFolder, '' As SourceFile " 
                                + " FROM [Catalog] C " 
                                + " WHERE C.SetNameID = " + BackupSet_Info.SetNameID + " AND C.Filename = N'" + sFilename + "' ORDER By [ID] Desc";
                }

                // The "getFiles_ModifiedDate" argument is passed to get_Data together with the
                // query text.
                dt_Final = TeldeLioDAL.get_Data(sQry, "getFiles_ModifiedDate");

                if (dt_Final != null && dt_Final.Rows.Count > 0)
                {
                    // LPathID decides which columns give the name. A value above 0 (for example
                    // "17") means the path comes from SourceFolder and SourceFile, while an empty
                    // string or "0" falls back to the Filename column.
                    double lpathid = 0;
                    String sFullName = "";
                    String sLPathID = dt_Final.Rows[0]["LPathID"].ToString();
                    if (!string.IsNullOrEmpty(sLPathID))
                        lpathid = Convert.ToDouble(sLPathID);
                    if (lpathid > 0)
                        sFullName = dt_Final.Rows[0]["SourceFolder"].ToString() + "\\" + dt_Final.Rows[0]["SourceFile"].ToString();
                    else
                        sFullName = dt_Final.Rows[0]["Filename"].ToString();

                    // Dates earlier than 01/01/1900 11:59:00 AM are raised to that value. The
                    // value is written back into the row as a string and parsed again on the next
                    // line, so the stored entry never holds an earlier date.
                    if (Convert.ToDateTime(dt_Final.Rows[0]["ModifiedDate"].ToString()) < Convert.ToDateTime("01/01/1900 11:59:00 AM"))
                        dt_Final.Rows[0]["ModifiedDate"] = Convert.ToDateTime("01/01/1900 11:59:00 AM").ToString();

                    // The entry has an empty extension, a size of 0 and true as its last argument.
                    // Only the name and the date come from the catalog.
                    lstModifiedDate.Add(new Included_Files(sFullName, "", Convert.ToDateTime(dt_Final.Rows[0]["ModifiedDate"].ToString()), 0, true));
                }

                try
                {
                    // Disposal is wrapped separately so a failure here does not reach the outer
                    // catch and log an error for a lookup that succeeded.
                    dt_Final.Dispose();
                }
                catch (Exception logEx)
                {

                }
            }
            catch (Exception ex)
            {
                // Any query or conversion failure is only logged, and the list stays empty.
                log.WriteLog("Error(get_Files_ModifiedDate_FileByFile) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }
        
        // Scanning Local Drive
        private void get_Drives_Info()
        {
            try
            {
                log.WriteLog("Calling get_Drives_Info()...", LOG3, SESSION_LOG, "S");
                
                // Drives are enumerated only when the set is auto-select and RKey.OverrideAS is
                // off. Each drive is passed as "DISKDRIVE\" plus its name, for example
                // "DISKDRIVE\C:\". lstIncludedFiles is reassigned with the returned list on every
                // pass of the loop.
                if (BackupSet_Info.AutoSelect && (!RKey.OverrideAS))
                {
                    System.IO.DriveInfo[] systemDrives = DriveInfo.GetDrives();
                    foreach (DriveInfo drive in systemDrives)
                    {
                        lstIncludedFiles = EnumFiles_Included("DISKDRIVE\\" + drive);
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(get_Drives_Info) - " + ex.Message, LOG0, SESSION_LOG, "");
            }
        }
        /// <summary>
        /// Returns true when the file should be skipped because of its size. The max-file-size
        /// limit is checked before the temp-space threshold, and a limit of 0 or less turns that
        /// check off. A size equal to the limit counts as exceeding it: with MaxFileSizeLimit 100,
        /// a 100-byte file is skipped with code 601. A file over both limits is logged and counted
        /// once, under 601.
        /// </summary>
        private bool SpecialFilters(string sFilePath, long lFileSize)
        {
            bool nextFilter = false;
            try
            {
                // Any integration of scanning filters goes here.
                if (lFileSize >= RKey.MaxFileSizeLimit && RKey.MaxFileSizeLimit > 0)
                {
                    // Each skip writes a BACKUP_LOG line and an audit entry, and increments both
                    // Scan_ExcpCount and Files_Skipped.
                    log.WriteLog("SKIPPED(Max file size limit exceeded) - " + sFilePath, LOG0, BACKUP_LOG, "S");
                    Append_BackupAuditLog(sFilePath, "Max file size limit exceeded", 601, lFileSize);
                    Counter.Scan_ExcpCount++;
                    Counter.Files_Skipped++;
                    nextFilter = true;
                }
                else if (lFileSize >= BackupSetUp_INI_Info.TempSpaceThreshold_Bytes && BackupSetUp_INI_Info.TempSpaceThreshold_Bytes > 0)
                {
                    log.WriteLog("SKIPPED(TempSpace limit exceeded) - " + sFilePath, LOG0, BACKUP_LOG, "S");
                    Append_BackupAuditLog(sFilePath, "TempSpace limit exceeded", 602, lFileSize);
                    Counter.Scan_ExcpCount++;
                    Counter.Files_Skipped++;
                    nextFilter = true;
                }
            }
            catch (Exception logEx)
            {
                // If logging or auditing throws, the method returns whatever nextFilter held at
                // that point.
                log.WriteLog("Excp(SpecialFilters) - " + logEx.Message, LOG0, BACKUP_LOG, "S");
            }
            return nextFilter;
        }
        /// <summary>
        /// Computes the next subfolder name after sCurrFolder, stores it in
        /// BackupSet_Info.Next_SubFolder and returns it. Any leading folder part is kept and only
        /// the last name is stepped, so "D:\Backup\ABCA05" gives "D:\Backup\ABCA06".
        /// </summary>
        private String IncrementFolder(String sCurrFolder, bool bflag) // ASC
        {
            Int32 iCurr_Incr = 0, i_Incr = 0;
            string ch = null, folder = null;
            byte[] byte_arr = null;
            int iLetterPos = 3;
            try
            {
                // The prefix is split at the last backslash only when that backslash is past index
                // 0. A name with a leading "/" keeps "/" as its prefix, and any other name gets an
                // empty prefix.
                if (sCurrFolder.LastIndexOf("\\") > 0)
                {
                    folder = Strings.Left(sCurrFolder, sCurrFolder.LastIndexOf("\\") + 1);
                    sCurrFolder = Strings.Right(sCurrFolder, sCurrFolder.Length - (sCurrFolder.LastIndexOf("\\") + 1));
                }
                else if (Strings.Left(sCurrFolder, 1) == "/")
                {
                    folder = "/";
                    sCurrFolder = Strings.Right(sCurrFolder, sCurrFolder.Length - 1);
                }
                else
                {
                    folder = "";
                }

                // A 3- or 4-character base name starts its sequence by appending "A01", so "ABC"
                // becomes "ABCA01".
                if (sCurrFolder.Length == 3)
                {
                    sCurrFolder = sCurrFolder + "A01";
                    
                }
                else if (sCurrFolder.Length == 4)
                {
                    sCurrFolder = sCurrFolder + "A01";
                }
                else
                {                   
                    // iLetterPos is the position of the letter: 3 for 6-character names and 4 for
                    // 7-character names. Any other length keeps the default of 3.
                    if ((sCurrFolder.Length == 3) || (sCurrFolder.Length == 6))
                    {
                        iLetterPos = 3;
                    }
                    else if ((sCurrFolder.Length == 4 )|| (sCurrFolder.Length == 7))
                    {
                        iLetterPos = 4;
                    }

                    // The last two characters are read as the counter. If they are not digits, the
                    // conversion throws, the counter stays 0 and the step below yields "01".
                    try
                    {
                        iCurr_Incr = System.Convert.ToInt32(sCurrFolder.Substring(sCurrFolder.Length - 2, 2));
                    }
                    catch
                    {
                    } 
                    iCurr_Incr = iCurr_Incr + 1;  

                    // Past 99 the letter at iLetterPos moves to the next character code and the
                    // counter restarts at 01: "ABCA99" becomes "ABCB01".
                    if (iCurr_Incr > 99)
                    {                       
                        ch = sCurrFolder.Substring(iLetterPos, 1);
                        // The letter's ASCII byte is read, incremented and turned back into a
                        // character with Strings.Chr.
                        byte_arr = System.Text.Encoding.ASCII.GetBytes(ch);
                        i_Incr = System.Convert.ToInt16(byte_arr[0]);
                        i_Incr = i_Incr + 1;
                        
                        sCurrFolder = Microsoft.VisualBasic.Strings.Left(sCurrFolder, iLetterPos) + (Strings.Chr(i_Incr).ToString()) + "01";
                    }
                    else
                    {
                        // Otherwise the text up to and including the letter is kept and the
                        // counter is written back as two digits. For 7-character names iLetterPos
                        // is 4, so "ABCDA12" becomes "ABCDA13".
                        sCurrFolder = Strings.Left(sCurrFolder, iLetterPos + 1) + String.Format("{0:00}", iCurr_Incr);
                    }
                }

               // Next_SubFolder is updated only when no exception occurred. After an exception the
               // method still returns the prefix and name as far as they had been built.
               BackupSet_Info.Next_SubFolder = folder + sCurrFolder;
            
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(IncrementFolder) - " + ex.Message, LOG0, BACKUP_LOG, "S");
            }
            return folder + sCurrFolder;
        }
        /// <summary>
        /// Writes the backup set's include entries (Status = 2) to BACKUP_LOG as a folder section
        /// and a file section, each with a count header and a dashed footer. Entries that cannot be
        /// found are logged as warnings and added to intScanWarningCount.
        /// </summary>
        private void get_InclList_ForLogs()
        {
            DataTable dtInclList;
            var cleanFolders = new List<string>();      // New Collection to strore required fields without \DISKDRIVE and \USERPROFILE
            var cleanFiles = new List<string>();        // New Collection to strore required fields without \DISKDRIVE and \USERPROFILE
            try
            {
                log.WriteLog("Calling get_InclList_ForLogs()...", LOG3, SESSION_LOG, "S");

                String sqry = "";
                try
                {
                    // Rows whose FilePath is USER_TYPE, HKEY_CLASSES_ROOT or WILDCARDS are left
                    // out. The ORDER BY keeps the logged lists sorted by path and name.
                    sqry = "SELECT ID, FilePath, FileName, FileExt, Type"
                        + " FROM BackupSet WHERE Status = 2 AND SetNameID = " + BackupSet_Info.SetNameID 
                        + " AND FilePath <> 'USER_TYPE' AND FilePath <> 'HKEY_CLASSES_ROOT' AND FilePath <> 'WILDCARDS' " 
                        + " ORDER BY FilePath, FileName, Type"
                        ;

                    dtInclList = TeldeLioDAL.get_Data(sqry, "InclList");

                    // Read all includes.
                    if (dtInclList != null && dtInclList.Rows.Count > 0)
                    {
                        for (int i = 0; i < dtInclList.Rows.Count; i++)
                        {
                            try
                            {
                                // Only Type 2 rows can become folders. A Type 2 row with extension
                                // .rbsql goes to the files list using just its FileName passed
                                // through AppendBS, and any other Type 2 row goes to folders as
                                // FilePath\FileName. Every row of another type goes to files as
                                // AppendBS(FilePath) followed by FileName.
                                if (Convert.ToInt16(dtInclList.Rows[i]["Type"]) == 2)           // SQL Long File (RBSQL/MSSQL)
                                {
                                    if (Convert.ToString(dtInclList.Rows[i]["FileExt"]).ToLower() == ".rbsql")    // MSSQL
                                        cleanFiles.Add(AppendBS(Convert.ToString(dtInclList.Rows[i]["FileName"])));    // FileName
                                    else
                                        cleanFolders.Add(Convert.ToString(dtInclList.Rows[i]["FilePath"]) + "\\" + Convert.ToString(dtInclList.Rows[i]["FileName"]));    // FilePath + FileName
                                }
                                else
                                    cleanFiles.Add(AppendBS(Convert.ToString(dtInclList.Rows[i]["FilePath"])) + Convert.ToString(dtInclList.Rows[i]["FileName"]));       // FilePath + FileName
                            }
                            catch (Exception ex)
                            {
                                // A bad row is logged and skipped, and the remaining rows are
                                // still read.
                                log.WriteLog("Excp(getList) - " + ex.Message, LOG0, SESSION_LOG, "S");
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(getList) - " + ex.Message, LOG0, SESSION_LOG, "S");
                }

                string Disp_Include_Str;
                try
                {
                    if (cleanFolders.Count > 0)
                    {
                        log.WriteLog("SCAN: Include Folder(s): " + cleanFolders.Count.ToString(), LOG0, BACKUP_LOG, "S");
                        Disp_Include_Str = "";
                        foreach (string sIncludeFolder in cleanFolders)
                        {
                            try
                            {
                                Disp_Include_Str = sIncludeFolder;
                                // The DISKDRIVE\ marker is removed before display and before the
                                // existence check, so "DISKDRIVE\C:\Data" is shown and tested as
                                // "C:\Data". Replace removes every occurrence, not only the
                                // leading one.
                                if (Disp_Include_Str.StartsWith("DISKDRIVE")) Disp_Include_Str = Disp_Include_Str.Replace("DISKDRIVE\\", "");
                                // ADDED_PLUGINS entries are logged without the marker and are
                                // never checked with Directory.Exists, so they never raise a
                                // warning.
                                if (Disp_Include_Str.StartsWith("ADDED_PLUGINS"))
                                {
                                    Disp_Include_Str = Disp_Include_Str.Replace("ADDED_PLUGINS\\", "");
                                    log.WriteLog(Disp_Include_Str, LOG0, BACKUP_LOG, "S");
                                }
                                else if (System.IO.Directory.Exists(Disp_Include_Str))
                                {
                                    log.WriteLog(Disp_Include_Str, LOG0, BACKUP_LOG, "S");
                                }
                                else
                                {
                                    // A folder that Directory.Exists cannot see, whether missing
                                    // or inaccessible, adds one to intScanWarningCount.
                                    log.WriteLog("WARN: Either this File/Folder cannot be accessed, or has been deleted. " + Disp_Include_Str.ToString(), LOG0, BACKUP_LOG, "S");
                                    intScanWarningCount++;
                                }
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Excp(IncFolders) - " + ex.Message, LOG0, SESSION_LOG, "S");
                            }
                        }
                        log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(IncFolders) - " + ex.Message, LOG0, SESSION_LOG, "S");
                }
                
                string Disp_Fi_Include_Str;
                try
                {
                    if (cleanFiles.Count > 0)
                    {
                        // The count in the header adds lstIncSQLPFiles.Count, but only the entries
                        // in cleanFiles are listed below it.
                        log.WriteLog("SCAN: Include File(s): " + (cleanFiles.Count + lstIncSQLPFiles.Count).ToString(), LOG0, BACKUP_LOG, "S");
                        foreach (string sIncludeFile in cleanFiles)
                        {
                            try
                            {
                                // .rbsql entries are not checked on disk. A trailing backslash is
                                // removed only for display, so "db.rbsql\" is logged as
                                // "db.rbsql".
                                if (sIncludeFile.EndsWith(".rbsql\\") || sIncludeFile.EndsWith(".rbsql"))
                                {
                                    Disp_Fi_Include_Str = sIncludeFile;
                                    if (Disp_Fi_Include_Str.EndsWith(".rbsql\\"))
                                        Disp_Fi_Include_Str = Disp_Fi_Include_Str.Replace(".rbsql\\", ".rbsql");
                                    log.WriteLog(Disp_Fi_Include_Str, LOG0, BACKUP_LOG, "S");
                                }
                                else if (System.IO.File.Exists(sIncludeFile))
                                {
                                    log.WriteLog(sIncludeFile, LOG0, BACKUP_LOG, "S");
                                }
                                else
                                {
                                    log.WriteLog("WARN: Either this File/Folder cannot be accessed, or has been deleted. " + sIncludeFile, LOG0, BACKUP_LOG, "S");
                                    intScanWarningCount++;
                                }
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Excp(IncFiles) - " + ex.Message, LOG0, SESSION_LOG, "S");
                            }
                        }
                        log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(IncFiles) - " + ex.Message, LOG0, SESSION_LOG, "S");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(get_InclList_ForLogs) - " + ex.Message, LOG0, SESSION_LOG, "S");
            }
        }
        /// <summary>
        /// Writes the exclude entries (Status = 1) to BACKUP_LOG in the same two sections as the
        /// include log. The folder section begins with folders the program itself keeps out of the
        /// backup.
        /// </summary>
        private void get_ExclList_ForLogs()
        {
            DataTable dtExclList;
            var cleanFolders = new List<string>();      // New Collection to strore required fields without \DISKDRIVE and \USERPROFILE
            var cleanFiles = new List<string>();        // New Collection to strore required fields without \DISKDRIVE and \USERPROFILE
            try
            {
                log.WriteLog("Calling get_ExclList_ForLogs()...", LOG3, SESSION_LOG, "S");

                try
                {
                    string sSysDrv;
                    // Virtual folders excludes first on list. To make visibility better.
                    if (!string.IsNullOrEmpty(DBConn.DB_Path))
                    {
                        for (int ilop = 0; ilop < lstWILDCARD_VIRTUAL.Count; ilop++)        // Common Folders Wild Cards..
                        {
                            try
                            {
                                if (lstWILDCARD_VIRTUAL[ilop].Contains("Windows"))
                                {
                                    // The drive letter comes from the root of WINDIR, so a WINDIR
                                    // of "C:\WINDOWS" yields the root "C:\" and the entry
                                    // "C:\Windows".
                                    sSysDrv = Path.GetPathRoot(Environment.GetEnvironmentVariable("WINDIR"));
                                    cleanFolders.Add(sSysDrv.Substring(0, 1) + ":\\Windows");
                                    break;  // Only one needed.
                                }
                            }
                            catch
                            {
                            }
                        }
                        cleanFolders.Add(DBConn.DB_Path);
                    }
                    // The temp path is listed without a trailing backslash, so "D:\Temp\" is shown
                    // as "D:\Temp".
                    if (!string.IsNullOrEmpty(Preferences.TempPath))
                    {
                        if (Preferences.TempPath.EndsWith("\\"))
                            cleanFolders.Add(Preferences.TempPath.TrimEnd('\\'));
                        else
                            cleanFolders.Add(Preferences.TempPath);
                    }

                    // BITBACKUP_TEMPPATH is added as it stands, with no trimming.
                    if(!string.IsNullOrEmpty(BITBACKUP_TEMPPATH))
                        cleanFolders.Add(BITBACKUP_TEMPPATH);

                }
                catch (Exception exCommonFolders)
                {
                    log.WriteLog("Excp(getCommonExclFolders) - " + exCommonFolders.Message, LOG0, SESSION_LOG, "S");
                }

                string sqry;
                try
                {
                    sqry = "SELECT ID, FilePath, FileName, FileExt, Type"
                        + " FROM BackupSet WHERE Status = 1 AND SetNameID = " + BackupSet_Info.SetNameID 
                        + " AND FilePath <> 'USER_TYPE' AND FilePath <> 'HKEY_CLASSES_ROOT' AND FilePath <> 'WILDCARDS' " 
                        + " ORDER BY FilePath, FileName, Type"
                        ;

                    dtExclList = TeldeLioDAL.get_Data(sqry, "ExclList");

                    // Read all excludes.
                    if (dtExclList != null && dtExclList.Rows.Count > 0)
                    {
                        for (int i = 0; i < dtExclList.Rows.Count; i++)
                        {
                            try
                            {
                                // Rows are split into folders and files by the same Type and
                                // extension rules as the include log.
                                if (Convert.ToInt16(dtExclList.Rows[i]["Type"]) == 2)           // SQL Long File (RBSQL/MSSQL)
                                {
                                    if (Convert.ToString(dtExclList.Rows[i]["FileExt"]).ToLower() == ".rbsql")    // MSSQL
                                        cleanFiles.Add(AppendBS(Convert.ToString(dtExclList.Rows[i]["FileName"])));    // FileName
                                    else
                                        cleanFolders.Add(Convert.ToString(dtExclList.Rows[i]["FilePath"]) + "\\" + Convert.ToString(dtExclList.Rows[i]["FileName"]));    // FilePath + FileName
                                }
                                else
                                    cleanFiles.Add(AppendBS(Convert.ToString(dtExclList.Rows[i]["FilePath"])) + Convert.ToString(dtExclList.Rows[i]["FileName"]));       // FilePath + FileName
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Excp(getExclList) - " + ex.Message, LOG0, SESSION_LOG, "S");
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(getExclList) - " + ex.Message, LOG0, SESSION_LOG, "S");
                }

                string Disp_Exclude_Str;
                try
                {
                    if (cleanFolders.Count > 0)
                    {
                        log.WriteLog("SCAN: Exclude Folder(s): " + cleanFolders.Count.ToString(), LOG0, BACKUP_LOG, "S");
                        Disp_Exclude_Str = "";
                        foreach (string sExcludeFolder in cleanFolders)
                        {
                            try
                            {
                                Disp_Exclude_Str = sExcludeFolder;
                                // Entries are shown and checked the same way as the include
                                // folders, and each folder that cannot be found adds one to
                                // intScanWarningCount.
                                if (Disp_Exclude_Str.StartsWith("DISKDRIVE")) Disp_Exclude_Str = Disp_Exclude_Str.Replace("DISKDRIVE\\", "");    // New Line added for backward compatiblility
                                if (Disp_Exclude_Str.StartsWith("ADDED_PLUGINS"))
                                {
                                    Disp_Exclude_Str = Disp_Exclude_Str.Replace("ADDED_PLUGINS\\", "");
                                    log.WriteLog(Disp_Exclude_Str, LOG0, BACKUP_LOG, "S");
                                }
                                else if (System.IO.Directory.Exists(Disp_Exclude_Str))
                                {
                                    log.WriteLog(Disp_Exclude_Str, LOG0, BACKUP_LOG, "S");
                                }
                                else
                                {
                                    log.WriteLog("WARN: Either this File/Folder cannot be accessed, or has been deleted. " + Disp_Exclude_Str.ToString(), LOG0, BACKUP_LOG, "S");
                                    intScanWarningCount++;
                                }
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Excp(ExclFolders) - " + ex.Message, LOG0, SESSION_LOG, "S");
                            }
                        }
                        log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(ExclFolders) - " + ex.Message, LOG0, SESSION_LOG, "S");
                }

                string Disp_Fi_Exclude_Str;
                try
                {
                    if (cleanFiles.Count > 0)
                    {
                        // Unlike the include log, this count is just the number of entries in
                        // cleanFiles.
                        log.WriteLog("SCAN: Exclude  File(s): " + cleanFiles.Count.ToString(), LOG0, BACKUP_LOG, "S");
                        foreach (string sExcludeFile in cleanFiles)
                        {
                            try
                            {
                                // .rbsql entries are logged without a disk check, and other
                                // entries are tested with File.Exists.
                                if (sExcludeFile.EndsWith(".rbsql\\") || sExcludeFile.EndsWith(".rbsql"))
                                {
                                    Disp_Fi_Exclude_Str = sExcludeFile;
                                    if (Disp_Fi_Exclude_Str.EndsWith(".rbsql\\"))
                                        Disp_Fi_Exclude_Str = Disp_Fi_Exclude_Str.Replace(".rbsql\\", ".rbsql");
                                    log.WriteLog(Disp_Fi_Exclude_Str, LOG0, BACKUP_LOG, "S");
                                }
                                else if (System.IO.File.Exists(sExcludeFile))
                                {
                                    log.WriteLog(sExcludeFile, LOG0, BACKUP_LOG, "S");
                                }
                                else
                                {
                                    log.WriteLog("WARN: Either this File/Folder cannot be accessed, or has been deleted. " + sExcludeFile, LOG0, BACKUP_LOG, "S");
                                    intScanWarningCount++;
                                }
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Excp(ExclFiles) - " + ex.Message, LOG0, SESSION_LOG, "S");
                            }
                        }
                        log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(ExclFiles) - " + ex.Message, LOG0, SESSION_LOG, "S");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(get_ExclList_ForLogs) - " + ex.Message, LOG0, SESSION_LOG, "S");
            }
        }
        /// <summary>
        /// Logs the file-type inclusion and exclusion strings and the three wildcard strings. Each
        /// part is skipped when its string is empty, and each part has its own try, so one failure
        /// does not stop the others.
        /// </summary>
        private void get_otherList_ForLogs()
        {
            try
            {
                log.WriteLog("Calling get_otherList_ForLogs()...", LOG3, SESSION_LOG, "S");

                try
                {
                    if (!string.IsNullOrEmpty(sFileInclusions))
                    {
                        log.WriteLog("SCAN: Included File-Types: " + sFileInclusions.ToString(), LOG0, BACKUP_LOG, "S");
                        log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                    }
                    // This note goes to SESSION_LOG, not BACKUP_LOG. It is written when the set is
                    // auto-select and lstFileInclusions is empty, even if sFileInclusions was
                    // logged above.
                    if (BackupSet_Info.AutoSelect && lstFileInclusions.Count == 0)
                    {
                        log.WriteLog("SCAN: Included File-Types: No Auto-select inclusions specified.", LOG0, SESSION_LOG, "S");
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(InclFileTypes) - " + ex.Message, LOG0, SESSION_LOG, "S");
                }

                try
                {
                    if (!string.IsNullOrEmpty(sFileExclusions))
                    {
                        log.WriteLog("SCAN: Excludes File-Types: " + sFileExclusions.ToString(), LOG0, BACKUP_LOG, "S");
                        log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(ExclFileTypes) - " + ex.Message, LOG0, SESSION_LOG, "S");
                }

                try
                {
                    if (!string.IsNullOrEmpty(sWILDCARD_FOLDER))
                    {
                        // Colons in the folder and file wildcard strings are shown as spaces, and
                        // asterisks in the virtual wildcard string are shown as spaces.
                        log.WriteLog("SCAN: WildCard Folder(s) Excluded: " + sWILDCARD_FOLDER.Replace(":", " "), LOG0, BACKUP_LOG, "S");
                        log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                    }
                    if(!string.IsNullOrEmpty(sWILDCARD_FILE))
                    {
                        log.WriteLog("SCAN: WildCard File(s) Excluded: " + sWILDCARD_FILE.Replace(":", " "), LOG0, BACKUP_LOG, "S");
                        log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                    }
                    if (!string.IsNullOrEmpty(sWILDCARD_VIRTUAL))
                    {
                        log.WriteLog("SCAN: WildCard Virtual Excluded: " + sWILDCARD_VIRTUAL.Replace("*", " "), LOG0, BACKUP_LOG, "S");
                        log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(Wildcards) - " + ex.Message, LOG0, SESSION_LOG, "S");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(get_otherList_ForLogs) - " + ex.Message, LOG0, SESSION_LOG, "S");
            }
        }
        
        /// <summary>
        /// Appends one path as a line to the RBScanFailed text file, creating the file when it is
        /// absent. Errors are logged, not thrown, so the caller carries on either way.
        /// </summary>
        private void add_To_FailedCollection(string sFilepath)
        {
            try
            {
                log.WriteLog("Calling(add_To_FailedCollection)", LOG0, SESSION_LOG, "S");
                if (!File.Exists(RBScanFailed))
                {
                    // File.Create returns an open stream, which is disposed at once so the
                    // StreamWriter below can open the same file.
                    File.Create(RBScanFailed).Dispose();
                }

                if (File.Exists(RBScanFailed))
                {
                    // The second argument true opens the file in append mode, so earlier entries
                    // are kept and each call adds one line.
                    using (System.IO.StreamWriter file = new System.IO.StreamWriter(RBScanFailed, true))
                    {
                        file.WriteLine(sFilepath);
                        log.WriteLog("File added - " + sFilepath, LOG0, SESSION_LOG, "S");
                        file.Flush();
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(add_To_FailedCollection) - " + ex.Message, LOG0, SESSION_LOG, "S");
            }
        }
        /// <summary>
        /// Reads each line of RBScanFailed back as a path and adds it to lstFinalList with its
        /// extension, modified time, length and a long-path flag. Nothing is added if the file does
        /// not exist.
        /// </summary>
        private void get_Failed_Files_Collection()
        {
            try
            {
                log.WriteLog("Calling(get_Failed_Files_Collection)", LOG0, SESSION_LOG, "S");
                if (File.Exists(RBScanFailed))
                {
                    string[] lines = File.ReadAllLines(RBScanFailed);
                    foreach (var line in lines)
                    {
                        try
                        {
                            // File details are read through Delimon.Win32.IO.FileInfo rather than
                            // System.IO.FileInfo.
                            Delimon.Win32.IO.FileInfo di = new Delimon.Win32.IO.FileInfo(line);
                            DateTime dtModified = di.LastWriteTimeUtc;
                            dtModified = dtModified.ToUniversalTime();
                            bool isbiglpath = false;
                            // The flag is true when the full name is longer than
                            // Counter.LongPathFile_CharLimit, using the same limit as the catalog
                            // lookup.
                            if (di.FullName.Length > Counter.LongPathFile_CharLimit) isbiglpath = true;
                            lstFinalList.Add(new Included_Files(di.FullName, di.Extension, dtModified, di.Length, isbiglpath));
                        }
                        catch (Exception ex1)
                        {
                            // A path that cannot be read is logged and skipped, and the following
                            // lines are still processed.
                            log.WriteLog("Excp(get_Failed_Files_Collection) - " + ex1.Message, LOG0, SESSION_LOG, "S");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(get_Failed_Files_Collection) - " + ex.Message, LOG0, SESSION_LOG, "S");
            }
        }
        /// <summary>
        /// Returns the extension with its leading dot, such as ".pdf" for "report.pdf". It returns
        /// "" when FileInfo cannot be built from the name.
        /// </summary>
        private string FileExtOnly(string fname)
        {
            try
            {
                System.IO.FileInfo fi = new System.IO.FileInfo(fname);
                return fi.Extension;
            }
            catch (Exception exfname)
            {
                return "";
            }
        }
        /// <summary>
        /// Strings.Mid(…, 2) drops the leading dot, so "report.pdf" gives "pdf". A name with no
        /// extension gives "", because Mid returns "" when the start position is past the end of
        /// the string.
        /// </summary>
        private string FileExtensionOnly(string fname)
        {
            try
            {
                System.IO.FileInfo fi = new System.IO.FileInfo(fname);
                return Strings.Mid(fi.Extension, 2);
            }
            catch (Exception exfname)
            {
                return "";
            }
        }
        /// <summary>
        /// Returns the last path component as FileInfo reports it, or "" if the name is rejected.
        /// </summary>
        private string FileNameOnly(string fname)
        {
            try
            {
                System.IO.FileInfo fi = new System.IO.FileInfo(fname);
                return fi.Name;
            }
            catch (Exception exfname)
            {
                return "";
            }
        }
        /// <summary>
        /// Maps a fixed set of folder labels to real paths on this machine. "Windows" and "Winnt"
        /// both read the windir variable, and any label not listed returns "".
        /// </summary>
        private string GetSpecialFolderPath(string sfilter)
        {
            try
            {
                string skeyvalue;
                switch (sfilter)
                {
                    case "Windows":
                        skeyvalue = System.Environment.GetEnvironmentVariable("windir");
                        break;

                    case "Winnt":
                        skeyvalue = System.Environment.GetEnvironmentVariable("windir");
                        break;

                    case "System":
                        skeyvalue = System.Environment.GetFolderPath(Environment.SpecialFolder.System);
                        break;

                    case "Temporary":
                        // The temp folder comes from the Visual Basic SpecialDirectories helper
                        // rather than from Environment.
                        skeyvalue = Microsoft.VisualBasic.FileIO.SpecialDirectories.Temp;
                        break;

                    case "Temporary Internet Files":

                        skeyvalue = System.Environment.GetFolderPath(Environment.SpecialFolder.InternetCache);
                        break;

                    case "Cookies":
                        skeyvalue = System.Environment.GetFolderPath(Environment.SpecialFolder.Cookies);
                        break;

                    case "History":
                        skeyvalue = System.Environment.GetFolderPath(Environment.SpecialFolder.History);
                        break;

                    case "Application Data":
                        skeyvalue = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                        break;

                    default:
                        skeyvalue = "";
                        break;
                }

                return skeyvalue;
            }
            catch (Exception ex)
            {
                return "";
            }
        }
        /// <summary>
        /// Returns true only when the Windows Shell reports the item as a link, and logs such items
        /// as skipped shortcuts. In every other case it returns false, including when the path does
        /// not exist, when the Shell finds no item, or when an exception occurs.
        /// </summary>
        private bool IsShortcut_Link(string shortcutFilename)
        {
            try
            {
                FileInfo fi = new FileInfo(shortcutFilename);
                bool isdir = fi.Directory.Exists;
                bool isfileexist = fi.Exists;
                // The Shell lookup runs if either the file or its parent directory exists. If only
                // the directory exists, ParseName finds nothing and the method returns false.
                if ((isfileexist == true) || (isdir == true))
                {

                    string directoryName = Path.GetDirectoryName(shortcutFilename);
                    string fileName = Path.GetFileName(shortcutFilename);

                    Shell32.Shell shell = new Shell32.Shell();

                    // The Shell32 folder object is opened on the parent directory, and the item is
                    // then found there by its file name alone.
                    Shell32.Folder folder = shell.NameSpace(directoryName);
                    Shell32.FolderItem folderItem = folder.ParseName(fileName);

                    if (folderItem != null)
                    {
                        if (folderItem.IsLink)
                        {
                            log.WriteLog("SKIPPED(Shortcut) - " + shortcutFilename, LOG0, BACKUP_LOG, "S");
                            return true;
                        }
                        else
                            return false;
                    }
                    else
                        return false;
                }
                else
                {
                    log.WriteLog("SKIPPED(Not exist) - " + shortcutFilename, LOG0, BACKUP_LOG, "S");
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Any failure, for example an error from the Shell, is logged as a skip, but the
                // method returns false.
                log.WriteLog("SKIPPED(IsShortcut_Link) - " + shortcutFilename, LOG0, BACKUP_LOG, "S");
                return false;
            }
        }

        #region LongPath_functions
        /// <summary>
        /// Returns the highest LPathID in LongPaths256 that matches the current set,
        /// BackupSet_Info.Next_Extension and the given destination file. It returns 0 when no row
        /// matches or the query fails.
        /// </summary>
        int get_LongPath_ID(string sDFile)
        {
            int iLpathID = 0;
            DataTable dt_Final = new DataTable();
            try
            {
                log.WriteLog("Calling get_LongPath_ID()...", LOG3, SESSION_LOG, "S");

                // Only DestFile has its quotes doubled. Next_Extension is inserted into the SQL as
                // it stands.
                string sQry = "SELECT Top 1 LPathID"
                            + " FROM LongPaths256 WHERE SetNameID = " + BackupSet_Info.SetNameID + " AND Extension = '" + BackupSet_Info.Next_Extension + "'"
                            + " AND DestFile = '" + sDFile.Replace("'", "''") + "'"
                            + " ORDER BY LPathID DESC;";

                dt_Final = TeldeLioDAL.get_Data(sQry, "LongPaths");
                if (dt_Final != null && dt_Final.Rows.Count > 0)
                {
                    // A DBNull LPathID is not replaced by "0" through ??, so Convert throws and
                    // the catch leaves the result at 0.
                    iLpathID = Convert.ToInt32(dt_Final.Rows[0]["LPathID"] ?? "0");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(get_LongPath_ID) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }

            // If get_Data returned null, Dispose throws here and the empty catch absorbs it.
            try
            {
                dt_Final.Dispose();
            }
            catch (Exception ex) { }
            dt_Final = null;

            return iLpathID;
        }
        /// <summary>
        /// Deletes the LongPaths256 row with the given ID, using OleDb for Access and SqlClient for
        /// any other database type.
        /// </summary>
        void Delete_LongPath_Entry(int iLPathID)
        {
            int iFlag = 0;
            string sQry = "";
            try
            {
                log.WriteLog("Calling Delete_LongPath_Entry()...", LOG3, SESSION_LOG, "S");

                sQry = "DELETE FROM LongPaths256 WHERE LPathID = " + iLPathID;

                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                {
                    using (var dbConn = new OleDbConnection(DBConn.ConnectionString))
                    {
                        dbConn.Open();
                        try
                        {
                            using (OleDbCommand insertCommand = new OleDbCommand(sQry, dbConn))
                            {
                                try
                                {
                                    iFlag = insertCommand.ExecuteNonQuery();
                                    // The counter is lowered as soon as ExecuteNonQuery returns
                                    // without throwing, even if no row matched.
                                    Counter.LongPath_Files_Count--;     // To avoid duplication sum-up at the end.
                                }
                                catch (Exception ex)
                                {
                                    log.WriteLog("Excp(Delete_LongPath_Entry) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                }
                                insertCommand.Dispose();
                            }
                        }
                        catch (Exception exdisp) { }
                        finally
                        {
                            dbConn.Close();
                            dbConn.Dispose();
                        }
                    }
                }
                else
                {
                    using (var dbConn = new SqlConnection(DBConn.ConnectionString))
                    {
                        dbConn.Open();
                        try
                        {
                            using (SqlCommand insertCommand = new SqlCommand(sQry, dbConn))
                            {
                                try
                                {
                                    iFlag = insertCommand.ExecuteNonQuery();
                                    Counter.LongPath_Files_Count--;     // To avoid duplication sum-up at the end.
                                }
                                catch (Exception ex)
                                {
                                    log.WriteLog("Excp(Delete_LongPath_Entry) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                }
                                insertCommand.Dispose();
                            }
                        }
                        catch (Exception exdisp) { }
                        finally
                        {
                            dbConn.Close();
                            dbConn.Dispose();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Delete_LongPath_Entry) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            // Anything other than exactly one deleted row is logged with the query text. This
            // includes an ID with no row (0 rows deleted) and a connection that failed to open
            // (iFlag still 0).
            if (iFlag != 1)
            {
                log.WriteLog("Unable to delete(Delete_LongPath_Entry) - " + sQry, LOG3, SESSION_LOG, "S");
            }
        }
        #endregion

        /// <summary>
        /// Loads the set's exclude entries (Status = 1, without the USER_TYPE, HKEY_CLASSES_ROOT
        /// and WILDCARDS rows) and passes them to Process_Excluded_Files, whose result becomes
        /// lstExcludedFiles.
        /// </summary>
        private void get_ExcludedFiles()
        {
            try
            {
                log.WriteLog("Process Excluded files...", LOG3, SESSION_LOG, "S");

                DataTable dtSource = new DataTable();
                string sQry = "SELECT ID, FilePath, FileName, FileExt, Type"
                    + " FROM BackupSet WHERE Status = 1 AND SetNameID = " + BackupSet_Info.SetNameID 
                    + " AND FilePath <> 'USER_TYPE' AND FilePath <> 'HKEY_CLASSES_ROOT' AND FilePath <> 'WILDCARDS' " 
                    + " ORDER BY FilePath, FileName, Type"
                    ;

                log.WriteLog("sQry - " + sQry, LOG3, SESSION_LOG, "S");

                dtSource = TeldeLioDAL.get_Data(sQry, "Exclude");

                // When the query returns nothing or no rows, lstExcludedFiles is not reassigned
                // and keeps whatever it already held.
                if (dtSource != null && dtSource.Rows.Count > 0)
                {
                    lstExcludedFiles = Process_Excluded_Files(dtSource);
                    log.WriteLog("Excluded Count - " + lstExcludedFiles.Count, LOG3, SESSION_LOG, "S");
                }

                try
                {
                    dtSource.Dispose();
                }
                catch (Exception exc) { }
                dtSource = null;
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(get_ExcludedFiles) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }
    }
}
