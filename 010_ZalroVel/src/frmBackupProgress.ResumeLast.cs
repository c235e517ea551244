/*
 * Restores the counters of an interrupted backup set so that a resumed run continues where it
 * stopped, and handles the database chores around it: marking audit rows, compacting an Access
 * file, shrinking SQL Server log files, and creating and registering a per-set temp Access
 * database. ResumeLast reloads schedule data, then get_Next_SubFolder_For_ResumeLast takes the
 * extension from the oldest transfer MDB of the set, points the temp-database connection at
 * DBTemp_<SetNameID>_<Ext>.mdb and calls ResumeLast_ScannedFileSize. That method sums file counts
 * and sizes by ProcessStage from every batch MDB and from the SQL Catalog table. It stores them in
 * the shared Counter, objPrepSet, objTransfer and BA_ fields and writes them to the session INI
 * file. BackupSet_Info.SetNameID and Next_Extension select the rows in most queries here, so they
 * must be set before these methods run.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;
using Microsoft.Win32;
using System.Data.OleDb;
using System.Reflection;
using System.IO;
using System.Text.RegularExpressions;

using RemoteExchClient;
using Shell32;


using Delimon.Win32.IO;
using GetDirectorySize;
using rbsBMR;
using ScanLibrary;
using VelreVel;

using VssLibrary;

using System.Linq;

using System.ServiceProcess;
using Microsoft.Experimental.IO;

using RBSysLibNet82;

namespace ZalroVel
{
    //  Main form definition
    public partial class frmBackupProgress : Form
    {
        /// <summary>
        /// Sets Status to 4 on the BackupAudit rows of the current set and extension, leaving any
        /// row whose Status is 6 as it is. A null Next_Extension is sent as an empty string, so it
        /// matches rows with an empty Extension instead of failing. A failed statement is logged by
        /// the inner catch, a failed connection by the outer one, and neither reaches the caller.
        /// </summary>
        private void Scan_Update_BackupAudit_SQL()
        {
            log.WriteLog("Calling Scan_Update_BackupAudit_SQL()...", LOG3, SESSION_LOG, "T");

            try
            {
                using (SqlConnection con = new SqlConnection(DBConn.ConnectionString))
                {
                    string sSQL = "";

                    sSQL = "UPDATE [BackupAudit] SET [Status] = 4 WHERE Extension = @Extension" +
                        " And [SetNameID] = @SetNameID And [Status]  <> 6";

                    // Open sits outside the try whose finally closes the connection; if it throws,
                    // the using block still disposes the connection and the outermost catch logs
                    // the error.
                    con.Open();
                    try
                    {
                        using (SqlCommand cmd = new SqlCommand(sSQL, con))
                        {
                            try
                            {
                                cmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension ?? "");
                                cmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                cmd.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Error in Scan_Update_BackupAudit_SQL(). Err. : " + ex.Message, LOG0, SESSION_LOG, "");
                            }
                            cmd.Dispose();
                        }
                    }
                    catch (Exception e)
                    {
                        log.WriteLog("Excp(Scan_Update_BackupAudit_SQL(command)). Ex. : " + e.Message, LOG0, SESSION_LOG, "");
                    }
                    
                    finally
                    {
                        con.Close();
                        con.Dispose();
                    }
                    
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error in Scan_Update_BackupAudit_SQL(). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
            }
        }

        #region Resume Last Section ***********************************************************************
        /// <summary>
        /// Any exception from the schedule load skips both the sub-folder lookup and the timer
        /// start below, and is only logged.
        /// </summary>
        private void ResumeLast()
        {
            log.WriteLog("Calling ResumeLast()...", LOG3, SESSION_LOG, "T");
            try
            {
                BackupSet_Info.Incremental_FirstTime = false;
                // Runs before the lookup because the lookup ends by writing Sch_Prop.Window and
                // Sch_Prop.BackupLocation into the session INI file.
                get_Schedule_Info();
                get_Next_SubFolder_For_ResumeLast();
                // The transfer timer is enabled here even if the sub-folder lookup fails.
                // get_Next_SubFolder_For_ResumeLast sets the same flags as well. This runs on the
                // resume thread, so the timer is started on the window's thread, where it ticks.
                bPrepTmr = true;
                BeginInvoke((MethodInvoker)(() => tmrTransfer.Enabled = true));
            }
            catch (Exception ex)
            {
                log.WriteLog("Error in ResumeLast(). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
            }
        }

        /// <summary>
        /// Works out which extension (sub-folder) the interrupted run was using and rebuilds the
        /// state tied to it. Transfer MDBs of the set are named &lt;SetNameID&gt;_&lt;Ext&gt;_...,
        /// so the oldest one by creation time gives the extension. Any failure in the lookup is
        /// swallowed by the empty catch, which leaves Next_Extension and the temp-database
        /// connection as they were. The scan is still marked completed and the transfer timer still
        /// started.
        /// </summary>
        private void get_Next_SubFolder_For_ResumeLast()
        {
            try
            {
                log.WriteLog("Calling get_Next_SubFolder_For_ResumeLast()...", LOG3, SESSION_LOG, "T");

                string sLastTransDB = "";
                string sLastExt = "";

                try
                {
                    var directory = new System.IO.DirectoryInfo(AppendBS(DBConn.DB_Path) + sTrans_DB_Folder);
                    // OrderBy on CreationTime puts the oldest file first. If no file of the set
                    // exists, First throws and control jumps to the empty catch below, skipping
                    // the whole extension setup.
                    var file = directory.GetFiles(BackupSet_Info.SetNameID + "_*.mdb")
                        .OrderBy(f => f.CreationTime)
                        .First();

                    if (file != null)
                    {
                        sLastTransDB = file.Name;
                    }

                    if (!string.IsNullOrEmpty(sLastTransDB))
                    {
                        var sItem = sLastTransDB;

                        // The second piece after splitting on underscores is the extension:
                        // "12_3_backup_1.mdb" gives 12, 3, backup, 1.mdb, so sLastExt becomes "3".
                        // A name with a single underscore such as "12_3.mdb" yields "3.mdb", file
                        // extension included.
                        var lstItems = Regex.Split(sItem, "_");

                        int iItems = 0;

                        foreach (var item in lstItems)
                        {
                            iItems++;
                            if (iItems == 2)
                            {
                                sLastExt = item;
                            }
                        }
                    }

                    if (!string.IsNullOrEmpty(sLastExt))
                    {
                        // Next_Extension and Next_SubFolder get the same piece; every count
                        // gathered in ResumeLast_ScannedFileSize is filtered by Next_Extension.
                        BackupSet_Info.Next_Extension = sLastExt;
                        BackupSet_Info.Next_SubFolder = sLastExt;
                        // Uses the same DBTemp_<SetNameID>_<Ext>.mdb name that gen_DBTemp creates,
                        // so the resume points at the temp database of the interrupted run instead
                        // of copying a fresh one. Mode=16 is ADO's share-deny-none value, so other
                        // connections can open the file at the same time.
                        sTempDBName = "DBTemp_" + BackupSet_Info.SetNameID.ToString() + "_" + BackupSet_Info.Next_Extension + ".mdb";
                        DBConn.ConnString_DBTemp = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(DBConn.DBTempPath) + sTempDBName + "; Mode=16";
                        // Called only when an extension was found, since every total it rebuilds
                        // is filtered by that extension.
                        ResumeLast_ScannedFileSize();
                    }
                }
                catch(Exception ex)
                {
                }
                
                // Reached in every case, including a failed lookup, because the empty catch above
                // lets control fall through.
                IsScanCompleted = true;
                log.WriteLog("tmrPrep_Tick-Check bPrepTmr =True - 1", LOG3, SESSION_LOG, "P");
                bPrepTmr = true;
                // BeginInvoke needs the form's window handle; if the handle does not exist yet,
                // the call throws and the catch below only logs it.
                BeginInvoke((MethodInvoker)(() => tmrTransfer.Enabled = true));
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(get_Next_SubFolder_For_ResumeLast) - " +ex.Message, LOG0, SESSION_LOG, "");
            }
        }

        /// <summary>
        /// Rebuilds the progress totals for the current set and extension from two sources: the
        /// batch Access databases of the transfer folder (tables Catalog and Catalog_Temp) and the
        /// SQL Catalog table, each split by ProcessStage. The sums replace what Counter,
        /// objPrepSet, objTransfer and the BA_ fields held, and are written to the session INI
        /// file. Most steps have their own try with an empty catch, so a failed source adds zero or
        /// leaves the earlier value in place.
        /// </summary>
        private void ResumeLast_ScannedFileSize()
        {
            log.WriteLog("Calling ResumeLast_ScannedFileSize()...", LOG3, SESSION_LOG, "T");
            try
            {
                // Created here because the totals below write to its properties.
                if (objTransfer == null)
                {
                    objTransfer = new VelreVel.TransferLibrary();
                }
                var directory = new System.IO.DirectoryInfo(AppendBS(DBConn.DB_Path) + sTrans_DB_Folder);
                // Batch databases are named <SetNameID>_<Ext>_backup_*.mdb. A wildcard with a
                // three-letter extension also matches names whose extension only starts with mdb,
                // so the EndsWith filter keeps just the real .mdb files.
                var batchDBNames = directory.GetFiles(BackupSet_Info.SetNameID.ToString() + "_" + BackupSet_Info.Next_Extension + "_backup_" + "*.mdb")
                .Where(file => file.Name.EndsWith(".mdb"))
                .Select(file => file.Name)
                .ToList();

                // The first six locals accumulate over all batch databases. The _Temp ones hold
                // the SQL Catalog totals read after the loop, except lnCPrepSize_Temp, which sums
                // PrepSize from the batch databases.
                long lngTraErrCount = 0;
                long lnTraErrOrigSize = 0;
                long lnPrepCount = 0;
                long lnPrepOrigSize = 0;
                long lnTransCount = 0;
                long lnTransOrigSize = 0;

                long lnTotalCount_Temp = 0;
                long lnTotalOrigSize_Temp = 0;

                long lnPrepCount_Temp = 0;
                long lnPrepOrigSize_Temp = 0;
                
                long lnTransCount_Temp = 0;
                long lnTransOrigSize_Temp = 0;
                long lnTransPrepSize_Temp = 0;

                long lnCPrepCount_Temp = 0;
                long lnCPrepOrigSize_Temp = 0;
                long lnCPrepSize_Temp = 0;

                foreach (var item in batchDBNames)
                {
                    // iTrans_DB_Count grows by one per batch database without being reset here, so
                    // it adds to the value the field already held. Active_TransDB_Name ends up
                    // naming the last file in the list.
                    iTrans_DB_Count++;

                    DBConn.Active_TransDB_Name = item;

                    DataTable dtResult = new DataTable();

                    string sConn = "";

                    sConn = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(AppendBS(DBConn.DB_Path) + sTrans_DB_Folder) + item.ToString() + "; Mode=16";

                    string sTableName = "[Catalog]";

                    // Only rows of the current set and extension are read; a null or empty result
                    // is skipped by the check below.
                    string sSQL = "Select [OrigSize], [ProcessStage] from [Catalog] Where SetNameID = " + BackupSet_Info.SetNameID.ToString()
                    + " and Extension = '" + BackupSet_Info.Next_Extension + "'";
                    
                    dtResult = getDataforBatch_OLDB(sSQL, sTableName, sConn);

                    if (dtResult != null && dtResult.Rows.Count > 0)
                    {
                        try
                        {
                            // In Catalog only ProcessStage 0 is counted. When no row has that
                            // stage, Count gives 0 but Sum gives DBNull, which Convert.ToInt64
                            // rejects. The empty catch then skips the sum, which would have been
                            // zero anyway.
                            lngTraErrCount += Convert.ToInt64(dtResult.Compute("Count(OrigSize)", "ProcessStage='0'"));
                            lnTraErrOrigSize += Convert.ToInt64(dtResult.Compute("Sum(OrigSize)", "ProcessStage='0'"));
                        }
                        catch (Exception ex1)
                        {
                        }
                    }

                    sSQL = "Select [OrigSize], [ProcessStage], [PrepSize] from [Catalog_Temp] Where SetNameID = " + BackupSet_Info.SetNameID.ToString()
                    + " and Extension = '" + BackupSet_Info.Next_Extension + "'";
                    sTableName = "[Catalog_Temp]";
                    dtResult = getDataforBatch_OLDB(sSQL, sTableName, sConn);

                    if (dtResult != null && dtResult.Rows.Count > 0)
                    {
                        try
                        {
                            // Catalog_Temp stage 0 rows add to the same totals as Catalog stage 0
                            // rows.
                            lngTraErrCount += Convert.ToInt64(dtResult.Compute("Count(OrigSize)", "ProcessStage='0'"));
                            lnTraErrOrigSize += Convert.ToInt64(dtResult.Compute("Sum(OrigSize)", "ProcessStage='0'"));
                        }
                        catch (Exception ex1)
                        {
                        }

                        try
                        {
                            // Stages 2 and 5 both feed the prepared totals, and their PrepSize
                            // sums go into lnCPrepSize_Temp. Example: two stage-2 rows of 100 and
                            // 300 bytes with PrepSize 40 and 90 add 2 to lnPrepCount, 400 to
                            // lnPrepOrigSize and 130 to lnCPrepSize_Temp. The count line runs
                            // first, so a Sum that throws never undoes a count already added.
                            lnPrepCount += Convert.ToInt64(dtResult.Compute("Count(OrigSize)", "ProcessStage='2'"));
                            lnPrepOrigSize += Convert.ToInt64(dtResult.Compute("Sum(OrigSize)", "ProcessStage='2'"));
                            lnCPrepSize_Temp += Convert.ToInt64(dtResult.Compute("Sum(PrepSize)", "ProcessStage='2'"));
                        }
                        catch (Exception ex1)
                        {
                        }
                        try
                        {
                            // Stage 4 rows count as transferred.
                            lnTransCount += Convert.ToInt64(dtResult.Compute("Count(OrigSize)", "ProcessStage='4'"));
                            lnTransOrigSize += Convert.ToInt64(dtResult.Compute("Sum(OrigSize)", "ProcessStage='4'"));
                        }
                        catch (Exception ex1)
                        {
                        }
                        try
                        {
                            lnPrepCount += Convert.ToInt64(dtResult.Compute("Count(OrigSize)", "ProcessStage='5'"));
                            lnPrepOrigSize += Convert.ToInt64(dtResult.Compute("Sum(OrigSize)", "ProcessStage='5'"));
                            lnCPrepSize_Temp += Convert.ToInt64(dtResult.Compute("Sum(PrepSize)", "ProcessStage='5'"));
                        }
                        catch (Exception ex1)
                        {
                        }
                    }
                    
                    try
                    {
                        // A null dtResult makes Dispose throw, and this catch absorbs that.
                        dtResult.Dispose();
                        dtResult = null;
                    }
                    catch (Exception ex1)
                    {
                    }   
                }

                try
                {
                    DataTable dtResult_New = new DataTable();
                    
                    // sQuery is a shared field and is overwritten here and below. Grouping by
                    // ProcessStage returns each stage at most once, so plain assignment is enough.
                    // Column 0 is the count, column 2 the OrigSize sum and column 3 the PrepSize
                    // sum, and stages other than 0, 2 and 4 are ignored.
                    sQuery = "Select COUNT(*), ProcessStage, SUM(OrigSize), SUM(PrepSize) from [Catalog] Where SetNameID = "
                    + BackupSet_Info.SetNameID + " And Extension = '" + BackupSet_Info.Next_Extension + "' Group By ProcessStage";
                    
                    dtResult_New = TeldeLioDAL.get_Data(sQuery, "Catalog");
                    if (dtResult_New != null && dtResult_New.Rows.Count > 0)
                    {
                        for (int i = 0; i < dtResult_New.Rows.Count; i++)
                        {
                            if (dtResult_New.Rows[i]["ProcessStage"].ToString() == "0")
                            {
                                // A DBNull sum becomes an empty string, which Convert.ToInt64
                                // rejects. The outer catch then skips the remaining rows and the
                                // two total lines below.
                                lnPrepCount_Temp = Convert.ToInt64(dtResult_New.Rows[i].ItemArray[0].ToString());
                                lnPrepOrigSize_Temp = Convert.ToInt64(dtResult_New.Rows[i].ItemArray[2].ToString());
                            }
                            else if (dtResult_New.Rows[i]["ProcessStage"].ToString() == "2")
                            {
                                lnCPrepCount_Temp = Convert.ToInt64(dtResult_New.Rows[i].ItemArray[0].ToString());
                                lnCPrepOrigSize_Temp = Convert.ToInt64(dtResult_New.Rows[i].ItemArray[2].ToString());
                            }
                            else if (dtResult_New.Rows[i]["ProcessStage"].ToString() == "4")
                            {
                                lnTransCount_Temp = Convert.ToInt64(dtResult_New.Rows[i].ItemArray[0].ToString());
                                lnTransOrigSize_Temp = Convert.ToInt64(dtResult_New.Rows[i].ItemArray[2].ToString());
                                lnTransPrepSize_Temp = Convert.ToInt64(dtResult_New.Rows[i].ItemArray[3].ToString());
                            }
                        }
                    }
                    // Example: stage 0 with 3 files and 300 bytes, stage 2 with 5 and 500, and
                    // stage 4 with 10 and 1000 give 18 files and 1800 bytes.
                    lnTotalCount_Temp = lnPrepCount_Temp + lnCPrepCount_Temp + lnTransCount_Temp;
                    lnTotalOrigSize_Temp = lnPrepOrigSize_Temp + lnCPrepOrigSize_Temp + lnTransOrigSize_Temp;

                    try
                    {
                        dtResult_New.Dispose();
                        dtResult_New = null;
                    }
                    catch (Exception ex1)
                    {
                    }
                }
                catch (Exception ex)
                {
                }

                int iHostRcdID = 0;
                try
                {
                    DataTable dtHostRcd = new DataTable();

                    // The first BackupAudit row of the set and extension supplies HostRcdID. No
                    // row, a null value, a non-numeric value or a failed query all leave it at 0.
                    sQuery = "Select [HostRcdID] from [BackupAudit] Where SetNameID = " + BackupSet_Info.SetNameID
                    + " And Extension = '" + BackupSet_Info.Next_Extension + "'";

                    dtHostRcd = TeldeLioDAL.get_Data(sQuery, "Catalog");
                    if (dtHostRcd != null && dtHostRcd.Rows.Count > 0)
                    {
                        if (string.IsNullOrEmpty(dtHostRcd.Rows[0].ItemArray[0].ToString()))
                        {
                            iHostRcdID = 0;
                        }
                        else
                        {
                            iHostRcdID = Convert.ToInt32(dtHostRcd.Rows[0].ItemArray[0].ToString());
                        }
                    }

                    try
                    {
                        dtHostRcd.Dispose();
                    }
                    catch (Exception ex1)
                    {
                    }
                }
                catch (Exception ex)
                {
                }

                // The same ID goes into three fields, and sLoginRcdID also becomes the RcdID key
                // of the session INI.
                sLoginRcdID = iHostRcdID.ToString();
                BA_HostRcdID = iHostRcdID;
                intRCDID = iHostRcdID;
                log.WriteLog("ResumeLast_ScannedFileSize() --> HostRcdID : " + sLoginRcdID, LOG3, SESSION_LOG, "");

                // Warnings and skipped bytes come only from SQL Catalog stage 0.
                BA_Warnings = lnPrepCount_Temp;
                BA_SkippedBytes = lnPrepOrigSize_Temp;

                // Folds the batch totals together. Example: stage 0 count 2, stages 2 and 5 count
                // 4, and stage 4 count 6 give lngTraErrCount 12, and lnPrepCount then becomes 10,
                // so the prepared figure includes the transferred files.
                lngTraErrCount = lngTraErrCount + lnPrepCount + lnTransCount;
                lnTraErrOrigSize = lnTraErrOrigSize + lnPrepOrigSize + lnTransOrigSize;

                lnPrepCount = lnPrepCount + lnTransCount;
                lnPrepOrigSize = lnPrepOrigSize + lnTransOrigSize;

                // Inserted files are all batch rows plus the SQL rows of stages 0, 2 and 4; with
                // 12 and 18 from the examples this is 30. Convert.ToInt32 throws above
                // int.MaxValue, which ends the method in the outer catch.
                Counter.Files_Inserted = Convert.ToInt32(lngTraErrCount) + Convert.ToInt32(lnTotalCount_Temp);
                Counter.Bytes_Inserted = lnTraErrOrigSize + lnTotalOrigSize_Temp;

                if (objPrepSet == null)
                {
                    objPrepSet = new ScanEngine();
                }

                // Prepared files add batch prepared-or-transferred, SQL stage 2 and SQL stage 4:
                // 10 + 5 + 10 = 25 with the example numbers. SQL stage 0 files go to
                // FilesNotPrepared instead.
                objPrepSet.FilesPrepared = lnPrepCount + lnCPrepCount_Temp + lnTransCount_Temp;
                objPrepSet.BA_BytesPrepared = lnPrepOrigSize + lnCPrepOrigSize_Temp + lnTransOrigSize_Temp;
                objPrepSet.BA_SkippedBytes = lnPrepOrigSize_Temp;
                objPrepSet.FilesNotPrepared = lnPrepCount_Temp;

                // Transferred counts join batch and SQL stage 4. The compressed size comes only
                // from SQL stage 4 PrepSize, since batch stage 4 PrepSize is never read.
                intTotalFilesTransferred = lnTransCount + lnTransCount_Temp;
                lngTraTotOrigSize = lnTransOrigSize + lnTransOrigSize_Temp;
                lngTraTotPrepSize = lnTransPrepSize_Temp;

                objTransfer.BytesPrepared = lngTraTotPrepSize;
                // Compressed prepared bytes are the batch PrepSize of stages 2 and 5 plus the SQL
                // stage 4 PrepSize.
                objPrepSet.BA_CBytesPrepared = lnCPrepSize_Temp + lngTraTotPrepSize;

                // When IsC2D is set, the prepared figures are replaced by the transferred ones.
                if (IsC2D == true)
                {
                    objPrepSet.FilesPrepared = intTotalFilesTransferred;
                    objPrepSet.BA_BytesPrepared = lngTraTotOrigSize;
                }

                // Only server backups restore the transferred counters on objTransfer; otherwise
                // those keep their previous values.
                if (IsServerBackup == true)
                {
                    if (objTransfer == null)
                    {
                        objTransfer = new VelreVel.TransferLibrary();
                    }
                    objTransfer.FilesTransferred = intTotalFilesTransferred;
                    objTransfer.BytesTransferred = lngTraTotOrigSize;
                }

                // Prevents prepared bytes from showing less than transferred bytes: 900 prepared
                // and 1000 transferred becomes 1000 prepared.
                if (objTransfer.BytesTransferred > objPrepSet.BA_BytesPrepared)
                {
                    objPrepSet.BA_BytesPrepared = objTransfer.BytesTransferred;
                }

                // Setting up the class properties here to eliminate the possibilities of runtime property query error.///
                BA_Prepared = Convert.ToInt64(objPrepSet.FilesPrepared);
                BA_PreparedBytes = objPrepSet.BA_BytesPrepared;

                DataTable dtSetNames = new DataTable();

                try
                {
                    // Restores the set name and backup type. If no row is found, they keep their
                    // current values, which are still written to the INI below.
                    string sSQL = "SELECT * FROM SetNames WHERE ID = " + BackupSet_Info.SetNameID;
                    dtSetNames = TeldeLioDAL.get_Data(sSQL, "BackupSet");

                    if (dtSetNames != null && dtSetNames.Rows.Count > 0)
                    {
                        BackupSet_Info.BackupSetName = Convert.ToString(dtSetNames.Rows[0]["Name"]);
                        BackupSet_Info.BackupType = Convert.ToInt16(dtSetNames.Rows[0]["BUType"]);
                    }

                    try
                    {
                        dtSetNames.Dispose();
                    }
                    catch (Exception ex)
                    {
                    }
                }
                catch (Exception ex)
                {
                }

                DataTable dtAuditLog = new DataTable();

                try
                {
                    // The extension is matched with any '/' removed, the same form that is written
                    // to the INI Ext key.
                    string sSQL = "SELECT * FROM BackupAuditLog WHERE SetNameID = " + BackupSet_Info.SetNameID + " AND [Extension] = '" 
                    + BackupSet_Info.Next_Extension.Replace("/", "") + "'";
                    log.WriteLog("ResumeLast_ScannedFileSize() --> Get Exception Count Query : " + sSQL, LOG3, SESSION_LOG, "");
                    dtAuditLog = TeldeLioDAL.get_Data(sSQL, "BackupAuditLog");
                    // Rows.Count is read before the null check, so a null table throws here and
                    // the catch logs it.
                    log.WriteLog("ResumeLast_ScannedFileSize() --> Get Exception Count : " + dtAuditLog.Rows.Count.ToString(), LOG3, SESSION_LOG, "");
                    
                    if (dtAuditLog != null && dtAuditLog.Rows.Count > 0)
                    {
                        // Each matching audit-log row counts as one file not transferred; with no
                        // rows the previous value stays.
                        objTransfer.FilesNotTransferred = dtAuditLog.Rows.Count;
                    }

                    try
                    {
                        dtAuditLog.Dispose();
                    }
                    catch (Exception ex)
                    {
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("ResumeLast_ScannedFileSize() --> Get Exception Count Error : " + ex.ToString(), LOG0, SESSION_LOG, "");
                }
                // Sits outside the try, so it adds whatever FilesNotTransferred holds even when
                // the query failed.
                Counter.Files_Inserted += Convert.ToInt32(objTransfer.FilesNotTransferred);

                // Writes the restored state to the Session section of the INI file in the client
                // folder.
                INIFile ini = new INIFile(AppendBS(gsClientPath) + "%session$info.ini");

                ini.IniWriteValue("Session", "SetID", BackupSet_Info.SetNameID.ToString());
                ini.IniWriteValue("Session", "SetName", BackupSet_Info.BackupSetName.ToString());
                ini.IniWriteValue("Session", "Ext", BackupSet_Info.Next_Extension.Replace("/", ""));
                ini.IniWriteValue("Session", "RcdID", sLoginRcdID);
                ini.IniWriteValue("Session", "BackupType", BackupSet_Info.BackupType.ToString());
                ini.IniWriteValue("Session", "Window", Sch_Prop.Window.ToString());
                ini.IniWriteValue("Session", "BLocation", Sch_Prop.BackupLocation.ToString());
                ini.IniWriteValue("Session", "FilesTransferred", intTotalFilesTransferred.ToString());
                ini.IniWriteValue("Session", "BytesTransferred", lngTraTotOrigSize.ToString());
                // intErrorCount, lngTraErrOrigSize and intExceptionCount are fields this method
                // does not set, so their current values are written rather than the local error
                // totals computed above.
                ini.IniWriteValue("Session", "FilesNotTransferred", intErrorCount.ToString());
                ini.IniWriteValue("Session", "BytesNotTransferred", lngTraErrOrigSize.ToString());
                ini.IniWriteValue("Session", "FilesPrepared", objPrepSet.FilesPrepared.ToString());
                ini.IniWriteValue("Session", "BytesPrepared", objPrepSet.BA_BytesPrepared.ToString());
                ini.IniWriteValue("Session", "BytesNotPrepared", "");
                // Both compressed-byte keys receive lngTraTotPrepSize; BA_CBytesPrepared is only
                // logged.
                ini.IniWriteValue("Session", "CompBytesTransferred", lngTraTotPrepSize.ToString());
                ini.IniWriteValue("Session", "CompBytesPrepared", lngTraTotPrepSize.ToString());
                ini.IniWriteValue("Session", "ExcpCount", intExceptionCount.ToString());
                ini.IniWriteValue("Session", "WarnCount", "0");

                log.WriteLog("ResumeLast_ScannedFileSize() : Total Bytes Transferred: " + lngTraTotPrepSize.ToString(), LOG3, SESSION_LOG, "TC");
                log.WriteLog("ResumeLast_ScannedFileSize() : Total Bytes Prepared: " + objPrepSet.BA_CBytesPrepared.ToString(), LOG3, SESSION_LOG, "TC");

                log.WriteLog("ResumeLast_ScannedFileSize. --> objTransfer.BytesTransferred : " + objTransfer.BytesTransferred.ToString(), LOG0, SESSION_LOG,"");
                log.WriteLog("ResumeLast_ScannedFileSize. --> objPrepSet.BA_BytesPrepared : " + objPrepSet.BA_BytesPrepared.ToString(), LOG0, SESSION_LOG, "");
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(ResumeLast_ScannedFileSize.) - " +ex.Message, LOG0, SESSION_LOG, "");
            }            
        }
        #endregion

        /// <summary>
        /// Compacts an Access database in place. The source is copied to CompactDB\backup_temp.mdb
        /// in the same folder, DAO compacts that copy into a file of the same name in the system
        /// temp folder, and the result is copied back over the source. Working on a copy means a
        /// failed compact leaves the source unchanged. The method sets label text directly, so it
        /// has to be called on the form's thread.
        /// </summary>
        private void fCompactTheDatabase_MDB(string Path, string Database)
        {
            toolStripStatuslblBackup.Text = "Compacting database...";
            lblProgress.Text = "Compacting database...";

            Path = AppendBS(Path);
            string srcPath = Path + Database;
            string trgPath = Path + AppendBS("CompactDB");
            if (!System.IO.Directory.Exists(trgPath))
            {
                System.IO.Directory.CreateDirectory(trgPath);
            }
            trgPath = AppendBS(trgPath) + "backup_temp.mdb";
            string strTempMDB;
            strTempMDB = System.IO.Path.GetTempPath();
            strTempMDB = AppendBS(strTempMDB) + Database;

            // DAO's CompactDatabase fails when its destination already exists, so leftovers are
            // deleted first. These deletions are outside the try, so their exceptions reach the
            // caller.
            if (System.IO.File.Exists(trgPath))
            {
                System.IO.File.Delete(trgPath);
            }
            if (System.IO.File.Exists(strTempMDB))
            {
                System.IO.File.Delete(strTempMDB);
            }
            try
            {
                // If the source is missing, nothing is compacted, and because the temp file was
                // already removed, nothing is copied back.
                if (System.IO.File.Exists(Path + Database))
                {
                    DAO.DBEngine dbEngine = new DAO.DBEngine();
                    System.IO.File.Copy(srcPath, trgPath, true);
                    dbEngine.CompactDatabase(trgPath, strTempMDB, System.Reflection.Missing.Value, System.Reflection.Missing.Value, System.Reflection.Missing.Value);
                }

                if (System.IO.File.Exists(strTempMDB))
                {
                    // Overwrites the original; backup_temp.mdb stays in CompactDB until the next
                    // call deletes it.
                    System.IO.File.Copy(strTempMDB, srcPath, true);
                }
                if (System.IO.File.Exists(strTempMDB))
                {
                    System.IO.File.Delete(strTempMDB);
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error in CompactTheDatabase_MDB(). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
            }
        }

        #region Shrink Log
        /// <summary>
        /// Shrinks each log file of one SQL Server database to roughly the space it currently uses.
        /// An empty server or database name is logged and stops the method. An empty user ID
        /// switches to Windows authentication and ignores the password. A failure to connect or to
        /// run the batch is logged and ends the method.
        /// </summary>
        public void ShrinkLog(string InputServer, string InputDatabase, string InputUserID, string InputPassword)
        {
            string strServerName;
            string strDatabase;
            string strUserID;
            string strPassword;
            
            System.Data.SqlClient.SqlConnection myConnection = null;
            System.Data.SqlClient.SqlCommand myCommand = null;
            string myConnString;
            string strSQL;
            bool blnError;
            bool blnTrusted;
            log.WriteLog("Calling ShrinkLog()...", LOG3, SESSION_LOG, "T");
            blnTrusted = false;
            blnError = false;
            strServerName = InputServer;
            strDatabase = InputDatabase;
            strUserID = InputUserID;
            strPassword = InputPassword;
            log.WriteLog("ShrinkLog(). --> STEP 1.", LOG3, SESSION_LOG, "T");
            if (strServerName.ToString() == "")
            {
                log.WriteLog("Must Provide Servername", LOG0, SESSION_LOG, "");
                blnError = true;
            }
            log.WriteLog("ShrinkLog(). --> STEP 2.", LOG3, SESSION_LOG, "T");
            if (strDatabase.ToString() == "")
            {
                log.WriteLog("Must Provide Database", LOG0, SESSION_LOG, "");
                blnError = true;
            }
            log.WriteLog("ShrinkLog(). --> STEP 3.", LOG3, SESSION_LOG, "T");

            if (strUserID == "")
            {
                log.WriteLog("ShrinkLog(). --> STEP 3.1.", LOG3, SESSION_LOG, "T");
                blnTrusted = true;
                log.WriteLog("ShrinkLog(). --> STEP 3.2.", LOG3, SESSION_LOG, "T");
            }
            log.WriteLog("ShrinkLog(). --> STEP 4.", LOG3, SESSION_LOG, "T");

            if (blnError == true)
            {
                return;
            }

            log.WriteLog("ShrinkLog(). --> STEP 5.", LOG3, SESSION_LOG, "T");
            if (blnTrusted != true)
            {
                myConnString = "Data Source=" + strServerName + ";" +
                    "Database=" + strDatabase + ";" +
                    "UID=" + strUserID.ToString() + ";" +
                    "Pwd=" + strPassword.ToString();
            }
            else
            {
                myConnString = "Data Source=" + strServerName + ";" +
                    "Database=" + strDatabase + ";" +
                    "Integrated Security=SSPI";
            }
            log.WriteLog("ShrinkLog(). --> ConnectionString : " + Regex.Replace(myConnString, "Pwd=[^;]*", "Pwd=****"), LOG3, SESSION_LOG, "T");

            myConnection = new SqlConnection(myConnString);
            try
            {
                myConnection.Open();
                log.WriteLog("ShrinkLog(). --> Connection Opened.", LOG3, SESSION_LOG, "T");
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(ShrinkLog()). --> Ex : " + ex.Message, LOG3, SESSION_LOG, "T");
               return;
            }

            // CHECKPOINT runs first. DBCC SQLPERF(LOGSPACE) then reports the log size in MB and
            // the percent used for every database, and its four columns match @tblLogUsage.
            strSQL = " SET NOCOUNT ON; "
                   + " checkpoint "
                   + " DECLARE @tblLogUsage TABLE( "
                   + "          DatabaseName NVARCHAR(255), "
                   + "          LogSize FLOAT, "
                   + "          PercentLogSpaceUsed FLOAT, "
                   + "          [Status] BIT ) "
                   + " DECLARE @filesToShrink TABLE( "
                   + "          LogId INT IDENTITY(1, 1), "
                   + "          DatabaseName NVARCHAR(255), "
                   + "          LogSize FLOAT, "
                   + "          SpaceUsed FLOAT, "
                   + "          LogFileName NVARCHAR(255)) ";

            strSQL += " DECLARE @sql NVARCHAR(MAX) "
                    + "      , @databaseName NVARCHAR(255) "
                    + "      , @logFileName NVARCHAR(255) "
                    + "  DECLARE @spaceUsed FLOAT, @currentLogId INT, @totalLogs INT, @error INT ";

            strSQL += " SET @sql = '' " +
                      "SET @currentLogId = 0";

            strSQL += " INSERT INTO @tblLogUsage " +
                        " EXEC ('DBCC SQLPERF(LOGSPACE) WITH NO_INFOMSGS')";

            // Joins the log usage with sys.master_files to list each LOG file of the requested
            // database along with its used space in MB. The name goes into a string literal with
            // single quotes doubled. Example: a 200 MB log that is 37.5% used gives SpaceUsed 75.
            strSQL += " INSERT INTO @filesToShrink(" +
                      " databaseName, " +
                      " LogFilename, " +
                      " LogSize, " +
                      " SpaceUsed)" +
                      " SELECT " +
                      " d.name, " +
                      " f.name, " +
                      " LogSize, " +
                      " (LogSize * (PercentLogSpaceUsed / 100)) AS SpaceUsed " +
                      " FROM sys.master_files f " +
                      " JOIN sys.databases d ON f.database_id = d.database_id " +
                      " JOIN @tblLogUsage u ON u.DatabaseName = d.[name] " +
                      " WHERE f.type_desc = N'LOG'" +
                      " AND d.[name] IN ('" + strDatabase.Replace("'", "''") + "')";

            strSQL += " SELECT @totalLogs = COUNT(LogId) FROM @filesToShrink" + " WHILE @currentLogId < @totalLogs" +
                       " BEGIN " +
                      "  SELECT TOP 1 " +
                      "  @currentLogId = LogId, " +
                      "  @logFileName = LogFileName, " +
                      "  @spaceUsed = SpaceUsed, " +
                      "  @databaseName = DatabaseName " +
                      "  FROM @filesToShrink " +
                      "  WHERE Logid > @currentLogId" +
                      "  SET @sql = @sql + N'USE ' + @databaseName + '" + 
                      "     DBCC SHRINKFILE (''' + @logFileName + ''', ' + " +
                      "  CAST(CEILING(@spaceUsed) AS VARCHAR(10)) + ') WITH NO_INFOMSGS;' " +
                      " End " +
                      " EXEC sp_executesql @sql ";


            myCommand = new SqlCommand(strSQL, myConnection);
            try
            {
                myCommand.ExecuteNonQuery();
            }
            catch (Exception e)
            {
                log.WriteLog("Excp(ShrinkLog()). --> Ex. : " + e.Message, LOG3, SESSION_LOG, "T");
                return;
            }

            myConnection.Close();
            log.WriteLog("ShrinkLog(). --> End of shrink database  : " + strDatabase, LOG3, SESSION_LOG, "T");
            return;
        }
        #endregion

        /// <summary>
        /// Creates the per-set temp database DBTemp_&lt;SetNameID&gt;_&lt;Next_Extension&gt;.mdb in
        /// DBConn.DBTempPath by copying the template DBConn.DBTempName over any earlier copy, then
        /// points DBConn.ConnString_DBTemp at it. If the file is missing afterwards, or anything
        /// else fails, the connection string is set to empty, and a later Append_DBTemp then fails
        /// at Open.
        /// </summary>
        private void gen_DBTemp()
        {
            string sDBName = "";
            try
            {
                log.WriteLog("Calling gen_DBTemp()..", LOG2, SESSION_LOG, "S");
                sDBName = "DBTemp_" + BackupSet_Info.SetNameID + "_" + BackupSet_Info.Next_Extension + ".mdb";

                try
                {
                    log.WriteLog("DBConn.DBTempPath - " + DBConn.DBTempPath, LOG3, SESSION_LOG, "S");
                    log.WriteLog("sDBName - " + sDBName, LOG3, SESSION_LOG, "");
                    // The old copy is deleted first because File.Copy without overwrite throws
                    // when the target exists.
                    if (System.IO.File.Exists(AppendBS(DBConn.DBTempPath) + sDBName))
                    {
                        System.IO.File.Delete(AppendBS(DBConn.DBTempPath) + sDBName);
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp 1.1 - " + ex.ToString(), LOG3, SESSION_LOG, "S");
                }

                try
                {
                    log.WriteLog("DBConn.DBTempName - " + DBConn.DBTempName, LOG3, SESSION_LOG, "S");
                    System.IO.File.Copy(AppendBS(DBConn.DBTempPath) + DBConn.DBTempName, AppendBS(DBConn.DBTempPath) + sDBName);
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp 1.2 - " + ex.ToString(), LOG3, SESSION_LOG, "S");
                }

                // Each step above has its own catch, so success is judged only by whether the file
                // exists now.
                if (System.IO.File.Exists(AppendBS(DBConn.DBTempPath) + sDBName))
                {
                    DBConn.ConnString_DBTemp = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(DBConn.DBTempPath) + sDBName + "; Mode=16";
                }
                else
                {
                    log.WriteLog("DBTemp file not exists - " + AppendBS(DBConn.DBTempPath) + sDBName, LOG0, SESSION_LOG, "S");
                    DBConn.ConnString_DBTemp = "";
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(gen_DBTemp) - " + ex.Message, LOG0, SESSION_LOG, "S");
                DBConn.ConnString_DBTemp = "";
            }
        }

        /// <summary>
        /// Adds a row for sDBName to the DBNames table of the temp database under the current set
        /// and extension, with RecordsCount 0 and Status "0". The trimmed name goes into
        /// DBConn.DBTemp_CurrentDBName only after the insert succeeds. With an empty
        /// ConnString_DBTemp, as gen_DBTemp leaves on failure, Open throws and the outer catch logs
        /// it. Errors go to BACKUP_LOG, not SESSION_LOG.
        /// </summary>
        private void Append_DBTemp(string sDBName)
        {
            try
            {
                log.WriteLog("Calling Append_DBTemp()..", LOG2, SESSION_LOG, "S");
                using (OleDbConnection conn = new OleDbConnection(DBConn.ConnString_DBTemp))
                {
                    conn.Open();

                    string sSQL = "INSERT INTO [DBNames](DBName, DateStamp, SetNameID, Extension, RecordsCount, [Status])  VALUES (@DBName, @DateStamp, @SetNameID, @Extension, @RecordsCount, @Status)";
                    try
                    {
                        using (OleDbCommand cmd = new OleDbCommand(sSQL, conn))
                        {
                            try
                            {
                                // OleDb binds parameters by position, not by name, so these must
                                // stay in the order of the VALUES list. The date is stored as text
                                // in the current culture's format.
                                cmd.Parameters.AddWithValue("@DBName", sDBName.Trim());
                                cmd.Parameters.AddWithValue("@DateStamp", System.DateTime.Now.ToString());
                                cmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                cmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                cmd.Parameters.AddWithValue("@RecordsCount", 0);
                                cmd.Parameters.AddWithValue("@Status", "0");
                                cmd.ExecuteNonQuery();

                                DBConn.DBTemp_CurrentDBName = sDBName.Trim();
                                log.WriteLog("DBName Added - " + sDBName, LOG2, SESSION_LOG, "S");
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Excp(Append_DBTemp) => " + ex.Message, LOG0, BACKUP_LOG, "S");
                            }
                            cmd.Dispose();
                        }
                    }
                    catch (Exception ex)
                    {
                        log.WriteLog("Excp(Append_DBTemp(command)) => " + ex.Message, LOG0, BACKUP_LOG, "S");
                    }
                    finally
                    {
                        conn.Close();
                        conn.Dispose();
                    }

                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Append_DBTemp) => " + ex.Message, LOG0, BACKUP_LOG, "S");
            }            
        }
    }
}
