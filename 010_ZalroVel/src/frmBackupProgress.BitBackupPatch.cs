/*
 * Backs up one file incrementally by comparing it with a stored base copy and keeping either a
 * binary patch or a fresh full copy. process_BitBackup_File_Delimon_O is the entry point: it fills
 * the shared objBitBkup field for the file, looks up the file's latest patch row in the database,
 * and picks full or patch backup by roll-forward count or patch-size threshold.
 * Do_Patch_Routine_BB_Delimon builds a patch from that shared state, waits for
 * PwgGetRunningStatus, and adds a catalog entry within the session quota.
 * get_UniqueFilename_From_Longpath256 recovers the stored name of a long-path file. objBitBkup
 * must be filled before the patch routine runs, and it is set to null when each file is done.
 */
using System;
using System.Data;
using Delimon.Win32.IO;
using System.Threading;


namespace ZalroVel
{
    public partial class frmBackupProgress
    {
        /// <summary>
        /// Works only through the shared objBitBkup, which must already hold BasePatchName,
        /// PatchCount, LPathID and, for long paths, LPFileName. When IsPatchDone is true the patch
        /// is assumed to exist already, and only the cataloging steps run. iPhase records how far
        /// the routine got, so a logged exception shows the failing phase. The method ends early
        /// with IsUnicodeFile set when the patch is empty and the name has Unicode characters,
        /// which leaves the full-backup retry to the caller.
        /// </summary>
        private void Do_Patch_Routine_BB_Delimon(FileInfo f, int iType, bool IsPatchDone = false)
        {
            Int32 iPhase = 0;
            GenerateStoreName GetStorename = new GenerateStoreName();

            log.WriteLog("Calling Do_Patch_Routine_BB_Delimon() - " + f.FullName, LOG3, SESSION_LOG, "S");

            try
            {
                // The temp folder holds both the base copies and the new patches; every path below
                // is built on it with AppendBS.
                if (!System.IO.Directory.Exists(BITBACKUP_TEMPPATH))
                {
                    System.IO.Directory.CreateDirectory(BITBACKUP_TEMPPATH);
                }

                #region Patch creation

                iPhase = 1;

                log.WriteLog("Patch Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                // Skipped when the caller has already generated the patch, for example after the
                // size-threshold check in process_BitBackup_File_Delimon_O, so the patch is not
                // built a second time.
                if (System.IO.Directory.Exists(BITBACKUP_TEMPPATH) && !IsPatchDone)
                {
                    // LPathID 0 means a normal-length path, so the name comes from the real file;
                    // for long paths it comes from the LPFileName copy. PatchCount and the file
                    // length feed into the generated name.
                    if (objBitBkup.LPathID == 0)
                    {
                        objBitBkup.PatchName = GetStorename.GenTargetFileName(f.FullName, objBitBkup.PatchCount, BackupSet_Info.Next_Extension, f.Length);
                    }
                    else
                    {
                        objBitBkup.PatchName = GetStorename.GenTargetFileName(objBitBkup.LPFileName, objBitBkup.PatchCount, BackupSet_Info.Next_Extension, f.Length);
                    }

                    iPhase = 2;

                    log.WriteLog("Patch Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                    // Patches go into a subfolder named after Next_Extension, so it is created on
                    // demand before generation.
                    if (!System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                    {
                        System.IO.Directory.CreateDirectory(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension);
                    }

                    if (System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                    {
                        setPatchParameters(0);

                        try
                        {
                            int iStatus;
                            iStatus = 0;

                            log.WriteLog("Patch creation - START", LOG3, SESSION_LOG, "S");

                            string szFilename_For_Patch = "";

                            // Picks the current content to diff against the base: the real file,
                            // the snapshot copy when VSSFile is set, or the long-path copy.
                            if (objBitBkup.LPathID == 0)
                            {
                                szFilename_For_Patch = f.FullName;

                                if (objBitBkup.VSSFile)
                                {
                                    szFilename_For_Patch = objBitBkup.VSSFileName;
                                }
                            }
                            else
                            {
                                szFilename_For_Patch = objBitBkup.LPFileName;
                            }

                            iPhase = 3;

                            log.WriteLog("Patch Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                            if (objBitBkup.LPathID == 0)
                            {
                                // Base and output paths both sit in the temp folder; the result
                                // code is only stored here and is cleared again after cataloging.
                                objBitBkup.PatchResult = PwgGeneratePatch(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, szFilename_For_Patch, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName);
                            }
                            else
                            {
                                objBitBkup.PatchResult = PwgGeneratePatch(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, szFilename_For_Patch, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName);
                            }

                            iPhase = 4;

                            log.WriteLog("Patch Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                            // Gives the generator time to start before the first status poll.
                            System.Threading.Thread.Sleep(2000);

                            mStat = PwgGetRunningStatus();

                            // Busy-waits until the status value reaches 65535 or more and
                            // FileInUse no longer reports the output patch as open. Below that
                            // value it polls again every 2 seconds; there is no timeout or retry
                            // limit.
                            while (iStatus == 0)
                            {
                                log.WriteLog("Creating patch(wait)..." + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, LOG3, SESSION_LOG, "S");

                                if (mStat >= 65535)
                                {
                                    if (!FileInUse(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName))
                                    {
                                        iStatus = 1;
                                    }
                                }
                                else
                                {
                                    System.Threading.Thread.Sleep(2000);

                                    mStat = PwgGetRunningStatus();
                                }
                            }

                            // Extra pause after the wait, before the patch file's length is read.
                            System.Threading.Thread.Sleep(1000);

                            log.WriteLog("Patch creation - END", LOG3, SESSION_LOG, "S");
                        }
                        catch (Exception ex)
                        {
                            // A generation failure is only logged, and the method moves on to
                            // phase 5. If no patch file was written, reading its length below
                            // throws, and the outer catch logs it.
                            log.WriteLog("Excp(Do_Patch_Routine_BB) - Phase - " + iPhase + " :: " + ex.Message, LOG3, SESSION_LOG, "S");
                        }
                    }
                }

                iPhase = 5;

                log.WriteLog("Patch Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
                #endregion


                // Patch = 2 marks this catalog record as a patch, and FileSize becomes the patch's
                // size rather than the source file's, so the quota check below counts patch bytes.
                objBitBkup.FileName         = f.FullName.ToString();
                objBitBkup.FileExt          = f.Extension.ToString();
                objBitBkup.Patch            = 2;
                objBitBkup.FileSize = new System.IO.FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName).Length;

                // An empty patch for a file whose name has Unicode characters is not cataloged.
                // The flag makes the caller delete the patch and run a full backup instead.
                if (objBitBkup.FileSize == 0)
                {
                    log.WriteLog("Patch file size is zero - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, LOG3, SESSION_LOG, "S");

                    if(GetStorename.ContainsUnicodeCharacter(FileNameOnly(f.FullName)))
                    {
                        objBitBkup.IsUnicodeFile = true;
                        return;
                    }
                }

                // FullPFolder is "/" plus the part of BasePatchName before its first backslash.
                // For example "A01\x.dat" gives "/A01"; without a backslash the first three
                // characters are used.
                if (objBitBkup.BasePatchName.Contains("\\"))
                {
                    objBitBkup.FullPFolder = "/" + objBitBkup.BasePatchName.Substring(0, objBitBkup.BasePatchName.IndexOf("\\"));
                }
                else
                {
                    objBitBkup.FullPFolder = "/" + objBitBkup.BasePatchName.Substring(0, 3);
                }

                objBitBkup.CatalogID        = 0;
                // PatchCount is raised before cataloging, so the stored count includes this patch.
                // The roll-forward check compares against this count next time.
                objBitBkup.PatchCount = objBitBkup.PatchCount + 1;
                objBitBkup.PatchStatus = 0;
                objBitBkup.PatchResult = 0;

                iPhase = 6;

                log.WriteLog("Patch Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                if (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName))
                {
                    // The quota is applied only once at least one file has been inserted and a
                    // quota in megabytes is set. Otherwise the patch is cataloged without a size
                    // check in the phase 8 branch.
                    if (Counter.Files_Inserted > 0 && Sch_Prop.SizeLimitSessionQuota > 0)
                    {
                        // Quota in MB is converted to bytes. For example, quota 100 gives
                        // 104,857,600 bytes; with 100,000,000 already inserted, a 5,000,000-byte
                        // patch makes 105,000,000, so it is skipped. If Bytes_Inserted has already
                        // reached the limit, nothing is cataloged or logged here.
                        if (Counter.Bytes_Inserted < (Sch_Prop.SizeLimitSessionQuota * 1024 * 1024))
                        {
                            if ((objBitBkup.FileSize + Counter.Bytes_Inserted) <= ((Sch_Prop.SizeLimitSessionQuota * 1024 * 1024)))
                            {
                                iPhase = 7;

                                log.WriteLog("Patch Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                // set_Patch_Entry runs only when Append_Catalog_BitBkup returns a
                                // positive value.
                                if (Append_Catalog_BitBkup(objBitBkup) > 0)
                                {
                                    set_Patch_Entry(objBitBkup, 1);
                                }
                            }
                            else
                            {
                                log.WriteLog("SKIPPED(Session Quota Limt Exceeded) : File - " + f.FullName + ", Size - " + SizeSuffix(objBitBkup.FileSize), LOG0, BACKUP_LOG, "S");
                            }
                        }

                        // Compares the inserted-file counter with SessionQuotaLimit_99Percent and
                        // raises bSessionQuotaLimitReached once it is reached, whether or not this
                        // patch was cataloged.
                        if (Counter.Files_Inserted >= SessionQuotaLimit_99Percent)
                        {
                            log.WriteLog("Session Quota Limit reached 99 percent.", LOG0, BACKUP_LOG, "S");
                            bSessionQuotaLimitReached = true;
                        }
                    }
                    else
                    {
                        iPhase = 8;

                        log.WriteLog("Patch Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                        if (Append_Catalog_BitBkup(objBitBkup) > 0)
                        {
                            set_Patch_Entry(objBitBkup, 1);
                        }
                    }
                }
                else
                {
                    log.WriteLog("Patch file not exists - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, LOG0, BACKUP_LOG, "S");
                }

                iPhase = 9;

                log.WriteLog("Patch Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Do_Patch_Routine_BB) - Phase - " + iPhase + " :: " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            finally
            {
                // Assigning null to f affects only this method's copy of the reference.
                log.WriteLog("Completed Do_Patch_Routine_BB_Delimon() - " + f.FullName, LOG3, SESSION_LOG, "S");

                f = null;
            }
        }

        /// <summary>
        /// Finds the stored destination name of a long-path file from LongPaths256 by matching
        /// SetNameID and the joined source folder and file against objBitBkup.FileName. Returns ""
        /// when no row matches, when the value is null, or when an exception is logged.
        /// </summary>
        private string get_UniqueFilename_From_Longpath256()
        {
            string szQuery = "", szDestFile = "";
            DataTable dtSearch = new DataTable();


            try
            {
                log.WriteLog("Calling get_UniqueFilename_From_Longpath256()...", LOG3, SESSION_LOG, "S");

                if (objBitBkup.LPathID == 0)
                {
                    // Single quotes are doubled so the path can sit inside the SQL string literal.
                    szQuery = "SELECT TOP 1 DestFile AS DestFile FROM LongPaths256 "
                            + " WHERE SetNameID = " + BackupSet_Info.SetNameID
                            + " AND (SourceFolder + '\\' + SourceFile) = '" + objBitBkup.FileName.Replace("'", "''") + "'"
                            ;
                }

                log.WriteLog("QUERY - " + szQuery, LOG3, SESSION_LOG, "S");

                dtSearch = TeldeLioDAL.get_Data(szQuery, "LongPaths256");

                if (dtSearch != null)
                {
                    if (dtSearch.Rows.Count > 0)
                    {
                        // Only the first row is read because the query asks for TOP 1.
                        szDestFile = Convert.ToString(dtSearch.Rows[0]["DestFile"] == null ? "" : dtSearch.Rows[0]["DestFile"]);
                    }
                }

                // Disposal errors are ignored so they cannot hide the result already read.
                try { dtSearch.Dispose(); } catch (Exception) { }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(get_UniqueFilename_From_Longpath256) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }

            dtSearch = null;

            return szDestFile;
        }

        /// <summary>
        /// Processes one file. It rebuilds objBitBkup from the file, handles VSS and long-path
        /// cases, then chooses full or patch backup from the latest Patch row. Any exception is
        /// logged, and the finally block clears objBitBkup, so the patch and full routines can only
        /// use it during this call.
        /// </summary>
        private void process_BitBackup_File_Delimon_O(string sFilepath)
        {
            FileInfo f = new FileInfo(sFilepath);
            objBitBkup = new BitBackup();

            // mStat is shared with the patch routine's polling loop and is reset for each file.
            mStat = 0;

            try
            {
                log.WriteLog("Process_BitBackup_File()... - " + sFilepath, LOG3, SESSION_LOG, "S");

                objBitBkup.FileName = f.FullName;
                objBitBkup.FileExt = f.Extension;
                objBitBkup.ModifiedDate = f.LastWriteTimeUtc;
                objBitBkup.ModifiedDate = objBitBkup.ModifiedDate.ToUniversalTime();

                objBitBkup.LPathID = 0;
                objBitBkup.FileSize = f.Length;

                // Reset here because Do_Patch_Routine_BB_Delimon may set it; it is checked after
                // the backup decision.
                objBitBkup.IsUnicodeFile = false;

                // Files within the length limit that IsVSSFile accepts are only recorded in
                // lstVSSFiles and logged; nothing else is done for them in this call.
                if (objBitBkup.FileName.Length <= Counter.LongPathFile_CharLimit && IsVSSFile(objBitBkup.FileName))
                {
                    log.WriteLog("VSS file - " + objBitBkup.FileName.ToString(), LOG0, BACKUP_LOG, "S");
                    lstVSSFiles.Add(objBitBkup.FileName);

                    return;
                }

                // This branch runs for paths above the limit. Its
                // lookup result is passed into process_LongPath_Delimon as the existing store
                // name, and an exception here abandons the file.
                if(objBitBkup.FileName.Length > Counter.LongPathFile_CharLimit)
                {
                    #region Long Path file
                    

                    /*
                     * Checking Longpath in Longpaths256 table
                     * */

                    Int32 newLongPath_ID = 0;
                    string newLPath_FileName = "";

                    try
                    {
                        // On a first incremental run no earlier store name exists, so an empty
                        // string goes to process_LongPath_Delimon.
                        if (!BackupSet_Info.Incremental_FirstTime)
                        {
                            newLPath_FileName = get_UniqueFilename_From_Longpath256();
                        }

                        process_LongPath_Delimon(objBitBkup.FileName, objBitBkup.FileExt, out newLongPath_ID, out newLPath_FileName, newLPath_FileName);

                        objBitBkup.LPathID = newLongPath_ID;
                        // LPFileName points into the Long_Path folder. It is used as the patch
                        // source and the name source, and it is deleted at the end of this method.
                        objBitBkup.LPFileName = AppendBS(BackupSet_Info.Long_Path) + newLPath_FileName;

                        log.WriteLog("LPathID - " + newLongPath_ID.ToString(), LOG3, SESSION_LOG, "S");
                        log.WriteLog("LPFilename - " + newLPath_FileName.ToString(), LOG3, SESSION_LOG, "S");
                    }
                    catch (Exception ex1)
                    {
                        log.WriteLog("Excp(Process_BitBackup_File) - " + ex1.Message, LOG0, BACKUP_LOG, "S");
                        return;
                    }

                    #endregion
                }

                GenerateStoreName GetStorename = new GenerateStoreName();


                // A first-time incremental run skips the database lookup and always takes a full
                // copy with type 0.
                if (BackupSet_Info.Incremental_FirstTime)
                {
                    log.WriteLog("Phase 1 - First time backup so do full backup", LOG3, SESSION_LOG, "S");

                    Do_Full_Routine_BB_Delimon(f, 0);
                }
                else
                {
                    log.WriteLog("Phase 2", LOG3, SESSION_LOG, "S");

                    string szQuery = "";
                    
                    // Long-path files can be cataloged under their long-path record, so the query
                    // joins Catalog and LongPaths256. It matches either the rebuilt source path or
                    // the Patch file name.
                    if (objBitBkup.LPathID > 0)
                    {
                        // The Access variant differs only in the nested parentheses that Access
                        // SQL needs around multiple joins.
                        if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                        {
                            szQuery = "SELECT Top 1 P.SetNameID, P.CatalogID, P.[FileName], P.BasePatchName, P.PatchCount, P.PatchStatus "
                                    + " FROM (([Patch] P "
                                    + " LEFT JOIN [Catalog] C ON C.[FileName] = P.[FileName] AND P.CatalogID = C.ID) "
                                    + " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.Extension = C.Extension AND C.LPathID = L.LPathID) "
                                    + " WHERE (C.SetNameID = " + BackupSet_Info.SetNameID
                                    + " AND ((L.SourceFolder + '\\' + L.SourceFile) = '" + objBitBkup.FileName.Replace("'", "''") + "' OR P.[Filename] = '" + objBitBkup.FileName.Replace("'", "''") + "')"
                                    + " AND P.CatalogID > 0) "
                                    + " ORDER BY CatalogID DESC";
                        }
                        else
                        {
                            szQuery = "SELECT TOP 1 P.SetNameID, P.CatalogID, P.[FileName], P.BasePatchName, P.PatchCount, P.PatchStatus "
                                    + " FROM [Patch] P "
                                    + " LEFT OUTER JOIN [Catalog] C ON C.[FileName] = P.[FileName] AND P.CatalogID = C.ID "
                                    + " LEFT OUTER JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.Extension = C.Extension AND C.LPathID = L.LPathID "
                                    + " WHERE (C.SetNameID = " + BackupSet_Info.SetNameID 
                                    + " AND ((L.SourceFolder + '\\' + L.SourceFile) = '" + objBitBkup.FileName.Replace("'", "''") + "' OR P.[Filename] = '" + objBitBkup.FileName.Replace("'", "''") + "')"
                                    + " AND P.CatalogID > 0) "
                                    + " ORDER BY CatalogID DESC";
                        }
                        
                    }
                    else
                    {
                        // For normal paths the Patch table is searched by exact file name. TOP 1
                        // with ORDER BY CatalogID DESC returns the most recent cataloged entry.
                        szQuery = "SELECT TOP 1 * FROM [Patch] "
                                + " WHERE CatalogID > 0 "
                                + " AND SetNameID = " + BackupSet_Info.SetNameID
                                + " AND CatalogID > 0 "
                                + " AND [FileName] = '" + f.FullName.Replace("'", "''") + "' "
                                + " ORDER BY CatalogID DESC";
                    }

                    log.WriteLog("QUERY - " + szQuery, LOG3, SESSION_LOG, "S");

                    DataTable dtSearch = new DataTable();

                    dtSearch = TeldeLioDAL.get_Data(szQuery, "Patch");

                    if (dtSearch != null)
                    {
                        if (dtSearch.Rows.Count > 0)
                        {
                                // The latest row supplies PatchCount, CatalogID and BasePatchName
                                // for the decisions below; a null column falls back to 0 or "".
                                objBitBkup.PatchCount = Convert.ToInt64(dtSearch.Rows[0]["PatchCount"] == null ? "0" : dtSearch.Rows[0]["PatchCount"]);
                                objBitBkup.CatalogID = Convert.ToInt64(dtSearch.Rows[0]["CatalogID"] == null ? "0" : dtSearch.Rows[0]["CatalogID"]);
                                objBitBkup.BasePatchName = Convert.ToString(dtSearch.Rows[0]["BasePatchName"] == null ? "" : dtSearch.Rows[0]["BasePatchName"]);
                        }
                        else
                        {
                            log.WriteLog("Phase 2.1 - File may be added newly.", LOG3, SESSION_LOG, "S");
                            log.WriteLog("NEW FILE(File may be added newly) - " + sFilepath, LOG3, BACKUP_LOG, "S");

                            // No earlier entry means a new file, so a full copy with type 0 is
                            // made.
                            Do_Full_Routine_BB_Delimon(f, 0);
                        }
                    }

                    try { dtSearch.Dispose(); } catch (Exception) { }

                    log.WriteLog("Phase 3", LOG3, SESSION_LOG, "S");

                    // The branches below run only when a previous catalog entry was loaded into
                    // objBitBkup.
                    if (objBitBkup.CatalogID != 0)
                    {
                        // Without the base copy in the temp folder no patch can be built, so a
                        // full copy with type 2 is taken. Last_BasePatchName keeps the old base
                        // name for it.
                        if (!System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName))
                        {
                            log.WriteLog("Base file not exists, do full backup - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG0, BACKUP_LOG, "S");
                            objBitBkup.Last_BasePatchName = objBitBkup.BasePatchName;
                            Do_Full_Routine_BB_Delimon(f, 2);
                        }
                        else if (Sch_Prop.PatchThreshold == 0)
                        {
                            log.WriteLog("Phase 4 - Roll-Forward Threshold enabled.", LOG3, SESSION_LOG, "S");

                            // PatchNumber 0 means no patch-count limit, so a patch is always made.
                            // Otherwise, for example, PatchNumber 5 with PatchCount 3 gives a
                            // patch, while PatchCount 5 forces a full copy.
                            if (Sch_Prop.PatchNumber == 0)
                            {
                                log.WriteLog("Phase 4.1 - Roll-Forward Threshold limit not reached, do patch backup.", LOG3, SESSION_LOG, "S");
                                Do_Patch_Routine_BB_Delimon(f, 1);
                            }
                            else if (Sch_Prop.PatchNumber > 0)
                            {
                                log.WriteLog("PatchNumber - " + Sch_Prop.PatchNumber.ToString(), LOG3, SESSION_LOG, "S");
                                log.WriteLog("PatchCount - " + objBitBkup.PatchCount.ToString(), LOG3, SESSION_LOG, "S");
                                if (Sch_Prop.PatchNumber > objBitBkup.PatchCount)
                                {
                                    log.WriteLog("Phase 4.2 - Roll-Forward Threshold limit not reached, do patch backup.", LOG3, SESSION_LOG, "S");
                                    Do_Patch_Routine_BB_Delimon(f, 1);
                                }
                                else
                                {
                                    log.WriteLog("Phase 4.3 - Roll-Forward Threshold limit is reached, do full backup.", LOG3, SESSION_LOG, "S");
                                    objBitBkup.Last_BasePatchName = objBitBkup.BasePatchName;
                                    Do_Full_Routine_BB_Delimon(f, 2);
                                }
                            }
                        }
                        else
                        {
                            log.WriteLog("Phase 5 - Threshold size is set, do compare file size.", LOG3, SESSION_LOG, "S");

                            if (objBitBkup.LPathID == 0)
                            {
                                // The patch name is generated here because this branch builds the
                                // patch itself before deciding, so it can measure its size.
                                objBitBkup.PatchName = GetStorename.GenTargetFileName(f.FullName, objBitBkup.PatchCount, BackupSet_Info.Next_Extension, f.Length);
                            }
                            else
                            {
                                objBitBkup.PatchName = GetStorename.GenTargetFileName(f.FullName, objBitBkup.PatchCount, BackupSet_Info.Next_Extension, f.Length);
                            }

                            if (System.IO.Directory.Exists(BITBACKUP_TEMPPATH))
                            {
                                if (!System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                                {
                                    System.IO.Directory.CreateDirectory(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension);
                                }

                                if (System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                                {
                                    // The steps below repeat the patch routine's start-and-wait
                                    // sequence, but here only the file size is kept, so the patch
                                    // can be compared with the threshold.
                                    setPatchParameters(0);

                                    try
                                    {
                                        log.WriteLog("Phase 6 - Patch creation - START", LOG3, SESSION_LOG, "S");

                                        int iStatus;
                                        iStatus = 0;
                                        
                                        if (objBitBkup.LPathID == 0)
                                        {
                                            objBitBkup.PatchResult = PwgGeneratePatch(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, f.FullName, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName);
                                        }
                                        else
                                        {
                                            // For long paths the diff source is the LPFileName
                                            // copy, not the original long path.
                                            objBitBkup.PatchResult = PwgGeneratePatch(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, objBitBkup.LPFileName, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName);
                                        }

                                        log.WriteLog("Step 1", LOG3, SESSION_LOG, "S");

                                        System.Threading.Thread.Sleep(2000);

                                        mStat = PwgGetRunningStatus();

                                        log.WriteLog("Step 2", LOG3, SESSION_LOG, "S");

                                        while (iStatus == 0)
                                        {
                                            log.WriteLog("Step 3", LOG3, SESSION_LOG, "S");
                                            log.WriteLog("Creating patch(wait)..." + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, LOG3, SESSION_LOG, "S");
                                            log.WriteLog("Step 4", LOG3, SESSION_LOG, "S");

                                            if (mStat >= 65535)
                                            {
                                                log.WriteLog("Step 4.1", LOG3, SESSION_LOG, "S");

                                                if (!FileInUse(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName))
                                                {
                                                    log.WriteLog("Step 5", LOG3, SESSION_LOG, "S");

                                                    iStatus = 1;
                                                }
                                            }
                                            else
                                            {
                                                log.WriteLog("Step 6", LOG3, SESSION_LOG, "S");

                                                System.Threading.Thread.Sleep(2000);

                                                mStat = PwgGetRunningStatus();
                                            }
                                        }

                                        log.WriteLog("Step 8", LOG3, SESSION_LOG, "S");

                                        // FileSize now holds the patch size;
                                        // Do_Patch_Routine_BB_Delimon reads the length again from
                                        // disk anyway.
                                        objBitBkup.FileSize = new System.IO.FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName).Length;

                                        log.WriteLog("Phase 7 - Patch creation - END", LOG3, SESSION_LOG, "S");
                                    }
                                    catch (Exception ex)
                                    {
                                        log.WriteLog("Excp(process_BitBackup_File) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                    }
                                }
                            }

                            if (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName))
                            {
                                Int64 iBaseFileSize = new System.IO.FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName).Length;
                                Int64 iPatchFileSize = new System.IO.FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName).Length;
                                // Threshold is a percentage of the base size, using integer
                                // division. For example, base 1,000,000 and threshold 20 give
                                // 200,000; a 150,000-byte patch is kept, and a 250,000-byte patch
                                // is discarded for a full copy.
                                Int64 iThresholdSize = ((iBaseFileSize * Sch_Prop.PatchThreshold) / 100);

                                log.WriteLog("Threshold size - " + Sch_Prop.PatchThreshold.ToString(), LOG3, SESSION_LOG, "S");
                                log.WriteLog("Patch file size - " + iPatchFileSize.ToString(), LOG3, SESSION_LOG, "S");
                                log.WriteLog("Base file size - " + iBaseFileSize.ToString(), LOG3, SESSION_LOG, "S");
                                log.WriteLog("Threshold percent size - " + iThresholdSize.ToString(), LOG3, SESSION_LOG, "S");

                                if (iPatchFileSize < iThresholdSize)
                                {
                                    log.WriteLog("Phase 8 - Threshold size limit is not reached, do patch backup.", LOG3, SESSION_LOG, "S");
                                    // IsPatchDone is true, so the patch just measured is cataloged
                                    // without being built again.
                                    Do_Patch_Routine_BB_Delimon(f, 1, true);
                                }
                                else
                                {
                                    log.WriteLog("Phase 9 - Threshold size limit is reached, do full backup.", LOG3, SESSION_LOG, "S");
                                    // The oversized patch is removed before the full copy; a
                                    // failed delete is ignored.
                                    try { System.IO.File.Delete(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName); }
                                    catch { }

                                    objBitBkup.Last_BasePatchName = objBitBkup.BasePatchName;
                                    Do_Full_Routine_BB_Delimon(f, 2);
                                }
                            }
                            else
                            {
                                log.WriteLog("Patch file not exists - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, LOG0, BACKUP_LOG, "S");
                            }
                        }
                    }
                }

                // Set by Do_Patch_Routine_BB_Delimon for an empty patch on a Unicode-named file;
                // the leftover patch is removed and a full copy with type 2 replaces it.
                if (objBitBkup.IsUnicodeFile)
                {
                    log.WriteLog("Phase 10 - Special char file & patch size zero, so force to do full backup.", LOG3, SESSION_LOG, "S");

                    if (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName))
                    {
                        System.IO.File.Delete(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName);
                    }

                    objBitBkup.Last_BasePatchName = objBitBkup.BasePatchName;
                    log.WriteLog("Last_BasePatchName - " + objBitBkup.Last_BasePatchName, LOG3, SESSION_LOG, "S");

                    Do_Full_Routine_BB_Delimon(f, 2);
                }
                               
                // Removes the temporary long-path copy once the backup decision for the file has
                // been carried out.
                if (objBitBkup.LPathID > 0 && !string.IsNullOrEmpty(objBitBkup.LPFileName))
                {
                    if (System.IO.File.Exists(objBitBkup.LPFileName))
                    {
                        System.IO.File.Delete(objBitBkup.LPFileName);
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(process_BitBackup_File) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            finally
            {
                f = null;
                objBitBkup = null;
            }
        }
    }
}
