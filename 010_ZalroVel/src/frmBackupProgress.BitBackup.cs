/*
 * Backs up one file in bit-level mode. process_BitBackup_File_Delimon takes one of three paths: it
 * queues an open file for a shadow-copy pass, stores a full base copy, or stores a binary patch
 * against the newest base recorded in the Patch table. Do_Full_Routine_BB_Delimon does the full
 * copy into the BITBACKUP_TEMPPATH workspace and records it in the catalog. Both methods share the
 * form-level objBitBkup record, which the first method creates at entry and sets to null in its
 * finally block, so the full and patch routines can only run while it is running. Paths longer
 * than Counter.LongPathFile_CharLimit are read through a temporary copy under
 * BackupSet_Info.Long_Path, and snapshot entries are read through VSSFileName; a normal pass
 * deletes both temporaries at the end. Numbered phase log entries trace progress, so a caught
 * exception reports where processing stopped.
 */
using System;
using System.Data;
using System.IO.Compression;
using System.Security;
using System.Windows.Forms;
using System.Diagnostics;
using System.Threading;
using System.IO;
using System.Security.Principal;// for WindowsIdentity
using System.Net.Sockets;
using System.Linq;
using System.Data.OleDb;
using Microsoft.Win32;

using System.ServiceProcess;
using RemoteExchClient;
using System.Security.AccessControl;

using System.Data.SqlClient;
using System.Security.Cryptography;
using System.Runtime.CompilerServices;
using Microsoft.Experimental.IO;// for get file attributes

using System.Xml.Serialization;
using System.Drawing;
using System.Drawing.Imaging;
using VssLibrary;
using System.Collections.Concurrent;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        #region BITBACKUP - Delimon Win32IO

        /// <summary>
        /// Handles one file per call. A non-empty sFilepath names a live file; an empty one means
        /// vssFile describes a snapshot copy made earlier. Exceptions raised inside the main try
        /// are logged with the last phase number and not rethrown.
        /// </summary>
        private void process_BitBackup_File_Delimon(string sFilepath, cFile vssFile = null)
        {
            // A fresh record is built for every call. mStat later holds the polled patch-engine
            // status, and bIsVSSFile is cleared so an earlier file's copy result cannot carry into
            // this one.
            objBitBkup = new BitBackup();
            mStat = 0;
            bIsVSSFile = false;

            Int32 iPhase = 0;

            iPhase = 1;
            log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

            // With no path, the cFile supplies both names. OriginalName stays the catalogued name
            // and gives fileInfo_ its date and length, while VssOriginalFilename, the snapshot
            // copy, becomes the file actually read for copying and patching.
            if (string.IsNullOrEmpty(sFilepath))
            {
                sFilepath = vssFile.OriginalName;
                objBitBkup.VSSFile = true;
                objBitBkup.VSSFileName = vssFile.VssOriginalFilename;
            }
            
            #region Declaration

            Delimon.Win32.IO.FileInfo fileInfo_ = new Delimon.Win32.IO.FileInfo(sFilepath);

            #endregion
            try
            {
                log.WriteLog("Calling process_BitBackup_File_Delimon() - " + fileInfo_.FullName, LOG3, SESSION_LOG, "S");

                #region Fill the object

                objBitBkup.FileName = fileInfo_.FullName;
                objBitBkup.FileExt = fileInfo_.Extension;
                objBitBkup.ModifiedDate = fileInfo_.LastWriteTimeUtc;

                // Write times earlier than 1 January 1900 11:59 AM are raised to that value, so
                // the stored date never falls below it; a file stamped in 1850, for example, is
                // recorded with the 1900 value.
                if (objBitBkup.ModifiedDate < Convert.ToDateTime("01/01/1900 11:59:00 AM"))
                {
                    objBitBkup.ModifiedDate = Convert.ToDateTime("01/01/1900 11:59:00 AM");
                }

                objBitBkup.ModifiedDate = objBitBkup.ModifiedDate.ToUniversalTime(); // required for incremental check

                // LPathID 0 means the file is read from its own path; the long-path step below
                // replaces it. IsUnicodeFile starts false and is tested after all the backup
                // branches.
                objBitBkup.LPathID = 0;
                objBitBkup.FileSize = fileInfo_.Length;
                objBitBkup.IsUnicodeFile = false;

                #endregion


                iPhase = 2;
                log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                // Only ordinary files within the long-path limit are tested for being open.
                // Snapshot entries and long-path files go straight on to the normal backup path.
                if (objBitBkup.VSSFile == false && objBitBkup.FileName.Length <= Counter.LongPathFile_CharLimit)
                {
                    // checking the filepath is VSSfile or not
                    if (IsVSSFile(objBitBkup.FileName) == true)
                    {
                        iPhase = 3;
                        log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                        // An open file is not backed up now. It is added to mcPrepSet's VSS
                        // collection with VssBackupRequired set and VssBackupFinished cleared, and
                        // the method returns before any catalog or patch work.
                        cFile objvssBackupFile = new cFile();
                        {
                            lstVSSFiles.Add(objBitBkup.FileName);

                            // preparing the VSSTempFolder
                            if (!Preferences.TempPath.EndsWith("\\"))
                                VssTempPath = AppendBS(Preferences.TempPath) + "VssTemp";
                            else
                                VssTempPath = Preferences.TempPath + "VssTemp";

                            // VssTempPath is Preferences.TempPath with one trailing backslash
                            // ensured, followed by VssTemp; for example, C:\Temp gives
                            // C:\Temp\VssTemp. The folder is created if it is missing.
                            if (!Directory.Exists(VssTempPath))
                                Directory.CreateDirectory(VssTempPath);

                            objvssBackupFile.OriginalName = objBitBkup.FileName;
                            objvssBackupFile.OriginalSize = objBitBkup.FileSize;
                            objvssBackupFile.LongPathID = 0;
                            objvssBackupFile.LongPathName = "";
                            objvssBackupFile.SubFolder = "";
                            objvssBackupFile.FileCount = 1;

                            objvssBackupFile.VssBackupRequired = true;
                            objvssBackupFile.VssBackupFinished = false;
                            mcPrepSet.IncrementVssRequiredFileCount();
                            objvssBackupFile.ErrorNumber = 0;
                            objvssBackupFile.ModDate = objBitBkup.ModifiedDate;

                            // Both names sit under VssTempFolder. VssOriginalFilename is the bare
                            // file name, while VssBackupFile puts mcPrepSet.VSSFileIndex in front
                            // of it; for example, index 3 and report.docx give 3report.docx.
                            objvssBackupFile.VssOriginalFilename = (AppendBS(VssTempFolder) + FileNameOnly(objBitBkup.FileName));
                            objvssBackupFile.VssBackupFile = AppendBS(VssTempFolder) + mcPrepSet.VSSFileIndex + FileNameOnly(objBitBkup.FileName);
                            mcPrepSet.AddFileToVSSCollection(objvssBackupFile);

                            log.WriteLog("[Open File] found - " + objBitBkup.FileName, LOG1, BACKUP_LOG, "S");

                            // VSS_Count counts the deferred files. The early return still runs the
                            // finally block, which logs completion and clears objBitBkup.
                            Counter.VSS_Count++;
                            return;
                        }
                    }
                }

                iPhase = 4;
                log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                // check for long path
                if (objBitBkup.FileName.Length > Counter.LongPathFile_CharLimit)
                {
                    // On incremental runs, the unique name already stored in LongPaths256 is
                    // fetched first and passed as the last argument to process_LongPath_Delimon;
                    // on the first run that argument is empty. The call returns the path id and
                    // file name through its out parameters.
                    Int32 iLPathID = 0;
                    String LPFileName = "";
                    try
                    {
                        iPhase = 5;
                        log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                        // read from DB
                        if (BackupSet_Info.Incremental_FirstTime == false)
                        {
                            LPFileName = get_UniqueFilename_From_Longpath256();
                        }
                        process_LongPath_Delimon(objBitBkup.FileName, objBitBkup.FileExt, out iLPathID, out LPFileName, LPFileName);

                        // LPFileName becomes a full path under BackupSet_Info.Long_Path. From here
                        // on it is the file read for copying and patching, and the cleanup near
                        // the end of the method deletes it.
                        objBitBkup.LPathID = iLPathID;
                        objBitBkup.LPFileName = AppendBS(BackupSet_Info.Long_Path) + LPFileName;

                        log.WriteLog("LPathID - " + iLPathID.ToString(), LOG3, SESSION_LOG, "S");
                        log.WriteLog("LPFilename - " + LPFileName.ToString(), LOG3, SESSION_LOG, "S");
                    }
                    catch (Exception xpe)
                    {
                        // If the long-path step fails, the file is dropped without being counted
                        // in Files_Skipped; the finally block still runs.
                        log.WriteLog("Excp(Process_BitBackup_File) - " + xpe.Message, LOG0, BACKUP_LOG, "S");
                        return;
                    }
                }

                iPhase = 6;
                log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                // objGenName is used only in the size-threshold branch, to name the patch file.
                GenerateStoreName objGenName = new GenerateStoreName();

                // A first incremental run has no Patch rows to compare against, so each file gets
                // a full base copy with iType 0.
                if (BackupSet_Info.Incremental_FirstTime == true)
                {
                    iPhase = 7;
                    log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                    log.WriteLog("First time backup so do full backup", LOG3, SESSION_LOG, "S");
                    Do_Full_Routine_BB_Delimon(fileInfo_, iType: 0);
                }
                else
                {
                    iPhase = 8;
                    log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                    #region Check this file has IsPatch flag

                    string query = "";
                    // A long-path file's Patch row may carry either form of the name. The query
                    // therefore joins Catalog and LongPaths256 and matches either the rebuilt
                    // SourceFolder\SourceFile path or Patch.FileName.
                    if (objBitBkup.LPathID > 0)
                    {
                        // The Access form wraps each join in parentheses, while the other form
                        // uses N'' literals so that non-ASCII names compare as Unicode. Both
                        // double every single quote in the name; for example, O'Brien.doc becomes
                        // O''Brien.doc.
                        if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                        {
                            query = "SELECT Top 1 P.SetNameID, P.CatalogID, P.[FileName], P.BasePatchName, P.PatchCount, P.PatchStatus " +
                            " FROM (([Patch] P " +
                            " LEFT JOIN [Catalog] C ON C.[FileName] = P.[FileName] AND P.CatalogID = C.ID) " +
                            " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.Extension = C.Extension AND C.LPathID = L.LPathID) " +
                            " WHERE (C.SetNameID = " + BackupSet_Info.SetNameID + " " +
                            " AND ((L.SourceFolder + '\\' + L.SourceFile) = '" + objBitBkup.FileName.Replace("'", "''") + "' OR P.[Filename] = '" + objBitBkup.FileName.Replace("'", "''") + "') " +
                            " AND P.CatalogID > 0) " +
                            " ORDER BY CatalogID DESC";
                        }
                        else
                        {
                            query = "SELECT TOP 1 P.SetNameID, P.CatalogID, P.[FileName], P.BasePatchName, P.PatchCount, P.PatchStatus " +
                            " FROM [Patch] P " +
                            " LEFT OUTER JOIN [Catalog] C ON C.[FileName] = P.[FileName] AND P.CatalogID = C.ID " +
                            " LEFT OUTER JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.Extension = C.Extension AND C.LPathID = L.LPathID " +
                            " WHERE (C.SetNameID = " + BackupSet_Info.SetNameID + " " +
                            " AND ((L.SourceFolder + '\\' + L.SourceFile) = N'" + objBitBkup.FileName.Replace("'", "''") + "' OR P.[Filename] = N'" + objBitBkup.FileName.Replace("'", "''") + "') " +
                            " AND P.CatalogID > 0) " +
                            " ORDER BY CatalogID DESC";
                        }
                    }
                    else
                    {
                        if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                        {
                            // TOP 1 with ORDER BY CatalogID DESC selects the newest catalog entry
                            // for this file. Its BasePatchName and PatchCount drive the patch
                            // decision below.
                            query = "SELECT TOP 1 * FROM [Patch] WHERE CatalogID > 0 AND SetNameID = " + BackupSet_Info.SetNameID + " " +
                            " AND CatalogID > 0 AND [FileName] = '" + fileInfo_.FullName.Replace("'", "''") + "' ORDER BY CatalogID DESC";
                        }
                        else
                        {
                            query = "SELECT TOP 1 * FROM [Patch] WHERE CatalogID > 0 AND SetNameID = " + BackupSet_Info.SetNameID + " " +
                            " AND CatalogID > 0 AND [FileName] = N'" + fileInfo_.FullName.Replace("'", "''") + "' ORDER BY CatalogID DESC";
                        }
                    }

                    log.WriteLog("QUERY - " + query, LOG3, SESSION_LOG, "S");

                    DataTable dt_patch = new DataTable();
                    // If get_Data returns null, none of the patch fields are filled and no full
                    // routine runs here; the CatalogID test below then decides.
                    dt_patch = TeldeLioDAL.get_Data(query, "Patch");

                    iPhase = 9;
                    log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                    if (dt_patch != null)
                    {
                        if (dt_patch.Rows.Count > 0)
                        {
                            // Copies the base name, patch count and catalog id of the newest entry
                            // into the record for the decisions that follow.
                            objBitBkup.PatchCount = Convert.ToInt64((dt_patch.Rows[0]["PatchCount"] ?? "0"));
                            objBitBkup.CatalogID = Convert.ToInt64((dt_patch.Rows[0]["CatalogID"] ?? "0"));
                            objBitBkup.BasePatchName = Convert.ToString((dt_patch.Rows[0]["BasePatchName"] ?? ""));
                        }
                        else
                        {
                            // No row means the file is new since the last run.
                            // Do_Full_Routine_BB_Delimon sets CatalogID to 0, so the patch logic
                            // below is skipped for this file.
                            iPhase = 10;
                            log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                            log.WriteLog("File may be added newly.", LOG3, SESSION_LOG, "S");
                            log.WriteLog("NEW FILE(File may be added newly) - " + sFilepath, LOG3, BACKUP_LOG, "S");
                            Do_Full_Routine_BB_Delimon(fileInfo_, iType: 0);
                        }
                    }
                    try
                    {
                        // Dispose failures are ignored, including the NullReferenceException
                        // raised when dt_patch is null.
                        dt_patch.Dispose();
                    }
                    catch (Exception)
                    {

                    }

                    #endregion

                    iPhase = 11;
                    log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                    // CatalogID is nonzero only when a Patch row was found and no full routine has
                    // run in this call.
                    if (objBitBkup.CatalogID != 0) 
                    {
                        // A patch needs the previous base in the workspace. Without it, a new base
                        // is taken with iType 2. The old name is copied to Last_BasePatchName
                        // first, because Do_Full_Routine_BB_Delimon overwrites BasePatchName.
                        if (!File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName))
                        {
                            iPhase = 12;
                            log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                            log.WriteLog("Base file not exists, do full backup - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG0, BACKUP_LOG, "S");
                            objBitBkup.Last_BasePatchName = objBitBkup.BasePatchName;
                            Do_Full_Routine_BB_Delimon(fileInfo_, iType: 2);
                        }
                        else
                        {
                            // PatchThreshold 0 selects count mode. PatchNumber 0 sets no limit, so
                            // a patch is always made; otherwise patches are made while PatchNumber
                            // exceeds the stored PatchCount. With PatchNumber 5, a PatchCount of 3
                            // gives a patch and a PatchCount of 5 gives a new full base. A
                            // negative PatchNumber matches neither branch, so nothing is stored.
                            if (Sch_Prop.PatchThreshold == 0)
                            {
                                iPhase = 13;
                                log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                log.WriteLog("Roll-Forward Threshold enabled.", LOG3, SESSION_LOG, "S");
                                if (Sch_Prop.PatchNumber == 0)
                                {
                                    log.WriteLog("Roll-Forward Threshold limit not reached, do patch backup.", LOG3, SESSION_LOG, "S");
                                    // Count mode passes false, and no patch has been generated
                                    // before this call. The size-threshold branch passes true only
                                    // after it has built the patch file itself.
                                    Do_Patch_Routine_BB_Delimon(fileInfo_, 1, false);
                                }
                                else if (Sch_Prop.PatchNumber > 0)
                                {
                                    iPhase = 14;
                                    log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                    log.WriteLog("PatchNumber - " + Sch_Prop.PatchNumber.ToString(), LOG3, SESSION_LOG, "S");
                                    log.WriteLog("PatchCount - " + objBitBkup.PatchCount.ToString(), LOG3, SESSION_LOG, "S");

                                    if (Sch_Prop.PatchNumber > objBitBkup.PatchCount)
                                    {
                                        log.WriteLog("Roll-Forward Threshold limit not reached, do patch backup.", LOG3, SESSION_LOG, "S");
                                        Do_Patch_Routine_BB_Delimon(fileInfo_, 1, false);
                                    }
                                    else
                                    {
                                        log.WriteLog("Roll-Forward Threshold limit is reached, do full backup.", LOG3, SESSION_LOG, "S");
                                        objBitBkup.Last_BasePatchName = objBitBkup.BasePatchName;
                                        Do_Full_Routine_BB_Delimon(fileInfo_, iType: 2);
                                    }
                                }

                                iPhase = 15;
                                log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
                            }
                            else
                            {
                                // A nonzero PatchThreshold selects size mode: the patch is built
                                // first and kept only if it is small enough compared with the
                                // base.
                                iPhase = 16;
                                log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                log.WriteLog("Threshold size is set, do compare file size.", LOG3, SESSION_LOG, "S");

                                if (objBitBkup.LPathID == 0)
                                {
                                    // The patch name comes from the full path, the current
                                    // PatchCount, Next_Extension and the file length. Both
                                    // branches use the same inputs.
                                    objBitBkup.PatchName = objGenName.GenTargetFileName(fileInfo_.FullName, objBitBkup.PatchCount, BackupSet_Info.Next_Extension, fileInfo_.Length);
                                }
                                else
                                {
                                    objBitBkup.PatchName = objGenName.GenTargetFileName(fileInfo_.FullName, objBitBkup.PatchCount, BackupSet_Info.Next_Extension, fileInfo_.Length);
                                }

                                iPhase = 17;
                                log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                // The patch is built only when the workspace exists; the
                                // Next_Extension subfolder is created first. If the workspace is
                                // missing, no patch is made, and the existence check below logs it
                                // as missing.
                                if (System.IO.Directory.Exists(BITBACKUP_TEMPPATH))
                                {
                                    if (!System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                                    {
                                        System.IO.Directory.CreateDirectory(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension);
                                    }

                                    if (System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                                    {
                                        iPhase = 18;
                                        log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                        setPatchParameters(0);

                                        try
                                        {
                                            log.WriteLog("Patch creation - START", LOG3, SESSION_LOG, "S");
                                            Int32 i = 0;

                                            // Picks the file to diff: the snapshot copy for VSS
                                            // entries, the temporary copy for long paths, and
                                            // otherwise the live file.
                                            String lPFilename = "";
                                            if (objBitBkup.LPathID == 0)
                                            {
                                                lPFilename = fileInfo_.FullName;
                                                if (objBitBkup.VSSFile == true)
                                                    lPFilename = objBitBkup.VSSFileName;
                                            }
                                            else
                                            {
                                                lPFilename = objBitBkup.LPFileName;
                                            }

                                            if (objBitBkup.LPathID == 0)
                                            {
                                                // The arguments are the stored base, the new content
                                                // and the patch output path, all base and output
                                                // names resolved under BITBACKUP_TEMPPATH.
                                                objBitBkup.PatchResult = PwgGeneratePatch(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, lPFilename, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName);
                                            }
                                            else
                                            {
                                                objBitBkup.PatchResult = PwgGeneratePatch(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, lPFilename, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName);
                                            }

                                            iPhase = 19;
                                            log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                            // The status is polled every 2 seconds until it
                                            // reaches 65535 or more. The loop then continues until
                                            // FileInUse reports the patch file as released, and
                                            // only after that is the patch length read into
                                            // FileSize.
                                            System.Threading.Thread.Sleep(2000);
                                            mStat = PwgGetRunningStatus();
                                            while (i == 0)
                                            {
                                                log.WriteLog("Creating patch(wait)..." + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, LOG3, SESSION_LOG, "S");
                                                if (mStat >= 65535)
                                                {
                                                    if (FileInUse(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName) == false)
                                                    {
                                                        i = 1;
                                                    }
                                                }
                                                else
                                                {
                                                    System.Threading.Thread.Sleep(2000);
                                                    mStat = PwgGetRunningStatus();
                                                }
                                            }
                                            // reread the filesize
                                            objBitBkup.FileSize = new FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName).Length;

                                            log.WriteLog("Patch creation - END", LOG3, SESSION_LOG, "S");
                                        }
                                        catch (Exception xz)
                                        {
                                            // A failure while building the patch is only logged;
                                            // the existence check below decides what happens next.
                                            log.WriteLog("Excp(process_BitBackup_File) - " + xz.Message, LOG3, SESSION_LOG, "S");
                                        }
                                    }
                                }

                                iPhase = 20;
                                log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                // If no patch file was produced, the file is only logged and
                                // nothing is catalogued for it in this branch.
                                if (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName))
                                {
                                    Int64 BasePatchSize = 0;
                                    Int64 PatchSize = 0;
                                    Int64 PatchCompareSize = 0;

                                    BasePatchSize = new FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName).Length;
                                    PatchSize = new FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName).Length;
                                    // The limit is the threshold percentage of the base size, in
                                    // whole bytes. A 1,000,000-byte base with PatchThreshold 30
                                    // gives 300,000, so a 120,000-byte patch is kept. A
                                    // 400,000-byte patch is deleted and replaced by a new full
                                    // base with iType 2, and so is one of exactly 300,000.
                                    PatchCompareSize = BasePatchSize * Sch_Prop.PatchThreshold / 100;

                                    log.WriteLog("Threshold size - " + Sch_Prop.PatchThreshold.ToString(), LOG3, SESSION_LOG, "S");
                                    log.WriteLog("Patch file size - " + PatchSize.ToString(), LOG3, SESSION_LOG, "S");
                                    log.WriteLog("Base file size - " + BasePatchSize.ToString(), LOG3, SESSION_LOG, "S");
                                    log.WriteLog("Threshold percent size - " + PatchCompareSize.ToString(), LOG3, SESSION_LOG, "S");

                                    if (PatchSize < PatchCompareSize)
                                    {
                                        log.WriteLog("Threshold size limit is not reached, do patch backup.", LOG3, SESSION_LOG, "S");
                                        Do_Patch_Routine_BB_Delimon(fileInfo_, 1, true);
                                    }
                                    else
                                    {
                                        log.WriteLog("Threshold size limit is reached, do full backup.", LOG3, SESSION_LOG, "S");
                                        // The rejected patch is removed from the workspace; any
                                        // delete error is ignored.
                                        try { File.Delete(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName); } catch { }
                                        objBitBkup.Last_BasePatchName = objBitBkup.BasePatchName;
                                        Do_Full_Routine_BB_Delimon(fileInfo_, iType: 2);
                                    }
                                }
                                else
                                {
                                    log.WriteLog("Patch file not exists - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, LOG0, BACKUP_LOG, "S");
                                }
                            }
                        }
                    }
                }

                iPhase = 21;
                log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                // IsUnicodeFile is set, if at all, by code outside this method. When it is set,
                // any patch file is deleted and a new full base is taken with iType 2, after the
                // previous base name is saved.
                if (objBitBkup.IsUnicodeFile)
                {
                    log.WriteLog("Special char file & patch size zero, so force to do full backup.", LOG3, SESSION_LOG, "S");
                    if (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName))
                    {
                        File.Delete(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName);
                    }

                    objBitBkup.Last_BasePatchName = objBitBkup.BasePatchName;
                    log.WriteLog("Last_BasePatchName - " + objBitBkup.Last_BasePatchName, LOG3, SESSION_LOG, "S");

                    Do_Full_Routine_BB_Delimon(fileInfo_, iType: 2);
                }


                #region Remove the LPFile

                // Deletes the temporary long-path copy once it has been copied or diffed; the
                // original file is never touched here.
                if (objBitBkup.LPathID > 0 && string.IsNullOrEmpty(objBitBkup.LPFileName) == false)
                {
                    if (File.Exists(objBitBkup.LPFileName))
                    {
                        File.Delete(objBitBkup.LPFileName);
                    }
                }

                // Check this support for VSS file also.
                if (objBitBkup.VSSFile && File.Exists(objBitBkup.VSSFileName))
                {
                    File.Delete(objBitBkup.VSSFileName);
                }
                #endregion

                iPhase = 22;
                log.WriteLog("Process BB - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
            }
            catch (Exception ex)
            {
                // The phase number in this message shows which step failed, since the steps above
                // do not report their own errors.
                log.WriteLog("Excp(process_BitBackup_File_Delimon) - Phase - " + iPhase.ToString() + " :: " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            finally
            {
                log.WriteLog("Completed process_BitBackup_File_Delimon() - " + fileInfo_.FullName, LOG3, SESSION_LOG, "S");

                // objBitBkup is null after every call, so anything that reads it must run inside
                // this method's call chain.
                fileInfo_ = null;
                objBitBkup = null;
            }
        }


        /// <summary>
        /// Stores f as a new base. It copies the source into BITBACKUP_TEMPPATH under a generated
        /// name, waits for the copy and resets objBitBkup to a full-backup record. Then, subject to
        /// the session quota, it appends the record to the catalog and writes a Patch entry with
        /// iType. It reads LPathID, LPFileName, VSSFile and VSSFileName from the shared record, so
        /// it must run while process_BitBackup_File_Delimon has that record live.
        /// </summary>
        private void Do_Full_Routine_BB_Delimon(Delimon.Win32.IO.FileInfo f, int iType) // iType - 0 - New file, 1 - Roll-Forward (Thrshld), 2 - Roll-Forward (InProcess)
        {
            Int32 iPhase = 0;
            GenerateStoreName objGenName = new GenerateStoreName();

            try
            {
                log.WriteLog("Calling Do_Full_Routine_BB_Delimon() - " + f.FullName, LOG3, SESSION_LOG, "S");

                #region Create a random name and copy file to workspace as Base File
                // Reset here because the copy-wait loop below sets the flag for this file only.
                bIsVSSFile = false;

                // The base name is generated from the original path, or from the long-path copy
                // when LPathID is set, together with Next_Extension and the file length.
                if (objBitBkup.LPathID == 0)
                {
                    objBitBkup.BasePatchName = objGenName.GenBaseFileName(f.FullName, BackupSet_Info.Next_Extension, f.Length, OnlyName: false);
                }
                else
                {
                    objBitBkup.BasePatchName = objGenName.GenBaseFileName(objBitBkup.LPFileName, BackupSet_Info.Next_Extension, f.Length, OnlyName: false);
                }

                // Creates the workspace and its Next_Extension subfolder; the copy is attempted
                // only when both exist.
                if (!System.IO.Directory.Exists(BITBACKUP_TEMPPATH))
                {
                    System.IO.Directory.CreateDirectory(BITBACKUP_TEMPPATH);
                }

                iPhase = 1;
                log.WriteLog("Full Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                if (System.IO.Directory.Exists(BITBACKUP_TEMPPATH))
                {
                    if (!System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                    {
                        System.IO.Directory.CreateDirectory(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension);
                    }

                    if (System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                    {
                        try
                        {
                            iPhase = 2;
                            log.WriteLog("Full Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                            // fSize feeds only the status text. For long paths it measures the
                            // temporary copy, not the original file.
                            Int64 fSize = 0;
                            if (objBitBkup.LPathID == 0)
                                fSize = f.Length;
                            else
                                fSize = new Delimon.Win32.IO.FileInfo(objBitBkup.LPFileName).Length;
                            
                            log.WriteLog("fSize - " + fSize.ToString(), LOG3, SESSION_LOG, "S");
                            try
                            {
                                // If formatting the size fails, NewStatusMessage keeps its
                                // previous value, and that value is what the status strip shows.
                                NewStatusMessage = "Copying (" + SizeSuffix(fSize) + "), Please wait";
                                log.WriteLog("NewStatusMessage - " + NewStatusMessage, LOG3, SESSION_LOG, "S");
                            }
                            catch { }

                            UpdateToolStripStatus(NewStatusMessage);

                            iPhase = 3;
                            log.WriteLog("Full Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                            try
                            {
                                // To copy file to workspace as Base file
                                String lPFilename = "";
                                // Uses the same source choice as the patch branch: snapshot copy,
                                // then long-path copy, then the live file.
                                if (objBitBkup.LPathID == 0)
                                {
                                    lPFilename = f.FullName;
                                    if (objBitBkup.VSSFile == true)
                                        lPFilename = objBitBkup.VSSFileName;
                                }
                                else
                                {
                                    lPFilename = objBitBkup.LPFileName;
                                }

                                iPhase = 4;
                                log.WriteLog("Full Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                if (objBitBkup.LPathID == 0)
                                {
                                    // FileCopyThread runs in the background. ThreadStatus reports
                                    // "VSS file" if the source turns out to be open in another
                                    // program or the copy fails, and "BBCompleted" when the copy
                                    // is done. No other status ends this loop.
                                    FileCopyThread(lPFilename, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName);
                                }
                                else
                                {
                                    FileCopyThread(lPFilename, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName);
                                }
                                
                                iPhase = 5;
                                log.WriteLog("Full Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                // Each pass checks for the "VSS file" status before refreshing the
                                // display and sleeping one second. An exception in this block is
                                // swallowed, and the wait for the base file below still applies.
                                do
                                {
                                    iPhase = 6;
                                    log.WriteLog("Full Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                    if (ThreadStatus == "VSS file")
                                    { 
                                        bIsVSSFile = true;
                                        break;
                                    }

                                    ShowStatus();
                                    System.Threading.Thread.Sleep(1000);

                                } while (ThreadStatus != "BBCompleted");
                            }
                            catch
                            {

                            }
                        }
                        catch (System.Exception exb)
                        {
                            log.WriteLog("Copying base file - " + exb.Message, LOG0, BACKUP_LOG, "S");
                        }

                        // copy completed
                        NewStatusMessage = "";
                    }
                }
                
                iPhase = 7;
                log.WriteLog("Full Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                // FileName and FileExt are reset to the original path even for long-path files, so
                // the catalog records the real name and not the temporary copy.
                objBitBkup.FileName = f.FullName.ToString();
                objBitBkup.FileExt = f.Extension.ToString();
                // Read only if the copy created the base file; in the snapshot case it may not
                // exist, and the skip branch below handles it.
                if (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName))
                    objBitBkup.FileSize = new Delimon.Win32.IO.FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName).Length;
                // Patch 1, the Full folder and zeroed CatalogID and PatchCount mark a new base.
                // The zero CatalogID also makes the caller's CatalogID test false, so no patch
                // follows in the same pass.
                objBitBkup.Patch = 1;
                objBitBkup.PatchName = "";
                objBitBkup.FullPFolder = "Full";
                objBitBkup.PatchResult = 0;
                objBitBkup.CatalogID = 0;
                objBitBkup.PatchCount = 0;
                objBitBkup.PatchStatus = 0;

                iPhase = 8;
                log.WriteLog("Full Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                // This waits until the base file appears. Only bIsVSSFile can break the loop
                // early; a failed copy sets it through the "VSS file" status.
                while (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName) == false)
                {
                    if (bIsVSSFile == true)
                        break;

                    log.WriteLog("Copying base(wait)..." + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG3, SESSION_LOG, "S");
                    System.Threading.Thread.Sleep(1000);
                }

                // The size is read again after the wait. A zero-length base is logged but still
                // catalogued.
                if (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName))
                {
                    objBitBkup.FileSize = new Delimon.Win32.IO.FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName).Length;
                    if (objBitBkup.FileSize == 0)
                        log.WriteLog("Base file size is zero - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG0, BACKUP_LOG, "S");
                }

                #endregion

                iPhase = 9;
                log.WriteLog("Full Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                if (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName))
                {
                    #region Session Quota Limt - added with ver. 5.1.0.4

                    // The quota is checked only after at least one file has been inserted in this
                    // session and only when a quota is set; otherwise the default branch appends
                    // without limit.
                    if (Counter.Files_Inserted > 0 && Sch_Prop.SizeLimitSessionQuota > 0)
                    {
                        // The multiplication is done in the type of SizeLimitSessionQuota, which is
                        // 64-bit, so quotas of 2048 MiB or more do not overflow.
                        if (Counter.Bytes_Inserted < Sch_Prop.SizeLimitSessionQuota * (1024 * 1024))
                        {
                            // The quota is in MiB. A quota of 100 gives 104,857,600 bytes; with
                            // 100,000,000 bytes already inserted, a 4,000,000-byte base fits and a
                            // 5,000,000-byte one is skipped.
                            if (objBitBkup.FileSize + Counter.Bytes_Inserted <= Sch_Prop.SizeLimitSessionQuota * (1024 * 1024))
                            {
                                log.WriteLog("Base size - " + objBitBkup.FileSize.ToString(), LOG3, SESSION_LOG, "S");
                                // The Patch entry is written only when the catalog append returns
                                // a positive result.
                                Int32 iReturnResult = Append_Catalog_BitBkup(objBitBkup);
                                if (iReturnResult > 0)
                                {
                                    set_Patch_Entry(objBitBkup, iType);
                                }
                            }
                            else
                            {
                                // A base skipped for quota is not counted in Files_Skipped, and
                                // its copy is not removed here.
                                log.WriteLog("SKIPPED(Session Quota Limt Exceeded) : File - " + f.FullName + ", Size - " + SizeSuffix(objBitBkup.FileSize), LOG0, BACKUP_LOG, "S");
                            }
                        }

                        // Compares Files_Inserted with SessionQuotaLimit_99Percent on every call
                        // while the quota is active; this method only ever sets
                        // bSessionQuotaLimitReached and never clears it.
                        if (Counter.Files_Inserted >= SessionQuotaLimit_99Percent)
                        {
                            log.WriteLog("Session Quota Limit reached 99 percent.", LOG0, BACKUP_LOG, "S");
                            bSessionQuotaLimitReached = true;
                        }
                    }
                    else // default
                    {
                        log.WriteLog("Base size - " + objBitBkup.FileSize.ToString(), LOG3, SESSION_LOG, "S");
                        Int32 iReturnResult = Append_Catalog_BitBkup(objBitBkup);
                        if (iReturnResult > 0)
                        {
                            set_Patch_Entry(objBitBkup, iType);
                        }
                    }

                    #endregion
                }
                else
                {
                    iPhase = 10;
                    log.WriteLog("Full Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                    // The base is missing either because the copy reported the source as open or
                    // for another reason; both cases are logged and counted in Files_Skipped.
                    if (bIsVSSFile)
                    {
                        if (objBitBkup.LPathID > 0)
                        {
                            log.WriteLog("(SKIPPED)VSS longpath file - " + objBitBkup.FileName, LOG0, BACKUP_LOG, "S");
                        }
                        else
                        {
                            log.WriteLog("(SKIPPED)VSS file - " + objBitBkup.FileName, LOG0, BACKUP_LOG, "S");
                        }
                    }
                    else
                    {
                        log.WriteLog("Base file not exists - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG0, BACKUP_LOG, "S");
                    }

                    Counter.Files_Skipped++;
                }

                iPhase = 11;
                log.WriteLog("Full Routine - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
            }
            catch (Exception ex)
            {
                // Exceptions are logged with the phase reached and not rethrown, so the caller
                // carries on with the rest of its steps.
                log.WriteLog("Excp(Do_Full_Routine_BB_Delimon) - Phase - " + iPhase.ToString() + " :: " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            finally
            {
                log.WriteLog("Completed Do_Full_Routine_BB_Delimon() - " + f.FullName, LOG3, SESSION_LOG, "S");
                // Setting f to null affects only this parameter; the caller's fileInfo_ is
                // unchanged.
                f = null;
            }
        }

        #endregion
    }
}
