/*
 * Runs the backup form's helpers for bare-metal, Active Directory and bit-level backups, and
 * records what they produce. check_BMR_BackupStatus polls an INI file written during a BMR backup
 * and stops on cancel, on a problem status or on success. Update_ProgressBar_Scan and
 * calc_BMR_DriveSize turn progress and size strings into numbers. Process_ActiveDirectory_Files
 * has ADBackup write the directory data, zips it with Xceed and hands the archive to
 * Append_Catalog_File_by_File, which inserts one catalog row through OleDb or SqlClient according
 * to DBConn.DB_Type. The methods share form state such as BMR_Prop, BackupSet_Info, Counter and
 * strTableName, so each catalog insert both reads and advances Counter.Files_Inserted.
 * Process_Data_BB sends every included file not listed as excluded through
 * process_BitBackup_File_Delimon.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Linq;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        #region BMR

        /// <summary>
        /// Polls the [BMR] section of the INI at BMR_Prop.BMR_INIPath and copies Progress and
        /// Status into BMR_Prop on each pass. It returns when the user cancels, when a status
        /// outside the known in-progress and success texts appears, or when the success text is
        /// read. Callers see the outcome through BMR_Prop, the audit log and
        /// Counter.Scan_ExcpCount. Any exception is logged and ends the poll.
        /// </summary>
        private void check_BMR_BackupStatus()
        {
            try
            {
                log.WriteLog("Calling(check_BMR_BackupStatus)...", LOG3, SESSION_LOG, "S");

                // The loop ends once Status equals the success text, even when Progress is not
                // "100.00%". For Status "Backup operation finished successfully!" with Progress
                // "99.50%", the branches fall to the continue log, and the while test then exits.
                do
                {
                    // - To check the status of the BMR process
                    INIFile ini = new INIFile(BMR_Prop.BMR_INIPath);

                    // The INIFile object is built before this check, so it may point at a file
                    // that does not exist yet; reads happen only once the file is present.
                    if (File.Exists(BMR_Prop.BMR_INIPath))
                    {
                        // - If sBackupProgressStatus is 'Cancel'
                        if (sBackupProgressStatus.ToUpper() == "CANCEL")
                        {
                            // Cancel is tested before the one-second wait and before any read, so
                            // a cancel set from the form ends the poll on the next pass without
                            // touching the INI again.
                            UpdateToolStripStatus("Cancelling backup...");
                            break;
                        }

                        // Paces the poll to about one INI read per second while the file exists.
                        Thread.Sleep(1000);

                        // - Retrieve the BMR INI
                        BMR_Prop.BMR_INIProgress = ini.IniReadValue("BMR", "Progress");
                        BMR_Prop.BMR_INIStatus = ini.IniReadValue("BMR", "Status");

                        log.WriteLog("Progress(ini) - " + BMR_Prop.BMR_INIProgress, LOG0, DEBUG_LOG, "S");
                        log.WriteLog("Status(ini) - " + BMR_Prop.BMR_INIStatus, LOG0, DEBUG_LOG, "S");

                        log.WriteLog("check_BMR_BackupStatus => BMR_Prop.BMR_INIProgress : " + BMR_Prop.BMR_INIProgress, LOG0, DEBUG_LOG, "S");
                        log.WriteLog("check_BMR_BackupStatus => BMR_Prop.BMR_INIStatus : " + BMR_Prop.BMR_INIStatus, LOG0, DEBUG_LOG, "S");

                        // - For any BMR backup status (eg. warning/Error/Failed), send alert message
                        if (BMR_Prop.BMR_INIStatus != "Preparing backup container.." && BMR_Prop.BMR_INIStatus != "Backing up.." && BMR_Prop.BMR_INIStatus != "Backup operation finished successfully!" && BMR_Prop.BMR_INIStatus != "" && BMR_Prop.BMR_INIStatus != null)
                        {
                            // - To process error message and break from while loop
                            log.WriteLog("WARN - " + BMR_Prop.BMR_INIStatus + " for volume: " + BMR_Prop.BMR_SourceVolume.ToString(), LOG0, BACKUP_LOG, "S");

                            // - Update communication status for VSS volume backup
                            Append_BackupAuditLog(BMR_Prop.BMR_SourceVolume.ToString(), BMR_Prop.BMR_INIStatus.ToString(), 955, 0);

                            // - Update backup status as warning
                            Counter.Scan_ExcpCount++;

                            // Any non-empty status other than the two in-progress texts and the
                            // success text lands here. An unfamiliar message, such as a warning,
                            // is logged, audited against the source volume and counted in
                            // Scan_ExcpCount before the poll stops.
                            break;
                        }
                        else if (BMR_Prop.BMR_INIStatus.ToLower().Contains("error") || BMR_Prop.BMR_INIStatus.ToLower().Contains("failed"))
                        {
                            // - To process error message and break from while loop
                            log.WriteLog("WARN - " + BMR_Prop.BMR_INIStatus + " for volume: " + BMR_Prop.BMR_SourceVolume.ToString(), LOG0, BACKUP_LOG, "S");

                            // - Update communication status for VSS volume backup
                            Append_BackupAuditLog(BMR_Prop.BMR_SourceVolume.ToString(), BMR_Prop.BMR_INIStatus.ToString(), 955, 0);

                            Counter.Scan_ExcpCount++;

                            break;
                        }
                        else if (BMR_Prop.BMR_INIStatus == "Backup operation finished successfully!" && BMR_Prop.BMR_INIProgress == "100.00%")
                        {
                            log.WriteLog("BMR Completed Successfully - " + BMR_Prop.BMR_INIProgress, LOG0, DEBUG_LOG, "S");
                            // Only logs; the while condition would end the loop on this status
                            // anyway.
                            break;
                        }
                        else
                            log.WriteLog("check_BMR_BackupStatus => Continue...", LOG0, DEBUG_LOG, "S");
                    }
                    else
                    {
                        // While the file is missing, the pass skips the cancel check and the
                        // one-second wait, and Status keeps its previous value, so the loop
                        // repeats until the file appears.
                        log.WriteLog("File not exists - " + BMR_Prop.BMR_INIPath, LOG0, BACKUP_LOG, "");
                    }
                }
                while (BMR_Prop.BMR_INIStatus != "Backup operation finished successfully!");
            }
            catch (Exception ex)
            {
                // - To Log exception message to file and update status in database
                log.WriteLog("Excp(check_BMR_BackupStatus) - " + ex.Message, LOG0, BACKUP_LOG, "S");
            }
        }

        #endregion

        #region Status_Updation

        // - To update scanning percentage
        private void Update_ProgressBar_Scan(string sPercent)
        {
            try
            {
                int percent_value = 0;

                log.WriteLog("Update_ProgressBar_Scan() - " + sPercent, LOG0, DEBUG_LOG, "S");

                // Takes the integer part before the last '.', so "45.67" or "45.67%" gives 45. A
                // value with no '.' makes Substring get a length of -1 and throw, and the empty
                // catch leaves the bar and label unchanged. A non-numeric part makes TryParse
                // fail, with the same result.
                if (!String.IsNullOrEmpty(sPercent) && Int32.TryParse(sPercent.Substring(0, sPercent.LastIndexOf('.')), out percent_value))
                {
                    this.pgBarScanning.Minimum = 0;
                    // Maximum follows the parsed value, so it is at least 100 whenever the value
                    // below is clamped to 100, and that assignment stays within range.
                    this.pgBarScanning.Maximum = percent_value;

                if (percent_value >= 100)
                    this.pgBarScanning.Value = 100;
                else
                    this.pgBarScanning.Value = percent_value;

                    // The label shows the whole-number percent, e.g. "45%" for input "45.67".
                    lblFileSelectedPerct.Text = percent_value.ToString() + "%";
                }
            }
            catch
            {
            }
        }

        #endregion

        #region BMR

        // - To calculate disk size for BMR display
        private long calc_BMR_DriveSize(string sDiskSpace)
        {
            // Stays 0 for null, empty or unparsable input, since TryParse also writes 0 when it
            // fails.
            long long_value = 0;

            try
            {
                // Only the first space-separated token is parsed, and it must be a whole number.
                // "500 GB" gives 500 × 1024³ = 536,870,912,000 bytes, "1.5 TB" fails to parse and
                // yields 0, and a unit other than TB, GB or MB, such as "KB", leaves the number
                // unscaled. The unit is matched anywhere in the whole string, with TB tested
                // first.
                log.WriteLog("Calling(calc_BMR_DriveSize) - " + sDiskSpace, LOG3, SESSION_LOG, "S");

                // - If sDiskSpace is not empty or null
                if (!String.IsNullOrEmpty(sDiskSpace))
                {
                    // - Split size component to cut off unnecessary non numeric data
                    string[] strArrSize = sDiskSpace.Split(' ');

                    // - To convert string to 64-bit value fast
                    if (Int64.TryParse(strArrSize[0], out long_value))
                    {
                        // - Convert to check on size type, return int
                        if (sDiskSpace.Contains("TB"))
                            long_value = long_value * 1024 * 1024 * 1024 * 1024;
                        else if (sDiskSpace.Contains("GB"))
                            long_value = long_value * 1024 * 1024 * 1024;
                        else if (sDiskSpace.Contains("MB"))
                            long_value = long_value * 1024 * 1024;
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(calc_BMR_DriveSize) - " + ex.Message, LOG0, DEBUG_LOG, "S");
            }

            // After an exception, the log entry is written and whatever value was reached so far
            // is returned.
            return long_value;
        }

        #endregion

        #region AD

        /// <summary>
        /// Backs up Active Directory into sFilepath. It clears any previous file there, has
        /// ADBackup produce the data for this machine, zips it and, if the zip succeeds, catalogs
        /// the archive as a full backup under the "Active Directory" plugin. Each stage logs a
        /// numbered step message, and errors are logged rather than thrown to the caller.
        /// </summary>
        private void Process_ActiveDirectory_Files(string sFilepath)
        {
            string strServerName = System.Environment.MachineName;

            try
            {
                log.WriteLog("AD - step 1", LOG0, SESSION_LOG, "");

                string sADFolder = AppendBS(BackupSet_Info.Temp_Folder) + @"RBackup\Active Directory";

                // - Delete ADSystemData.zip file of an earlier run; this run's file stays for its transfer.
                if (File.Exists(sFilepath))
                    File.Delete(sFilepath);

                // ADBackup receives the local machine name and the target path. A false result
                // skips zipping and cataloging and only logs step 5.
                if (ADBackup(strServerName, sFilepath))
                {
                    log.WriteLog("AD - step 2", LOG0, SESSION_LOG, "");

                    // BasePath and ZipFilename are both sFilepath, with every file and subfolder
                    // selected, so the archive is written at the same path that was given to
                    // ADBackup.
                    XceedZipLib.XceedZip zipObject = new XceedZipLib.XceedZip();
                    zipObject.ProcessSubfolders = true;
                    zipObject.BasePath = sFilepath;
                    zipObject.FilesToProcess = "*";
                    zipObject.ZipFilename = sFilepath;
                    zipObject.License("YOUR-LICENSE-KEY");

                    // Any result other than xerSuccess is turned into readable text by
                    // GetErrorDescription in the else branch.
                    XceedZipLib.xcdError ziped = zipObject.Zip();

                    if (ziped == XceedZipLib.xcdError.xerSuccess)
                    {
                        log.WriteLog("AD - step 3", LOG0, SESSION_LOG, "");

                        // - Set depend folder value
                        BackupSet_Info.PL_Dep_Folder = "Full";
                        // Both values are written to the shared BackupSet_Info and remain set
                        // after this method returns.
                        BackupSet_Info.PL_Bkup_Type = "Full";

                        // - To update catalog storage information to DB
                        DateTime dtModified = File.GetLastWriteTime(sFilepath);
                        // Size, extension and modified time are read after the zip finishes, so
                        // the catalog row describes the archive as written.
                        long lFileSize = new FileInfo(sFilepath).Length;
                        string sFileExt = new FileInfo(sFilepath).Extension;

                        // Called without sDependentFolder or sDependentSN, so both default to
                        // empty strings in the row.
                        Append_Catalog_File_by_File(sFilepath, sFileExt, lFileSize, dtModified, "Active Directory");
                    }
                    else
                    {
                        log.WriteLog("AD - step 4", LOG0, SESSION_LOG, "");

                        log.WriteLog("Error in creating zip files - Active Directory Backup. " +
                            zipObject.GetErrorDescription(XceedZipLib.xcdValueType.xvtError, Convert.ToInt32(ziped)).ToString(), LOG0, SESSION_LOG, "");
                    }
                }
                else
                {
                    log.WriteLog("AD - step 5", LOG0, SESSION_LOG, "");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(Process_ActiveDirectory_Files) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        // - To backup Active Directory
        private void Process_ActiveDirectory_Files_Old(string sFilepath)
        {
            // Follows the same steps as Process_ActiveDirectory_Files and writes the same step and
            // error log texts, so the log alone does not show which of the two ran.
            string strServerName = System.Environment.MachineName;

            try
            {
                log.WriteLog("AD - step 1", LOG0, SESSION_LOG, "");

                string sADFolder = AppendBS(BackupSet_Info.Temp_Folder) + @"RBackup\Active Directory";

                // - Delete ADSystemData.zip file of an earlier run; this run's file stays for its transfer.
                if (File.Exists(sFilepath))
                    File.Delete(sFilepath);

                // - '1' for success, '0' for failed
                if (ADBackup(strServerName, sFilepath))
                {
                    log.WriteLog("AD - step 2", LOG0, SESSION_LOG, "");

                    XceedZipLib.XceedZip zipObject = new XceedZipLib.XceedZip();
                    zipObject.ProcessSubfolders = true;
                    zipObject.BasePath = sFilepath;
                    zipObject.FilesToProcess = "*";
                    zipObject.ZipFilename = sFilepath;
                    zipObject.License("YOUR-LICENSE-KEY");

                    XceedZipLib.xcdError ziped = zipObject.Zip();

                    if (ziped == XceedZipLib.xcdError.xerSuccess)
                    {
                        log.WriteLog("AD - step 3", LOG0, SESSION_LOG, "");

                        // - Set depend folder value
                        BackupSet_Info.PL_Dep_Folder = "Full";
                        BackupSet_Info.PL_Bkup_Type = "Full";

                        // - To update catalog storage information to DB
                        DateTime dtModified = File.GetLastWriteTime(sFilepath);
                        long lFileSize = new FileInfo(sFilepath).Length;
                        string sFileExt = new FileInfo(sFilepath).Extension;

                        Append_Catalog_File_by_File(sFilepath, sFileExt, lFileSize, dtModified, "Active Directory");
                    }
                    else
                    {
                        log.WriteLog("AD - step 4", LOG0, SESSION_LOG, "");

                        log.WriteLog("Error in creating zip files - Active Directory Backup. " +
                            zipObject.GetErrorDescription(XceedZipLib.xcdValueType.xvtError, Convert.ToInt32(ziped)).ToString(), LOG0, SESSION_LOG, "");
                    }
                }
                else
                {
                    log.WriteLog("AD - step 5", LOG0, SESSION_LOG, "");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(Process_ActiveDirectory_Files) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        #endregion

        #region VM

        private bool Process_VMBackup_Files(string sFile)
        {
            bool bResult = false;

            try
            {
                if (BackupSet_Info.BackupSetName.ToLower() == "vmware")
                {
                }
            }
            catch (Exception)
            {
            }

            return bResult;
        }

        #endregion

        #region Catalog_Information

        // - File by file insertion (new version)
        private void Append_Catalog_File_by_File(string sFilepath, string sExt, long lFileSize, DateTime dtModified, string sPluginType = "", string sDependentFolder = "", string sDependentSN = "")
        {
            try
            {
                log.WriteLog("Append_Catalog_File_by_File FileName : " + sFilepath.ToString(), LOG3, SESSION_LOG, "S");

                string strStoreFileName = "";
                
                //This to used temp catalog table to records the files.
                if (bCatalogTemp)
                {
                    // The assignment changes the shared strTableName field, and the new value
                    // stays there after this call. When bCatalogTemp is false, rows go to whatever
                    // table strTableName already names.
                    strTableName = "[Catalog_Temp]";
                }

                // - Inserting into table
                string strInsertTemp = @"INSERT INTO " + strTableName + "(" +
                "DateStamp, SetNameID, Extension, [File], Attributes, [Filename], StoreName, OrigSize, EncryptMethod, " +
                "BackupLocation, ModifiedDate, Plugin, DependentFolder, DependentSN, ProcessStage" +
                ")  VALUES (" +
                "@DateStamp, @SetNameID, @Extension, @File, @Attributes, @Filename, @StoreName, @OrigSize, @EncryptMethod, " +
                " @BackupLocation, @ModifiedDate, @Plugin, @DependentFolder, @DependentSN, @ProcessStage)";

                // Access2K3DB selects the OleDb path, and every other DB_Type goes to SqlClient.
                // Both paths bind the same fifteen parameters to the one INSERT text.
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                {
                    #region MYSQL
                    using (System.Data.OleDb.OleDbConnection connection = new System.Data.OleDb.OleDbConnection(DBConn.ConnectionString))
                    {
                        connection.Open();

                        try
                        {
                            using (System.Data.OleDb.OleDbCommand dbCmd = new System.Data.OleDb.OleDbCommand(strInsertTemp, connection))
                            {
                                try
                                {
                                    // OleDb binds parameters by position rather than by name, so
                                    // these AddWithValue calls must stay in the same order as the
                                    // columns in the INSERT text. The date stamp is sent as a
                                    // string here, while the SqlClient branch sends a DateTime.
                                    dbCmd.Parameters.AddWithValue("@DateStamp", DateTime.Now.ToString());
                                    dbCmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    dbCmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    dbCmd.Parameters.AddWithValue("@File", sFilepath.ToUpper());
                                    dbCmd.Parameters.AddWithValue("@Attributes", "89D58DD912730220");
                                    dbCmd.Parameters.AddWithValue("@Filename", sFilepath);

                                    // - To generate metadata information
                                    try
                                    {
                                        GenerateStoreName generateStore = new GenerateStoreName();
                                        // The store name is built from Counter.Files_Inserted
                                        // before it is incremented. That count advances only after
                                        // a successful insert, so after a failed insert the next
                                        // file is named with the same count.
                                        strStoreFileName = generateStore.StoreNameCreate(sFilepath, sExt.ToUpper(), Counter.Files_Inserted, BackupSet_Info.BackupType, 0, sPluginType);

                                        dbCmd.Parameters.AddWithValue("@StoreName", strStoreFileName);
                                        dbCmd.Parameters.AddWithValue("@OrigSize", lFileSize);
                                        dbCmd.Parameters.AddWithValue("@EncryptMethod", iEncryptionMethod);
                                        dbCmd.Parameters.AddWithValue("@BackupLocation", sBackupLocation);
                                        dbCmd.Parameters.AddWithValue("@ModifiedDate", dtModified.ToString());
                                        dbCmd.Parameters.AddWithValue("@Plugin", sPluginType);
                                        dbCmd.Parameters.AddWithValue("@DependentFolder", sDependentFolder);
                                        dbCmd.Parameters.AddWithValue("@DependentSN", sDependentSN);

                                        // # - Check-in file info in Catalog_Temp. '0' is default, '0' for checkin, '1' for processing (transfer), 2 for completed.
                                        dbCmd.Parameters.AddWithValue("@ProcessStage", "0");

                                        // If the insert throws, the catch below logs it and leaves
                                        // the file and byte counters unchanged, so they count only
                                        // rows actually written.
                                        dbCmd.ExecuteNonQuery();

                                        // Bytes_Inserted grows by the lFileSize passed in by the
                                        // caller, not by a size read here.
                                        Counter.Files_Inserted++;

                                        // - Counter for calculating total catalog transferred size
                                        Counter.Bytes_Inserted = Counter.Bytes_Inserted + lFileSize;

                                        log.WriteLog("Inserting File(" + Counter.Files_Inserted.ToString() + ") - " + sFilepath, LOG0, SESSION_LOG, "");
                                    }
                                    catch (Exception ex)
                                    {
                                        log.WriteLog("Error(Append_Catalog_File_by_File) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                    }

                                    dbCmd.Dispose();
                                }
                                catch (Exception ex)
                                {
                                    log.WriteLog("Error(Append_Catalog_File_by_File) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                }
                            }
                        }
                        catch (Exception)
                        {
                        }
                        finally
                        {
                            // - Close connection
                            connection.Close();
                            connection.Dispose();
                        }
                    }
                    #endregion
                }
                else
                {
                    #region MSSQL
                    using (System.Data.SqlClient.SqlConnection connection = new System.Data.SqlClient.SqlConnection(DBConn.ConnectionString))
                    {
                        // Open sits outside the inner try, so a connection failure reaches the
                        // outer catch and is logged there with no row written.
                        connection.Open();

                        try
                        {
                            System.Data.SqlClient.SqlCommand dbCmd = new System.Data.SqlClient.SqlCommand(strInsertTemp, connection);
                            {
                                try
                                {
                                    // Same parameters in the same order as the OleDb branch.
                                    // SqlClient matches them by name, and the date stamp goes in
                                    // as a DateTime.
                                    dbCmd.Parameters.AddWithValue("@DateStamp", DateTime.Now);
                                    dbCmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    dbCmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    dbCmd.Parameters.AddWithValue("@File", sFilepath.ToUpper());
                                    dbCmd.Parameters.AddWithValue("@Attributes", "89D58DD912730220");
                                    dbCmd.Parameters.AddWithValue("@Filename", sFilepath);

                                    // - To generate metadata information
                                    try
                                    {
                                        GenerateStoreName generateStore = new GenerateStoreName();
                                        strStoreFileName = generateStore.StoreNameCreate(sFilepath, sExt.ToUpper(), Counter.Files_Inserted, BackupSet_Info.BackupType, 0, sPluginType);

                                        dbCmd.Parameters.AddWithValue("@StoreName", strStoreFileName);
                                        dbCmd.Parameters.AddWithValue("@OrigSize", lFileSize);
                                        dbCmd.Parameters.AddWithValue("@EncryptMethod", iEncryptionMethod);
                                        dbCmd.Parameters.AddWithValue("@BackupLocation", sBackupLocation);
                                        dbCmd.Parameters.AddWithValue("@ModifiedDate", dtModified.ToString());
                                        dbCmd.Parameters.AddWithValue("@Plugin", sPluginType);
                                        dbCmd.Parameters.AddWithValue("@DependentFolder", sDependentFolder);
                                        dbCmd.Parameters.AddWithValue("@DependentSN", sDependentSN);

                                        // # - Check-in file info in Catalog_Temp. '0' is default, '0' for checkin, '1' for processing (transfer), 2 for completed.
                                        dbCmd.Parameters.AddWithValue("@ProcessStage", "0");

                                        dbCmd.ExecuteNonQuery();

                                        Counter.Files_Inserted++;

                                        // - Counter for calculating total catalog transferred size
                                        Counter.Bytes_Inserted = Counter.Bytes_Inserted + lFileSize;

                                        log.WriteLog("Inserting File(" + Counter.Files_Inserted.ToString() + ") - " + sFilepath, LOG0, SESSION_LOG, "");
                                    }
                                    catch (Exception ex)
                                    {
                                        log.WriteLog("Error(Append_Catalog_File_by_File) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                    }

                                    dbCmd.Dispose();
                                }
                                catch (Exception ex)
                                {
                                    log.WriteLog("Error(Append_Catalog_File_by_File) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                }
                                finally
                                {
                                    if (dbCmd != null)
                                        dbCmd.Dispose();
                                }
                            }
                        }
                        catch (Exception)
                        {
                        }
                        finally
                        {
                            // - Close connection
                            connection.Close();
                            connection.Dispose();
                        }
                    }
                    #endregion
                }
            }
            catch (Exception ex)
            {
                // Any failure not handled by the inner catches ends here, including a failed
                // connection open, and the method never rethrows.
                log.WriteLog("Error(Append_Catalog_File_by_File) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        #endregion

        #region BitBackup V2

        /// <summary>
        /// Removes from lstIncludedFiles every entry whose Filepath equals a Filepath in
        /// lstExcludedFiles, using exact, case-sensitive string comparison. Each remaining path is
        /// passed, in list order, to process_BitBackup_File_Delimon with a null second argument.
        /// </summary>
        private void Process_Data_BB()
        {
            try
            {
                log.WriteLog("Calling Process_Data_BB()...", LOG3, SESSION_LOG, "S");

                // Each included entry is checked against the whole excluded list. For example,
                // included A, B, C with excluded B leaves A and C.
                List<Included_Files> lstIncDiff = lstIncludedFiles.Where(x => !(lstExcludedFiles.Any(y => x.Filepath == y.Filepath))).ToList();

                if (lstIncDiff.Count > 0)
                {
                    for (int i = 0; i < lstIncDiff.Count; i++)
                    {
                        string sFilename = lstIncDiff[i].Filepath.ToString();

                        process_BitBackup_File_Delimon(sFilename, null);
                    }

                    lstIncDiff.Clear();
                    // The included list is cleared only when at least one file remained after
                    // filtering, and lstExcludedFiles is left as it is.
                    lstIncludedFiles.Clear();
                }
            }
            catch (Exception ex)
            {
                // The loop sits inside this try, so an exception from one file stops the remaining
                // files and is logged once here.
                log.WriteLog("Excp(Process_Data_BB) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        #endregion
    }
}
