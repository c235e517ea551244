/*
 * Catalogs plugin output files as rows in the transaction database for the running backup session.
 * get_Included_Plugins reads the set's ADDED_PLUGINS rows and hands each file to a handler chosen
 * by its extension. The System State path runs an external helper to fill a working folder and
 * zips that folder. The zip is then either staged as a base copy for bit-level backup
 * (Process_Plugins_BB) or inserted directly as a catalog row. Both insert methods return early on
 * cancel or a reached quota, call gen_Trans_DB at set insert counts, and move to a new subfolder
 * every intScanSize successful inserts, all through the shared Counter, BackupSet_Info and
 * intIncCount state.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Diagnostics;
using XceedZipLib;
using System.Data.OleDb;
using System.IO;
using System.ServiceProcess;
using Microsoft.Win32;
using System.Threading;
using System.Security.Principal;
using System.Timers;
using Delimon.Win32.IO;
using Microsoft.Experimental.IO;
using Microsoft.VisualBasic;


namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        private int Append_Catalog_BB_Plugins(BitBackup obj_BB_Prop)
        {
            // Holds the rows affected by the insert. It stays 0 when the call is cancelled, when
            // the quota flag is set, or when the insert throws, so callers can read 0 as "nothing
            // cataloged".
            int iResult = 0;
            string sFileName = "";

            try
            {
                // The status is compared upper-cased, so any casing of "cancel" stops the call.
                // bSessionQuotaLimitReached is set by Append_Catalog_SS_Plugin at its 99 percent
                // check. Returning here opens no connection and changes no counter.
                if ((sBackupProgressStatus.ToUpper() == "CANCEL") || bSessionQuotaLimitReached)
                {
                    return iResult;
                }

                log.WriteLog("Calling Append_Catalog_BB_Plugins()...", LOG3, SESSION_LOG, "S");

                // gen_Trans_DB runs when no transaction database exists yet. After that it runs
                // only when Files_Inserted plus Files_Inserted_Excp is exactly 100, 600, 1600,
                // 6600 or 11600, and later on every multiple of 11600 + iTrans_DB_Rec_Count. For
                // example, with iTrans_DB_Rec_Count at 400 it runs at totals of 12000, 24000 and
                // so on. The test runs before this call's insert, so it sees the total of earlier
                // calls only.
                if (iTrans_DB_Count == 0)
                {
                    gen_Trans_DB();
                }
                else
                {
                    if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 100)
                    {
                        gen_Trans_DB();
                    }
                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 600)
                    {
                        gen_Trans_DB();
                    }
                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 1600)
                    {
                        gen_Trans_DB();
                    }
                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 6600)
                    {
                        gen_Trans_DB();
                    }
                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 11600)
                    {
                        gen_Trans_DB();
                    }
                    else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) % (11600 + iTrans_DB_Rec_Count) == 0)
                    {
                        gen_Trans_DB();
                    }
                }

                // OLE DB binds parameters by position and not by name. For that reason the
                // AddWithValue calls below must keep the exact order of the VALUES list. Adding,
                // removing or reordering a column means moving its parameter to the same place.
                string sQuery = "INSERT INTO [Catalog](DateStamp, SetNameID, Extension, Attributes, [File], [Filename], LPathID, StoreName, OrigSize, EncryptMethod,  BackupLocation, ModifiedDate, ProcessStage, SubFolder, Patch, PatchName, FullPFolder, StoreMethod, DependentFolder, DependentSN, PatchResult, Plugin)  VALUES (@DateStamp, @SetNameID, @Extension, @Attributes, @File, @Filename, @LPathID, @StoreName, @OrigSize, @EncryptMethod,  @BackupLocation, @ModifiedDate, @ProcessStage, @SubFolder, @Patch, @PatchName, @FullPFolder, @StoreMethod, @DependentFolder, @DependentSN, @PatchResult, @Plugin)";

                // A new connection is opened for every file. The finally block closes it whether
                // or not the insert works. If Open throws, the outer catch logs the error and
                // counts one failed file.
                OleDbConnection sConn = new OleDbConnection(DBConn.ConnString_TransDB);
                sConn.Open();

                try
                {
                    using (OleDbCommand cmdScanDetails = new OleDbCommand(sQuery, sConn))
                    {
                        try
                        {
                            // Moves to the next subfolder every intScanSize successful inserts. At
                            // Files_Inserted 0 only intIncCount is raised, so the first batch
                            // keeps the current folder. For example, with intScanSize 500 the
                            // folder advances when Files_Inserted is 500, 1000 and so on.
                            // intScanSize must be non-zero, otherwise the modulo throws and the
                            // catch below counts the file as failed.
                            if (Counter.Files_Inserted % intScanSize == 0)
                            {
                                if (Counter.Files_Inserted != 0)
                                {
                                    if (intIncCount > 0)
                                    {
                                        IncrementFolder(BackupSet_Info.Next_SubFolder, true);
                                        log.WriteLog("Reset SubFolder - " + BackupSet_Info.Next_SubFolder.ToString(), LOG0, SESSION_LOG, "S");
                                    }
                                    intIncCount += 1;
                                }
                                else
                                {
                                    intIncCount += 1;
                                }
                            }

                            // The timestamp and the modified date are stored as text in the
                            // current culture's DateTime format.
                            cmdScanDetails.Parameters.AddWithValue("@DateStamp", DateTime.Now.ToString());
                            cmdScanDetails.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                            cmdScanDetails.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                            cmdScanDetails.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());

                            // A positive LPathID means the object carries its name in LPFileName,
                            // and that name is used for the row and the store name. Otherwise
                            // FileName is used and LPathID is stored as 0. In both cases File
                            // holds the upper-cased name and Filename holds it unchanged.
                            if (obj_BB_Prop.LPathID > 0)
                            {
                                sFileName = obj_BB_Prop.LPFileName;
                                cmdScanDetails.Parameters.AddWithValue("@File", sFileName.ToUpper());
                                cmdScanDetails.Parameters.AddWithValue("@Filename", sFileName);
                                cmdScanDetails.Parameters.AddWithValue("@LPathID", obj_BB_Prop.LPathID);
                            }
                            else
                            {
                                sFileName = obj_BB_Prop.FileName.ToString();
                                cmdScanDetails.Parameters.AddWithValue("@File", sFileName.ToUpper());
                                cmdScanDetails.Parameters.AddWithValue("@Filename", sFileName);
                                cmdScanDetails.Parameters.AddWithValue("@LPathID", 0);
                            }

                            try
                            {
                                GenerateStoreName objSName = new GenerateStoreName();
                                // Files_Inserted + 1 is the sequence number this row will have if
                                // the insert succeeds. The "File" argument tags the store name as
                                // coming from this method, while Append_Catalog_SS_Plugin passes
                                // "System State".
                                String sNewStoreName = objSName.StoreNameCreate(sFileName, BackupSet_Info.Next_Extension.ToUpper(), Counter.Files_Inserted + 1, BackupSet_Info.BackupType, 0, "File");

                                cmdScanDetails.Parameters.AddWithValue("@StoreName", sNewStoreName);
                                cmdScanDetails.Parameters.AddWithValue("@OrigSize", obj_BB_Prop.FileSize);
                                cmdScanDetails.Parameters.AddWithValue("@EncryptMethod", Sch_Prop.EncryptMethod);
                                cmdScanDetails.Parameters.AddWithValue("@BackupLocation", Sch_Prop.BackupLocation);

                                try
                                {
                                    // A modified date later than dateMax is replaced with the
                                    // current time. The method also tries to stamp that time onto
                                    // the file on disk, and a failure there is ignored. Because
                                    // BitBackup is a reference type, the caller's object keeps the
                                    // new date.
                                    if (obj_BB_Prop.ModifiedDate > dateMax)
                                    {
                                        obj_BB_Prop.ModifiedDate = DateTime.Now;
                                        try
                                        {
                                            System.IO.File.SetLastWriteTime(sFileName, obj_BB_Prop.ModifiedDate);
                                        }
                                        catch (System.Exception ex) { }
                                    }
                                }
                                catch (System.Exception ex) { }

                                cmdScanDetails.Parameters.AddWithValue("@ModifiedDate", obj_BB_Prop.ModifiedDate.ToString());

                                cmdScanDetails.Parameters.AddWithValue("@ProcessStage", "0");
                                cmdScanDetails.Parameters.AddWithValue("@SubFolder", "/" + BackupSet_Info.Next_SubFolder);

                                cmdScanDetails.Parameters.AddWithValue("@Patch", obj_BB_Prop.Patch);
                                // An empty PatchName is stored as a single space, and this change
                                // also stays on the caller's object.
                                if (obj_BB_Prop.PatchName == "")
                                {
                                    obj_BB_Prop.PatchName = " ";
                                }
                                cmdScanDetails.Parameters.AddWithValue("@PatchName", obj_BB_Prop.PatchName);
                                cmdScanDetails.Parameters.AddWithValue("@FullPFolder", obj_BB_Prop.FullPFolder);

                                cmdScanDetails.Parameters.AddWithValue("@StoreMethod", 1);
                                cmdScanDetails.Parameters.AddWithValue("@DependentFolder", obj_BB_Prop.DepFolder);
                                cmdScanDetails.Parameters.AddWithValue("@DependentSN", "");

                                cmdScanDetails.Parameters.AddWithValue("@PatchResult", obj_BB_Prop.PatchResult);

                                cmdScanDetails.Parameters.AddWithValue("@Plugin", "SQL Server");

                                // The counters change only after ExecuteNonQuery returns. A
                                // throwing insert jumps to the catch, which raises
                                // Files_Inserted_Excp instead. This method adds to Bytes_Inserted
                                // but does not test the session quota itself; it only honours the
                                // flag checked at entry.
                                iResult = cmdScanDetails.ExecuteNonQuery();
                                Counter.Files_Inserted += 1;
                                Counter.Bytes_Inserted += obj_BB_Prop.FileSize;

                                log.WriteLog("FILE SELECTED: " + obj_BB_Prop.FileName + "  -  (Orig.Size: " + obj_BB_Prop.FileSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
                            }
                            catch (System.Exception ex)
                            {
                                // The file is logged and counted as failed. The outer flow goes
                                // on, so the connection is still closed and the method returns 0.
                                log.WriteLog("Excp(Append_Catalog_BB_Plugins) - " + obj_BB_Prop.FileName + " => " + ex.Message, LOG3, SESSION_LOG, "S");
                                Counter.Files_Inserted_Excp += 1;
                            }

                            cmdScanDetails.Dispose();
                        }
                        catch (System.Exception ex)
                        {
                            log.WriteLog("Excp(Append_Catalog_BB_Plugins) - " + ex.Message, LOG3, SESSION_LOG, "S");
                            Counter.Files_Inserted_Excp += 1;
                        }
                    }
                }
                catch (System.Exception ex) { }
                finally
                {
                    sConn.Close();
                    sConn.Dispose();
                }
            }
            catch (System.Exception ex)
            {
                log.WriteLog("Excp(Append_Catalog_BB_Plugins) - " + ex.Message, LOG3, SESSION_LOG, "S");
                Counter.Files_Inserted_Excp += 1;
            }
            finally
            {
                // Setting the parameter to null only clears this method's copy of the reference.
                // The caller's variable and object are unchanged.
                obj_BB_Prop = null;
            }

            return iResult;
        }

        private void Process_SystemState_Plugin_Files(string sFilepath)
        {
            // The working folder is sFilepath without its last extension, for example
            // "D:\Work\sys.zip" becomes "D:\Work\sys". LastIndexOf finds the last dot anywhere in
            // the path, so a dotted folder name with an extensionless file is cut at that folder.
            // Without any dot SSDir stays empty.
            string SSDir = "";

            try
            {
                StatusMessage_For_PluginBackup = "SystemState backup in progress"; 
                log.WriteLog("Calling Process_SystemState_Plugin_Files() - " + sFilepath, LOG3, SESSION_LOG, "S");

                XceedZipLib.XceedZip zipE;
                XceedZipLib.xcdError zipErr;

                try
                {
                    if (sFilepath.Contains("."))
                    {
                        SSDir = sFilepath.Substring(0, sFilepath.LastIndexOf("."));
                    }
                }
                catch (System.Exception ex)
                {
                    log.WriteLog("Unable to get directory path - " + sFilepath + " Excp - " + ex.Message, LOG0, BACKUP_LOG, "S");
                }

                // Removes a leftover working folder and zip before collection starts. Without
                // this, files from an earlier run would be zipped together with the new ones. Each
                // delete failure is logged and the method goes on.
                try
                {
                    if (System.IO.Directory.Exists(SSDir))
                    {
                        System.IO.Directory.Delete(SSDir, true);
                    }
                }
                catch (System.Exception ex)
                {
                    log.WriteLog("Unable to delete directory - " + SSDir + " Excp - " + ex.Message, LOG0, BACKUP_LOG, "S");
                }

                try
                {
                    if (System.IO.File.Exists(sFilepath))
                    {
                        System.IO.File.Delete(sFilepath);
                    }
                }
                catch (System.Exception ex)
                {
                    log.WriteLog("Unable to delete file - " + sFilepath + " Excp - " + ex.Message, LOG0, BACKUP_LOG, "S");
                }

                log.WriteLog("Collecting files to zip..", LOG0, BACKUP_LOG, "S");
                StatusMessage_For_PluginBackup = "Collecting files for SystemState backup";
                // The helper receives SSDir as its target. A true result only means the helper
                // process started and exited; its exit code is never read.
                if (collect_FilesForZip(SSDir))
                {
                    StatusMessage_For_PluginBackup = "Creating zip for SystemState backup";
                    log.WriteLog("Processing zip file..", LOG3, SESSION_LOG, "S");
                  
                    // Zips every file under SSDir, including subfolders, into sFilepath. Entry
                    // paths are relative to BasePath.
                    zipE = new XceedZipLib.XceedZip();
                    zipE.License("XCEED-ZIP-LICENSE-KEY");
                    zipE.ProcessSubfolders = true;
                    zipE.BasePath = SSDir;
                    zipE.FilesToProcess = "*";
                    zipE.ZipFilename = sFilepath;
                    zipErr = zipE.Zip();

                    // On success the flow continues even if the zip is missing on disk; that case
                    // is only logged. Both plugin fields are set to "Full" before cataloging. A
                    // BitBackup set then stages the zip through Process_Plugins_BB, and any other
                    // type inserts it directly.
                    if (zipErr == xcdError.xerSuccess)
                    {
                        if (!System.IO.File.Exists(sFilepath))
                        {
                            log.WriteLog("System State Scanning Completed, but the Resulting Zip File was not created.", LOG0, BACKUP_LOG, "S");
                        }
                        else
                        {
                            log.WriteLog("System State Pre-processing Completed.", LOG0, BACKUP_LOG, "S");
                        }
                        BackupSet_Info.PL_Dep_Folder = "Full";
                        BackupSet_Info.PL_Bkup_Type = "Full";

                        if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                        {
                            Process_Plugins_BB(sFilepath);
                        }
                        else
                        {
                            Append_Catalog_SS_Plugin(sFilepath, "");
                        }
                    }
                    else
                    {
                        // Turns the numeric error code into the component's own description for
                        // the log.
                        log.WriteLog("Error in creating zip files - System State Backup. " + zipE.GetErrorDescription(xcdValueType.xvtError, Convert.ToInt32(zipErr)).ToString(), LOG0, BACKUP_LOG, "S");
                    }
                }
                else
                {
                    log.WriteLog("System State Backup Failed, Check the SysStateOutput.Log in the Folder for more information.", LOG0, BACKUP_LOG, "S");
                }

                // The working folder is removed on every path that reaches here, success or
                // failure. The zip itself is deleted only by Process_Plugins_BB, so in the
                // direct-insert path it stays on disk. With an empty SSDir, Directory.Exists
                // returns false and nothing is deleted.
                log.WriteLog("Deleting dir - " + SSDir, LOG3, SESSION_LOG, "S");
                if (System.IO.Directory.Exists(SSDir))
                {
                    System.IO.Directory.Delete(SSDir, true);
                }
            }
            catch (System.Exception ex)
            {
                log.WriteLog("Excp(Process_SystemState_Plugin_Files) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        private bool collect_FilesForZip(string sFile)
        {
            bool rtn = false;
            string sArgs = "";

            try
            {
                log.WriteLog("Calling collect_FilesForZip()", LOG3, SESSION_LOG, "S");
                // Drops a trailing backslash before quoting. Under Windows command-line parsing a
                // backslash just before the closing quote escapes that quote. For example,
                // "D:\Work\sys\" becomes -backup "D:\Work\sys".
                if (sFile.EndsWith("\\"))
                {
                    sFile = sFile.Substring(0, sFile.Length - 1);
                }

                sArgs = " -backup \"" + sFile + "\"";
                // The helper must sit in the DB_Path folder. If it is absent the method returns
                // false without logging anything.
                if (System.IO.File.Exists(AppendBS(DBConn.DB_Path) + "rdll.exe"))
                {
                    try
                    {
                        Process backup = new Process();
                        backup.EnableRaisingEvents = false;
                        backup.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                        backup.StartInfo.FileName = AppendBS(DBConn.DB_Path) + "rdll.exe";
                        backup.StartInfo.Arguments = sArgs;
                        backup.Start();
                        // Blocks the calling thread until the helper exits, with no timeout. The
                        // process is then released without its exit code being read.
                        backup.WaitForExit();
                        backup.Close();
                        rtn = true;
                    }
                    catch (System.Exception ex)
                    {
                        // A start failure returns false without logging.
                        rtn = false;
                    }
                }
            }
            catch (System.Exception ex)
            {
                log.WriteLog("Excp(collect_FilesForZip) - " + ex.Message, LOG0, BACKUP_LOG, "S");
            }
            return rtn;
        }

        private int Append_Catalog_SS_Plugin(string sFile, string sBBFilename)
        {
            int iResult = 0;

            try
            {
                log.WriteLog("Calling Append_Catalog_SS_Plugin() - " + sFile, LOG3, SESSION_LOG, "S");
                // The file's time and size are read before the cancel check. Any exception here
                // lands in the outer catch, which logs it and returns 0 but does not raise
                // Files_Inserted_Excp.
                Delimon.Win32.IO.FileInfo sFileInfo = new Delimon.Win32.IO.FileInfo(sFile);

                DateTime LWT = sFileInfo.LastWriteTimeUtc;
                // ToUniversalTime leaves a value already marked UTC unchanged. The UTC time is
                // what gets stored unless it is later than dateMax.
                LWT = LWT.ToUniversalTime();
                Int64 FILESIZE = sFileInfo.Length;

                if ((sBackupProgressStatus.ToUpper() == "CANCEL") || bSessionQuotaLimitReached)
                {
                    return iResult;
                }

                // Uses the same gen_Trans_DB schedule as Append_Catalog_BB_Plugins, based on the
                // combined inserted and failed count.
                if (iTrans_DB_Count == 0)
                {
                    gen_Trans_DB();
                }
                else
                {
                    if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 100)
                    {
                        gen_Trans_DB();
                    }
                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 600)
                    {
                        gen_Trans_DB();
                    }
                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 1600)
                    {
                        gen_Trans_DB();
                    }
                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 6600)
                    {
                        gen_Trans_DB();
                    }
                    else if (Counter.Files_Inserted + Counter.Files_Inserted_Excp == 11600)
                    {
                        gen_Trans_DB();
                    }
                    else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) % (11600 + iTrans_DB_Rec_Count) == 0)
                    {
                        gen_Trans_DB();
                    }
                }
                
                // This column list has both LongPathID and LPathID, and both are bound to 0. The
                // parameters below follow this VALUES order, because OLE DB binds them by
                // position.
                string sQuery = "INSERT INTO [Catalog]([DateStamp], SetNameID, Extension, [File], Attributes, [Filename], StoreName, LongPathID, OrigSize, EncryptMethod,  BackupLocation, ModifiedDate, Plugin, DependentFolder, DependentSN, ProcessStage, LPathID,  SubFolder, Patch, PatchName, FullPFolder, StoreMethod, PatchResult)  VALUES (@DateStamp, @SetNameID, @Extension, @File, @Attributes, @Filename, @StoreName, @LongPathID, @OrigSize, @EncryptMethod,  @BackupLocation, @ModifiedDate, @Plugin, @DependentFolder, @DependentSN, @ProcessStage, @LPathID,  @SubFolder, @Patch, @PatchName, @FullPFolder, @StoreMethod, @PatchResult)"; 

                OleDbConnection sConn = new OleDbConnection(DBConn.ConnString_TransDB);
                sConn.Open();

                try
                {
                    using (OleDbCommand cmdScanDetails = new OleDbCommand(sQuery, sConn))
                    {
                        try
                        {
                            // Uses the same subfolder rollover as Append_Catalog_BB_Plugins,
                            // driven by successful inserts only.
                            if (Counter.Files_Inserted % intScanSize == 0)
                            {
                                if (Counter.Files_Inserted != 0)
                                {
                                    if (intIncCount > 0)
                                    {
                                        IncrementFolder(BackupSet_Info.Next_SubFolder, true);
                                        log.WriteLog("Reset SubFolder - " + BackupSet_Info.Next_SubFolder.ToString(), LOG0, SESSION_LOG, "S");
                                    }
                                    intIncCount += 1;
                                }
                                else
                                {
                                    intIncCount += 1;
                                }
                            }

                            cmdScanDetails.Parameters.AddWithValue("@DateStamp", DateTime.Now.ToString());
                            cmdScanDetails.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                            cmdScanDetails.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                            cmdScanDetails.Parameters.AddWithValue("@File", sFile.ToUpper());
                            cmdScanDetails.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());
                            cmdScanDetails.Parameters.AddWithValue("@Filename", sFile);

                            try
                            {
                                GenerateStoreName objSName = new GenerateStoreName();
                                // The "System State" tag and the sequence Files_Inserted + 1 go
                                // into the store name.
                                String sNewStoreName = objSName.StoreNameCreate(sFile, BackupSet_Info.Next_Extension.ToUpper(), Counter.Files_Inserted + 1, BackupSet_Info.BackupType, 0, "System State");
                                cmdScanDetails.Parameters.AddWithValue("@StoreName", sNewStoreName);

                                cmdScanDetails.Parameters.AddWithValue("@LongPathID", 0);
                                cmdScanDetails.Parameters.AddWithValue("@OrigSize", sFileInfo.Length);
                                cmdScanDetails.Parameters.AddWithValue("@EncryptMethod", Sch_Prop.EncryptMethod);
                                cmdScanDetails.Parameters.AddWithValue("@BackupLocation", Sch_Prop.BackupLocation);

                                try
                                {
                                    if (LWT > dateMax)
                                    {
                                        // Past dateMax the stored time becomes local DateTime.Now
                                        // instead of the UTC file time, and the file on disk is
                                        // stamped with it when possible.
                                        LWT = DateTime.Now;
                                        try
                                        {
                                            System.IO.File.SetLastWriteTime(sFile, LWT);
                                        }
                                        catch (System.Exception ex) { }
                                    }
                                }
                                catch (System.Exception ex) { }

                                cmdScanDetails.Parameters.AddWithValue("@ModifiedDate", LWT.ToString());

                                cmdScanDetails.Parameters.AddWithValue("@Plugin", "SQL Server");
                                // Each row from this method is a full copy with no patch data:
                                // DependentFolder and FullPFolder are "Full", Patch and
                                // PatchResult are 0, and PatchName is a single space.
                                cmdScanDetails.Parameters.AddWithValue("@DependentFolder", "Full");
                                cmdScanDetails.Parameters.AddWithValue("@DependentSN", "");

                                cmdScanDetails.Parameters.AddWithValue("@ProcessStage", "0");
                                cmdScanDetails.Parameters.AddWithValue("@LPathID", 0);
                                cmdScanDetails.Parameters.AddWithValue("@SubFolder", "/" + BackupSet_Info.Next_SubFolder);

                                cmdScanDetails.Parameters.AddWithValue("@Patch", 0);
                                cmdScanDetails.Parameters.AddWithValue("@PatchName", " ");
                                cmdScanDetails.Parameters.AddWithValue("@FullPFolder", "Full");
                                cmdScanDetails.Parameters.AddWithValue("@StoreMethod", 1);
                                cmdScanDetails.Parameters.AddWithValue("@PatchResult", 0);

                                // The quota is given in megabytes and compared in bytes. For
                                // example, a quota of 100 gives 104,857,600 bytes. With
                                // 100,000,000 bytes already inserted, a 5,000,000-byte file would
                                // bring the total to 105,000,000, so it is skipped and iResult
                                // stays 0. A quota of 0 or less means no limit.
                                if (Sch_Prop.SizeLimitSessionQuota > 0)
                                {
                                    // When Bytes_Inserted is already at or above the limit, the
                                    // file is skipped with no log entry.
                                    if (Counter.Bytes_Inserted < Sch_Prop.SizeLimitSessionQuota * 1024 * 1024)
                                    {
                                        if (FILESIZE + Counter.Bytes_Inserted <= Sch_Prop.SizeLimitSessionQuota * 1024 * 1024)
                                        {
                                            iResult = cmdScanDetails.ExecuteNonQuery();
                                            log.WriteLog("FILE SELECTED: " + sFile + "  -  (Orig.Size: " + FILESIZE.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
                                            Counter.Files_Inserted += 1;
                                            Counter.Bytes_Inserted += FILESIZE;
                                        }
                                        else
                                        {
                                            log.WriteLog("SKIPPED(Session Quota Limt Exceeded) - " + sFile + ", Size - " + SizeSuffix(FILESIZE), LOG0, BACKUP_LOG, "S");
                                            log.WriteLog("SKIPPED(Session Quota Limt Exceeded) - " + sFile + ", Size - " + SizeSuffix(FILESIZE), LOG0, SESSION_LOG, "S");
                                        }
                                    }

                                    // Runs whether or not this file was inserted. Once
                                    // Files_Inserted reaches SessionQuotaLimit_99Percent, the flag
                                    // makes every later Append call return at entry.
                                    if (Counter.Files_Inserted >= SessionQuotaLimit_99Percent)
                                    {
                                        log.WriteLog("Session Quota Limit reached 99 percent.", LOG0, BACKUP_LOG, "S");
                                        log.WriteLog("Session Quota Limit reached 99 percent.", LOG0, SESSION_LOG, "S");
                                        bSessionQuotaLimitReached = true;
                                    }
                                }
                                else
                                {
                                    iResult = cmdScanDetails.ExecuteNonQuery();
                                    Counter.Files_Inserted += 1;
                                    Counter.Bytes_Inserted += FILESIZE;
                                    log.WriteLog("FILE SELECTED: " + sFile + "  -  (Orig.Size: " + FILESIZE.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
                                }
                            }
                            catch (System.Exception ex)
                            {
                                // The failure is counted, and the connection is still closed in
                                // the finally below.
                                Counter.Files_Inserted_Excp += 1;
                                log.WriteLog("Excp(Append_Catalog_SS_Plugin) - " + ex.Message, LOG0, BACKUP_LOG, "S");
                            }

                            cmdScanDetails.Dispose();
                        }
                        catch (System.Exception ex)
                        {
                            Counter.Files_Inserted_Excp += 1;
                            log.WriteLog("Excp(Append_Catalog_SS_Plugin) - " + ex.Message, LOG0, BACKUP_LOG, "S");
                        }
                    }
                }
                catch (System.Exception ex) { }
                finally
                {
                    sConn.Close();
                    sConn.Dispose();
                }
            }
            catch (System.Exception ex)
            {
                log.WriteLog("Excp(Append_Catalog_SS_Plugin) - " + ex.Message, LOG0, BACKUP_LOG, "S");
            }
            return iResult;
        }

        private void Process_Plugins_BB(string sFilepath)
        {
            string StoreName = "";
            string sBasePatchName = "";
            // A positive iCatID means a Patch row for this same file in this set already exists.
            // It decides the mode passed to set_Patch_Entry below.
            long iCatID = 0;

            try
            {
                log.WriteLog("Calling Process_SystemState_BitBackup() - " + sFilepath, LOG3, SESSION_LOG, "S");

                GenerateStoreName objSName = new GenerateStoreName();
                Delimon.Win32.IO.FileInfo fileInfo = new Delimon.Win32.IO.FileInfo(sFilepath);

                try
                {
                    String sQuery = "";

                    // Single quotes in the path are doubled for the literal. On non-Access
                    // databases the literal gets an N prefix so it is read as Unicode. TOP 1 with
                    // CatalogID descending picks the most recent matching row.
                    if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                    {
                        sQuery = "SELECT TOP 1 * FROM [Patch] WHERE CatalogID > 0 AND SetNameID = " + BackupSet_Info.SetNameID + " AND CatalogID > 0 AND [FileName] = '" + fileInfo.FullName.Replace("'", "''") + "' ORDER BY CatalogID DESC";
                    }
                    else
                    {
                        sQuery = "SELECT TOP 1 * FROM [Patch] WHERE CatalogID > 0 AND SetNameID = " + BackupSet_Info.SetNameID + " AND CatalogID > 0 AND [FileName] = N'" + fileInfo.FullName.Replace("'", "''") + "' ORDER BY CatalogID DESC";
                    }

                    log.WriteLog("QUERY - " + sQuery, LOG3, SESSION_LOG, "S");
                    System.Data.DataTable dt = new System.Data.DataTable();
                    dt = TeldeLioDAL.get_Data(sQuery, "Patch");

                    if ((dt != null) && (dt.Rows.Count > 0))
                    {
                        // Keeps the newest row's CatalogID and BasePatchName. The BasePatchName
                        // becomes Last_BasePatchName on the patch object built later.
                        iCatID = Convert.ToInt64((dt.Rows[0]["CatalogID"] == null) ? "0" : dt.Rows[0]["CatalogID"]);

                        sBasePatchName = Convert.ToString((dt.Rows[0]["BasePatchName"] == null) ? "" : dt.Rows[0]["BasePatchName"]);
                    }
                    try
                    {
                        dt.Dispose();
                    }
                    catch (System.Exception ex) { }
                }
                catch (System.Exception ex) 
                {
                    log.WriteLog(ex.Message == null ? "" : ex.Message, LOG0, BACKUP_LOG, "S");
                }

                try
                {
                    // The base name depends on the full path, the set's next extension and the
                    // file length.
                    StoreName = objSName.GenBaseFileName(fileInfo.FullName, BackupSet_Info.Next_Extension, fileInfo.Length, false);
                    if (!System.IO.Directory.Exists(BITBACKUP_TEMPPATH))
                    {
                        System.IO.Directory.CreateDirectory(BITBACKUP_TEMPPATH);
                    }

                    // Creates the temp root and a subfolder named after the next extension. The
                    // copy target, however, joins the temp root and StoreName directly, so any
                    // subfolder in the destination comes from StoreName itself. An existing copy
                    // is overwritten.
                    if (System.IO.Directory.Exists(BITBACKUP_TEMPPATH))
                    {
                        if (!System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                        {
                            System.IO.Directory.CreateDirectory(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension);
                        }

                        if (System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                        {
                            Delimon.Win32.IO.File.Copy(fileInfo.FullName, AppendBS(BITBACKUP_TEMPPATH) + StoreName, true);

                            System.Threading.Thread.Sleep(1000);
                        }
                    }

                    // Polls once a second until the staged copy exists. The loop has no limit and
                    // leaves only when the file appears.
                    while (!System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + StoreName))
                    {
                        log.WriteLog("Copying base(wait)..." + AppendBS(BITBACKUP_TEMPPATH) + StoreName, LOG3, SESSION_LOG, "S");

                        System.Threading.Thread.Sleep(1000);
                    }

                    // A result above 0 means the zip's catalog row was inserted. A cancel, a
                    // reached quota, a skip or a failure gives 0, and then no patch entry is
                    // written. objBitBkup is a form field and is replaced on each call.
                    if (Append_Catalog_SS_Plugin(sFilepath, StoreName) > 0)
                    {
                        if (!string.IsNullOrEmpty(StoreName))
                        {
                            objBitBkup = new BitBackup();

                            objBitBkup.FileName = sFilepath;
                            objBitBkup.LPathID = 0;
                            objBitBkup.LPFileName = "";
                            objBitBkup.BasePatchName = StoreName;
                            objBitBkup.PatchCount = 0;
                            objBitBkup.PatchStatus = 0;
                            objBitBkup.Last_BasePatchName = sBasePatchName;

                            // Mode 2 is used when an earlier Patch row was found for this file,
                            // and mode 0 otherwise.
                            if (iCatID > 0)
                            {
                                set_Patch_Entry(objBitBkup, 2);
                            }
                            else
                            {
                                set_Patch_Entry(objBitBkup, 0);
                            }
                        }
                    }
                    // The zip is deleted whether or not it was cataloged. The staged copy under
                    // the temp path is left in place.
                    try
                    {
                        if (System.IO.File.Exists(sFilepath))
                        {
                            System.IO.File.Delete(sFilepath);
                        }
                    }
                    catch (System.Exception ex)
                    {
                        log.WriteLog("Unable to delete file - " + sFilepath + " Excp - " + ex.Message, LOG3, SESSION_LOG, "S");
                    }
                }
                catch (System.Exception ex)
                {
                    log.WriteLog("Excp(Process_SystemState_BitBackup) - " + ex.Message, LOG3, SESSION_LOG, "S");
                }
            }
            catch (System.Exception ex)
            {
                log.WriteLog("Excp(Process_SystemState_BitBackup) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        private void get_Included_Plugins()
        {
            try
            {
                // Selects the set's active plugin rows (Status 2) stored under the ADDED_PLUGINS
                // marker path with one of three extensions. They are handled in file-name order,
                // then by type.
                String sQuery = "SELECT ID, FilePath, FileName, FileExt, Type FROM BackupSet" +
                                " WHERE Status = 2 AND SetNameID = " + BackupSet_Info.SetNameID + " AND FilePath = 'ADDED_PLUGINS'" +
                                " AND (FileExt = '.rbsql' OR FileExt = '.rbss' OR FileExt = '.vhd') " +
                                " ORDER BY FilePath, FileName, Type";

                dtPlugins = TeldeLioDAL.get_Data(sQuery, "Plugins");

                if ((dtPlugins != null) && (dtPlugins.Rows.Count > 0))
                {
                    log.WriteLog("Process Included plug-in files...", LOG3, SESSION_LOG, "S");
                    try
                    {
                        string fileName = ""; 
                        for (int i = 0; i < dtPlugins.Rows.Count; i++)
                        {
                            // Only rows under ADDED_PLUGINS are handled. The extension then picks
                            // the handler, and an unmatched extension is passed over.
                            if (Convert.ToString(dtPlugins.Rows[i]["FilePath"]) == "ADDED_PLUGINS")
                            {
                                fileName = Convert.ToString(dtPlugins.Rows[i]["FileName"]);
                                if (Convert.ToString(dtPlugins.Rows[i]["FileExt"]) == ".rbss")
                                {
                                    // A System State entry only sets IsPluginBackup; no handler is
                                    // called from this loop.
                                    IsPluginBackup = true;
                                }
                                else if (Convert.ToString(dtPlugins.Rows[i]["FileExt"]) == ".rbad")
                                {
                                    
                                }
                                else if (Convert.ToString(dtPlugins.Rows[i]["FileExt"]) == ".rbsql")
                                {
                                    IsSQLPluginFileExists = true;
                                    Process_SQL_Plugin_Files(fileName);
                                }
                                else if (Convert.ToString(dtPlugins.Rows[i]["FileExt"]) == ".vhd")
                                {
                                    // Each disk-image file waits three seconds and is counted in
                                    // BMR_Files_Scanned before its handler runs.
                                    System.Threading.Thread.Sleep(3000);
                                    Counter.BMR_Files_Scanned += 1;
                                    Process_BMR_Files(fileName);
                                }
                            }
                        }
                    }
                    catch (System.Exception ex)
                    {
                        log.WriteLog("Excp(get_Included_Plugins) - " + ex.Message, LOG3, SESSION_LOG, "S");
                    } 
                }

                // Cancel is checked once, after all rows. Each handler checks the status on its
                // own while the loop runs.
                if (sBackupProgressStatus.ToUpper() == "CANCEL")
                {
                    log.WriteLog("Backup cancelled.", LOG0, BACKUP_LOG, "S");
                    CancelBackup();
                }

                if (bSessionQuotaLimitReached)
                {
                    log.WriteLog("Backup completed - Session quota limit reached.", LOG0, BACKUP_LOG, "S");
                }
            }
            catch (System.Exception ex) 
            {
                log.WriteLog("Excp(get_Included_Plugins) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        private void Process_BMR_Files(string sFilepath)
        {
            BMR_Info objBMR = new BMR_Info();
            try
            {

                log.WriteLog("Calling(Process_BMR_Files) - " + sFilepath, LOG3, SESSION_LOG, "S");
                // Returns before any audit, INI or database work when the backup is cancelled.
                if (sBackupProgressStatus.ToUpper() == "CANCEL")
                {
                    return;
                }

                // set_Backup_Audit runs only while bSetAudit is false.
                if (!bSetAudit)
                {
                    set_Backup_Audit();
                }

                // Blanks the Status and Progress keys of the INI file's [BMR] section and the
                // matching fields on objBMR before the backup starts. A missing INI file is logged
                // and the backup still goes ahead.
                if (System.IO.File.Exists(objBMR.BMR_INIPath))
                {
                    log.WriteLog("PBF 1 ", LOG0, DEBUG_LOG, "S");
                    INIFile objBMRIni = new INIFile(objBMR.BMR_INIPath);
                    objBMRIni.IniWriteValue("BMR", "Status", "");
                    objBMRIni.IniWriteValue("BMR", "Progress", "");
                    objBMR.BMR_INIStatus = "";
                    objBMR.BMR_INIProgress = "";
                    log.WriteLog("PBF 2 ", LOG0, DEBUG_LOG, "S");
                }
                else
                {
                    log.WriteLog("File not exists - " + objBMR.BMR_INIPath, LOG0, BACKUP_LOG, "");
                }

                log.WriteLog("PBF 3 ", LOG0, DEBUG_LOG, "S");

                BackupSet_Info.PL_Dep_Folder = "Full";
                BackupSet_Info.PL_Bkup_Type = "Full";

                // Unlike the catalog inserts, which use count thresholds, this calls gen_Trans_DB
                // before every disk-image file without a condition.
                gen_Trans_DB();

                Backup_BMRFiles(sFilepath);
            }
            catch (System.Exception ex)
            {
                // Any failure, including one from Backup_BMRFiles, is logged here. It does not
                // stop the loop in get_Included_Plugins.
                log.WriteLog("Error(Process_BMR_Plugin_Files) - " + ex.Message, LOG0, BACKUP_LOG, "S");
            } 
        }
    }
}
