/*
 * Records each file picked for backup in a catalog database and keeps the form's shared counters
 * up to date. The two Append_Catalog overloads go through either a passed batch or the form's
 * lstFinalList and run one parameterized INSERT per file. Along the way they rotate the target
 * subfolder every intScanSize rows, apply the session size quota and retry a failed file once.
 * Append_BackupAuditLog and Append_LongPath write to the Access or SQL Server database that
 * DBConn.DB_Type selects. process_LongPath_File copies a long-path file under a GUID name into
 * BackupSet_Info.Long_Path and registers the copy through Append_LongPath. Errors are logged and
 * swallowed, so callers only learn of failures through counters, logs and the failed collection.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Security.Principal;
using System.Security.Permissions;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

using System.Reflection.Emit;

using Microsoft.Experimental.IO;

using RemoteExchClient;
using VelreVel;
using VssLibrary;
using rbsstamina;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        //retries
        void Append_Catalog(List<Included_Files> lstBatch)
        {
            // Catalogs each entry of lstBatch in order. iPhase records the last step reached for
            // the current file, so the catch blocks at the end can log where the run stopped. Each
            // file starts again at phase 1, and the value is never reset after the loop, so the
            // final log shows the phase of the last file touched.
            int iPhase = 0;
            try
            {
                // iRetry is shared by the whole loop rather than held per file. It is 1 only while
                // a file is being retried, and every success or final failure sets it back to 0,
                // so each file gets at most one extra attempt. Example: a file throws, iRetry goes
                // from 0 to 1 and i is decremented, so the loop's i++ lands on the same file
                // again. If that attempt also throws, the file is reported and iRetry returns to 0
                // for the next file.
                int iRetry = 0;
                log.WriteLog("Calling(Append_Catalog_B)", LOG3, SESSION_LOG, "S");

                // OleDb binds these placeholders by position, not by name, so the AddWithValue
                // calls below must follow exactly this column order. Adding or moving a column
                // means moving its parameter in the same way.
                String query = "INSERT INTO [Catalog](DateStamp, SetNameID, Extension, Attributes, [File], [Filename], LPathID, StoreName, OrigSize, EncryptMethod, " +
               " BackupLocation, ModifiedDate, ProcessStage, SubFolder, Patch, FullPFolder, StoreMethod, DependentFolder, DependentSN) " +
               " VALUES (@DateStamp, @SetNameID, @Extension, @Attributes, @File, @Filename, @LPathID, @StoreName, @OrigSize, @EncryptMethod, " +
               " @BackupLocation, @ModifiedDate, @ProcessStage, @SubFolder, @Patch, @FullPFolder, @StoreMethod, @DependentFolder, @DependentSN)";

                // Unlike the audit and long-path writers, this method always uses OleDb with the
                // TransDB connection string, whatever DBConn.DB_Type holds. One connection serves
                // the whole batch and is closed in the finally block below.
                using (OleDbConnection oConn = new OleDbConnection(DBConn.ConnString_TransDB))
                {
                    oConn.Open();
                    try
                    {
                        for (int i = 0; i < lstBatch.Count; i++)  //creates and executes sql command and add data to backup catalog
                        {
                            // This is checked before each file. A cancel status, or the quota flag
                            // set further down or elsewhere, ends the loop, and files not yet
                            // reached are neither cataloged nor logged.
                            if (sBackupProgressStatus.ToUpper() == "CANCEL" || bSessionQuotaLimitReached) break;

                            // A new command is built for every attempt, including a retry of the
                            // same index, so parameters from a failed attempt never accumulate on
                            // the next one.
                            using (OleDbCommand oCmd = new OleDbCommand(query, oConn))
                            {
                                try
                                {
                                    string sFinalFilePath = "";
                                    int iLPathID = 0;
                                    string gen_LPFName = "";
                                    iPhase = 1;
                                    log.WriteLog("AppCat - Phase - " + iPhase + "; File - " + lstBatch[i].Filepath, LOG3, DEBUG_LOG, "S");

                                    // A long-path file goes through process_LongPath_Delimon
                                    // first. That call supplies the ID and generated file name
                                    // used for the catalog row. If iLPathID comes back as 0, the
                                    // row is still written, with LPathID 0 and whatever
                                    // gen_LPFName was returned.
                                    if (lstBatch[i].LongPath)
                                    {
                                        iPhase = 2;
                                        log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
                                        process_LongPath_Delimon(lstBatch[i].Filepath, lstBatch[i].Extension, out iLPathID, out gen_LPFName, "");
                                        log.WriteLog("LPathID - " + iLPathID.ToString(), LOG3, SESSION_LOG, "S");
                                        log.WriteLog("sFName - " + gen_LPFName.ToString(), LOG3, SESSION_LOG, "S");
                                    }

                                    iPhase = 3;
                                    log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
                                    // Subfolder rotation is tested before the insert, against the
                                    // number of rows already inserted. With intScanSize 500: at 0
                                    // rows, intIncCount only moves from 0 to 1. At 500, 1000 and
                                    // so on, intIncCount is already positive, so IncrementFolder
                                    // is called with Next_SubFolder before this file's @SubFolder
                                    // value is read. This file's row therefore already uses
                                    // whatever Next_SubFolder holds after that call.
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
                                            intIncCount++;

                                    }

                                    iPhase = 4;
                                    log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                    //fill columns with data to be inserted into db
                                    oCmd.Parameters.AddWithValue("@DateStamp", DateTime.Now.ToString());
                                    oCmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    oCmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    // @Attributes is filled from Preferences.EncryptPW as text,
                                    // not from anything in the list entry.
                                    oCmd.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());
                                    // For a long-path file the catalog records the copy under
                                    // BackupSet_Info.Long_Path with its generated name, not the
                                    // source path. The folder and name are joined through
                                    // AppendBS.
                                    if (lstBatch[i].LongPath)
                                    {
                                        sFinalFilePath = AppendBS(BackupSet_Info.Long_Path) + gen_LPFName;
                                        // @File stores the path upper-cased and @Filename keeps
                                        // its original case; both come from the same
                                        // sFinalFilePath.
                                        oCmd.Parameters.AddWithValue("@File", sFinalFilePath.ToUpper());
                                        oCmd.Parameters.AddWithValue("@Filename", sFinalFilePath);
                                        oCmd.Parameters.AddWithValue("@LPathID", iLPathID);
                                    }
                                    else
                                    {
                                        // A normal file is cataloged under its own source path,
                                        // and LPathID is fixed at 0.
                                        sFinalFilePath = lstBatch[i].Filepath.ToString();
                                        oCmd.Parameters.AddWithValue("@File", sFinalFilePath.ToUpper());
                                        oCmd.Parameters.AddWithValue("@Filename", sFinalFilePath);
                                        oCmd.Parameters.AddWithValue("@LPathID", 0);
                                    }

                                    try
                                    {
                                        iPhase = 5;
                                        log.WriteLog("AppCat - Phase - " + iPhase + "; File - " + sFinalFilePath, LOG3, DEBUG_LOG, "S");

                                        // Generate new Store Name
                                        GenerateStoreName objNameCreate = new GenerateStoreName();
                                        // The store name depends on the final path, the
                                        // upper-cased extension and the number this row would get
                                        // (Files_Inserted + 1). A retried file gets the same
                                        // number, because Files_Inserted only grows after a
                                        // successful insert.
                                        string sStoreName = objNameCreate.StoreNameCreate(sFinalFilePath,
                                                            BackupSet_Info.Next_Extension.ToUpper(),
                                                            Counter.Files_Inserted + 1,
                                                            BackupSet_Info.BackupType,
                                                            0,
                                                            "File");

                                        oCmd.Parameters.AddWithValue("@StoreName", sStoreName);

                                        iPhase = 6;
                                        log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
                                        oCmd.Parameters.AddWithValue("@OrigSize", lstBatch[i].FileSize);
                                        oCmd.Parameters.AddWithValue("@EncryptMethod", Sch_Prop.EncryptMethod);
                                        oCmd.Parameters.AddWithValue("@BackupLocation", Sch_Prop.BackupLocation);

                                        try
                                        {
                                            // A modified date later than dateMax is replaced with
                                            // the current time in the list entry. The same time is
                                            // also written to the file's last-write time on a
                                            // best-effort basis; for a long-path file that is the
                                            // copy in Long_Path. Any failure here is ignored, so
                                            // the file is still cataloged with the new date.
                                            if (lstBatch[i].ModifiedDate > dateMax)
                                            {
                                                lstBatch[i].ModifiedDate = DateTime.Now;
                                                try
                                                {
                                                    File.SetLastWriteTime(sFinalFilePath, lstBatch[i].ModifiedDate);
                                                }
                                                catch (Exception ex) { }
                                            }
                                        }
                                        catch (Exception ex) { }

                                        // Dates go into the row as text from DateTime.ToString, so
                                        // their format follows the current culture of the running
                                        // thread.
                                        oCmd.Parameters.AddWithValue("@ModifiedDate", lstBatch[i].ModifiedDate.ToString());

                                        // The remaining columns are constant for this kind of row:
                                        // stage "0", the subfolder with a leading slash, Patch 0,
                                        // "Full", StoreMethod 1 and empty dependency columns.
                                        oCmd.Parameters.AddWithValue("@ProcessStage", "0");
                                        oCmd.Parameters.AddWithValue("@SubFolder", "/" + BackupSet_Info.Next_SubFolder);
                                        oCmd.Parameters.AddWithValue("@Patch", 0);
                                        oCmd.Parameters.AddWithValue("@FullPFolder", "Full");
                                        oCmd.Parameters.AddWithValue("@StoreMethod", 1);
                                        oCmd.Parameters.AddWithValue("@DependentFolder", "");
                                        oCmd.Parameters.AddWithValue("@DependentSN", "");

                                        iPhase = 7;
                                        log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                        // The quota only applies once Files_Inserted is above 0
                                        // and SizeLimitSessionQuota is positive. It is given in
                                        // megabytes and compared in bytes. With a quota of 10 the
                                        // limit is 10,485,760 bytes. If 10,000,000 bytes are
                                        // already inserted, a 400,000-byte file (total 10,400,000)
                                        // is inserted, while a 600,000-byte file is skipped. While
                                        // Files_Inserted is 0, a file goes to the else branch
                                        // whatever its size.
                                        if (Counter.Files_Inserted > 0 && Sch_Prop.SizeLimitSessionQuota > 0)
                                        {
                                            // When Bytes_Inserted has already reached the limit,
                                            // neither inner branch runs. The file gets no row and
                                            // no skip message, and only the 99 percent test below
                                            // still runs.
                                            if (Counter.Bytes_Inserted < (Sch_Prop.SizeLimitSessionQuota * 1024 * 1024))
                                            {
                                                if (((lstBatch[i].FileSize + (Counter.Bytes_Inserted))
                                                        <= (Sch_Prop.SizeLimitSessionQuota * 1024 * 1024)))
                                                {
                                                    oCmd.ExecuteNonQuery(); //backup catalog updated
                                                    iRetry = 0;
                                                    log.WriteLog("FILE SELECTED: " + lstBatch[i].Filepath + "  -  (Orig.Size: "
                                                    + lstBatch[i].FileSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
                                                    Counter.Files_Inserted++;
                                                    Counter.Bytes_Inserted += lstBatch[i].FileSize;
                                                }
                                                else
                                                {
                                                    // A skip is not a failure, so it does not touch
                                                    // iRetry or the failed collection. For a long-path
                                                    // file, Delete_LongPath_Entry is called with the ID
                                                    // obtained in phase 2, but only when that ID is
                                                    // positive.
                                                    log.WriteLog("SKIPPED(Session Quota Limt Exceeded) - " + lstBatch[i].Filepath + ", Size - "
                                                        + SizeSuffix(Convert.ToInt64(lstBatch[i].FileSize)), LOG0, BACKUP_LOG, "S");
                                                    if (lstBatch[i].LongPath)
                                                        if (iLPathID > 0) Delete_LongPath_Entry(iLPathID);
                                                }
                                            }
                                            // Files_Inserted, a row count, is compared with
                                            // SessionQuotaLimit_99Percent after every file that
                                            // reaches the quota branch, whether inserted or not.
                                            // Once it reaches that value,
                                            // bSessionQuotaLimitReached stops this loop, and the
                                            // loop of the other overload, at their next check. The
                                            // else branch never sets the flag.
                                            if (Counter.Files_Inserted >= SessionQuotaLimit_99Percent)
                                            {
                                                log.WriteLog("Session Quota Limit reached 99 percent.", LOG0, BACKUP_LOG, "S");
                                                bSessionQuotaLimitReached = true;
                                            }
                                        }
                                        else
                                        {
                                            // With no quota in force, or before any row exists,
                                            // every file that reaches this point is inserted and
                                            // both counters grow by one row and its size.
                                            oCmd.ExecuteNonQuery(); //backup catalog updated
                                            iRetry = 0;
                                            log.WriteLog("FILE SELECTED: " + lstBatch[i].Filepath + "  -  (Orig.Size: "
                                            + lstBatch[i].FileSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
                                            Counter.Files_Inserted++;
                                            Counter.Bytes_Inserted += lstBatch[i].FileSize;
                                        }

                                        iPhase = 8;
                                        log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
                                    }
                                    catch (Exception exF) //retry appendcatalog
                                    {
                                        // This catch covers the steps from store-name generation
                                        // through the insert, and it retries straight away. The
                                        // outer catch further down handles earlier failures, such
                                        // as long-path handling, rotation or the first parameters,
                                        // and it pauses before retrying.
                                        if (iRetry == 0)
                                        {
                                            iRetry++;
                                            log.WriteLog("Retry File - " + lstBatch[i].Filepath + " => " + exF.Message, LOG0, BACKUP_LOG, "S");
                                            // Decrementing i cancels out the loop's increment, so
                                            // the same index runs again with a new command and a
                                            // fresh parameter set.
                                            i--;
                                        }
                                        else
                                        {
                                            // After a second failure the path goes to the failed
                                            // collection, unless bRBScanFailed is set; in that
                                            // case it is only logged and counted in
                                            // Files_Inserted_Excp.
                                            if (!bRBScanFailed)
                                            {
                                                add_To_FailedCollection(lstBatch[i].Filepath);
                                            }
                                            else
                                            {
                                                log.WriteLog("Excp(Append_CatalogB) - " + lstBatch[i].Filepath + " => " + exF.Message,
                                                    LOG0, BACKUP_LOG, "S");//session log
                                                Counter.Files_Inserted_Excp++;
                                            }
                                            iRetry = 0;
                                        }
                                    }
                                }

                                catch (Exception ex)
                                {
                                    // This catch also receives exceptions thrown from inside the
                                    // inner catch, for example from add_To_FailedCollection. The
                                    // same one-retry rule applies, using the shared iRetry.
                                    if (iRetry == 0)
                                    {
                                        iRetry++;
                                        log.WriteLog("Retry File - " + lstBatch[i].Filepath + " => " + ex.Message, LOG0, BACKUP_LOG, "S");
                                        // Only this retry path sleeps. The calling thread is
                                        // blocked for 5,000 ms before the same index is attempted
                                        // again.
                                        Thread.Sleep(5000);
                                        i--;
                                    }
                                    else
                                    {
                                        if (!bRBScanFailed)
                                        {
                                            add_To_FailedCollection(lstBatch[i].Filepath);
                                        }
                                        else
                                        {
                                            log.WriteLog("Excp(Append_CatalogB) - " + lstBatch[i].Filepath + " => " + ex.Message,
                                                LOG0, BACKUP_LOG, "S");//session log
                                            Counter.Files_Inserted_Excp++;
                                        }
                                        iRetry = 0;
                                    }

                                }
                                oCmd.Dispose();
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception that gets past both per-file handlers lands here and ends
                        // the batch. Every later entry of lstBatch is then left out of the
                        // catalog, and the logged phase is that of the file being handled.
                        log.WriteLog("Excp(Append_CatalogB) - Phase - " + iPhase + " :: " + ex.Message,
                            LOG0, BACKUP_LOG, "S");//session log

                    }
                    finally
                    {
                        oConn.Close();
                        oConn.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures in opening the connection end up here. They are only logged, and the
                // method returns normally either way.
                log.WriteLog("Excp(Append_CatalogB) - Phase - " + iPhase + " :: " + ex.Message, LOG0, BACKUP_LOG, "S");
            }
        }

        void Append_Catalog()
        {
            // Runs the same per-file catalog pass as the batch overload, but over the form's
            // lstFinalList. The cancel and quota check sits inside the try after the phase 1 log,
            // so its break leaves the loop from within the command's using block. Phase numbers
            // differ from the batch version: here 6 marks the quota step, and 7 is logged after
            // each file's command is disposed, including after a retry.
            int iPhase = 0;
            try
            {
                // As in the batch overload, one iRetry value serves the whole loop, allowing one
                // extra attempt per file; it returns to 0 after a success or a final failure.
                int iRetry = 0;
                log.WriteLog("Calling(Append_Catalog)", LOG3, SESSION_LOG, "S");

                // The parameter order below must match this column list, because OleDb ignores the
                // placeholder names.
                String query = "INSERT INTO [Catalog](DateStamp, SetNameID, Extension, Attributes, [File], [Filename], LPathID, StoreName, OrigSize, EncryptMethod, " +
               " BackupLocation, ModifiedDate, ProcessStage, SubFolder, Patch, FullPFolder, StoreMethod, DependentFolder, DependentSN) " +
               " VALUES (@DateStamp, @SetNameID, @Extension, @Attributes, @File, @Filename, @LPathID, @StoreName, @OrigSize, @EncryptMethod, " +
               " @BackupLocation, @ModifiedDate, @ProcessStage, @SubFolder, @Patch, @FullPFolder, @StoreMethod, @DependentFolder, @DependentSN)";

                // This also always uses OleDb against the TransDB connection string, with a single
                // connection for the whole list.
                using (OleDbConnection oConn = new OleDbConnection(DBConn.ConnString_TransDB))
                {
                    oConn.Open();
                    try
                    {
                        for (int i = 0; i < lstFinalList.Count; i++)  //creates and executes sql command and add data to backup catalog
                        {
                            // A new command per attempt means a retried index starts with an empty
                            // parameter collection.
                            using (OleDbCommand oCmd = new OleDbCommand(query, oConn))
                            {
                                try
                                {
                                    string sFinalFilePath = "";
                                    int iLPathID = 0;
                                    string gen_LPFName = "";
                                    iPhase = 1;
                                    log.WriteLog("AppCat - Phase - " + iPhase + "; File - " + lstFinalList[i].Filepath, LOG3, DEBUG_LOG, "S");

                                    // A cancel or a reached quota breaks out here, after the phase
                                    // 1 log for the file that is not processed. Remaining entries
                                    // are not cataloged.
                                    if (sBackupProgressStatus.ToUpper() == "CANCEL" || bSessionQuotaLimitReached) break;

                                    // Long-path entries get their ID and generated name from
                                    // process_LongPath_Delimon before the row is built, exactly as
                                    // in the batch overload.
                                    if (lstFinalList[i].LongPath)
                                    {
                                        iPhase = 2;
                                        log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
                                        process_LongPath_Delimon(lstFinalList[i].Filepath, lstFinalList[i].Extension, out iLPathID, out gen_LPFName, "");
                                        log.WriteLog("LPathID - " + iLPathID.ToString(), LOG3, SESSION_LOG, "S");
                                        log.WriteLog("sFName - " + gen_LPFName.ToString(), LOG3, SESSION_LOG, "S");
                                    }

                                    iPhase = 3;
                                    log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
                                    // The rotation rule counts rows already inserted, so
                                    // IncrementFolder runs before the first file of each new block
                                    // of intScanSize rows, never before the very first file.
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
                                            intIncCount++;

                                    }

                                    iPhase = 4;
                                    log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                    //fill columns with data to be inserted into db
                                    oCmd.Parameters.AddWithValue("@DateStamp", DateTime.Now.ToString());
                                    oCmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    oCmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    oCmd.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());
                                    if (lstFinalList[i].LongPath)
                                    {
                                        // Long-path rows point at the copy in
                                        // BackupSet_Info.Long_Path, not the source path, and
                                        // @LPathID carries the ID from phase 2.
                                        sFinalFilePath = AppendBS(BackupSet_Info.Long_Path) + gen_LPFName;
                                        oCmd.Parameters.AddWithValue("@File", sFinalFilePath.ToUpper());
                                        oCmd.Parameters.AddWithValue("@Filename", sFinalFilePath);
                                        oCmd.Parameters.AddWithValue("@LPathID", iLPathID);
                                    }
                                    else
                                    {
                                        sFinalFilePath = lstFinalList[i].Filepath.ToString();
                                        oCmd.Parameters.AddWithValue("@File", sFinalFilePath.ToUpper());
                                        oCmd.Parameters.AddWithValue("@Filename", sFinalFilePath);
                                        oCmd.Parameters.AddWithValue("@LPathID", 0);
                                    }

                                    try
                                    {
                                        iPhase = 5;
                                        log.WriteLog("AppCat - Phase - " + iPhase + "; File - " + sFinalFilePath, LOG3, DEBUG_LOG, "S");

                                        // Generate new Store Name
                                        GenerateStoreName objNameCreate = new GenerateStoreName();
                                        // Files_Inserted + 1 is the number this row would receive;
                                        // a retry reuses it because the counter only moves after a
                                        // successful insert.
                                        string sStoreName = objNameCreate.StoreNameCreate(sFinalFilePath,
                                                            BackupSet_Info.Next_Extension.ToUpper(),
                                                            Counter.Files_Inserted + 1,
                                                            BackupSet_Info.BackupType,
                                                            0,
                                                            "File");

                                        oCmd.Parameters.AddWithValue("@StoreName", sStoreName);
                                        oCmd.Parameters.AddWithValue("@OrigSize", lstFinalList[i].FileSize);
                                        oCmd.Parameters.AddWithValue("@EncryptMethod", Sch_Prop.EncryptMethod);
                                        oCmd.Parameters.AddWithValue("@BackupLocation", Sch_Prop.BackupLocation);

                                        try
                                        {
                                            // Dates after dateMax are replaced with now, and the
                                            // file's last-write time is set to match; any failure
                                            // in either step is ignored.
                                            if (lstFinalList[i].ModifiedDate > dateMax)
                                            {
                                                lstFinalList[i].ModifiedDate = DateTime.Now;
                                                try
                                                {
                                                    File.SetLastWriteTime(sFinalFilePath, lstFinalList[i].ModifiedDate);
                                                }
                                                catch(Exception ex) {}
                                            }
                                        }
                                        catch (Exception ex) { }
                                        // These constant values and the text dates match what the
                                        // batch overload writes, so rows from both paths have the
                                        // same shape.
                                        oCmd.Parameters.AddWithValue("@ModifiedDate", lstFinalList[i].ModifiedDate.ToString());
                                        oCmd.Parameters.AddWithValue("@ProcessStage", "0");
                                        oCmd.Parameters.AddWithValue("@SubFolder", "/" + BackupSet_Info.Next_SubFolder);
                                        oCmd.Parameters.AddWithValue("@Patch", 0);
                                        oCmd.Parameters.AddWithValue("@FullPFolder", "Full");
                                        oCmd.Parameters.AddWithValue("@StoreMethod", 1);
                                        oCmd.Parameters.AddWithValue("@DependentFolder", "");
                                        oCmd.Parameters.AddWithValue("@DependentSN", "");

                                        iPhase = 6;
                                        log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

                                        // The quota test is the same as in the batch overload:
                                        // megabytes turned into bytes, and skipped while
                                        // Files_Inserted is 0 or SizeLimitSessionQuota is not
                                        // positive.
                                        if (Counter.Files_Inserted > 0 && Sch_Prop.SizeLimitSessionQuota > 0)
                                        {
                                            // Once Bytes_Inserted is at or over the limit, the
                                            // file is neither inserted nor logged as skipped.
                                            if (Counter.Bytes_Inserted < (Sch_Prop.SizeLimitSessionQuota * 1024 * 1024))
                                            {
                                                if (((lstFinalList[i].FileSize + (Counter.Bytes_Inserted))
                                                        <= (Sch_Prop.SizeLimitSessionQuota * 1024 * 1024)))
                                                {
                                                    oCmd.ExecuteNonQuery(); //backup catalog updated
                                                    iRetry = 0;
                                                    log.WriteLog("FILE SELECTED: " + lstFinalList[i].Filepath + "  -  (Orig.Size: "
                                                    + lstFinalList[i].FileSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
                                                    Counter.Files_Inserted++;
                                                    Counter.Bytes_Inserted += lstFinalList[i].FileSize;
                                                }
                                                else
                                                {
                                                    // A skipped file is logged with its size via
                                                    // SizeSuffix. Its long-path entry, if one was
                                                    // created with a positive ID, is removed through
                                                    // Delete_LongPath_Entry.
                                                    log.WriteLog("SKIPPED(Session Quota Limt Exceeded) - " + lstFinalList[i].Filepath + ", Size - "
                                                        + SizeSuffix(Convert.ToInt64(lstFinalList[i].FileSize)), LOG0, BACKUP_LOG, "S");
                                                    if (lstFinalList[i].LongPath)
                                                        if (iLPathID > 0) Delete_LongPath_Entry(iLPathID);
                                                }
                                            }
                                            // Setting bSessionQuotaLimitReached ends this loop at
                                            // the next file and also stops the batch overload if
                                            // it runs later.
                                            if (Counter.Files_Inserted >= SessionQuotaLimit_99Percent)
                                            {
                                                log.WriteLog("Session Quota Limit reached 99 percent.", LOG0, BACKUP_LOG, "S");
                                                bSessionQuotaLimitReached = true;
                                            }
                                        }
                                        else
                                        {
                                            // With no quota active, each file reaching this point
                                            // is inserted and counted.
                                            oCmd.ExecuteNonQuery(); //backup catalog updated
                                            iRetry = 0;
                                            log.WriteLog("FILE SELECTED: " + lstFinalList[i].Filepath + "  -  (Orig.Size: "
                                            + lstFinalList[i].FileSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
                                            Counter.Files_Inserted++;
                                            Counter.Bytes_Inserted += lstFinalList[i].FileSize;
                                        }
                                    }
                                    catch (Exception exF) //retry appendcatalog
                                    {
                                        // The first failure here retries the same index
                                        // immediately, without the pause used by the outer catch.
                                        if (iRetry == 0)
                                        {
                                            iRetry++;
                                            log.WriteLog("Retry File - " + lstFinalList[i].Filepath + " => " + exF.Message, LOG0, BACKUP_LOG, "S");
                                            i--;
                                        }
                                        else
                                        {
                                            if (!bRBScanFailed)
                                            {
                                                add_To_FailedCollection(lstFinalList[i].Filepath);
                                            }
                                            else
                                            {
                                                log.WriteLog("Excp(Append_Catalog) - " + lstFinalList[i].Filepath + " => " + exF.Message,
                                                    LOG0, BACKUP_LOG, "S");//session log
                                                Counter.Files_Inserted_Excp++;
                                            }
                                            iRetry = 0;
                                        }
                                    }
                                }

                                catch (Exception ex)
                                {
                                    // The outer catch handles failures before phase 5, and
                                    // anything thrown by the inner catch itself. The first
                                    // occurrence retries after a pause.
                                    if (iRetry == 0)
                                    {
                                        iRetry++;
                                        log.WriteLog("Retry File - " + lstFinalList[i].Filepath + " => " + ex.Message, LOG0, BACKUP_LOG, "S");
                                        // The calling thread is blocked for 5,000 ms before the
                                        // retry.
                                        Thread.Sleep(5000);
                                        i--;
                                    }
                                    else
                                    {
                                        // On the second failure the file is reported through
                                        // add_To_FailedCollection, or only logged and counted when
                                        // bRBScanFailed is set.
                                        if (!bRBScanFailed)
                                        {
                                            add_To_FailedCollection(lstFinalList[i].Filepath);
                                        }
                                        else
                                        {
                                            log.WriteLog("Excp(Append_Catalog) - Phase - " + iPhase + " :: " + lstFinalList[i].Filepath + " => " + ex.Message,
                                                LOG0, BACKUP_LOG, "S");//session log
                                            Counter.Files_Inserted_Excp++;
                                        }
                                        iRetry = 0;
                                    }

                                }
                                oCmd.Dispose();

                                // Phase 7 is logged after every file, whether it was inserted,
                                // skipped, retried or failed.
                                iPhase = 7;
                                log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception escaping the per-file handlers stops the pass here, leaving
                        // the rest of lstFinalList uncataloged.
                        log.WriteLog("Excp(Append_Catalog) - Phase - " + iPhase + " :: " + ex.Message,
                            LOG0, BACKUP_LOG, "S");//session log

                    }
                    finally
                    {
                        oConn.Close();
                        oConn.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                // Connection errors are only logged; the method returns normally.
                log.WriteLog("Excp(Append_Catalog) - Phase - " + iPhase + " :: " + ex.Message, LOG0, BACKUP_LOG, "S");
            }
        }

        /// <summary>
        /// Writes one BackupAuditLog row for a file that could not be handled, choosing OleDb for
        /// an Access 2003 database and SqlClient otherwise. Both providers use the same query and
        /// parameter order. Failures are logged at LOG3 and swallowed, so the caller gets no sign
        /// that the row was not written.
        /// </summary>
        void Append_BackupAuditLog(String sFilename, String sException, int iExcepCode, Double dFSize)
        {
            //if some files is unable to get scanned or grabbed
            try
            {
                 log.WriteLog("Calling Append_BackupAuditLog()...", LOG3, SESSION_LOG, "S");
                String query = "INSERT INTO [BackupAuditLog](DateStamp, SetNameID, [Extension], [File], [Filename], [Exception], ExcepCode) " +
                " VALUES (@DateStamp, @SetNameID, @Extension, @File, @Filename, @Exception, @ExcepCode)";
                // The query text is logged on every call, before the database type is checked.
                log.WriteLog("QUERY - " + query, LOG3, SESSION_LOG, "S");

                // Apostrophes are doubled first. Because the value is then passed as a parameter
                // rather than inserted into the SQL text, the doubled form is what gets stored:
                // a'b.txt is stored as a''b.txt in both File and Filename.
                sFilename = sFilename.Replace("'", "''");

                // Only the Access 2003 type selects OleDb; every other DB_Type value goes to the
                // SQL Server branch.
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)  //microsoft access datasource
                {
                    using (OleDbConnection oConn = new OleDbConnection(DBConn.ConnectionString))
                    {
                        oConn.Open();
                        try
                        {
                            using (OleDbCommand oCmd = new OleDbCommand(query, oConn))
                            {
                                try
                                {
                                    // For Access the time stamp is passed as culture-formatted
                                    // text.
                                    oCmd.Parameters.AddWithValue("@DateStamp", System.DateTime.Now.ToString());
                                    oCmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    oCmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    oCmd.Parameters.AddWithValue("@File", sFilename.ToUpper());
                                    oCmd.Parameters.AddWithValue("@Filename", sFilename);
                                    oCmd.Parameters.AddWithValue("@Exception", sException);
                                    oCmd.Parameters.AddWithValue("@ExcepCode", iExcepCode);
                                    oCmd.ExecuteNonQuery();
                                    // Unless the set is BMR, an audited file still counts toward
                                    // Files_Inserted and Bytes_Inserted. Those counters feed the
                                    // subfolder rotation and session quota in Append_Catalog, and
                                    // the counts only move after the insert succeeds.
                                    if (!BackupSet_Info.BMR)
                                    {
                                        Counter.Files_Inserted++;
                                        Counter.Bytes_Inserted += dFSize;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    log.WriteLog("Excp(Append_BackupAuditLog) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                }
                                oCmd.Dispose();
                            }
                        }
                        catch (Exception ex) { }
                        finally
                        {
                            oConn.Close();
                            oConn.Dispose();
                        }
                    }
                }
                else //microsoft sql datasource
                {
                    using (SqlConnection oConn = new SqlConnection(DBConn.ConnectionString))
                    {
                        oConn.Open();
                        try
                        {
                            using (SqlCommand oCmd = new SqlCommand(query, oConn))
                            {
                                try
                                {
                                    // SQL Server receives the time stamp as a DateTime value
                                    // rather than text.
                                    oCmd.Parameters.AddWithValue("@DateStamp", System.DateTime.Now);
                                    oCmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    oCmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    oCmd.Parameters.AddWithValue("@File", sFilename.ToUpper());
                                    oCmd.Parameters.AddWithValue("@Filename", sFilename);
                                    oCmd.Parameters.AddWithValue("@Exception", sException);
                                    oCmd.Parameters.AddWithValue("@ExcepCode", iExcepCode);
                                    oCmd.ExecuteNonQuery();
                                    if (!BackupSet_Info.BMR)
                                    {
                                        Counter.Files_Inserted++;
                                        Counter.Bytes_Inserted += dFSize;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    log.WriteLog("Excp(Append_BackupAuditLog) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                }
                                oCmd.Dispose();
                            }
                        }
                        catch (Exception ex) { }
                        finally
                        {
                            oConn.Close();
                            oConn.Dispose();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Append_BackupAuditLog) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Records where a long-path source file was copied: its source folder and file name, the
        /// Long_Path destination folder and the generated destination name, tied to the current set
        /// and extension. It returns the rows affected, which is 0 whenever anything fails.
        /// process_LongPath_File uses that value to decide whether to look up the new ID.
        /// </summary>
        int Append_LongPath(String sSPath, String sDFile)
        {
            int iRowsAffected = 0;
            try
            {
                log.WriteLog("Calling Append_LongPath()...", LOG3, SESSION_LOG, "S");
                String query = "INSERT INTO [LongPaths256](SourceFolder, SourceFile, DestFolder, DestFile, SetNameID, [Extension]) " +
                " VALUES (@SourceFolder, @SourceFile, @DestFolder, @DestFile, @SetNameID, @Extension)";

                // The path is split at the last backslash: C:\a\b\file.txt gives the file name
                // file.txt and the folder C:\a\b\ before trimming. A path with no backslash has
                // LastIndexOf -1, so the whole path becomes the file name and the folder is empty.
                string sSFile = sSPath.Substring(sSPath.LastIndexOf("\\") + 1);
                // The folder is everything before the last backslash, so a folder segment with
                // the same text as the file name is kept.
                string sSFolder = sSPath.Substring(0, sSPath.LastIndexOf("\\") + 1);
                // TrimEnd strips every trailing backslash, so a stored folder never ends with one;
                // a drive root such as C:\ is stored as C:.
                if (sSFolder.EndsWith("\\"))
                {
                    sSFolder = sSFolder.TrimEnd('\\');
                }

                log.WriteLog("QUERY - " + query, LOG3, SESSION_LOG, "S");

                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)  //microsoft access datasource
                {
                    using (OleDbConnection oConn = new OleDbConnection(DBConn.ConnectionString))
                    {
                        oConn.Open();
                        try
                        {
                            using (OleDbCommand oCmd = new OleDbCommand(query, oConn))
                            {
                                try
                                {
                                    oCmd.Parameters.AddWithValue("@SourceFolder", sSFolder);
                                    oCmd.Parameters.AddWithValue("@SourceFile", sSFile);
                                    // DestFile holds only the generated name; the full copy path
                                    // is DestFolder joined with it.
                                    oCmd.Parameters.AddWithValue("@DestFolder", BackupSet_Info.Long_Path);
                                    oCmd.Parameters.AddWithValue("@DestFile", sDFile);
                                    oCmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    oCmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    iRowsAffected = oCmd.ExecuteNonQuery();
                                    // LongPath_Files_Count only grows after the insert succeeds,
                                    // so it counts registered copies rather than attempts.
                                    Counter.LongPath_Files_Count++;
                                }
                                catch (Exception ex)
                                {
                                    log.WriteLog("Excp(Append_LongPath) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                }
                                oCmd.Dispose();
                            }
                        }
                        catch (Exception ex) { }
                        finally
                        {
                            oConn.Close();
                            oConn.Dispose();
                        }
                    }
                }
                else //microsoft sql datasource
                {
                    using (SqlConnection oConn = new SqlConnection(DBConn.ConnectionString))
                    {
                        oConn.Open();
                        try
                        {
                            using (SqlCommand oCmd = new SqlCommand(query, oConn))
                            {
                                try
                                {
                                    oCmd.Parameters.AddWithValue("@SourceFolder", sSFolder);
                                    oCmd.Parameters.AddWithValue("@SourceFile", sSFile);
                                    oCmd.Parameters.AddWithValue("@DestFolder", BackupSet_Info.Long_Path);
                                    oCmd.Parameters.AddWithValue("@DestFile", sDFile);
                                    oCmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    oCmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    // The SQL Server branch binds the same values; the return
                                    // value is again the rows affected, left at 0 on any error.
                                    iRowsAffected = oCmd.ExecuteNonQuery();
                                    Counter.LongPath_Files_Count++;
                                }
                                catch (Exception ex)
                                {
                                    log.WriteLog("Excp(Append_LongPath) - " + ex.Message, LOG3, SESSION_LOG, "S");
                                }
                                oCmd.Dispose();
                            }
                        }
                        catch (Exception ex) { }
                        finally
                        {
                            oConn.Close();
                            oConn.Dispose();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Append_LongPath) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            return iRowsAffected;
        }
        /// <summary>
        /// Copies a long-path source file into BackupSet_Info.Long_Path under a new GUID name that
        /// keeps the given extension, then registers it in LongPaths256. iLPathID is set from
        /// get_LongPath_ID only after both the copy and Append_LongPath succeed. An exception after
        /// the name is generated leaves gen_LPFName filled but iLPathID at 0.
        /// </summary>
        void process_LongPath_File(String sSPath, String sExt, out int iLPathID, out string gen_LPFName)
        {
            // Out parameters are given defaults first, so every early exit through the catch
            // leaves the caller with ID 0 and at most a generated name.
            iLPathID = 0; gen_LPFName="";
            try
            {
                log.WriteLog("Calling process_LongPath_File()...", LOG3, SESSION_LOG, "S");
                // sExt is appended as given: with ".txt" the name is a GUID string followed by
                // .txt, and with "txt" no dot is added.
                gen_LPFName = System.Guid.NewGuid().ToString() + sExt;
                string sSFile = sSPath.Substring(sSPath.LastIndexOf("\\") + 1);
                string sDFile = AppendBS(BackupSet_Info.Long_Path) + gen_LPFName;
                log.WriteLog("sSPath - " + sSPath, LOG3, SESSION_LOG, "S");
                log.WriteLog("sDFile - " + sDFile, LOG3, SESSION_LOG, "S");
                try
                {
                    // Creating the Long_Path folder is best effort; if it fails, the error
                    // surfaces at the copy, which throws into the outer catch and leaves iLPathID
                    // at 0.
                    if (!Directory.Exists(BackupSet_Info.Long_Path))
                    {
                        Directory.CreateDirectory(BackupSet_Info.Long_Path);
                    }
                }
                catch (Exception ex)
                {
                }
                // The copy only runs when no file with that name exists, and never overwrites. If
                // one exists, nothing is copied or registered and iLPathID stays 0.
                if (!File.Exists(sDFile))
                {
                    // LongPathFile.Copy from Microsoft.Experimental.IO handles source paths longer
                    // than the usual Windows path limit. The copy must finish before the row is
                    // added, so that an entry is never written for a copy that failed.
                    Microsoft.Experimental.IO.LongPathFile.Copy(sSPath, sDFile, false);
                    if (Append_LongPath(sSPath, gen_LPFName) > 0)
                        iLPathID = get_LongPath_ID(sDFile); 
               }
            }
            catch (Exception ex)
            {
                // Errors from the copy, the insert or the ID lookup are logged at LOG3 and not
                // rethrown; the caller sees them only as a zero ID.
                log.WriteLog("Error(process_LongPath_File) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }
    }
}
