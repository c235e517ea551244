/*
 * Runs the scan phase of a backup session on the progress form and records selected files in an
 * Access catalog through OLE DB. Start_Scan resets counters, names and registers a new backup log,
 * picks the subfolder size limit and creates the temp database. It then builds exclusion lists
 * concurrently, and either finishes a BMR set at once or hands off to get_IncludedFiles.
 * Append_Catalog_BitBkup_VSS writes one Catalog row per call and shares Counter, intScanSize,
 * intIncCount and BackupSet_Info.Next_SubFolder with the rest of the form, so its thresholds
 * depend on every earlier insert. CancelBackup and DeleteTempDBs remove per-set temporary
 * databases, and the log_* methods write the inclusion and exclusion settings to the backup and
 * session logs.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.ServiceProcess;
using System.Data.OleDb;
using System.Linq;
using System.Threading.Tasks;
using ScanLibrary;

using Microsoft.Win32;

namespace ZalroVel
{
   public partial class frmBackupProgress : Form
   {
       /// <summary>
       /// Inserts one Catalog row into the current transaction database for the file in obj_BB_Prop
       /// and returns the rows affected. It returns 0 when the session is cancelled, the quota is
       /// reached or the insert fails. Successful inserts raise Counter.Files_Inserted and failures
       /// logged here raise Counter.Files_Inserted_Excp; the sum of the two drives the database
       /// rollover below.
       /// </summary>
       private int Append_Catalog_BitBkup_VSS(BitBackup obj_BB_Prop)
       {
           int iRetVal = 0;
           try
           {

               string sName = "";
               // The status check is case-insensitive through ToUpper, so "Cancel" also stops
               // here; nothing is counted on this early return.
               if ((sBackupProgressStatus.ToUpper() == "CANCEL") || (bSessionQuotaLimitReached))
               {
                   return iRetVal;
               }

               log.WriteLog("Calling Append_Catalog_BitBkup_VSS()...", LOG3, SESSION_LOG, "S");
               // A new transaction database is generated when none exists yet (iTrans_DB_Count is
               // 0) and again when the attempt total reaches 100, 600, 1600, 6600 and 11600. The
               // checks run before the insert, so at a total of 100 the 101st file is the first
               // one written to the new database.
               if (iTrans_DB_Count == 0)
               {
                   gen_Trans_DB();
               }
               else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) == 100)
               {
                   gen_Trans_DB();
               }
               else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) == 600)
               {
                   gen_Trans_DB();
               }
               else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) == 1600)
               {
                   gen_Trans_DB();
               }
               else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) == 6600)
               {
                   gen_Trans_DB();
               }
               else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) == 11600)
               {
                   gen_Trans_DB();
               }
               else if (((Counter.Files_Inserted + Counter.Files_Inserted_Excp) % (11600 + iTrans_DB_Rec_Count)) == 0)
               {
                   gen_Trans_DB();
               }
             
               // The connection string is read after the rollover checks, so any change
               // gen_Trans_DB makes to DBConn.ConnString_TransDB applies to this insert.
               OleDbConnection Connection = new OleDbConnection(DBConn.ConnString_TransDB);


               //INSERT INTO Catalog
               string SQLQuery = "";

               // OLE DB ignores parameter names and binds by position, so the AddWithValue calls
               // below must stay in exactly the order of this column list.
               SQLQuery = "INSERT INTO [Catalog](DateStamp, SetNameID, Extension, Attributes, [File], [Filename], LPathID, StoreName, OrigSize, EncryptMethod,  BackupLocation, ModifiedDate, ProcessStage, SubFolder, Patch, PatchName, FullPFolder, StoreMethod, DependentFolder, DependentSN, PatchResult)"
                  + " VALUES (@DateStamp, @SetNameID, @Extension, @Attributes, @File, @Filename, @LPathID, @StoreName, @OrigSize, @EncryptMethod,  @BackupLocation, @ModifiedDate, @ProcessStage, @SubFolder, @Patch, @PatchName, @FullPFolder, @StoreMethod, @DependentFolder, @DependentSN, @PatchResult)";

               //DependentFolder, DependentSN, PatchResult - Extra params for Patch Processing

               using (Connection)
               {
                   Connection.Open();

                   try
                   {
                       using (OleDbCommand cmd = new OleDbCommand(SQLQuery, Connection))
                       {
                           try
                           {
                               // Subfolder rollover counts successful inserts only. At
                               // Files_Inserted 0 the first call just raises intIncCount. With
                               // intScanSize 6000, the call made when 6000 files are in finds
                               // intIncCount above 0 and calls IncrementFolder before the row is
                               // built, so @SubFolder below uses whatever that call leaves in
                               // Next_SubFolder.
                               if ((Counter.Files_Inserted % intScanSize) == 0)
                               {
                                   if (Counter.Files_Inserted != 0)
                                   {
                                       if (intIncCount > 0)
                                       {
                                           IncrementFolder(BackupSet_Info.Next_SubFolder, true);
                                           log.WriteLog("Reset SubFolder - " + BackupSet_Info.Next_SubFolder.ToString(), LOG0, SESSION_LOG, "S");
                                       }
                                       intIncCount++;
                                   }
                                   else
                                   {
                                       intIncCount++;
                                   }
                               }

                               // DateStamp and ModifiedDate are stored as strings in the current
                               // culture's date format, not as date values.
                               cmd.Parameters.AddWithValue("@DateStamp", System.DateTime.Now.ToString());
                               cmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                               cmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                               cmd.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());

                               // A positive LPathID means the name comes from LPFileName;
                               // otherwise FileName is used and LPathID is stored as 0. Either way
                               // @File holds the upper-cased name and @Filename holds the name as
                               // given.
                               if (obj_BB_Prop.LPathID > 0)
                               {
                                   sName = obj_BB_Prop.LPFileName;
                                   cmd.Parameters.AddWithValue("@File", sName.ToUpper());
                                   cmd.Parameters.AddWithValue("@Filename", sName);
                                   cmd.Parameters.AddWithValue("@LPathID", obj_BB_Prop.LPathID);
                               }
                               else
                               {
                                   sName = obj_BB_Prop.FileName.ToString();
                                   cmd.Parameters.AddWithValue("@File", sName.ToUpper());
                                   cmd.Parameters.AddWithValue("@Filename", sName);
                                   cmd.Parameters.AddWithValue("@LPathID", 0);
                               }

                               try
                               {
                                   // The store name takes the next sequence number, Files_Inserted
                                   // + 1, so the first file written gets 1 and failed attempts do
                                   // not use up a number.
                                   GenerateStoreName obj_GetStore = new GenerateStoreName();
                                   string sStore = obj_GetStore.StoreNameCreate(sName, BackupSet_Info.Next_Extension.ToUpper(), Counter.Files_Inserted + 1, BackupSet_Info.BackupType, 0, "File");
                                   cmd.Parameters.AddWithValue("@StoreName", sStore);
                                   cmd.Parameters.AddWithValue("@OrigSize", obj_BB_Prop.FileSize);
                                   cmd.Parameters.AddWithValue("@EncryptMethod", Sch_Prop.EncryptMethod);
                                   cmd.Parameters.AddWithValue("@BackupLocation", Sch_Prop.BackupLocation);

                                   try
                                   {
                                       // A modified date later than dateMax is replaced with the
                                       // current time, and the file's last-write time on disk is
                                       // set to match. Failures of either step are ignored and the
                                       // row is still written with the new time.
                                       if (obj_BB_Prop.ModifiedDate > dateMax)
                                       {
                                           obj_BB_Prop.ModifiedDate = System.DateTime.Now;
                                           try
                                           {
                                               File.SetLastWriteTime(sName, obj_BB_Prop.ModifiedDate);
                                           }
                                           catch (Exception ex)
                                           {}
                                       }
                                   }
                                   catch (Exception ex)
                                   {}
                                   cmd.Parameters.AddWithValue("@ModifiedDate", obj_BB_Prop.ModifiedDate.ToString());
                                   // ProcessStage, Patch, PatchName, FullPFolder, StoreMethod, the
                                   // Dependent columns and PatchResult take the same fixed values
                                   // on every row this method writes.
                                   cmd.Parameters.AddWithValue("@ProcessStage", "5");
                                   cmd.Parameters.AddWithValue("@SubFolder", ("/" + BackupSet_Info.Next_SubFolder));
                                   cmd.Parameters.AddWithValue("@Patch", 1);
                                   cmd.Parameters.AddWithValue("@PatchName", " ");
                                   cmd.Parameters.AddWithValue("@FullPFolder", "Full");
                                   cmd.Parameters.AddWithValue("@StoreMethod", 1);
                                   cmd.Parameters.AddWithValue("@DependentFolder", "");
                                   cmd.Parameters.AddWithValue("@DependentSN", "");
                                   cmd.Parameters.AddWithValue("@PatchResult", 0);

                                   //Extra params for Patch Processing

                                   iRetVal = cmd.ExecuteNonQuery();
                                   // Counters advance only after ExecuteNonQuery returns, so an
                                   // insert that throws is counted in Files_Inserted_Excp instead
                                   // and its bytes are not added to Bytes_Inserted.
                                   Counter.Files_Inserted = Counter.Files_Inserted + 1;
                                   Counter.Bytes_Inserted = Counter.Bytes_Inserted + obj_BB_Prop.FileSize;
                                   log.WriteLog("FILE SELECTED(VSS): " + obj_BB_Prop.FileName + "  -  (Orig.Size: " + obj_BB_Prop.FileSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");

                               }
                               catch (Exception excp)
                               {
                                   // Failures while building or running the insert are logged with
                                   // the file name and counted. The method then goes on to dispose
                                   // the command and close the connection.
                                   log.WriteLog("Excp(Append_Catalog_BitBkup_VSS) - " + obj_BB_Prop.FileName + " => " + excp.Message, LOG3, SESSION_LOG, "S");
                                   Counter.Files_Inserted_Excp = Counter.Files_Inserted_Excp + 1;
                               }

                               cmd.Dispose();
                           }
                           catch (Exception exo)
                           {
                               log.WriteLog("Excp(Append_Catalog_BitBkup_VSS) - " + exo.Message, LOG3, SESSION_LOG, "S");
                               Counter.Files_Inserted_Excp = Counter.Files_Inserted_Excp + 1;
                           }
                       }
                   }
                   catch (Exception exq)
                   {
                   }
                   finally
                   {
                       // Runs whether or not the command step failed, so the connection does not
                       // outlive this call.
                       Connection.Close();
                       Connection.Dispose();
                   }
               }
           }

           catch (Exception ex)
           {
               // Catches failures outside the command block, such as in gen_Trans_DB or when
               // opening the connection, and counts them like a failed insert.
               log.WriteLog("Excp(Append_Catalog_BitBkup_VSS) - " + ex.Message, LOG3, SESSION_LOG, "S");
               Counter.Files_Inserted_Excp = Counter.Files_Inserted_Excp + 1;
           }
           finally
           {
               // Only clears this method's copy of the reference; the caller's object is
               // unaffected.
               obj_BB_Prop = null;
           }

           return iRetVal;

       }

       /// <summary>
       /// Returns true when opening path throws IOException or UnauthorizedAccessException, as
       /// happens with a file locked by another process or a read-only file, and false whenever the
       /// open succeeds.
       /// </summary>
       private bool IsVSSFile(String path)
       {
           try {
               // FileMode.OpenOrCreate creates an empty file when path does not exist, and this
               // constructor asks for read/write access, so a file that cannot be written makes it
               // throw.
               using (FileStream f = new FileStream(path, FileMode.OpenOrCreate)) {
                   if (f.CanWrite)
                       return false;
                   return false;
               }
           } catch (IOException ex) {
               return true;
           } catch (UnauthorizedAccessException ex) {
               return true;
           }
       }

       /// <summary>
       /// Records counts through UpdateCount_DBTemp, then deletes leftover temporary databases.
       /// Both calls share one try block, so if the count update throws, the deletion is skipped
       /// and only the error is logged.
       /// </summary>
       private void CancelBackup()
       {
           try
           {
               log.WriteLog("CancelBackup()", LOG3, SESSION_LOG, "S");

               UpdateCount_DBTemp();
               DeleteTempDBs();
           }
           catch (Exception ex)
           {
               log.WriteLog("Error(CancelBackup) - " + ex.Message, LOG3, SESSION_LOG, "S");
           }
       }

       /// <summary>
       /// Deletes this set's backup .mdb files from the transaction folder under DBConn.DB_Path,
       /// keeping the named temp databases the session still uses.
       /// </summary>
       private void DeleteTempDBs()
       {
           try {
               log.WriteLog("DeleteTempDBs()", LOG3, SESSION_LOG, "S");
               if (!(string.IsNullOrEmpty(DBConn.DB_Path))) {
                   DirectoryInfo objDir = new DirectoryInfo(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder));
                   if (!(string.IsNullOrEmpty(sTrans_DB_Folder))) {
                       // For SetNameID 12 and extension B the pattern is 12_B_backup_*.mdb, so
                       // files of other sets or extensions are not matched.
                       foreach (FileInfo fiTempDB in objDir.GetFiles(BackupSet_Info.SetNameID + "_" + BackupSet_Info.Next_Extension.ToString() + "_backup_*.mdb")) {
                           // Comparisons are case-insensitive. The files named by sTempDBName,
                           // sPrepTempDBName and sT_TempDBName are kept, along with tempdb.mdb and
                           // dbtemp.mdb.
                           if (fiTempDB.Name.ToLower() != sTempDBName.ToLower() && fiTempDB.Name.ToLower() != "tempdb.mdb" && fiTempDB.Name.ToLower() != "dbtemp.mdb" && fiTempDB.Name.ToLower() != sPrepTempDBName.ToLower() && fiTempDB.Name.ToLower() != sT_TempDBName.ToLower()) {
                               //maintaining dbTemp.mdb & TempDB.mdb files
                               string sFileExtn = System.IO.Path.GetExtension(fiTempDB.Name.ToLower());
                               // Lock files with the .ldb extension are left alone.
                               if (sFileExtn != ".ldb") {
                                   // A delete that throws, for example on a database still open,
                                   // ends the loop through the outer catch, so later files in the
                                   // folder stay on disk.
                                   fiTempDB.Delete();
                                   log.WriteLog("TempDB - " + fiTempDB.Name + " deleted.", LOG2, SESSION_LOG, "S");
                               }
                           }
                       }
                   } else {
                       log.WriteLog("sTempDBName value is empty.", LOG0, BACKUP_LOG, "S");
                   }
               } else {
                   log.WriteLog("DBConn.DB_Path value is empty.", LOG0, BACKUP_LOG, "S");
               }
           } catch (Exception ex) {
               log.WriteLog("Error(DeleteTempDBs) - " + ex.Message, LOG0, SESSION_LOG, "S");
           }
       }

       /// <summary>
       /// Prepares and starts the scan for the current backup set. Schedule info and Next_SubFolder
       /// load before the log name uses Next_Extension, and the temp database is created before the
       /// parallel exclusion work and the final file scan. Later stages have their own try blocks,
       /// but an exception from gen_DBTemp or the parallel step reaches the outer catch and ends
       /// the scan.
       /// </summary>
       public void Start_Scan()
       {
           try
           {
               log.WriteLog("Calling Start_Scan()...", LOG2, SESSION_LOG, "S");
               // Reset before anything else runs, so the flag stays false unless
               // check_Incremental_FirstTime changes it later in the parallel step.
               BackupSet_Info.Incremental_FirstTime = false;
               Counter.Files_Skipped = 0;
               get_Schedule_Info();
               get_Next_SubFolder();

               string sLogPath = "";
               // The log file is named from the current time as yyyyMMddHHmm.log. When the set has
               // an extension, it goes between date and time: yyyyMMdd + Next_Extension +
               // HHmm.log.
               if (string.IsNullOrEmpty(BackupSet_Info.Next_Extension))
               {
                   sLogPath = System.DateTime.Now.ToString("yyyyMMddHHmm") + ".log";
               }
               else
               {
                   sLogPath = System.DateTime.Now.ToString("yyyyMMdd") + BackupSet_Info.Next_Extension + System.DateTime.Now.ToString("HHmm") + ".log";
               }
               if (!string.IsNullOrEmpty(sLogPath))
               {
                   // Stores only the file name, not its folder, under the NP_BackupLog value.
                   SetRegKeyValue(RKey.QUADAVIO_SETTINGS, "NP_BackupLog", sLogPath);
               }

               string NEW_BACKUP_LOG_PATH = sLogPath;
               // Backup logs go into RKey.LOGFolder when it is set, otherwise into the database
               // folder. The header line below is the first write to the new path.
               if (string.IsNullOrEmpty(RKey.LOGFolder))
                    LogWriter.BACKUP_LOG_PATH = AppendBS(DBConn.DB_Path) + NEW_BACKUP_LOG_PATH;
               else
                    LogWriter.BACKUP_LOG_PATH = AppendBS(RKey.LOGFolder) + NEW_BACKUP_LOG_PATH;

               log.WriteLog("\t \t New Log Created(Client)", LOG0, BACKUP_LOG, "S");
               log_BackupSet_Info();
               if (RKey.OVERRIDE_INCLUDE)
               {
                   log.WriteLog("OverrideInclude  : Enabled.", LOG0, SESSION_LOG, "S");
               }

               // Backup type 3 skips these option notes here and the incremental checks in the
               // parallel step.
               if (BackupSet_Info.BackupType != 3)
               {
                   if (RKey.DisableFirstFull)
                   {
                       log.WriteLog("DisableFirstFull : Enabled.", LOG0, SESSION_LOG, "S");
                   }
                   if (BackupSetUp_INI_Info.FastScan)
                   {
                       log.WriteLog("FastScan         : Enabled.", LOG0, SESSION_LOG, "S");
                   }
               }

               try
               {
                   // 6000 remains the subfolder limit only if reading the registry limit throws.
                   // BitBackup sets use BitBackupFolderLimit and all other types use
                   // SubfolderLimit. Append_Catalog_BitBkup_VSS moves to a new subfolder each time
                   // this many files have been inserted.
                   intScanSize = 6000;
                   if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                   {
                       intScanSize = RKey.BitBackupFolderLimit;
                   }
                   else
                   {
                       intScanSize = RKey.SubfolderLimit;
                   }
               }
               catch (Exception ex)
               {
                   log.WriteLog(ex.Message, LOG0, BACKUP_LOG, "S");
               }

               // Runs before the parallel step, so the temp database exists before any exclusion
               // or incremental lookup starts.
               gen_DBTemp();

               // Parallel.Invoke runs the three actions at the same time and returns only after
               // all have finished, so the exclusion lists and Incremental_FirstTime are settled
               // for the code below. Because the actions run concurrently, none may rely on
               // another's result. An exception in any of them surfaces as an AggregateException
               // in the outer catch.
               System.Threading.Tasks.Parallel.Invoke(() => {
                                                          get_Other_Exclusions();
                                                      }
               , () => {

                     if (!RKey.OVERRIDE_INCLUDE)
                     {
                         get_ExcludedFiles();
                     }

                 }
               , () => {
                     // get_FastPickDate runs only after check_Incremental_FirstTime, only when
                     // this is not the first incremental run, and only for Intellisense selection
                     // or, for other selections, when FastScan is on.
                     if (BackupSet_Info.BackupType != 3)
                     {
                         check_Incremental_FirstTime();
                         if (Sch_Prop.FileSelection == (int)BPCentral_FileSelection.Intellisense)
                         {
                             if (!BackupSet_Info.Incremental_FirstTime)
                             {
                                 get_FastPickDate();
                             }
                         }
                       else
                          {
                                if ( BackupSetUp_INI_Info.FastScan)
                                {
                                    if (!BackupSet_Info.Incremental_FirstTime)
                                    {
                                        get_FastPickDate();
                                    }
                                }                                
                          }
                     }

                 }
                 );

               // Failures while extending the exclusions are swallowed, and the scan continues
               // with whatever was added so far.
               try
               {
                   if (!(string.IsNullOrEmpty(DBConn.DB_Path)))
                   {
                       // Looks for the first wildcard virtual entry containing "Windows". If one
                       // exists, the Windows folder on the system drive is excluded; with WINDIR
                       // on drive D the entry is D:\Windows. The break adds it only once.
                       for (int k = 0; k <= lstWILDCARD_VIRTUAL.Count - 1; k++)
                       {
                           try
                           {
                               if ((lstWILDCARD_VIRTUAL[k].Contains("Windows")))
                               {
                                   string sDrive = System.IO.Path.GetPathRoot(System.Environment.GetEnvironmentVariable("WINDIR"));
                                   lstExcludedFolders.Add(sDrive.Substring(0, 1) + ":\\Windows");
                                   break;
                               }
                           }
                           catch
                           {}
                       }
                       // The database folder is added to the exclusions whenever DB_Path is set.
                       lstExcludedFolders.Add(DBConn.DB_Path);
                   }

                   if ((!string.IsNullOrEmpty(Preferences.TempPath)))
                   {
                       // A trailing backslash is trimmed, so C:\Temp\ is stored as C:\Temp.
                       if (Preferences.TempPath.EndsWith("\\"))
                       {
                           lstExcludedFolders.Add(Preferences.TempPath.TrimEnd('\\'));
                       }
                       else
                       {
                           lstExcludedFolders.Add(Preferences.TempPath);
                       }
                   }

                   if (!string.IsNullOrEmpty(BITBACKUP_TEMPPATH))
                   {
                       lstExcludedFolders.Add(BITBACKUP_TEMPPATH);
                   }
               }
               catch
               {}

               try
               {
                   get_InclList_ForLogs();
                   get_ExclList_ForLogs();
                   get_otherList_ForLogs();
                   get_Included_Plugins();

                   log.WriteLog ( "BackupSet_Info.BMR - " + BackupSet_Info.BMR.ToString(),LOG0, DEBUG_LOG, "S");
                       // For a BMR set no file scan runs: Scan_Final_Update is called and the prep
                       // results are filled from the counters as they stand, with no unprepared
                       // files, before IsPrepCompleted is set. Other sets go on to
                       // get_IncludedFiles.
                       if (BackupSet_Info.BMR)
                       {
                         Scan_Final_Update();
                         log.WriteLog("Scan completed, so set IsPrepCompleted to true here.", LOG0, SESSION_LOG, "S");
                         // objPrepSet is created on demand so the counts can be stored even when
                         // no engine exists yet.
                         if (objPrepSet == null)
                         {
                             objPrepSet = new ScanLibrary.ScanEngine();
                         }
                         objPrepSet.FilesPrepared =Counter.Files_Inserted;
                         objPrepSet.BA_BytesPrepared = Convert.ToInt64(Counter.Bytes_Inserted);
                         objPrepSet.FilesNotPrepared = 0;

                         IsPrepCompleted = true;
                       }
                       else
                       {
                           get_IncludedFiles();
                       }
               }
               catch (Exception ex)
               {
                   log.WriteLog("Excp(Start_Scan(4)) - " + ex.Message, LOG3, SESSION_LOG, "S");
               }
           }
           catch (Exception ex)
           {
               log.WriteLog("Excp(Start_Scan) - " + ex.Message, LOG3, SESSION_LOG, "S");
           }
       }

       //For Display only
       void log_Included_List(DataTable dtIncl)
       {
           // Writes the included folders and files from dtIncl to the backup log and adds one to
           // intScanWarningCount for each path it cannot find. Rows of Type 2 are treated as
           // folders and rows of every other type as files.
           try
           {
               List<string> lstIncl_Folders = new List<string>();
               List<string> lstIncl_Files = new List<string>();

               // A row that fails to convert is skipped by the empty catch, so one bad row does
               // not stop the listing.
               for (int i = 0; i <= dtIncl.Rows.Count - 1; i++)
               {
                   try
                   {
           switch (Convert.ToInt16(dtIncl.Rows[i]["Type"]))
         {
         case 2:
        
                       // Folder rows with the .rbsql extension are left out here; .rbsql names are
                       // listed from dtPlugins in the file section.
                       if (Convert.ToString(dtIncl.Rows[i]["FileExt"]).ToLower() != ".rbsql")
                       {
                           lstIncl_Folders.Add(Convert.ToString(dtIncl.Rows[i]["FilePath"]) + "\\" + Convert.ToString(dtIncl.Rows[i]["FileName"]));
                       }

                   break;
         default:
         // File paths get their separator through AppendBS, while folder paths are joined with a
         // literal backslash.
         lstIncl_Files.Add(AppendBS(Convert.ToString(dtIncl.Rows[i]["FilePath"])) + Convert.ToString(dtIncl.Rows[i]["FileName"]));
         break;
         }

                   }
                   catch
                   { }

               }

               string SFilePath;
               if (lstIncl_Folders.Count > 0)
               {
                   log.WriteLog("SCAN: Include Folder(s): " + lstIncl_Folders.Count.ToString(), LOG0, BACKUP_LOG, "S");
                   SFilePath = "";
                   foreach (string s in lstIncl_Folders)
                   {
                       SFilePath = s;
                       // The DISKDRIVE\ prefix is removed for display. Entries starting with
                       // ADDED_PLUGINS\ have that prefix removed and are logged without an
                       // existence check.
                       if (SFilePath.StartsWith("DISKDRIVE"))
                       {
                           SFilePath = SFilePath.Replace("DISKDRIVE\\", "");
                       }
                       if (SFilePath.StartsWith("ADDED_PLUGINS"))
                       {
                           SFilePath = SFilePath.Replace("ADDED_PLUGINS\\", "");
                           log.WriteLog(SFilePath, LOG0, BACKUP_LOG, "S");
                       }
                       else
                       {
                           // Directory.Exists returns false for both missing and inaccessible
                           // folders, so either case is logged as a warning and raises
                           // intScanWarningCount.
                           if (Directory.Exists(SFilePath))
                           {
                               log.WriteLog(SFilePath, LOG0, BACKUP_LOG, "S");
                           }
                           else
                           {
                               log.WriteLog("WARN: Either this File/Folder cannot be accessed, or has been deleted. " + SFilePath.ToString(), LOG0, BACKUP_LOG, "S");
                               intScanWarningCount++;
                           }
                       }

                   }
                   log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
               }

               if (lstIncl_Files.Count > 0)
               {
                   // Names from .rbsql plugin rows are appended to the shared lstIncSQLPFiles, and
                   // the logged file count adds them to the plain files.
                   if (dtPlugins != null && dtPlugins.Rows.Count > 0)
                   {
                       for (int p = 0; p <= dtPlugins.Rows.Count - 1; p++)
                       {
                           try
                           {
                               if (Convert.ToString(dtPlugins.Rows[p]["FileExt"]) == ".rbsql")
                               {
                                   lstIncSQLPFiles.Add(Convert.ToString(dtPlugins.Rows[p]["Filename"]));
                               }
                           }
                           catch
                           { }
                       }
                   }
                   log.WriteLog("SCAN: Include File(s): " + (lstIncl_Files.Count + lstIncSQLPFiles.Count).ToString(), LOG0, BACKUP_LOG, "S");

                   foreach (string sSQLP in lstIncSQLPFiles)
                   {
                       log.WriteLog(sSQLP, LOG0, BACKUP_LOG, "S");
                   }

                   foreach (string sFile_P_Path in lstIncl_Files)
                   {
                       if (File.Exists(sFile_P_Path))
                       {
                           log.WriteLog(sFile_P_Path, LOG0, BACKUP_LOG, "S");
                       }
                       else
                       {
                           log.WriteLog("WARN: Either this File/Folder cannot be accessed, or has been deleted. " + sFile_P_Path.ToString(), LOG0, BACKUP_LOG, "S");
                           intScanWarningCount++;
                       }
                   }
                   log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
               }
               else if (dtPlugins != null && dtPlugins.Rows.Count > 0)
               {
                   // With no plain files, the count shown covers every plugin row, while only rows
                   // with the .rbsql extension are printed below it.
                   log.WriteLog("SCAN: Include File(s): " + dtPlugins.Rows.Count.ToString(), LOG0, BACKUP_LOG, "S");
                   for (int p = 0; p <= dtPlugins.Rows.Count - 1; p++)
                   {
                       try
                       {
                           if (Convert.ToString(dtPlugins.Rows[p]["FileExt"]) == ".rbsql")
                           {
                               log.WriteLog(Convert.ToString(dtPlugins.Rows[p]["Filename"]), LOG0, BACKUP_LOG, "S");
                           }
                       }
                       catch
                       { }
                   }
                   log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
               }
           }
           catch (Exception ex)
           {
               log.WriteLog("Excp(log_Included_List) - " + ex.Message, LOG3, SESSION_LOG, "S");
           }
       }

       /// <summary>
       /// Logs the exclusion settings: excluded folders and files, included and excluded file
       /// types, and the wildcard exclusions. Each section has its own try block, so a null list or
       /// string in one section does not stop the others.
       /// </summary>
       void log_Other_List()
       {
           try
           {
               log.WriteLog("Calling log_Other_List()...", LOG3, SESSION_LOG, "S");
               try
               {
                   if (lstExcludedFolders.Count > 0)
                   {
                       log.WriteLog("SCAN: Exclude Folder(s): " + lstExcludedFolders.Count.ToString(), LOG0, BACKUP_LOG, "S");
                       foreach (string sFile_E_Path in lstExcludedFolders)
                       {
                           // Only the DISKDRIVE\ prefix is stripped. Other entries, such as the
                           // Windows, database and temp folders added in Start_Scan, print as
                           // stored.
                           if (sFile_E_Path.StartsWith("DISKDRIVE\\"))
                           {
                               log.WriteLog(sFile_E_Path.Replace("DISKDRIVE\\", ""), LOG0, BACKUP_LOG, "S");
                           }
                           else
                           {
                               log.WriteLog(sFile_E_Path, LOG0, BACKUP_LOG, "S");
                           }
                       }
                       log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                   }
               }
               catch
               {}

               try
               {
                   if (lstExcludedFiles.Count > 0)
                   {
                       log.WriteLog("SCAN: Exclude File(s): " + lstExcludedFiles.Count.ToString(), LOG0, BACKUP_LOG, "S");
                       foreach (Excluded_Files Fes in lstExcludedFiles)
                       {
                           log.WriteLog(Fes.Filepath.ToString(), LOG0, BACKUP_LOG, "S");
                       }
                       log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                   }
               }
               catch
               {}

               try
               {
                   if (!string.IsNullOrEmpty(sFileInclusions))
                   {
                       log.WriteLog("SCAN: Included File-Types: " + sFileInclusions.ToString(), LOG0, BACKUP_LOG, "S");
                       log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                   }
                   // An Auto-select set with no file-type inclusions gets a note in the session
                   // log rather than the backup log.
                   if ((BackupSet_Info.AutoSelect) && lstFileInclusions.Count == 0)
                   {
                       log.WriteLog("SCAN: Included File-Types: No Auto-select inclusions specified.", LOG0, SESSION_LOG, "S");
                   }
               }
               catch (Exception ex)
               {}

               try
               {
                   if (!string.IsNullOrEmpty(sFileExclusions))
                   {
                       log.WriteLog("SCAN: Excludes File-Types: " + sFileExclusions.ToString(), LOG0, BACKUP_LOG, "S");
                       log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                   }
               }
               catch (Exception ex)
               {}

               try
               {
                   log.WriteLog("SQLPluginFileExists => " + IsSQLPluginFileExists ,LOG0, SESSION_LOG, "S");
                   // Wildcard exclusions are logged here only when IsSQLPluginFileExists is false.
                   if (!IsSQLPluginFileExists)
                   {
                       if (!string.IsNullOrEmpty(sWILDCARD_FOLDER))
                       {
                           // Colons in the folder and file wildcard strings, and asterisks in the
                           // virtual one, are shown as spaces. Replace returns a new string, so
                           // the stored values are unchanged.
                           log.WriteLog("SCAN: WildCard Folder(s) Excluded: " + sWILDCARD_FOLDER.Replace(":", " "), LOG0, BACKUP_LOG, "S");
                           log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                       }
                       if (!string.IsNullOrEmpty(sWILDCARD_FILE))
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
               }
               catch (Exception ex)
               {}
           }
           catch (Exception ex)
           {}
       }

       /// <summary>
       /// Writes the same sections as log_Other_List, except that the wildcard exclusions are
       /// logged whatever IsSQLPluginFileExists holds.
       /// </summary>
       void log_Other_List_Plugins()
       {
           try
           {
               log.WriteLog("Calling log_Other_List_Plugins()...", LOG3, SESSION_LOG, "S");
               try
               {
                   if (lstExcludedFolders.Count > 0)
                   {
                       log.WriteLog("SCAN: Exclude Folder(s): " + lstExcludedFolders.Count.ToString(), LOG0, BACKUP_LOG, "S");
                       foreach (string sFile_E_Path in lstExcludedFolders)
                       {
                           if (sFile_E_Path.StartsWith("DISKDRIVE\\"))
                           {
                               log.WriteLog(sFile_E_Path.Replace("DISKDRIVE\\", ""), LOG0, BACKUP_LOG, "S");
                           }
                           else
                           {
                               log.WriteLog(sFile_E_Path, LOG0, BACKUP_LOG, "S");
                           }
                       }
                       log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                   }
               }
               catch
               {}

               try
               {
                   if (lstExcludedFiles.Count > 0)
                   {
                       log.WriteLog("SCAN: Exclude File(s): " + lstExcludedFiles.Count.ToString(), LOG0, BACKUP_LOG, "S");
                       foreach (Excluded_Files Fes in lstExcludedFiles)
                       {
                           log.WriteLog(Fes.Filepath.ToString(), LOG0, BACKUP_LOG, "S");
                       }
                       log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                   }
               }
               catch
               {}

               try
               {
                   if (!string.IsNullOrEmpty(sFileInclusions))
                   {
                       log.WriteLog("SCAN: Included File-Types: " + sFileInclusions.ToString(), LOG0, BACKUP_LOG, "S");
                       log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                   }
                   if ((BackupSet_Info.AutoSelect) && lstFileInclusions.Count == 0)
                   {
                       log.WriteLog("SCAN: Included File-Types: No Auto-select inclusions specified.", LOG0, SESSION_LOG, "S");
                   }
               }
               catch (Exception ex)
               {}

               try
               {
                   if (!string.IsNullOrEmpty(sFileExclusions))
                   {
                       log.WriteLog("SCAN: Excludes File-Types: " + sFileExclusions.ToString(), LOG0, BACKUP_LOG, "S");
                       log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                   }
               }
               catch (Exception ex)
               {}

               try
               {
                   if (!string.IsNullOrEmpty(sWILDCARD_FOLDER))
                   {
                       log.WriteLog("SCAN: WildCard Folder(s) Excluded: " + sWILDCARD_FOLDER.Replace(":", " "), LOG0, BACKUP_LOG, "S");
                       log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
                   }
                   if (!string.IsNullOrEmpty(sWILDCARD_FILE))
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
               {}
           }
           catch (Exception ex)
           {}
       }

       void log_SQLPlugins_List()
       {
       }
   }
}
