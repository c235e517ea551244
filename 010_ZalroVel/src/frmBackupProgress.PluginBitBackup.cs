/*
 * Plans and records backups of files produced by the SQL Server plugin within the backup progress
 * form. get_Plugin_Backup_Type reads the Catalog table to choose between a full and a differential
 * backup, and turns AllowDifferential on or off against a count or percentage threshold.
 * Append_Catalog_SQL_Plugin writes one Catalog row to the transaction database. process_BB_Plugins
 * fills the shared objBitBkup field, reads the newest Patch row, and then calls
 * Do_Full_Routine_BB_Plugins to copy a new base or Do_Patch_Routine_BB_Plugins to copy a patch
 * into BITBACKUP_TEMPPATH. Both routines register the copy through Append_Catalog_BB_Plugins and
 * set_Patch_Entry, within the session quota tracked in Counter and bSessionQuotaLimitReached.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;
using Delimon.Win32.IO;
using GetDirectorySize;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using RBSysLibNet82;
using VelreVel;
using ScanLibrary;
using System.Net.Sockets;
using ZalroVel;
using System.Timers;
using Microsoft.Win32;
namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        #region "get_Plugin_Backup_Type()"
        /// <summary>
        /// Returns "Full" or "Differential" for the file at sFilepath. The out values carry the
        /// folder to store into, the DependentSN of the newest full entry, and whether no earlier
        /// successful full entry exists. As a side effect it sets RKey.SQL_AllowDifferential and
        /// the AllowDifferential registry value.
        /// </summary>
        private string get_Plugin_Backup_Type(string sFilepath, out string sFolder, out string sDependentSN, out bool bFirstTime)
        {
            int iDiffCount = 0;
            double dClientBytesTransferred = 0;
            // Every out parameter gets a default before the try block. If an exception is caught,
            // the caller receives Full, "Full", an empty or already read DependentSN, and false.
            string sBackupType = "Full"; sFolder = "Full"; sDependentSN = ""; bFirstTime = false;
            
            try
            {
                string sExtention = new System.IO.FileInfo(sFilepath).Extension;
                // LIKE '%name' matches any row whose Filename ends with this file name, so rows
                // for the same name in another folder match too. Single quotes are doubled so the
                // name stays inside the SQL literal. With ORDER BY ID DESC, row 0 is the newest
                // successful (TrfResult = 0) full entry.
                String sQry = "SELECT [ID], [SubFolder], DependentSN, OrigSize FROM [Catalog]  WHERE [Filename] LIKE '%" + System.IO.Path.GetFileName(sFilepath).Replace("'", "''") + "' AND DependentFolder='Full' AND  SetNameID = " + BackupSet_Info.SetNameID + " AND TrfResult = 0  ORDER BY [ID] Desc;";
                log.WriteLog("sQry - " + sQry, LOG3, SESSION_LOG, "S");
                DataTable dtFullEntry = TeldeLioDAL.get_Data(sQry, "dtDependentSN");
                string sPreviousSubFolder = "";
                double iOrigSize = 0;
                long iCatID = 0;
                // A null table or an empty table leaves every value at its default. iCatID then
                // stays 0, and that sends control to the first-time branch below.
                if (dtFullEntry != null && dtFullEntry.Rows.Count > 0)
                {
                    sPreviousSubFolder = (dtFullEntry.Rows[0]["SubFolder"] == DBNull.Value ? "" : Convert.ToString(dtFullEntry.Rows[0]["SubFolder"]));
                    sDependentSN = (dtFullEntry.Rows[0]["DependentSN"] == DBNull.Value ? "" : Convert.ToString(dtFullEntry.Rows[0]["DependentSN"]));
                    iOrigSize = (dtFullEntry.Rows[0]["OrigSize"] == DBNull.Value ? 0 : Convert.ToDouble(dtFullEntry.Rows[0]["OrigSize"]));
                    iCatID = (dtFullEntry.Rows[0]["ID"] == DBNull.Value ? 0 : Convert.ToInt32(dtFullEntry.Rows[0]["ID"]));
                }
                if (iCatID > 0)
                {
                    // The count threshold takes precedence. The percentage threshold is checked
                    // only when SQL_DiffMaxCount is 0 or less.
                    if (RKey.SQL_DiffMaxCount > 0)
                    {
                        // Counts successful non-Full rows whose ID is greater than the newest full
                        // entry's ID, that is, the differentials taken since that full backup.
                        sQry = "SELECT Count([ID]) as NoOfDiffs FROM [Catalog]  WHERE [Filename] LIKE '%" + System.IO.Path.GetFileName(sFilepath).Replace("'", "''") + "' AND DependentFolder <> 'Full' AND  SetNameID = " + BackupSet_Info.SetNameID + " AND TrfResult = 0 AND [ID] > " + iCatID;
                        log.WriteLog("sQry - " + sQry, LOG3, SESSION_LOG, "S");
                        DataTable dtNoOfDiff = TeldeLioDAL.get_Data(sQry, "dtNoOfDiFF");
                        if (dtNoOfDiff != null && dtNoOfDiff.Rows.Count > 0)
                        {
                            iDiffCount = (dtNoOfDiff.Rows[0]["NoOfDiffs"] == DBNull.Value ? 0 : Convert.ToInt32(dtNoOfDiff.Rows[0]["NoOfDiffs"]));
                            // For example, with SQL_DiffMaxCount 5, four earlier differentials
                            // keep differentials allowed and five force a full backup. Each branch
                            // writes both the registry value and RKey.SQL_AllowDifferential so the
                            // two stay in step.
                            if (iDiffCount >= RKey.SQL_DiffMaxCount)
                            {
                                SetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "AllowDifferential", "False");
                                RKey.SQL_AllowDifferential = false;
                                log.WriteLog("Number of differential backups has reached the threshold limit(" + RKey.SQL_DiffMaxCount + "). Force full backup.", LOG1, BACKUP_LOG, "S");
                            }
                            else
                            {
                                SetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "AllowDifferential", "True");
                                log.WriteLog("Number of differential backups has not reached the threshold limit(" + RKey.SQL_DiffMaxCount + "). Do differential backup.", LOG1, BACKUP_LOG, "S");
                                RKey.SQL_AllowDifferential = true;
                            }
                        }
                    }
                    else if (RKey.SQL_DiffPerct > 0)
                    {
                        // Gathers the OrigSize values of successful differentials newer than the
                        // full entry. Only the first returned row is read below.
                        sQry = "SELECT Max([ID]), OrigSize FROM [Catalog]  WHERE [Filename] LIKE '%" + System.IO.Path.GetFileName(sFilepath).Replace("'", "''") + "' AND DependentFolder <> 'Full' AND  SetNameID = " + BackupSet_Info.SetNameID + " AND TrfResult = 0 AND [ID] > " + iCatID + " GROUP BY OrigSize;";
                        log.WriteLog("sQry - " + sQry, LOG3, SESSION_LOG, "S");
                        DataTable dtNoOfDiff = TeldeLioDAL.get_Data(sQry, "dtNoOfDiFF");
                        if (dtNoOfDiff != null && dtNoOfDiff.Rows.Count > 0)
                        {
                            // A later differential's OrigSize is the size measured against the
                            // full entry's size.
                            dClientBytesTransferred = (dtNoOfDiff.Rows[0]["OrigSize"] == DBNull.Value ? 0 : Convert.ToDouble(dtNoOfDiff.Rows[0]["OrigSize"]));
                        }

                        // The ratio is computed only when the threshold, the full size and the
                        // differential size are all positive. A zero full size therefore never
                        // reaches the division.
                        if (RKey.SQL_DiffPerct > 0 && iOrigSize > 0 && dClientBytesTransferred > 0)
                        {
                            // This reduces to dClientBytesTransferred / iOrigSize * 100. For
                            // example, a full of 1000 bytes and a differential of 300 bytes give
                            // 100 - 70 = 30, so a SQL_DiffPerct of 25 forces a full backup.
                            double dDataTransferred = 100 - ((iOrigSize - dClientBytesTransferred) / iOrigSize * 100);
                            if (dDataTransferred >= RKey.SQL_DiffPerct)
                            {
                                SetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "AllowDifferential", "False");
                                RKey.SQL_AllowDifferential = false;
                                log.WriteLog("Differential size has reached the threshold percentage(" + RKey.SQL_DiffPerct + "%). Force full backup.", LOG1, BACKUP_LOG, "S");
                            }
                            else
                            {
                                SetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "AllowDifferential", "True");
                                RKey.SQL_AllowDifferential = true;
                                log.WriteLog("Differential size has not reached the threshold percentage(" + RKey.SQL_DiffPerct + "%). Do differential backup.", LOG1, BACKUP_LOG, "S");
                            }
                        }
                    }

                    // The returned type depends only on whether the newest full entry has a
                    // SubFolder. When it does, the differential is stored in that same subfolder.
                    // The AllowDifferential flag set above is a separate result for callers to
                    // read.
                    if (sPreviousSubFolder != "")
                    {
                        sFolder = sPreviousSubFolder;
                        sBackupType = "Differential";
                    }
                }
                else
                {
                    // No successful full entry exists for this file name in this set, so the
                    // defaults of Full and "Full" stand and bFirstTime tells the caller.
                    log.WriteLog("First time backup. Do Full Backup.", LOG3, SESSION_LOG, "S");
                    bFirstTime = true;
                }
            }
            catch (Exception ex)
            {
                // The exception is logged only, and the method still returns its current values.
                log.WriteLog("Excp(get_Plugin_Backup_Type) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }

            return sBackupType;
        }
        #endregion
        #region "Append_Catalog_SQL_Plugin()"
        /// <summary>
        /// Inserts one Catalog row for a SQL plugin file into the transaction database and advances
        /// Counter.Files_Inserted and Counter.Bytes_Inserted when the insert succeeds. All
        /// exceptions are logged or ignored rather than thrown.
        /// </summary>
        private void Append_Catalog_SQL_Plugin(SQLPlugin objSQLPlugin)
        {
            try
            {
                // A cancelled run or a session quota flag set by the bit-backup routines stops any
                // further rows from being added.
                if (sBackupProgressStatus.ToUpper() == "CANCEL")
                {
                    return;
                }
                #region Session Quota
                if (bSessionQuotaLimitReached) return;
                #endregion

                log.WriteLog("Calling Append_Catalog_SQL_Plugin()...", LOG3, SESSION_LOG, "S");
                //
                if (iTrans_DB_Count == 0)
                {
                    // gen_Trans_DB is called on the first insert (iTrans_DB_Count 0). It is called
                    // again when inserted plus failed files reach 100, 600, 1600, 6600 or 11600,
                    // and after that at every multiple of 11600 + iTrans_DB_Rec_Count.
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
                    // For example, with iTrans_DB_Rec_Count 10000, a new transaction database is
                    // generated at 21600, 43200 and so on. The other checks are tested first
                    // because an else-if chain stops at the first match.
                    gen_Trans_DB();
                }
                //
                string stmt;
                // Each call opens its own connection to the transaction database, so the database
                // produced by gen_Trans_DB above is the one this row goes into.
                using (OleDbConnection conn = new OleDbConnection(DBConn.ConnString_TransDB))
                {
                    conn.Open();
                    try
                    {
                        stmt = "INSERT INTO [Catalog]([DateStamp], SetNameID, Extension, [File], Attributes, [Filename], StoreName, LongPathID, OrigSize, EncryptMethod" +
                            ",  BackupLocation, ModifiedDate, Plugin, DependentFolder, DependentSN, ProcessStage, LPathID,  SubFolder, Patch, PatchName, FullPFolder, StoreMethod, PatchResult) " +
                            " VALUES (@DateStamp, @SetNameID, @Extension, @File, @Attributes, @Filename, @StoreName, @LongPathID, @OrigSize, @EncryptMethod" +
                            ",  @BackupLocation, @ModifiedDate, @Plugin, @DependentFolder, @DependentSN, @ProcessStage, @LPathID,  @SubFolder, @Patch, @PatchName, @FullPFolder, @StoreMethod, @PatchResult)";
                        using (OleDbCommand cmd = new OleDbCommand(stmt, conn))
                        {
                            try
                            {
                                #region Files_Inserted % intScanSize
                                // Only successful inserts count here, unlike the rollover count
                                // above. At 0 inserts intIncCount just becomes 1. At each later
                                // multiple of intScanSize, such as 500 and 1000 with intScanSize
                                // 500, the subfolder moves on before this row is written, so the
                                // row lands in the new subfolder.
                                if ((Counter.Files_Inserted % intScanSize) == 0)
                                {
                                    if (Counter.Files_Inserted != 0)
                                    {
                                        if (intIncCount > 0)
                                        {
                                            IncrementFolder(BackupSet_Info.Next_SubFolder, true);
                                            log.WriteLog("Reset SubFolder - " + BackupSet_Info.Next_SubFolder.ToString(), LOG0, SESSION_LOG, "S");
                                        }
                                        intIncCount = intIncCount + 1;
                                    }
                                    else
                                    {
                                        intIncCount = intIncCount + 1;
                                    }
                                }
                                #endregion

                                // DateStamp and ModifiedDate are stored as strings formatted under
                                // the current culture.
                                cmd.Parameters.AddWithValue("@DateStamp", DateTime.Now.ToString());
                                cmd.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                cmd.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                cmd.Parameters.AddWithValue("@File", objSQLPlugin.FilePath.ToUpper());
                                cmd.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());
                                cmd.Parameters.AddWithValue("@Filename", objSQLPlugin.FilePath);
                                GenerateStoreName objGN = new GenerateStoreName();
                                string sSName;
                                // Files_Inserted + 1 is the ordinal this row will take, because
                                // the counter is increased only after ExecuteNonQuery succeeds.
                                sSName = objGN.StoreNameCreate(objSQLPlugin.FilePath, BackupSet_Info.Next_Extension.ToUpper(), Counter.Files_Inserted + 1, BackupSet_Info.BackupType, 0, "SQL Server");
                                cmd.Parameters.AddWithValue("@StoreName", sSName);
                                cmd.Parameters.AddWithValue("@LongPathID", 0);
                                cmd.Parameters.AddWithValue("@OrigSize", objSQLPlugin.FileSize);
                                cmd.Parameters.AddWithValue("@EncryptMethod", Sch_Prop.EncryptMethod);

                                cmd.Parameters.AddWithValue("@BackupLocation", Sch_Prop.BackupLocation);
                                try
                                {
                                    // A modification date later than dateMax is replaced by the
                                    // current time. The source file's last-write time is also set
                                    // to that time when possible. Failures in either step are
                                    // ignored, and the date from objSQLPlugin is then used.
                                    if (objSQLPlugin.ModifiedDate > dateMax)
                                    {
                                        objSQLPlugin.ModifiedDate = DateTime.Now;
                                        try
                                        {
                                            System.IO.File.SetLastWriteTime(objSQLPlugin.FilePath, objSQLPlugin.ModifiedDate);
                                        }
                                        catch (Exception ex)
                                        {
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                }
                                cmd.Parameters.AddWithValue("@ModifiedDate", objSQLPlugin.ModifiedDate.ToString());
                                cmd.Parameters.AddWithValue("@Plugin", "SQL Server");
                                // DepFolder comes from the caller, while FullPFolder is always
                                // "Full" and DependentSN is always empty for these rows.
                                cmd.Parameters.AddWithValue("@DependentFolder", objSQLPlugin.DepFolder);
                                cmd.Parameters.AddWithValue("@DependentSN", "");
                                cmd.Parameters.AddWithValue("@ProcessStage", "0");
                                cmd.Parameters.AddWithValue("@LPathID", 0);
                                // The subfolder is stored with a leading slash, for example "/" +
                                // Next_SubFolder.
                                cmd.Parameters.AddWithValue("@SubFolder", "/" + BackupSet_Info.Next_SubFolder);
                                cmd.Parameters.AddWithValue("@Patch", 0);
                                cmd.Parameters.AddWithValue("@PatchName", " ");
                                cmd.Parameters.AddWithValue("@FullPFolder", "Full");
                                cmd.Parameters.AddWithValue("@StoreMethod", 1);
                                cmd.Parameters.AddWithValue("@PatchResult", 0);

                                cmd.ExecuteNonQuery();
                                // The counters advance only on a successful insert. A failed
                                // insert leaves the counters unchanged and only logs the
                                // exception.
                                Counter.Files_Inserted++;
                                Counter.Bytes_Inserted += objSQLPlugin.FileSize;
                                log.WriteLog("FILE SELECTED: " + objSQLPlugin.FilePath + "  -  (Orig.Size: " + objSQLPlugin.FileSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Excp(Append_Catalog_SQL_Plugin) - " + ex.Message, LOG3, SESSION_LOG, "S");
                            }
                            cmd.Dispose();
                        }
                    }
                    catch (Exception ex)
                    {
                    }
                    finally
                    {
                        // Closing and disposing again inside the using block leaves the connection
                        // closed whichever way the try ends.
                        conn.Close();
                        conn.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Append_Catalog_SQL_Plugin) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }
        #endregion
        #region "process_BB_Plugins()"
        /// <summary>
        /// Runs the bit-backup path for one plugin file. It builds a new BitBackup in the shared
        /// objBitBkup field, reads the newest Patch row for the file, and then decides between a
        /// full base copy and a patch. bFirstFull skips the lookup, and bSQLFull asks for a new
        /// base even when a Patch row exists.
        /// </summary>
        private void process_BB_Plugins(string sFilepath, string sDepFolder, bool bSQLFull = false,  bool bFirstFull = false)
        {
            Delimon.Win32.IO.FileInfo f = new Delimon.Win32.IO.FileInfo(sFilepath);
            // objBitBkup is a field rather than a local, because the full and patch routines read
            // and update it. It must be set here before either routine is called, and it is
            // cleared again in the finally block.
            objBitBkup = new BitBackup();
            mStat = 0;
           
            try
            {
                log.WriteLog("process_BB_Plugins()... - " + sFilepath, LOG3, SESSION_LOG, "S");
                // The UTC last-write time is converted to universal time again. For a DateTime
                // already marked UTC this leaves the value unchanged.
                objBitBkup.FileName = f.FullName; objBitBkup.FileExt = f.Extension; objBitBkup.ModifiedDate = f.LastWriteTimeUtc;
                // LPathID is 0 at this point, and that value selects which Patch query runs below.
                objBitBkup.ModifiedDate = objBitBkup.ModifiedDate.ToUniversalTime(); objBitBkup.LPathID = 0; objBitBkup.DepFolder = sDepFolder;
                objBitBkup.Last_BasePatchName = "";
                GenerateStoreName objGN = new GenerateStoreName();
                #region Phase 1: Do Full Routine if bFirstFull is true
                // A first-time file gets a new base with type 0 and no Patch lookup.
                if (bFirstFull)
                {
                    log.WriteLog("Phase 1 - First time backup so do full backup", LOG3, SESSION_LOG, "S");

                    Do_Full_Routine_BB_Plugins(f, 0);
                }
                else
                #endregion
                {
                    #region Phase 2: Get details from Patch table
                    log.WriteLog("Phase 2", LOG3, SESSION_LOG, "S");
                    #region Query
                    string sQry = "";
                    // With a long-path ID, the Patch row is matched through Catalog and
                    // LongPaths256 by either the rebuilt source path or the Patch filename.
                    // Without one, the Patch row is matched by the full file name alone.
                    if (objBitBkup.LPathID > 0)
                    {
                        // Access gets a plain string literal. The other database type gets an N
                        // prefix so non-ASCII path characters keep their Unicode form.
                        if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                            sQry = "SELECT Top 1 P.SetNameID, P.CatalogID, P.[FileName], P.BasePatchName, P.PatchCount, P.PatchStatus " +
                                                " FROM (([Patch] P " +
                                                " LEFT JOIN [Catalog] C ON C.[FileName] = P.[FileName] AND P.CatalogID = C.ID) " +
                                                " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.Extension = C.Extension AND C.LPathID = L.LPathID) " +
                                                " WHERE (C.SetNameID = " + BackupSet_Info.SetNameID +
                                                " AND ((L.SourceFolder + '\\' + L.SourceFile) = '" + objBitBkup.FileName.Replace("'", "''") + "' OR P.[Filename] = '" + objBitBkup.FileName.Replace("'", "''") + "') " +
                                                " AND P.CatalogID > 0) " +
                                                " ORDER BY CatalogID DESC";
                        else
                            sQry = "SELECT TOP 1 P.SetNameID, P.CatalogID, P.[FileName], P.BasePatchName, P.PatchCount, P.PatchStatus " +
                                                " FROM [Patch] P " +
                                                " LEFT OUTER JOIN [Catalog] C ON C.[FileName] = P.[FileName] AND P.CatalogID = C.ID " +
                                                " LEFT OUTER JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.Extension = C.Extension AND C.LPathID = L.LPathID " +
                                                " WHERE (C.SetNameID = " + BackupSet_Info.SetNameID +
                                                " AND ((L.SourceFolder + '\\' + L.SourceFile) = N'" + objBitBkup.FileName.Replace("'", "''") + "' OR P.[Filename] = N'" + objBitBkup.FileName.Replace("'", "''") + "') " +
                                                " AND P.CatalogID > 0) " +
                                                " ORDER BY CatalogID DESC";

                    }
                    else
                    {
                        // TOP 1 with ORDER BY CatalogID DESC picks the newest Patch row that is
                        // linked to a catalog entry.
                        if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                            sQry = "SELECT TOP 1 * FROM [Patch] WHERE CatalogID > 0 AND SetNameID = " + BackupSet_Info.SetNameID + " AND CatalogID > 0 AND [FileName] = '" + f.FullName.Replace("'", "''") + "' ORDER BY CatalogID DESC";
                        else
                            sQry = "SELECT TOP 1 * FROM [Patch] WHERE CatalogID > 0 AND SetNameID = " + BackupSet_Info.SetNameID + " AND CatalogID > 0 AND [FileName] = N'" + f.FullName.Replace("'", "''") + "' ORDER BY CatalogID DESC";
                    }
                    #endregion
                    log.WriteLog("QUERY - " + sQry, LOG3, SESSION_LOG, "S");

                    DataTable dt = new DataTable();
                    dt = TeldeLioDAL.get_Data(sQry, "Patch");
                    // A null result skips this whole section. CatalogID then stays at its initial
                    // value, and Phase 3 decides on that value alone.
                    if (dt != null)
                    {
                        #region Get details from Patch table if available and values returned
                        if (dt.Rows.Count > 0)
                        {
                            // The newest Patch row supplies the current chain: how many patches
                            // exist, which catalog entry it belongs to, and the base file name in
                            // the working folder.
                            objBitBkup.PatchCount = Convert.ToInt64(dt.Rows[0]["PatchCount"] ?? "0");
                            objBitBkup.CatalogID = Convert.ToInt64(dt.Rows[0]["CatalogID"] ?? "0");
                            objBitBkup.BasePatchName = Convert.ToString(dt.Rows[0]["BasePatchName"] ?? "");
                        }
                        else
                        {
                            log.WriteLog("Phase 2.1 - File may be added newly.", LOG3, SESSION_LOG, "S");
                            log.WriteLog("NEW FILE(File may be added newly) - " + sFilepath, LOG3, BACKUP_LOG, "S");
                            // Without a Patch row the file has no chain yet, so a new base is made
                            // with type 0.
                            Do_Full_Routine_BB_Plugins(f, 0);
                            // Clearing bSQLFull stops Phase 3 from making a second full copy of a
                            // file that just received its base.
                            if (bSQLFull) bSQLFull = false;
                        }
                        #endregion
                    }
                    try
                    {
                        // dt can be null when get_Data returns null. The empty catch absorbs the
                        // resulting exception.
                        dt.Dispose();
                    }
                    catch (Exception ex) { }
                    #endregion

                    //Phase 3

                    log.WriteLog("Phase 3", LOG3, SESSION_LOG, "S");

                    // A requested SQL full keeps the old base name in Last_BasePatchName before
                    // the full routine replaces BasePatchName with a new one.
                    if (bSQLFull)
                    {
                        objBitBkup.Last_BasePatchName = objBitBkup.BasePatchName;
                        Do_Full_Routine_BB_Plugins(f, 2);  //2 - SQL Full
                    }
                    else if (objBitBkup.CatalogID != 0)
                    {
                        // An existing chain is extended with a patch only when its base file is
                        // still present in BITBACKUP_TEMPPATH. Otherwise
                        // Do_Full_Routine_BB_Delimon is called with type 2 after the old base name
                        // is saved.
                        if (!System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName))
                        {
                            log.WriteLog("Base file not exists, do full backup - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG0, BACKUP_LOG, "S");
                            objBitBkup.Last_BasePatchName = objBitBkup.BasePatchName;
                            Do_Full_Routine_BB_Delimon(f, 2); //2 - SQL Full
                        }
                        else
                            Do_Patch_Routine_BB_Plugins(f, false);

                    }
               
                }
    
            }
          
            catch (Exception ex)
            {
                log.WriteLog("Excp(process_BB_Plugins) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
           finally
            {
                // Clearing objBitBkup here means the routines above must be called only while this
                // method is running.
                f = null;
                objBitBkup = null;
            }
           
        }
        #endregion
        #region Do_Full_Routine_BB_Plugins
        /// <summary>
        /// Makes a new base copy of f in BITBACKUP_TEMPPATH and registers it through
        /// Append_Catalog_BB_Plugins and set_Patch_Entry. iType is passed on to set_Patch_Entry: 0
        /// for a first or new file and 2 for a SQL full in the callers above. The routine relies on
        /// objBitBkup already being set by process_BB_Plugins.
        /// </summary>
        private void Do_Full_Routine_BB_Plugins(Delimon.Win32.IO.FileInfo f, int iType)
        {
            GenerateStoreName objGN = new GenerateStoreName();
            try
            {
                log.WriteLog("Calling Do_Full_Routine_BB_Plugins()...", LOG3, SESSION_LOG, "S");
                #region Get base file name
                // The base name is generated from either the file's own path or LPFileName,
                // together with the set's next extension and the file length.
                if (objBitBkup.LPathID == 0)
                {
                    objBitBkup.BasePatchName = objGN.GenBaseFileName(f.FullName, BackupSet_Info.Next_Extension, f.Length, false);
                }
                else
                {
                    objBitBkup.BasePatchName = objGN.GenBaseFileName(objBitBkup.LPFileName, BackupSet_Info.Next_Extension, f.Length, false);
                }
                #endregion
                #region Copy base into working folder(ie: BITBACKUP_TEMPPATH)
                // Both the working folder and its extension subfolder are created when missing,
                // and the copy runs only when both exist.
                if (!System.IO.Directory.Exists(BITBACKUP_TEMPPATH))
                    System.IO.Directory.CreateDirectory(BITBACKUP_TEMPPATH);
                if (System.IO.Directory.Exists(BITBACKUP_TEMPPATH))
                {
                    if (!System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                        System.IO.Directory.CreateDirectory(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension);
                    if (System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                    {
                        // The copy overwrites any earlier file with the same base name. The
                        // one-second sleep is a pause before the size is read.
                        if (objBitBkup.LPathID == 0)
                            Delimon.Win32.IO.File.Copy(f.FullName, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, true);
                        else
                            Delimon.Win32.IO.File.Copy(objBitBkup.LPFileName, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, true);
                        Thread.Sleep(1000);
                    }
                }
                #endregion
                objBitBkup.FileName = f.FullName.ToString(); objBitBkup.FileExt = f.Extension.ToString();
                // Patch 1 marks this entry as a base. CatalogID, PatchCount and PatchStatus are
                // reset to 0 because a new base starts a new chain.
                objBitBkup.FileSize = new Delimon.Win32.IO.FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName).Length;
                objBitBkup.Patch = 1; objBitBkup.PatchName = ""; objBitBkup.FullPFolder = "Full"; objBitBkup.PatchResult = 0;
                objBitBkup.CatalogID = 0; objBitBkup.PatchCount = 0; objBitBkup.PatchStatus = 0;

                #region Do Check loop for copying Base is 100% completed else wait
                // Polls once a second until the base file exists in the working folder.
                while (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName) == false) //wait till copy get completed
                {
                    log.WriteLog("Copying base(wait)..." + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG3, SESSION_LOG, "S");
                    Thread.Sleep(1000);
                }
                // The size is read again after the wait, and the copy's size is what counts
                // against the session quota. A zero size is only logged, and the file is still
                // registered.
                objBitBkup.FileSize = new Delimon.Win32.IO.FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName).Length;
                if (objBitBkup.FileSize == 0)
                {
                    log.WriteLog("Base file size is zero - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG0, BACKUP_LOG, "S");
                }
                #endregion
                if (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName))
                {
                    #region Session Quota
                    // The quota applies only after at least one file is inserted and only when a
                    // quota is set. The first file of a session is therefore always registered,
                    // whatever its size.
                    if (Counter.Files_Inserted > 0 && Sch_Prop.SizeLimitSessionQuota > 0)
                    {
                        // SizeLimitSessionQuota is in megabytes. For example, 10 gives 10485760
                        // bytes, and a file is added only while the running bytes plus its size
                        // stay within that limit.
                        if (Counter.Bytes_Inserted < (Sch_Prop.SizeLimitSessionQuota * 1024 * 1024))
                        {
                            if ((objBitBkup.FileSize + Counter.Bytes_Inserted) <= (Sch_Prop.SizeLimitSessionQuota * 1024 * 1024))
                            {
                                log.WriteLog("Base size - " + objBitBkup.FileSize.ToString(), LOG3, SESSION_LOG, "S");
                                // set_Patch_Entry runs only when Append_Catalog_BB_Plugins returns
                                // a positive value, so the Patch table is not updated for a failed
                                // catalog insert.
                                if (Append_Catalog_BB_Plugins(objBitBkup) > 0)
                                {
                                    set_Patch_Entry(objBitBkup, iType);
                                }
                                else
                                {
                                    log.WriteLog("Catalog & Patch table not updated properly.", LOG0, SESSION_LOG, "S");
                                }
                            }
                            else
                            {
                                log.WriteLog("SKIPPED(Session Quota Limt Exceeded) : File - " + f.FullName + ", Size - " + SizeSuffix(objBitBkup.FileSize), LOG0, BACKUP_LOG, "S");
                            }
                        }
                        // Compares the inserted file count with SessionQuotaLimit_99Percent. Once
                        // reached, the flag makes Append_Catalog_SQL_Plugin return early for every
                        // later file.
                        if (Counter.Files_Inserted >= SessionQuotaLimit_99Percent)
                        {
                            log.WriteLog("Session Quota Limit reached 99 percent.", LOG0, BACKUP_LOG, "S");
                            bSessionQuotaLimitReached = true;
                        }
                    }
                    else
                    #endregion
                    {
                        // Without a quota, or for the first file, the base is registered directly.
                        log.WriteLog("Base size - " + objBitBkup.FileSize.ToString(), LOG3, SESSION_LOG, "S");
                        if (Append_Catalog_BB_Plugins(objBitBkup) > 0)
                        {
                            set_Patch_Entry(objBitBkup, iType);
                        }
                        else
                        {
                            log.WriteLog("Catalog & Patch table not updated properly.", LOG0, SESSION_LOG, "S");
                        }
                    }
                }
                else
                {
                    log.WriteLog("Base file not exists - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.BasePatchName, LOG0, BACKUP_LOG, "S");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Do_Full_Routine_BB_Plugins) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            finally
            {
                f = null;
            }
        }
        #endregion
        #region Do_Patch_Routine_BB_Plugins
        /// <summary>
        /// Copies the current file as the next patch in an existing chain and registers it with
        /// type 1. When IsPatchDone is true the copy is skipped and the PatchName already held in
        /// objBitBkup is used. The routine relies on objBitBkup holding PatchCount and
        /// BasePatchName from the Patch lookup.
        /// </summary>
        private void Do_Patch_Routine_BB_Plugins(Delimon.Win32.IO.FileInfo f, bool IsPatchDone = false)
        {
            GenerateStoreName objGN = new GenerateStoreName();
            log.WriteLog("Calling Do_Patch_Routine_BB_Plugins()...", LOG3, SESSION_LOG, "S");
            try
            {
                if (!System.IO.Directory.Exists(BITBACKUP_TEMPPATH))
                    System.IO.Directory.CreateDirectory(BITBACKUP_TEMPPATH);
                if (System.IO.Directory.Exists(BITBACKUP_TEMPPATH) && IsPatchDone == false) //2.4.5.3 Is Patch done -If metadata already exist then do not copy patch to working folder. Because, we need to append this in last of the already created final patch. 
                {
                    #region Copy patch into working path(BITBACKUP_TEMPPATH)
                    // The patch name is built from the PatchCount before it is incremented below.
                    // With PatchCount 3, for example, the name is generated for 3 and the stored
                    // count becomes 4.
                    if (objBitBkup.LPathID == 0)
                        objBitBkup.PatchName = objGN.GenTargetFileName(f.FullName, objBitBkup.PatchCount, BackupSet_Info.Next_Extension, f.Length);
                    else
                        objBitBkup.PatchName = objGN.GenTargetFileName(objBitBkup.LPFileName, objBitBkup.PatchCount, BackupSet_Info.Next_Extension, f.Length);

                    if (!System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                        System.IO.Directory.CreateDirectory(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension);
                    if (System.IO.Directory.Exists(AppendBS(BITBACKUP_TEMPPATH) + BackupSet_Info.Next_Extension))
                    {
                        if (objBitBkup.LPathID == 0)
                            Delimon.Win32.IO.File.Copy(f.FullName, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, true);
                        else
                            Delimon.Win32.IO.File.Copy(objBitBkup.LPFileName, AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, true);
                        Thread.Sleep(1000);
                    }
                    #endregion
                    #region Wait until copy get completed
                    // Polls once a second until the patch file exists in the working folder.
                    while (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName) == false) //wait till copy get completed
                    {
                        log.WriteLog("Copying patch(wait)..." + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, LOG3, SESSION_LOG, "S");
                        Thread.Sleep(1000);
                    }
                    #endregion
                }

                objBitBkup.FileName = f.FullName.ToString(); objBitBkup.FileExt = f.Extension.ToString();
                // Patch 2 marks this entry as a patch. Its size is the size of the copy in the
                // working folder.
                objBitBkup.Patch = 2; objBitBkup.FileSize = new System.IO.FileInfo(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName).Length;
                if (objBitBkup.FileSize == 0)
                {
                    log.WriteLog("Patch file size is zero - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, LOG0, BACKUP_LOG, "S");
                }
                // FullPFolder is the base name's folder part with a leading slash. "ABC\\x" gives
                // "/ABC", and a name without a backslash gives its first three characters, so
                // "XYZfile" gives "/XYZ". A name shorter than three characters throws, and the
                // exception is logged below.
                if (objBitBkup.BasePatchName.Contains("\\"))
                    objBitBkup.FullPFolder = "/" + objBitBkup.BasePatchName.Substring(0, objBitBkup.BasePatchName.IndexOf("\\"));
                else
                    objBitBkup.FullPFolder = "/" + objBitBkup.BasePatchName.Substring(0, 3);

                // CatalogID is reset so that the new catalog entry, not the old one, is linked.
                // PatchCount becomes the number of patches including this one.
                objBitBkup.CatalogID = 0; objBitBkup.PatchCount = objBitBkup.PatchCount + 1; objBitBkup.PatchStatus = 0;
                objBitBkup.PatchResult = 0;
                if (System.IO.File.Exists(AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName))
                {
                    #region Session Quota
                    // The same session quota rules as in the full routine apply. The quota is
                    // checked only after the first inserted file, and the limit is in megabytes.
                    if (Counter.Files_Inserted > 0 && Sch_Prop.SizeLimitSessionQuota > 0)
                    {
                        if (Counter.Bytes_Inserted < (Sch_Prop.SizeLimitSessionQuota * 1024 * 1024))
                        {
                            if ((objBitBkup.FileSize + Counter.Bytes_Inserted) <= (Sch_Prop.SizeLimitSessionQuota * 1024 * 1024))
                            {
                                if (Append_Catalog_BB_Plugins(objBitBkup) > 0)
                                {
                                    // Type 1 tells set_Patch_Entry that this entry is a patch, as
                                    // opposed to 0 or 2 used for new bases.
                                    set_Patch_Entry(objBitBkup, 1);
                                }
                                else
                                {
                                    log.WriteLog("Catalog & Patch table not updated properly.", LOG0, SESSION_LOG, "S");
                                }
                            }
                            else
                            {
                                log.WriteLog("SKIPPED(Session Quota Limt Exceeded) : File - " + f.FullName + ", Size - " + SizeSuffix(objBitBkup.FileSize), LOG0, BACKUP_LOG, "S");
                            }
                        }
                        if (Counter.Files_Inserted >= SessionQuotaLimit_99Percent)
                        {
                            log.WriteLog("Session Quota Limit reached 99 percent.", LOG0, BACKUP_LOG, "S");
                            bSessionQuotaLimitReached = true;
                        }
                    }
                    else
                    #endregion
                    {
                        if (Append_Catalog_BB_Plugins(objBitBkup) > 0)
                        {
                            set_Patch_Entry(objBitBkup, 1);
                        }
                        else
                        {
                            log.WriteLog("Catalog & Patch table not updated properly.", LOG0, SESSION_LOG, "S");
                        }
                    }
                }
                else
                {
                    // A patch copy that is missing is only logged, and nothing is written to
                    // Catalog or Patch.
                    log.WriteLog("Patch file not exists - " + AppendBS(BITBACKUP_TEMPPATH) + objBitBkup.PatchName, LOG0, BACKUP_LOG, "S");
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Do_Patch_Routine_BB_Plugins) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
            finally
            {
                f = null;
            }
        }
        #endregion
    }
}
