/*
 * Copies each file chosen for a bit-level backup into a staging folder, then records it in a
 * transaction catalog database and a patch table. Do_Full_Routine_BB_Delimon_O drives the flow. It
 * names the staged base file and calls FileCopyThread, which runs FileCopy on a background thread.
 * It then polls the shared ThreadStatus string until the copy reports "BBCompleted" or "VSS file".
 * If the staged file exists and the session quota allows, Append_Catalog_BitBkup inserts a Catalog
 * row and updates the shared counters, and set_Patch_Entry writes the matching Patch row. Other
 * helpers look up earlier patch rows, delete staged files and empty folders, and add a missing
 * LastBaseName column; most catch and log their own exceptions.
 */
using System;
using System.Linq;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Threading;
using System.IO;
using System.Security.Cryptography;
using Microsoft.Win32;
using rbsBMR;
using RBSysLibNet82;
using Delimon.Win32.IO;
using File = System.IO.File;
using FileInfo = System.IO.FileInfo;
using Directory = System.IO.Directory;
using System.Diagnostics.Eventing.Reader;


namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {

        #region Source Part 1.0 - Do_Full_Routine_BB_Delimon_O

        /// <summary>
        /// Makes a full (base) copy of one file and catalogs it. When objBitBkup.LPathID is
        /// nonzero, LPFileName is the path that is copied and cataloged, while f still supplies
        /// FileName, Extension and the size used for naming. iType is passed unchanged to
        /// set_Patch_Entry, where it picks the LastBaseName value. objBitBkup is a shared field, so
        /// its values from the previous file stay in place until they are overwritten here.
        /// </summary>
        private void Do_Full_Routine_BB_Delimon_O(Delimon.Win32.IO.FileInfo f, int iType)
        {
            GenerateStoreName genStoreName = new GenerateStoreName();

            try
            {
                log.WriteLog("Calling Do_Full_Routine_BB()...", LOG3, SESSION_LOG, "S");

                // Reset for every file because both wait loops below stop on this flag; a true
                // value left over from an earlier file would end them too soon.
                objBitBkup.VSSFile = false;

                // To update biibackup master file 
                if (objBitBkup.LPathID == 0)
                {
                    // The base name depends on the source path, the set's next extension and the
                    // file length, so the same file at a different size gets a different staged
                    // name.
                    objBitBkup.BasePatchName = genStoreName.GenBaseFileName(f.FullName, BackupSet_Info.Next_Extension, f.Length, false);
                }
                else
                {
                    objBitBkup.BasePatchName = genStoreName.GenBaseFileName(objBitBkup.LPFileName, BackupSet_Info.Next_Extension, f.Length, false);
                }

                // The staging root is created on demand. The Exists check right after it lets a
                // failed creation skip the copy rather than throw.
                if (!(Directory.Exists(BITBACKUP_TEMPPATH)))
                {
                    Directory.CreateDirectory(BITBACKUP_TEMPPATH);
                }

                log.WriteLog("DFR-B", LOG3, SESSION_LOG, "S");

                if (Directory.Exists(BITBACKUP_TEMPPATH))
                {
                    log.WriteLog("DFR-C", LOG3, SESSION_LOG, "S");
                    // A subfolder named after Next_Extension is created under the staging root
                    // before the copy, which writes to the staging root plus BasePatchName.
                    if (!(Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension)))
                    {
                        Directory.CreateDirectory(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension);
                    }

                    if (Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                    {
                        log.WriteLog("DFR-D", LOG3, SESSION_LOG, "S");
                        try
                        {
                            long fSize = 0;
                            // This size feeds only the status message. The long-path branch reads
                            // the length of LPFileName because that is the file actually copied.
                            if (objBitBkup.LPathID == 0)
                            {
                                fSize = f.Length;
                            }
                            else
                            {
                                fSize = new Delimon.Win32.IO.FileInfo(objBitBkup.LPFileName).Length;
                            }
                            log.WriteLog("fSize - " + fSize.ToString(), LOG3, SESSION_LOG, "S");

                            // If SizeSuffix throws, NewStatusMessage keeps its previous text, and
                            // that text is still shown and logged.
                            try
                            {
                                NewStatusMessage = "Copying (" + SizeSuffix(fSize) + "), Please wait";
                            }
                            catch { }

                            UpdateToolStripStatus(NewStatusMessage);

                            log.WriteLog("DFR - " + NewStatusMessage, LOG3, SESSION_LOG, "S");

                            try
                            {
                                if (objBitBkup.LPathID == 0)
                                {
                                    // FileCopyThread returns as soon as the thread starts. The
                                    // result reaches this method only through ThreadStatus, which
                                    // FileCopyThread sets to "BBRunning" first.
                                    FileCopyThread(f.FullName, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName);
                                }
                                else
                                {
                                    FileCopyThread(objBitBkup.LPFileName, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName);
                                }
                            }
                            catch { }

                            // Polls every second until the background copy reports "BBCompleted"
                            // or "VSS file". Any exception in the copy thread reports "VSS file",
                            // so this loop always gets an exit.
                            while (true)
                            {
                                // "VSS file" is checked before the sleep so the flag gets set. A
                                // copy that has already finished still costs one ShowStatus call
                                // and a one-second sleep: the first pass takes the else branch and
                                // only then reaches the "BBCompleted" test.
                                if (ThreadStatus == "VSS file")
                                {
                                    objBitBkup.VSSFile = true;
                                    break;
                                }
                                else
                                {
                                    ShowStatus();
                                    Thread.Sleep(1000);
                                }

                                if (ThreadStatus == "BBCompleted")
                                    break;
                                else
                                    continue;
                            }
                        }
                        catch (Exception ex)
                        {
                            log.WriteLog("DFR - " + ex.Message, LOG0, BACKUP_LOG, "S");
                        }

                        // Clears the copy message so a later status update does not show this
                        // file's size.
                        NewStatusMessage = "";
                    }
                    log.WriteLog("DFR-E", LOG3, SESSION_LOG, "S");
                }

                // FileName always holds f's path, even for long-path files. Append_Catalog_BitBkup
                // and set_Patch_Entry switch to LPFileName on their own when LPathID is set.
                objBitBkup.FileName = f.FullName.ToString();
                objBitBkup.FileExt = f.Extension.ToString();
                // The staged copy may not exist yet, so the size is read only when it is present;
                // otherwise it is 0 and the skip path below handles the file.
                objBitBkup.FileSize = File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName) ? new Delimon.Win32.IO.FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName).Length : 0;
                // Patch = 1 and FullPFolder = "Full" mark this row as a base copy rather than a
                // patch. The empty PatchName becomes a single space when it is inserted.
                objBitBkup.Patch = 1;
                objBitBkup.PatchName = "";
                objBitBkup.FullPFolder = "Full";
                objBitBkup.PatchResult = 0;
                objBitBkup.CatalogID = 0;

                objBitBkup.PatchCount = 0;
                objBitBkup.PatchStatus = 0;

                // Waits in one-second steps until the staged file appears; apart from its
                // appearance, only the VSS flag ends this wait.
                while (!(File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName)))
                {
                    if (objBitBkup.VSSFile)
                        break;

                    log.WriteLog("Copying base(wait)..." + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG3, SESSION_LOG, "S");
                    System.Threading.Thread.Sleep(1000);
                }

                // The size is read again after the wait, because the earlier read may have found
                // no file and stored 0.
                objBitBkup.FileSize = File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName) ? new Delimon.Win32.IO.FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName).Length : 0;
                if (objBitBkup.FileSize == 0)
                {
                    log.WriteLog("Base file size is zero - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG0, BACKUP_LOG, "S");
                }

                // Quota rules apply only once at least one file is in the catalog and a quota is
                // set. Until then every file is inserted. The quota is in megabytes: 10 becomes 10
                // × 1024 × 1024 = 10,485,760 bytes. With 9,000,000 bytes inserted and a
                // 2,000,000-byte file, the sum of 11,000,000 exceeds the limit and the file is
                // logged as skipped. Files_Skipped is not incremented in that case. If
                // Bytes_Inserted has already reached the limit, the file is left out without a log
                // line.
                if (File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName))
                {
                    if (Counter.Files_Inserted > 0 && Sch_Prop.SizeLimitSessionQuota > 0)
                    {
                        if (Counter.Bytes_Inserted < (Sch_Prop.SizeLimitSessionQuota * 1024 * 1024))
                        {
                            if ((objBitBkup.FileSize + Counter.Bytes_Inserted) <= (Sch_Prop.SizeLimitSessionQuota * 1024 * 1024))
                            {
                                log.WriteLog("Base size - " + objBitBkup.FileSize.ToString(), LOG3, SESSION_LOG, "S");

                                if (Append_Catalog_BitBkup(objBitBkup) > 0)
                                {
                                    set_Patch_Entry(objBitBkup, iType);
                                }
                            }
                            else
                            {
                                log.WriteLog("SKIPPED(Session Quota Limt Exceeded) : File - " + f.FullName + ", Size - " + SizeSuffix(objBitBkup.FileSize), LOG0, BACKUP_LOG, "S");
                            }
                        }

                        // This check compares a file count, not bytes, with
                        // SessionQuotaLimit_99Percent. Once bSessionQuotaLimitReached is set,
                        // Append_Catalog_BitBkup returns 0 for every later file.
                        if (Counter.Files_Inserted >= SessionQuotaLimit_99Percent)
                        {
                            log.WriteLog("Session Quota Limit reached 99 percent.", LOG0, BACKUP_LOG, "S");
                            bSessionQuotaLimitReached = true;
                        }
                    }
                    else
                    {
                        log.WriteLog("Base size - " + objBitBkup.FileSize.ToString(), LOG3, SESSION_LOG, "S");
                        if (Append_Catalog_BitBkup(objBitBkup) > 0)
                        {
                            set_Patch_Entry(objBitBkup, iType);
                        }
                    }
                }
                else
                {
                    // The staged copy never appeared. The file is counted as skipped, and the log
                    // says whether a locked (VSS) source caused it.
                    if (objBitBkup.VSSFile)
                    {
                        log.WriteLog("VSS file - " + objBitBkup.FileName, LOG0, BACKUP_LOG, "S");
                    }
                    else
                    {
                        log.WriteLog("Base file not exists - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG0, BACKUP_LOG, "S");
                    }
                    Counter.Files_Skipped++;
                }
            }
            catch (Exception ex)
            {
                // Any exception is logged only at LOG3 to the session log. The caller gets no
                // signal, and no counter changes here.
                log.WriteLog("Excp(Do_Full_Routine_BB) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            finally
            {
                // Setting the parameter to null affects only this method's local copy of the
                // reference.
                f = null;
            }
        }

        #endregion


        #region Source Part 2.0 - Append_Catalog_BitBkup

        /// <summary>
        /// Inserts one Catalog row for a staged base file and returns the number of rows written: 1
        /// on success, 0 on cancel, after the quota flag, or on any failure. A successful insert
        /// adds 1 to Files_Inserted and the file size to Bytes_Inserted. Every caught failure adds
        /// 1 to Files_Inserted_Excp instead. Both counters feed the database-rollover thresholds
        /// below.
        /// </summary>
        private int Append_Catalog_BitBkup(BitBackup obj_BB_Prop)
        {
            int n = 0;
            try
            {
                string sPath = "";

                // The cancel check ignores case. Returning 0 here also stops set_Patch_Entry for
                // this file, because the caller runs it only when the result is greater than 0.
                if (sBackupProgressStatus.ToUpper() == "CANCEL" || bSessionQuotaLimitReached == true)
                {
                    return n;
                }

                log.WriteLog("Calling Append_Catalog_BitBkup()...", LOG3, SESSION_LOG, "S");

                // gen_Trans_DB runs for the first file and again when the total of inserted plus
                // failed files is exactly 100, 600, 1600, 6600 or 11600. After that it runs at
                // each multiple of 11600 + iTrans_DB_Rec_Count; with a record count of 5000 that
                // is 16600, 33200, and so on. The totals are read before this file is counted, so
                // the call happens while the 101st file is processed.
                if (iTrans_DB_Count == 0)
                {
                    gen_Trans_DB();
                }
                else
                {
                    if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) == 100)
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
                    else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) % (11600 + iTrans_DB_Rec_Count) == 0)
                    {
                        gen_Trans_DB();
                    }
                }

                // The connection string is read after gen_Trans_DB has had its chance to run, so a
                // newly created transaction database receives this row.
                using (OleDbConnection cnn = new OleDbConnection(DBConn.ConnString_TransDB))
                {
                    // OleDbCommand binds parameters by position, not by name. The AddWithValue
                    // calls below must stay in the same order as the VALUES list, or values land
                    // in the wrong columns.
                    string insert_sql = "INSERT INTO [Catalog]" +
                                        "(DateStamp, SetNameID, Extension, Attributes, [File], [Filename], LPathID, StoreName, OrigSize, EncryptMethod, " +
                                        " BackupLocation, ModifiedDate, ProcessStage, SubFolder, Patch, PatchName, FullPFolder, StoreMethod, " +
                                        "DependentFolder, DependentSN, PatchResult) " +

                                        " VALUES (@DateStamp, @SetNameID, @Extension, @Attributes, @File, @Filename, @LPathID, @StoreName, @OrigSize, @EncryptMethod, " +
                                        " @BackupLocation, @ModifiedDate, @ProcessStage, @SubFolder, @Patch, @PatchName, @FullPFolder, @StoreMethod, " +
                                        "@DependentFolder, @DependentSN, @PatchResult)";

                    cnn.Open();

                    try
                    {
                        using (OleDbCommand cmd = new OleDbCommand(insert_sql, cnn))
                        {
                            try
                            {
                                // Each time Files_Inserted reaches a multiple of intScanSize, the
                                // subfolder moves on. With intScanSize 1000: at 0, intIncCount
                                // only goes from 0 to 1. At 1000 and every later multiple,
                                // IncrementFolder advances Next_SubFolder before this row records
                                // it.
                                if (Counter.Files_Inserted % intScanSize == 0)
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

                                // DateStamp and, below, ModifiedDate are stored as text in the
                                // current culture's default date format.
                                cmd.Parameters.AddWithValue("@DateStamp", DateTime.Now.ToString());
                                cmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                cmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                cmd.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());

                                // For long paths the catalog stores LPFileName. The File column
                                // holds an upper-cased copy and Filename the path as given.
                                if (obj_BB_Prop.LPathID > 0)
                                {
                                    sPath = obj_BB_Prop.LPFileName;
                                    cmd.Parameters.AddWithValue("@File", sPath.ToUpper());
                                    cmd.Parameters.AddWithValue("@Filename", sPath);
                                    cmd.Parameters.AddWithValue("@LPathID", obj_BB_Prop.LPathID);
                                }
                                else
                                {
                                    sPath = obj_BB_Prop.FileName.ToString();
                                    cmd.Parameters.AddWithValue("@File", sPath.ToUpper());
                                    cmd.Parameters.AddWithValue("@Filename", sPath);
                                    cmd.Parameters.AddWithValue("@LPathID", 0);
                                }

                                try
                                {
                                    GenerateStoreName gen = new GenerateStoreName();
                                    // The sequence number passed to StoreNameCreate is
                                    // Files_Inserted + 1, the 1-based position this row would take
                                    // among successful inserts.
                                    String StoreName = gen.StoreNameCreate(sPath, BackupSet_Info.Next_Extension.ToUpper(), Counter.Files_Inserted + 1, BackupSet_Info.BackupType, 0, "File");

                                    cmd.Parameters.AddWithValue("@StoreName", StoreName);
                                    cmd.Parameters.AddWithValue("@OrigSize", obj_BB_Prop.FileSize);
                                    cmd.Parameters.AddWithValue("@EncryptMethod", Sch_Prop.EncryptMethod);
                                    cmd.Parameters.AddWithValue("@BackupLocation", Sch_Prop.BackupLocation);

                                    #region ModifiedDate

                                    try
                                    {
                                        // A modified date later than dateMax is replaced with the
                                        // current time and also written back as the file's
                                        // last-write time. A failure of that write is ignored, and
                                        // the new date is still cataloged.
                                        if (obj_BB_Prop.ModifiedDate > dateMax)
                                        {
                                            obj_BB_Prop.ModifiedDate = DateTime.Now;

                                            try
                                            {
                                                File.SetLastWriteTime(sPath, obj_BB_Prop.ModifiedDate);
                                            }
                                            catch (Exception)
                                            {

                                            }
                                        }
                                    }
                                    catch (Exception)
                                    {
                                    }

                                    cmd.Parameters.AddWithValue("@ModifiedDate", obj_BB_Prop.ModifiedDate.ToString());

                                    #endregion

                                    #region ProcessStage & Others

                                    cmd.Parameters.AddWithValue("@ProcessStage", "0");
                                    // SubFolder is stored with a leading "/" before the
                                    // Next_SubFolder value, which may have been advanced above.
                                    cmd.Parameters.AddWithValue("@SubFolder", "/" + BackupSet_Info.Next_SubFolder);
                                    cmd.Parameters.AddWithValue("@Patch", obj_BB_Prop.Patch);

                                    if (obj_BB_Prop.PatchName == "")
                                    {
                                        obj_BB_Prop.PatchName = " "; //To avoid NULL entry
                                    }

                                    cmd.Parameters.AddWithValue("@PatchName", obj_BB_Prop.PatchName);
                                    cmd.Parameters.AddWithValue("@FullPFolder", obj_BB_Prop.FullPFolder);
                                    cmd.Parameters.AddWithValue("@StoreMethod", 1);
                                    cmd.Parameters.AddWithValue("@DependentFolder", "");
                                    cmd.Parameters.AddWithValue("@DependentSN", "");
                                    cmd.Parameters.AddWithValue("@PatchResult", obj_BB_Prop.PatchResult);

                                    // The counters change only when ExecuteNonQuery returns
                                    // without throwing. A failed insert skips them and goes to the
                                    // catch, where Files_Inserted_Excp rises instead.
                                    n = cmd.ExecuteNonQuery();

                                    Counter.Files_Inserted++;
                                    Counter.Bytes_Inserted = Counter.Bytes_Inserted + obj_BB_Prop.FileSize;

                                    log.WriteLog("FILE SELECTED: " + obj_BB_Prop.FileName + "  -  (Orig.Size: " + obj_BB_Prop.FileSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");

                                    #endregion

                                }
                                catch (Exception ex)
                                {
                                    // A failure here still moves the gen_Trans_DB thresholds
                                    // forward, because those use the sum of both counters.
                                    log.WriteLog("Excp(Append_Catalog_BitBkup) - " + obj_BB_Prop.FileName + " => " + ex.Message, LOG3, SESSION_LOG, "S");
                                    Counter.Files_Inserted_Excp++;
                                }

                                cmd.Dispose();
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Excp(Append_Catalog_BitBkup) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                Counter.Files_Inserted_Excp++;
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                    finally
                    {
                        // The finally closes the connection even when an exception was swallowed
                        // by the empty catch just above.
                        cnn.Close();
                        cnn.Dispose();
                    }
                }

            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Append_Catalog_BitBkup) - " + ex.Message, LOG3, SESSION_LOG, "S");
                Counter.Files_Inserted_Excp++;
            }
            finally
            {
                obj_BB_Prop = null;
            }
            return n;
        }

        #endregion


        #region Source Part 3.0 - get_LastPatchFile_For_Delete


        /// <summary>
        /// Finds the newest Catalog row with Patch = 2 for this file in the current set and deletes
        /// its staged patch file under BITBACKUP_TEMPPATH. The containing folder is removed too
        /// when no files remain in it. Paths longer than Counter.LongPathFile_CharLimit are matched
        /// through LongPaths256, which links a source folder and file to the destination name
        /// stored in Catalog. The query text goes into the shared sQuery field, and single quotes
        /// in the name are doubled so they stay inside the SQL string literal.
        /// </summary>
        private void get_LastPatchFile_For_Delete(string sFilename)
        {
            try
            {
                sQuery = "";

                log.WriteLog("Calling get_LastPatchFile_For_Delete()...", LOG3, SESSION_LOG, "S");

                if (sFilename.Length > Counter.LongPathFile_CharLimit)
                {
                    if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                    {
                        sQuery = "SELECT Top 1 PatchName FROM [Catalog] C " +
                                 " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND (L.DestFolder + '\\' + L.DestFile) = C.[FileName] " +
                                 " WHERE Patch = 2 AND C.SetNameID = " + BackupSet_Info.SetNameID +
                                 " AND ((L.SourceFolder + '\\' + L.SourceFile) = '" + sFilename.Replace("'", "''") + "') ORDER BY [ID] DESC ";
                    }
                    else
                    {
                        sQuery = "SELECT Top 1 PatchName FROM [Catalog] C " +
                                  " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND (L.DestFolder + '\\' + L.DestFile) = C.[FileName] " +
                                  " WHERE Patch = 2 AND C.SetNameID = " + BackupSet_Info.SetNameID +
                                  " AND ((L.SourceFolder + '\\' + L.SourceFile) = '" + sFilename.Replace("'", "''") + "') ORDER BY [ID] DESC ";
                    }
                }
                else
                {
                    // Short paths are matched directly on the Catalog FileName column. ORDER BY
                    // [ID] DESC with Top 1 picks the most recently added patch row.
                    sQuery = "SELECT Top 1 PatchName FROM [Catalog] " +
                             " WHERE Patch = 2 AND SetNameID = " + BackupSet_Info.SetNameID + " AND [FileName] = '" + sFilename.Replace("'", "''") + "' ORDER BY [ID] DESC ";
                }

                log.WriteLog("QUERY - " + sQuery, LOG3, SESSION_LOG, "S");

                DataTable dt = new DataTable();
                dt = TeldeLioDAL.get_Data(sQuery, "PatchName");

                if (dt != null && dt.Rows.Count > 0)
                {
                    string sPatchName = Convert.ToString(dt.Rows[0]["PatchName"]) ?? "";

                    // An empty PatchName would point at the staging root itself, so deletion
                    // happens only for a non-empty name.
                    if (sPatchName.Length > 0)
                    {
                        DelFileAndFolder(AppendBS(BITBACKUP_TEMPPATH) + sPatchName);
                    }
                }

                try
                {
                    dt.Dispose();
                }
                catch (Exception)
                {

                }

            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(get_LastPatchFile_For_Delete) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        #endregion


        /// <summary>
        /// Reports whether a file can be opened. OpenOrCreate creates an empty file if the path
        /// does not exist, and that case returns false. Any exception at all, not only a sharing
        /// violation, makes the result true.
        /// </summary>
        private bool FileInUse(string path)
        {
            try
            {
                using (var stream = new System.IO.FileStream(path, System.IO.FileMode.OpenOrCreate))
                {
                    stream.Close();
                }
                return false;
            }
            catch
            {
                return true;
            }
        }


        #region Source Part 3.0 - set_Patch_Entry


        /// <summary>
        /// Inserts one Patch row for a base file that was just cataloged. CatalogID is always 0
        /// here. iType selects LastBaseName: 0 gives "INS", 1 gives an empty string, and any other
        /// value copies Last_BasePatchName. Parameters are positional, as for the Catalog insert.
        /// The outcome is only logged; nothing is returned.
        /// </summary>
        private void set_Patch_Entry(BitBackup obj_BB_Prop, int iType)
        {

            try
            {
                log.WriteLog("Calling set_Patch_Entry()...", LOG3, SESSION_LOG, "S");

                try
                {
                    string strQuery = "INSERT INTO [PATCH](SetNameID, CatalogID, [FileName], BasePatchName, PatchCount, PatchStatus, LastBaseName) " +
                                      " VALUES(@SetNameID, @CatalogID, @FileName, @BasePatchName, @PatchCount, @PatchStatus, @LastBaseName);";

                    using (OleDbConnection cnn = new OleDbConnection(DBConn.ConnString_TransDB))
                    {
                        cnn.Open();

                        try
                        {
                            using (OleDbCommand cmd = new OleDbCommand(strQuery, cnn))
                            {
                                try
                                {
                                    cmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    cmd.Parameters.AddWithValue("@CatalogID", 0);
                                    // This mirrors the Catalog insert: long-path files are
                                    // recorded under LPFileName so both tables use the same name
                                    // for the file.
                                    if (obj_BB_Prop.LPathID == 0)
                                        cmd.Parameters.AddWithValue("@FileName", obj_BB_Prop.FileName);
                                    else
                                        cmd.Parameters.AddWithValue("@FileName", obj_BB_Prop.LPFileName);
                                    cmd.Parameters.AddWithValue("@BasePatchName", obj_BB_Prop.BasePatchName);
                                    cmd.Parameters.AddWithValue("@PatchCount", obj_BB_Prop.PatchCount);
                                    cmd.Parameters.AddWithValue("@PatchStatus", obj_BB_Prop.PatchStatus);

                                    if (iType == 0)
                                        cmd.Parameters.AddWithValue("@LastBaseName", "INS");
                                    else if(iType == 1)
                                        cmd.Parameters.AddWithValue("@LastBaseName", "");
                                    else
                                        cmd.Parameters.AddWithValue("@LastBaseName", obj_BB_Prop.Last_BasePatchName);

                                    // A row count of zero is logged but treated the same as
                                    // success; the caller is not told.
                                    if (cmd.ExecuteNonQuery() > 0)
                                    {
                                        log.WriteLog("Patch table updated.", LOG3, SESSION_LOG, "S");
                                    }
                                    else
                                    {
                                        log.WriteLog("Patch table not updated.", LOG3, SESSION_LOG, "S");
                                    }
                                }
                                catch (Exception ex)
                                {
                                    log.WriteLog("Excp(set_Patch_Entry) - " + ex.Message, LOG0, SESSION_LOG, "S");
                                }

                                cmd.Dispose();
                            }
                        }
                        catch (Exception)
                        {
                        }
                        finally
                        {
                            cnn.Close();
                            cnn.Dispose();
                        }
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(set_Patch_Entry) - " + ex.Message, LOG3, SESSION_LOG, "S");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(set_Patch_Entry) - " + ex.Message, LOG0, SESSION_LOG, "S");
            }
            finally
            {
                obj_BB_Prop = null;
            }
        }

        #endregion


        #region Source Part 4.0 - DelFileAndFolder


        /// <summary>
        /// Removes a staged file and then its folder if no files remain. GetFiles counts only files
        /// directly in the folder, so a folder holding only subfolders passes the check.
        /// DirectoryInfo.Delete() without the recursive flag then throws, and the empty catch
        /// leaves that folder in place. If GetFilePath returned "" after an error, constructing the
        /// DirectoryInfo throws and is caught the same way.
        /// </summary>
        private void DelFileAndFolder(string strFile)
        {
            try
            {
                log.WriteLog("Calling DelFileAndFolder() - " + strFile, LOG3, SESSION_LOG, "S");

                // Delete the file
                try
                {
                    FileInfo f = new FileInfo(strFile);
                    if (f.Exists == true)
                    {
                        f.Delete();
                    }
                }
                catch { }

                string sFilePath = GetFilePath(strFile);

                // Delete folder if it is empty
                try
                {
                    System.IO.DirectoryInfo d = new System.IO.DirectoryInfo(sFilePath);
                    if (d.GetFiles().Count() == 0)
                    {
                        d.Delete();
                    }
                }
                catch { }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(DelFileAndFolder) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        #endregion


        #region Source Part 5.0 - GetFilePath


        /// <summary>
        /// Returns the file's directory with AppendBS applied, or "" when the path cannot be
        /// parsed. The file does not have to exist.
        /// </summary>
        private string GetFilePath(string strIn)
        {
            try
            {
                log.WriteLog("Calling GetFilePath() - " + strIn, LOG3, SESSION_LOG, "S");

                FileInfo f = new FileInfo(strIn);
                return AppendBS(f.DirectoryName);
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(GetFilePath) - " + ex.Message, LOG3, SESSION_LOG, "S");
                return "";
            }
        }

        #endregion


        #region Source Part 6.0 - add_LastBaseName


        /// <summary>
        /// Makes sure the Patch table in the transaction database at sTrans_DB_Path has a
        /// LastBaseName column. It reads the table with SELECT Top 1 * through the Jet 4.0 OLE DB
        /// provider to get its columns. When CheckColumnExists returns null, it adds the column as
        /// Text(100). set_Patch_Entry writes LastBaseName, so that insert needs the column to be
        /// present. Failures are logged and not rethrown.
        /// </summary>
        private void add_LastBaseName()
        {
            DataTable dt = new DataTable();
            string sRetValue = "";
            string oleDBConn = "";

            try
            {
                oleDBConn = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + sTrans_DB_Path + "; Mode=16";
                sQuery = "SELECT Top 1 * FROM [Patch]";

                dt = TeldeLioDAL.get_Data_TempDB(sQuery, "Patch", oleDBConn);

                if (dt != null)
                {
                    sRetValue = TeldeLioDAL.CheckColumnExists(dt, "LastBaseName");

                    if (sRetValue == null)
                    {
                        try
                        {
                            TeldeLioDAL.AddFieldsWithDefault_TempDB("Patch", "LastBaseName", "Text(100)", oleDBConn);
                            log.WriteLog("Column LastBaseName added successfully to Patch table.", LOG3, SESSION_LOG, "S");
                        }
                        catch (Exception ex)
                        {
                            log.WriteLog("Excp(add_LastBaseName) - " + ex.Message, LOG3, SESSION_LOG, "S");
                        }
                    }
                }

                try
                {
                    dt.Dispose();
                }
                catch (Exception)
                {
                    
                }

            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(add_LastBaseName) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        #endregion


        #region Source Part 7.0 - BitBackup_Routine


        /// <summary>
        /// For BitBackup sets, decides whether a file continues its patch chain or needs a new
        /// base. A new base name comes from GenBaseFileName, and iCatalogID is reset to 0, when
        /// there is no Patch row with CatalogID &gt; 0 or the stored base is missing from
        /// Preferences.PatchRefPath. The same happens when no Catalog row with that ID and
        /// TrfResult = 0 exists. With Sch_Prop.PatchNumber 5, a PatchCount of 3 leads to
        /// GenTargetFileName for the next patch; a count of 5 deletes the old base and names a new
        /// one.
        /// </summary>
        private void BitBackup_Routine(string sFilename)
        {
            try
            {
                // System.IO.FileInfo.Length throws for a missing file, so a path that no longer
                // exists ends here in the catch with a log entry.
                long iFolderSize = new FileInfo(sFilename).Length;
                string sExt = new FileInfo(sFilename).Extension;

                if (BackupSet_Info.BackupType == (int)BPCentral_BackupType.BitBackup)
                {
                    GenerateStoreName gen = new GenerateStoreName();
                    DataTable dtResult = new DataTable();

                    string sBasePatchName = "";
                    int iPatchCount = 0;
                    long iCatalogID = 0;

                    // Only Patch rows with CatalogID > 0 count, so the rows set_Patch_Entry
                    // inserts with CatalogID 0 are not found by this lookup.
                    string sQuery = "SELECT CatalogID, BasePatchName, PatchCount FROM Patch WHERE CatalogID > 0 AND SetNameID = " + BackupSet_Info.SetNameID + " AND FileName = '" + sFilename.Replace("'", "''") + "'";

                    dtResult = TeldeLioDAL.get_Data(sQuery, "Patch");

                    if (dtResult != null)
                    {
                        if (dtResult.Rows.Count > 0)
                        {
                            sBasePatchName = Convert.ToString(dtResult.Rows[0]["BasePatchName"]) ?? "";
                            iPatchCount = Convert.ToInt32(dtResult.Rows[0]["PatchCount"] ?? "0");
                            iCatalogID = Convert.ToInt32(dtResult.Rows[0]["CatalogID"] ?? "0");

                            FileInfo bFile = new FileInfo(AppendBS(Preferences.PatchRefPath) + sBasePatchName);
                            FileInfo bFileWC = new FileInfo(AppendBS(Preferences.PatchRefPath) + sBasePatchName);

                            if (bFile.Exists)
                            {
                                if (bFile.Length == 0 && bFileWC.Length != 0)
                                {
                                    gen.DelFileAndFolder(AppendBS(Preferences.PatchRefPath) + sBasePatchName);
                                    sBasePatchName = gen.GenBaseFileName(sFilename, sExt, iFolderSize, false);
                                    iCatalogID = 0;
                                }
                                else
                                {
                                    DataTable dt = new DataTable();
                                    // Patching continues only if the base's Catalog row still
                                    // exists with TrfResult = 0.
                                    sQuery = "SELECT SubFolder FROM [Catalog] WHERE ID = " + iCatalogID + " AND TrfResult = 0;";

                                    dt = TeldeLioDAL.get_Data(sQuery, "FullPatch");

                                    if (dt != null)
                                    {
                                        if (dt.Rows.Count > 0)
                                        {
                                            // Below the configured patch limit, the next patch
                                            // target is named from the current PatchCount. At or
                                            // above it, the old base is deleted and a fresh base
                                            // name is generated.
                                            if (iPatchCount < Sch_Prop.PatchNumber)
                                            {
                                                string sSubFolder = Convert.ToString(dt.Rows[0]["SubFolder"]);
                                                gen.GenTargetFileName(sFilename, iPatchCount, sExt, iFolderSize);
                                            }
                                            else
                                            {
                                                if (bFile.Exists)
                                                {
                                                    gen.DelFileAndFolder(AppendBS(Preferences.PatchRefPath) + sBasePatchName);
                                                }

                                                sBasePatchName = gen.GenBaseFileName(sFilename, sExt, iFolderSize, false);
                                            }
                                        }
                                        else
                                        {
                                            // No usable Catalog row: the file starts a new base,
                                            // and the shared strFullPFolder field is set to
                                            // "Full".
                                            sBasePatchName = gen.GenBaseFileName(sFilename, sExt, iFolderSize, false);
                                            iCatalogID = 0;
                                            strFullPFolder = "Full";
                                        }
                                    }
                                    try
                                    {
                                        dt.Dispose();
                                    }
                                    catch (Exception)
                                    {

                                    }
                                }
                            }
                            else
                            {
                                sBasePatchName = gen.GenBaseFileName(sFilename, sExt, iFolderSize, false);
                                iCatalogID = 0;
                            }
                        }
                        else
                        {
                            sBasePatchName = gen.GenBaseFileName(sFilename, sExt, iFolderSize, false);
                            iCatalogID = 0;
                        }
                        try
                        {
                            dtResult.Dispose();
                        }
                        catch (Exception)
                        {

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(BitBackup_Routine) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        #endregion


        #region Source Part 8.0 - setPatchParameters


        private void setPatchParameters(int iType)
        {
            try
            {
                log.WriteLog("Calling setPatchParams()...", LOG3, SESSION_LOG, "S");
                return;
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(setPatchParams) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }


        #endregion


        #region Thread Methods

        /// <summary>
        /// The shared status that links the copy thread to the polling loop in
        /// Do_Full_Routine_BB_Delimon_O, backed by strThreadStatus. The values used here are
        /// "BBRunning", "BBCompleted" and "VSS file"; the loop waits for one of the last two.
        /// </summary>
        public string ThreadStatus
        {
            get
            {

                return strThreadStatus;

            }
            set
            {

                strThreadStatus = value;

            }
        }

        /// <summary>
        /// Sets "BBRunning" before the thread starts, so the polling loop cannot see a result left
        /// over from the previous file. The thread is kept in SR_TransferThread and marked as a
        /// background thread, so it does not keep the process alive. If starting it throws, only
        /// the English locked-file message changes the status to "VSS file".
        /// </summary>
        public void FileCopyThread(string sourceFile, string destFile)
        {
            try
            {
                ThreadStatus = "BBRunning";

                log.WriteLog("FileCopyThread - (S) - " + sourceFile +  " (D) - " + destFile, LOG3, SESSION_LOG, "S");

                SR_TransferThread = new Thread(() => FileCopy(sourceFile, destFile));
                SR_TransferThread.IsBackground = true;
                SR_TransferThread.Start();
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(FileCopyThread) - " + ex.Message, LOG3, SESSION_LOG, "S");

                if (!string.IsNullOrEmpty(ex.Message))
                {
                    if (ex.Message.Contains("The process cannot access the file because it is being used by another process"))
                    {
                        ThreadStatus = "VSS file";
                    }
                }
            }
        }

        /// <summary>
        /// Runs on the background thread and ends by setting ThreadStatus. An existing source is
        /// copied over any earlier staged file and reported as "BBCompleted". A missing source is
        /// reported as "VSS file" only when its path contains "\VssTemp\" (case-sensitive).
        /// Otherwise it is reported as "BBCompleted", even though nothing was copied.
        /// </summary>
        public void FileCopy(string sourceFile, string destFile)
        {
            try
            {
                if (Delimon.Win32.IO.File.Exists(sourceFile))
                {
                    Delimon.Win32.IO.File.Copy(@sourceFile, destFile, true); // True: overwrite an existing file
                    ThreadStatus = "BBCompleted";
                }
                else
                {
                    if (sourceFile.Contains(@"\VssTemp\"))
                        ThreadStatus = "VSS file";
                    else
                        ThreadStatus = "BBCompleted";

                    log.WriteLog("File not exists -  " + sourceFile, LOG0, BACKUP_LOG, "S");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(FileCopy) - " + ex.Message, LOG3, SESSION_LOG, "S");

                // The English locked-file message maps to "VSS file". Any other exception is
                // also reported as "VSS file" so the wait loop ends and the file is skipped.
                if (!string.IsNullOrEmpty(ex.Message))
                {
                    if (ex.Message.Contains("The process cannot access the file because it is being used by another process"))
                    {
                        ThreadStatus = "VSS file";
                    }
                }
                if (ThreadStatus == "BBRunning")
                {
                    ThreadStatus = "VSS file";
                }
            }
        }

        #endregion


        #region Properties

        /// <summary>
        /// Gets and sets the VssTempFolder field directly, with no checks.
        /// </summary>
        public string VssTempPath
        {
            get
            {
                return VssTempFolder;
            }
            set
            {
                VssTempFolder = value;
            }
        }
        #endregion

    }
}
