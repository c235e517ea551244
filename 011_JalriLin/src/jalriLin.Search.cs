/*
 * Fills the restore or delete selection list from the backup catalog, and records or clears a
 * file's delete mark when it is checked. The search handler first picks the status text language
 * and reconnects to the Access (OleDb) or SQL Server catalog. It then refreshes the catalog file
 * index and loads the long path data for the chosen set. For each query row it resolves a display
 * path, builds a cRestore item, and hands the item to the UI under a group label, with a running
 * count in the status bar. VMware and Hyper-V rows share caches across rows, so their grouping
 * depends on row order. The check handler writes to the same catalog through the same connection
 * fields and InitiateConnection.
 */
using System;
using System.Collections;
using System.Data.OleDb;
using System.Data;
using System.Windows.Forms;
using System.Drawing;
using System.IO;

using Microsoft.Win32;
using System.Data.SqlClient;

using Restore.UIControls;



namespace JalriLin
{
    /// <summary>
    /// Summary for the jalriLin.
    /// </summary>
    public partial class jalriLin : System.Windows.Forms.Form
    {
        /// <summary>
        /// Runs when the restore UI starts a search. It refreshes the catalog file index, queries
        /// the catalog and adds one list item per matching row, grouped by source. The OleDb branch
        /// (DBType 0) and the SqlClient branch (DBType 1) follow the same steps, and any other
        /// DBType lists nothing.
        /// </summary>
        private void GarleVikUI_SearchStarted(object sender, SelectInfoEventArgs e)
        {
            Manager.WriteLog("CALLING - GarleVikUI_SearchStarted()...", 3);
            // Only one of these two readers is used in a call, picked by Manager.DBType. The other
            // one stays unassigned for the whole call.
            OleDbDataReader drBackupSet;
            SqlDataReader drBackupSetSQL;

            bool AllBkpSet = false;
            // lngBackupID first holds the searched set's ID, which feeds Manager.strLPID and the
            // query. Inside the row loops it is overwritten with each row's SetNameID, so after
            // the first row it no longer names the searched set.
            long lngBackupID = 0;
            // TypeName and GroupName are recomputed on every row. GroupName is the list group a
            // row lands in, except for VMware and Hyper-V rows, which use their own labels.
            string TypeName = "";
            string GroupName = "";

            // sFileName has several meanings within one row. It first holds the Extension column,
            // then the item's FileName, and then the display text with the date suffix added.
            string sFileName = "";
            // lngCount is shared by both branches and starts at 0. Only the branch for the current
            // DBType adds to it, so the final status counts rows from a single reader.
            long lngCount = 0;
            DateTime dtFileDateStamp;
            // A new cRestore is built for every row, and that object is the one handed to the UI
            // with the row's display name.
            cRestore cRestoreItem;
            string strLongPathName = null;
            string PatchName = null;
            // BackupID is the catalog row ID, not the set ID. It is passed first to cRestore and
            // is the key for the older long path lookup.
            long BackupID;
            double OrigSize;

            string strDepFolder;
            double lPrepSize;
            int lStoreMthd;
            string strStoreName, sSubFolder;
            int lEncryptMthd;
            string strAttributes;
            string strPlugIn;
            string strFullPFolder;
            long PatchID = 0;
            // Within a row, VMSourceName and HvSourceName always get the same value: the File
            // column, or the resolved long path when File is null. They seed the VMware and
            // Hyper-V caches.
            string VMSourceName = null;
            string HvSourceName = null;
            ArrayList vmPlugins = new ArrayList();

            // bPatchExists is recomputed on every row from the resolved patch path, so it never
            // carries a value over from the row before.
            bool bPatchExists = false;
            string sPatchName;
            string strPatchName = null;
            ArrayList HvPath = new ArrayList();



            // The empty table is only a starting value. GetLongPathFile replaces it on rows that
            // need the older lookup, and the table fetched last stays here between rows.
            DataTable dtLongPath = new DataTable();

            RegistryKey HKLM = Registry.LocalMachine;
            RegistryKey HKLM_GRP_Settings;

            // OpenSubKey with one argument opens the Settings key read-only, and it returns null
            // when the key does not exist.
            HKLM_GRP_Settings = HKLM.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");


            // The language file is looked up only for a culture other than "English US". With no
            // culture or with "English US", bLoadCustom keeps whatever value it already had.
            if (gCulture != null && gCulture != "English US")
            {
                // langfile and bLoadCustom are fields. The values set here are also read by the
                // per-row status updates and by the final status text further down.
                langfile = GetLangFilePath(gCulture);
                if (langfile != null)
                {
                    // bLoadCustom is true only when a path came back and the file exists on disk
                    // at this moment.
                    if (File.Exists(langfile))
                    {
                        bLoadCustom = true;
                    }
                    else
                    {
                        bLoadCustom = false;
                    }
                }
                else
                {
                    bLoadCustom = false;
                }
            }

            // loading please wait
            if (bLoadCustom)
            {
                // The third argument is the fallback text, used when the language file has no
                // MsgLoading entry.
                sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", @"Loading Please Wait ...");
            }
            else
            {
                // Without a usable language file, the English text is used directly and no file is
                // read.
                sMsg1 = @"Loading Please Wait ...";
            }

            // The loading text is shown before the reconnect and index work below, so it stays
            // visible while those steps run.
            GarleVikUI.AddStatus(sMsg1);
            // The temp path is passed to the UI before any rows are added.
            GarleVikUI.setTempPathParams(getRefPath(), "");


            try
            {
                // The connection is reopened when it is missing or not open. A failure here is
                // only logged, so the query below can still run and fail inside its own try block.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    // The null test and the State test are separate. After InitiateConnection runs
                    // for a null connection the State test still runs, so a connection that is
                    // still not open gets a second InitiateConnection call.
                    if (oleDB == null)
                    {
                        InitiateConnection();
                    }
                    // If oleDB is still null after InitiateConnection, reading State throws, and
                    // the catch below only logs the error.
                    if (oleDB.State != ConnectionState.Open)
                    {
                        InitiateConnection();
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    // The SQL Server branch repeats the same two-step reconnect on sqlConn.
                    if (sqlConn == null)
                    {
                        InitiateConnection();
                    }
                    if (sqlConn.State != ConnectionState.Open)
                    {
                        InitiateConnection();
                    }
                }
            }
            catch(Exception ex)
            {
                // The "(1)" marks this as the reconnect step. It tells this entry apart from the
                // query failure logged later under the same method name.
                Manager.WriteLog("ERROR in GarleVikUI_SearchStarted(1) - " + ex.Message);
            }


            // BEGIN ... add new fields for LongPath Upgrade January 2011
            try
            {
                // All index work finishes before the set ID is resolved and before either query
                // runs.
                Manager.WriteLog("Updating catalog file index...", 3);

                // The file index steps run in this order: add, reset, fill, then update. Each step
                // works on the result of the one before it.
                add_FileIndex();

                FileIndex_Reset();

                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    // The Access fill is repeated until lngFileIndexCatID is back to 0 after a
                    // call. Each call must eventually leave it at 0, or this loop never ends.
                    lngFileIndexCatID = 0;
                    // lngFileIndexCatID is a field written by Update_FileIndex_MDB. It is set to 0
                    // before the first call, so the loop depends only on the value each call
                    // leaves behind.
                    Update_FileIndex_MDB();

                    while (lngFileIndexCatID != 0)
                    {
                        // The while condition already guarantees this is false on entry. Leaving
                        // it out does not change behaviour.
                        if (lngFileIndexCatID == 0)
                            break;
                        Update_FileIndex_MDB();
                    }
                  
                }
                // The SQL Server back end fills the index in a single call, with no loop.
                if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    // An exception in any step skips every step after it, including
                    // update_FileIndex, and goes to the catch below.
                    Update_FileIndex_BackEnd();
                }

                // update_FileIndex runs for both back ends, after the fill that matches the
                // current DBType.
                update_FileIndex();

                // This line is logged only when every index step finished without an exception.
                Manager.WriteLog("Catalog file index updated.", 3);
            }
            catch (Exception ex)
            {
                // A failed index update is logged, and the search continues with the catalog as it
                // stands.
                Manager.WriteLog("Error - " + ex.Message);
            }
            // END ... add new fields for LongPath Upgrade January 2011


            if (e.BackupSet != "")
            {
                // Only an exactly empty BackupSet counts as all sets. Any other text, including
                // spaces, is passed to getBackupSetID.
                lngBackupID = getBackupSetID(e.BackupSet);
            }
            else
            {
                // lngBackupID stays 0 here. The queries receive AllBkpSet as true instead of a set
                // ID.
                AllBkpSet = true;
            }

            // Manager.strLPID holds the set ID as text, for example "0" when no set is chosen. It
            // is set, and GetLongPaths is called with it, before any rows are read.
            Manager.strLPID = lngBackupID.ToString();
            // GetLongPaths runs once per search with the set ID text. It runs before the row
            // loops, which scan dsLongPaths256 for each row's LPathID.
            GetLongPaths(Manager.strLPID, "");

            // The VMware and Hyper-V trackers live outside the row loop, so grouping depends on
            // row order. A run of consecutive rows from one source shares a cache value.
            string strVmSrtPath = "";
            // vmCache holds the source path for the current run of VMware rows. An empty string
            // means no run is open.
            string vmCache = "";            
            // bVMAdd starts true and changes only on VMware rows. It is read only for VMware rows,
            // so the value a non-VMware row leaves behind does not matter.
            bool bVMAdd = true;

            // vmlst collects every derived VMware and Hyper-V path seen during this search and is
            // never cleared. A repeated path is therefore caught even when other rows came between
            // the two copies.
            ArrayList vmlst = new ArrayList();
            // hvSrc is the Hyper-V group label. Every non-Hyper-V row empties it.
            string hvSrc = "";
            string hvCache = "";
            bool bHVAdd = true;
            ArrayList hvSrcPath = new ArrayList();

            // The DBType value is logged, so the log shows which of the two branches below ran.
            Manager.WriteLog("Manager.DBType - " + Manager.DBType.ToString());

            if (Manager.DBType == Manager.eDataBaseType.MDB)
            {
                try
                {
                    // Every search field from the event is passed to the query as it arrived.
                    // Apart from the VMware duplicate check, this method adds no filtering of its
                    // own.
                    drBackupSet = RestoreQuery(lngBackupID, e.Latest, e.SearchString, e.DateFrom, e.DateTo, AllBkpSet, e.AllDate, e.SearchDate, e.BackupLocation);
                    int iFieldCount = drBackupSet.FieldCount;
                    Manager.WriteLog("Number of Fields in Reader :" + iFieldCount.ToString());

                    if (drBackupSet != null)
                    {
                        // Each Read moves to the next row. Every per-row value below is reassigned
                        // on each row, and only the VMware and Hyper-V trackers carry over between
                        // rows.
                        while (drBackupSet.Read())
                        {
                            // A null or empty ID becomes 0, so the row is still listed.
                            if (!drBackupSet["ID"].Equals(DBNull.Value) && Convert.ToString(drBackupSet["ID"]) != "")
                            {
                                // Convert.ToInt32 throws for an ID outside the int range, and that
                                // exception ends the listing through the outer catch.
                                BackupID = Convert.ToInt32(drBackupSet["ID"]);
                            }
                            else
                            {
                                // A row with no ID is still listed, and its item gets catalog ID
                                // 0.
                                BackupID = 0;
                            }

                            // Convert.ToString turns DBNull into an empty string, so a null
                            // LPathID and an empty one are treated the same below.
                            string sLongPathID = Convert.ToString(drBackupSet.GetValue(drBackupSet.GetOrdinal("LPathID")));
                            bool bLPPresent = false;
                            long lngLPathID1 = 0;

                            // OrigName is read first, so the older-table test below can see
                            // whether it is empty.
                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("OrigName")) == DBNull.Value)
                            {
                                // A null OrigName becomes an empty string, so the empty tests
                                // below treat null and empty alike.
                                strLongPathName = "";
                            }
                            else
                            {
                                strLongPathName = drBackupSet.GetString(drBackupSet.GetOrdinal("OrigName"));
                            }

                            // A row with neither an LPathID nor an OrigName falls back to the
                            // older LongPath table, looked up by catalog ID. Only the first
                            // returned row is used.
                            if (string.IsNullOrEmpty(sLongPathID) && string.IsNullOrEmpty(strLongPathName))
                            {
                                Manager.WriteLog("Inside LongPaths OLD DEFINITION SECTION...", 3);

                                // BackupID here is this row's catalog ID, which is the key for the
                                // older lookup.
                                dtLongPath = GetLongPathFile(BackupID);
                                if (dtLongPath != null && dtLongPath.Rows.Count > 0)
                                {
                                    strLongPathName = dtLongPath.Rows[0]["LongPath"].ToString();
                                    Manager.WriteLog("File Name From LongPath Table" + strLongPathName);
                                }
                                else
                                {
                                    // To reach this line OrigName was already empty, so this
                                    // fallback yields the same empty column again. A DBNull value
                                    // makes GetString throw into the outer catch.
                                    strLongPathName = drBackupSet.GetString(drBackupSet.GetOrdinal("OrigName"));
                                }
                            }

                            // A blank LPathID or "0" means the row has no entry in the long path
                            // set.
                            if (!string.IsNullOrEmpty(sLongPathID) && sLongPathID.Trim() != "0")
                            {
                                bLPPresent = true;
                                // Convert.ToInt32 parses the text. An LPathID that is not a whole
                                // number within int range throws into the outer catch.
                                lngLPathID1 = Convert.ToInt32(sLongPathID);
                            }

                            // LongPath ...

                            if (!bLPPresent)
                            {
                                // Without a long path entry, the name from OrigName or from the
                                // older table stands. OrigName is read again only if that name is
                                // still empty.
                                if (string.IsNullOrEmpty(strLongPathName))
                                    strLongPathName = drBackupSet.GetString(drBackupSet.GetOrdinal("OrigName"));
                            }
                            else
                            {
                                if (dsLongPaths256 != null && dsLongPaths256.Rows.Count > 0)
                                {
                                    // This is a linear scan, and the first matching LPathID wins.
                                    // If nothing matches, the name keeps its OrigName value.
                                    // Example: SourceFolder "C:\Data" and SourceFile "a.txt" give
                                    // "C:\Data\a.txt".
                                    for (int il = 0; il < dsLongPaths256.Rows.Count; il++)
                                    {
                                        // Each table row's LPathID goes through Convert.ToInt32,
                                        // so a null LPathID in the table throws rather than being
                                        // skipped.
                                        if (lngLPathID1 == Convert.ToInt32(dsLongPaths256.Rows[il]["LPathID"]))
                                        {
                                            strLongPathName = Convert.ToString(dsLongPaths256.Rows[il]["SourceFolder"]) + "\\" + Convert.ToString(dsLongPaths256.Rows[il]["SourceFile"]);
                                            break;
                                        }
                                    }
                                    
                                }
                                else
                                {
                                    // With no long path table loaded, a row that does have an
                                    // LPathID still falls back to its OrigName.
                                    strLongPathName = drBackupSet.GetString(drBackupSet.GetOrdinal("OrigName"));
                                }
                            }
                            // The last fallback: an empty name is replaced by OrigName.
                            if (string.IsNullOrEmpty(strLongPathName))
                                strLongPathName = drBackupSet.GetString(drBackupSet.GetOrdinal("OrigName"));

                            // If File is null, both VM source names use the resolved long path
                            // name.
                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("File")) == DBNull.Value)
                            {
                                VMSourceName = strLongPathName;
                                HvSourceName = strLongPathName;
                            }
                            else
                            {
                                // When File is present, both source names take that column, and
                                // the VMware and Hyper-V caches below are seeded from it.
                                VMSourceName = drBackupSet.GetString(drBackupSet.GetOrdinal("File"));
                                HvSourceName = drBackupSet.GetString(drBackupSet.GetOrdinal("File"));
                            }

                            // At this point sFileName holds the Extension column. It is
                            // overwritten later from cRestoreItem.FileName.
                            sFileName = drBackupSet.GetString(drBackupSet.GetOrdinal("Extension"));
                            // From here on, lngBackupID holds this row's SetNameID, which is the
                            // value the cRestore item receives.
                            lngBackupID = drBackupSet.GetInt32(drBackupSet.GetOrdinal("SetNameID"));
                            // DateStamp and Attributes are read with no null check, so a null in
                            // either column throws into the outer catch. The Attributes text goes
                            // through GarleVikUI.DecryptString before it is stored on the item.
                            dtFileDateStamp = drBackupSet.GetDateTime(drBackupSet.GetOrdinal("DateStamp"));
                            strAttributes = GarleVikUI.DecryptString(drBackupSet.GetString(drBackupSet.GetOrdinal("Attributes")));
                            // A null StoreMethod is taken as 0, and 0 then selects the Filename
                            // plus Extension store name.
                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("StoreMethod")) == DBNull.Value)
                            {
                                lStoreMthd = 0;
                            }
                            else
                            {
                                lStoreMthd = drBackupSet.GetInt32(drBackupSet.GetOrdinal("StoreMethod"));
                            }
                            // Store method 0 means the stored object is Filename plus "." plus
                            // Extension. For example, "abc" and "dat" give "abc.dat". Any other
                            // method uses the StoreName column as it is.
                            if (lStoreMthd == 0)
                            {
                                strStoreName = drBackupSet.GetString(drBackupSet.GetOrdinal("Filename")) + "." + sFileName;
                            }
                            else
                            {
                                // For a non-zero method, StoreName is read without a null check.
                                strStoreName = drBackupSet.GetString(drBackupSet.GetOrdinal("StoreName"));
                            }
                            // A null EncryptMethod becomes 0. The value is passed to cRestore
                            // unchanged.
                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("EncryptMethod")) == DBNull.Value)
                            {
                                lEncryptMthd = 0;
                            }
                            else
                            {
                                lEncryptMthd = drBackupSet.GetInt32(drBackupSet.GetOrdinal("EncryptMethod"));
                            }
                            // A null SubFolder becomes an empty string before it is passed to the
                            // item.
                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("SubFolder")) == DBNull.Value)
                            {
                                sSubFolder = "";
                            }
                            else
                            {
                                sSubFolder = drBackupSet.GetString(drBackupSet.GetOrdinal("SubFolder"));
                            }
                            // GetDouble needs a double-typed column, and a null size becomes 0.
                            // OrigSize and PrepSize are passed on unchanged.
                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("OrigSize")) == DBNull.Value)
                            {
                                OrigSize = 0;
                            }
                            else
                            {
                                OrigSize = drBackupSet.GetDouble(drBackupSet.GetOrdinal("OrigSize"));
                            }
                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("PrepSize")) == DBNull.Value)
                            {
                                lPrepSize = 0;
                            }
                            else
                            {
                                lPrepSize = drBackupSet.GetDouble(drBackupSet.GetOrdinal("PrepSize"));
                            }
                            // A null Patch column becomes PatchID 0.
                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("Patch")) == DBNull.Value)
                            {
                                PatchID = 0;
                            }
                            else
                            {
                                PatchID = drBackupSet.GetInt32(drBackupSet.GetOrdinal("Patch"));
                            }
                            // strPlugIn starts as the Plugin column. VMware and Hyper-V rows
                            // replace it below with a derived path, and the item's PlugIn value
                            // later drives grouping.
                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("Plugin")) == DBNull.Value)
                            {
                                strPlugIn = "";
                            }
                            else
                            {
                                strPlugIn = drBackupSet.GetString(drBackupSet.GetOrdinal("Plugin"));
                            }

                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("DependentFolder")) == DBNull.Value)
                            {
                                strDepFolder = "";
                            }
                            else
                            {
                                strDepFolder = drBackupSet.GetString(drBackupSet.GetOrdinal("DependentFolder"));
                            }
                            // A dependent folder of "Full" is treated the same as having no
                            // dependent folder.
                            if (strDepFolder == "Full")
                            {
                                strDepFolder = "";
                            }

                            // A null FullPFolder becomes an empty string, and it is set on the
                            // item after construction.
                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("FullPFolder")) == DBNull.Value)
                            {
                                strFullPFolder = "";
                            }
                            else
                            {
                                strFullPFolder = drBackupSet.GetString(drBackupSet.GetOrdinal("FullPFolder"));
                            }

                            if (drBackupSet.GetValue(drBackupSet.GetOrdinal("PatchName")) == DBNull.Value)
                            {
                                // A null PatchName leaves PatchName null, so the file check below
                                // is skipped and bPatchExists stays false.
                                PatchName = null;
                            }
                            else
                            {                                
                                sPatchName = drBackupSet.GetString(drBackupSet.GetOrdinal("PatchName"));
                                if (sPatchName != null || sPatchName != "" || sPatchName != " ")
                                {
                                    // A patch name is resolved against the patch reference path,
                                    // and AppendBS adds the separator between them.
                                    PatchName = GarleVikUI.AppendBS(getPatchRefPath()) + sPatchName;
                                }
                            }
                            // bPatchExists is true only when the resolved patch file exists on
                            // disk at the time of the search.
                            bPatchExists = false;
                            if (PatchName != null && File.Exists(PatchName))
                                bPatchExists = true;

                            // For VMware rows, strPlugIn becomes the cached source path with its
                            // file name replaced by this row's file name. Example: cache
                            // "D:\VMs\web\web.vmx" and long path "E:\x\web-disk1.vmdk" give
                            // "D:\VMs\web\web-disk1.vmdk".
                            if (drBackupSet.GetString(drBackupSet.GetOrdinal("SetName")) == "VMware")
                            {
                                // An empty cache means this is the first VMware row of a run, so
                                // this row's source seeds the cache.
                                if (vmCache == "")
                                {
                                    vmCache = VMSourceName;
                                    // String.Replace swaps every occurrence of the cached file
                                    // name in the path, not only the last path segment.
                                    strPlugIn = vmCache.Replace(GarleVikUI.FileNameOnly(vmCache), GarleVikUI.FileNameOnly(strLongPathName));
                                }
                                else
                                {
                                    // The cache is replaced by this row's source unless strPlugIn
                                    // already equals the cache, in which case the current source
                                    // is kept.
                                    if (strPlugIn == vmCache)
                                    {
                                        strPlugIn = vmCache.Replace(GarleVikUI.FileNameOnly(vmCache), GarleVikUI.FileNameOnly(strLongPathName));
                                    }
                                    else
                                    {
                                        vmCache = VMSourceName;
                                        strPlugIn = vmCache.Replace(GarleVikUI.FileNameOnly(vmCache), GarleVikUI.FileNameOnly(strLongPathName));
                                    }
                                }

                                // The group label is the .vmx file name with the extension
                                // stripped. For example, "web.vmx" gives "VMware - web".
                                strVmSrtPath = "VMware - " + GarleVikUI.FileNameOnly(vmCache).Replace(".vmx", "");
                                if (PatchName != null)
                                    PatchName = PatchName.Replace("BitBackup", "VMBackup");
                                // Whatever the replacement above produced, a VMware row always
                                // ends with PatchName "VMBackup".
                                PatchName = "VMBackup";
                                // vmlst keeps one entry per derived path. A repeated path sets
                                // bVMAdd to false, so that row is not listed.
                                if (vmlst.Count > 0)
                                {
                                    // ArrayList.Contains compares strings with Equals, which is
                                    // ordinal and case-sensitive. Paths that differ only in letter
                                    // case count as different.
                                    if (!vmlst.Contains(strPlugIn))
                                    {
                                        vmlst.Add(strPlugIn);
                                        bVMAdd = true;
                                    }
                                    else
                                    {
                                        bVMAdd = false;
                                    }
                                }
                                else
                                {
                                    vmlst.Add(strPlugIn);
                                    bVMAdd = true;
                                }
                            }
                            else
                            {
                                // A non-VMware row clears the cache, so the next VMware row starts
                                // a new group.
                                strVmSrtPath = "";
                                vmCache = "";
                            }

                            // The Hyper-V test is separate from the VMware test. A VMware row
                            // therefore takes the else part here and clears the Hyper-V cache,
                            // just as a Hyper-V row clears the VMware cache above.
                            if (drBackupSet.GetString(drBackupSet.GetOrdinal("SetName")) == "Hyper-V")
                            {
                                if (hvCache == "")
                                {
                                    hvCache = HvSourceName;
                                    // The file name swap works as for VMware rows. For example,
                                    // cache "H:\VM\srv.vhdx" and long path "X:\t\srv-1.vhdx" give
                                    // "H:\VM\srv-1.vhdx".
                                    strPlugIn = hvCache.Replace(GarleVikUI.FileNameOnly(hvCache), GarleVikUI.FileNameOnly(strLongPathName));
                                }
                                else
                                {
                                    if (strPlugIn == hvCache)
                                    {
                                        strPlugIn = hvCache.Replace(GarleVikUI.FileNameOnly(hvCache), GarleVikUI.FileNameOnly(strLongPathName));
                                    }
                                    else
                                    {
                                        hvCache = HvSourceName;
                                        strPlugIn = hvCache.Replace(GarleVikUI.FileNameOnly(hvCache), GarleVikUI.FileNameOnly(strLongPathName));
                                    }
                                }

                                // The Hyper-V group label strips ".vhdx". For example, "srv.vhdx"
                                // gives "Hyper-V - srv".
                                hvSrc = "Hyper-V - " + GarleVikUI.FileNameOnly(hvCache).Replace(".vhdx", "");
                                if (PatchName != null)
                                    PatchName = PatchName.Replace("BitBackup", "Hyperv");
                                // A Hyper-V row always ends with PatchName "Hyperv".
                                PatchName = "Hyperv";
                                // Hyper-V paths are recorded in the same vmlst as VMware paths.
                                // Every branch here sets bHVAdd to true, so Hyper-V rows are
                                // listed even when the path repeats.
                                if (vmlst.Count > 0)
                                {
                                    if (!vmlst.Contains(strPlugIn))
                                    {
                                        vmlst.Add(strPlugIn);
                                        bHVAdd = true;
                                    }
                                    else
                                    {
                                        bHVAdd = true;
                                    }
                                }
                                else
                                {
                                    vmlst.Add(strPlugIn);
                                    bHVAdd = true;
                                }
                            }
                            else
                            {
                                // A non-Hyper-V row clears the Hyper-V cache, so the next Hyper-V
                                // row starts a new group.
                                hvSrc = "";
                                hvCache = "";
                            }

                            // sFileName still holds the Extension column at this point, and
                            // strLongPathName is passed in two positions. The last four arguments
                            // are the same constants for every row.
                            cRestoreItem = new cRestore(BackupID, strLongPathName,
                                                    sFileName, sSubFolder, lngBackupID,
                                                    dtFileDateStamp, strAttributes, strLongPathName, lStoreMthd,
                                                    strStoreName, lEncryptMthd, strPlugIn, VMSourceName, OrigSize,
                                                    lPrepSize, PatchID, "", false, "", 0);

                            // These fields are not constructor arguments. They are set after
                            // construction, before the item is handed to the UI.
                            cRestoreItem.bPathID = bLPPresent;
                            cRestoreItem.FullPFolder = strFullPFolder;
                            cRestoreItem.PatchName = PatchName;
                            cRestoreItem.bPatchExists = bPatchExists;
                            cRestoreItem.DependentFolder = strDepFolder;



                            // The display name, date and type are read back from the cRestore
                            // object. Grouping below therefore uses its properties, not the raw
                            // columns.
                            sFileName = cRestoreItem.FileName;
                            // TypeName is whatever the item's PlugIn property returns. An empty
                            // value sends the row to the plain file grouping.
                            dtFileDateStamp = cRestoreItem.DateStamp;
                            TypeName = cRestoreItem.PlugIn;

                            if (TypeName != "")
                            {
                                // Plug-in backups of these types show as a single item named after
                                // the type.
                                if (TypeName == "System State" || TypeName == "Active Directory"
                                    || TypeName == "Exchange Server(VSS)" || TypeName == "Exchange Server-Database Level"
                                    || TypeName == "Active Directory(VSS)")
                                {
                                    GroupName = TypeName;
                                    sFileName = TypeName;
                                }
                                else if (TypeName == "SQL Server")
                                {
                                    // SQL Server keeps the item's file name for now. The
                                    // shortening happens after this chain.
                                    GroupName = TypeName;
                                }
                                else if (TypeName == "SharePoint")
                                {
                                    GroupName = TypeName;
                                    // A SharePoint file whose folder sits under "Site Collections"
                                    // is shown by its converted site name. Any other SharePoint
                                    // file shows as "SharePoint\SharePoint (Full)".
                                    string sDirectoryName = Path.GetDirectoryName(sFileName);
                                    // The folder one level above the file's directory decides the
                                    // name. Path.GetDirectoryName returns null for a root or empty
                                    // name, and that null is passed to GetUpOneFolderLevel as it
                                    // is.
                                    string sUpOneFolder = Manager.GetUpOneFolderLevel(sDirectoryName);
                                    if (sUpOneFolder == "Site Collections")
                                    {
                                        // The site name is the file name without its extension. It
                                        // is passed to Manager.ConvertSPWebsite with true.
                                        string sNameOnly = Path.GetFileNameWithoutExtension(sFileName);
                                        sFileName = GroupName + @"\" + Manager.ConvertSPWebsite(sNameOnly, true);
                                    }
                                    else
                                    {
                                        sFileName = GroupName + @"\" + TypeName + " (Full)";
                                    }
                                }
                                else if (TypeName == "Exchange Server")
                                {
                                    // Exchange and full image items are named from the File
                                    // column, not from the type.
                                    GroupName = @"Exchange Server";
                                    // The File column is read here with no null check.
                                    sFileName = drBackupSet.GetString(drBackupSet.GetOrdinal("File"));
                                }
                                else if (TypeName == "Full Image Backup")
                                {
                                    GroupName = @"Full Image Backup";
                                    // Full Image Backup items show the File column as their name
                                    // under the "Full Image Backup" group.
                                    sFileName = drBackupSet.GetString(drBackupSet.GetOrdinal("File"));
                                }
                                else if (TypeName.Length > 15)
                                {
                                    // Substring(1, 15) compares from the second character, so a
                                    // one-character prefix is allowed. For example, "[Exchange
                                    // Server]" matches. The Length > 15 check keeps the substring
                                    // within bounds.
                                    if (TypeName.Substring(1, 15) == @"Exchange Server")
                                    {
                                        GroupName = @"Exchange Server";
                                        sFileName = drBackupSet.GetString(drBackupSet.GetOrdinal("File"));
                                    }
                                    else
                                    {
                                        // A long type that is not an Exchange variant is shown by
                                        // its own name, the same as a short one.
                                        GroupName = TypeName;
                                        sFileName = TypeName;
                                    }
                                }
                                else
                                {
                                    GroupName = TypeName;
                                    sFileName = TypeName;
                                }
                                if (GroupName == @"SQL Server")
                                {
                                    // SQL Server items show as "SQL Server\<name>", where the name
                                    // is the bare file name with its extension removed.
                                    sFileName = System.IO.Path.Combine(GroupName, GarleVikUI.OnlyFileName(GarleVikUI.FileNameOnly(sFileName)));
                                }
                                else if (TypeName == "System State" || TypeName == "Active Directory"
                                    || TypeName == "Exchange Server(VSS)" || TypeName == "Exchange Server-Database Level"
                                    || TypeName == "Active Directory(VSS)")
                                {
                                    // GroupName already equals TypeName here, so the result is the
                                    // type twice. For example, "System State\System State".
                                    TypeName = GroupName;
                                    sFileName = GroupName + "\\" + TypeName;
                                }

                            }
                            else
                            {
                                // Plain file rows are grouped by their first three characters,
                                // which is the drive root. For example, "C:\Data\a.txt" gives
                                // "C:\". A name shorter than three characters throws, and the
                                // outer catch then ends the listing.
                                GroupName = sFileName.Substring(0, 3);
                            }
                            // Exchange items are added without the date suffix.
                            if (GroupName == @"Exchange Server")
                            {
                                // Exchange items skip the VMware and Hyper-V checks, so every
                                // Exchange row is added and counted.
                                GarleVikUI.DelegateAddItem(GroupName, sFileName, cRestoreItem);
                            }
                            else
                            {
                                // The date suffix uses the current culture's default DateTime
                                // format.
                                sFileName = sFileName + " - " + dtFileDateStamp.ToString();
                                if (drBackupSet.GetString(drBackupSet.GetOrdinal("SetName")) == "VMware")
                                {
                                    if (bVMAdd)
                                    {
                                        // VMware rows go under the derived "VMware - name" label,
                                        // not under GroupName.
                                        GarleVikUI.DelegateAddItem(strVmSrtPath, sFileName, cRestoreItem);
                                    }
                                    else
                                    {
                                        // A skipped duplicate decrements the count here, and the
                                        // increment below then leaves the total unchanged.
                                        lngCount--;
                                    }
                                }
                                else
                                {
                                    if (drBackupSet.GetString(drBackupSet.GetOrdinal("SetName")) == "Hyper-V")
                                    {
                                        if (bHVAdd)
                                        {
                                            // Hyper-V rows go under hvSrc instead of GroupName.
                                            GarleVikUI.DelegateAddItem(hvSrc, sFileName, cRestoreItem);
                                        }
                                        else
                                        {
                                            lngCount--;
                                        }
                                    }
                                    else
                                    {
                                        // All other rows, plug-in and plain file alike, go under
                                        // GroupName.
                                        GarleVikUI.DelegateAddItem(GroupName, sFileName, cRestoreItem);
                                    }
                                }                             
                            }

                            // The status count goes up once per listed row. The message text is
                            // looked up again on every row.
                            lngCount++;
                            if (bLoadCustom)
                            {
                                sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", @"Loading Please Wait ...");
                            }
                            else
                            {
                                sMsg1 = @"Loading Please Wait ...";
                            }
                            // For example, after the twelfth counted row the status reads "Loading
                            // Please Wait ... (12)".
                            GarleVikUI.AddStatus(sMsg1 + @" (" + lngCount + @")");
                        }

                        // The reader is closed after the last row. If the loop throws, the catch
                        // closes the connection instead.
                        drBackupSet.Close();
                    }

                    // The final status reads like "Select files to restore (42 Files)". The
                    // localized Msg7 text gets an extra leading space.
                    if (bLoadCustom)
                    {
                        // bSwitchDelete is a field that chooses the delete wording over the
                        // restore wording.
                        if (bSwitchDelete)
                        {
                            sMsg1 = GetIniFileString(langfile, "delete", "MsMsgRestore", @"Select files to delete");
                            // With the fallback text the suffix has two spaces, for example "(5
                            // Files)".
                            sMsg2 = @" " + GetIniFileString(langfile, "delete", "Msg7", @" Files)");
                        }
                        else
                        {
                            sMsg1 = GetIniFileString(langfile, "restore", "MsMsgRestore", @"Select files to restore");
                            sMsg2 = @" " + GetIniFileString(langfile, "restore", "Msg7", @" Files)");
                        }
                    }
                    else
                    {
                        if (bSwitchDelete)
                        {
                            sMsg1 = @"Select files to delete";
                            sMsg2 = @" Files)";
                        }
                        else
                        {
                            sMsg1 = @"Select files to restore";
                            sMsg2 = @" Files)";
                        }
                    }
                    // A search that matched nothing shows "Select files to restore (0 Files)" with
                    // the English text.
                    GarleVikUI.AddStatus(sMsg1 + @" (" + lngCount + sMsg2);

                    Manager.WriteLog("Upto Search Finished Delegate....");


                    // The UI is told the search has finished before the connection is closed. On
                    // an exception, the catch also calls SearchFinishedDelegate before closing the
                    // connection.
                    GarleVikUI.SearchFinishedDelegate();
                    // oleDB is closed at the end of every Access search, so the next search or
                    // check reopens it through InitiateConnection.
                    oleDB.Close();
                }
                catch (Exception ex)
                {
                    // An exception stops the listing at the failing row. Items already added stay
                    // in the list, and the final select-files status is not written.
                    Manager.WriteLog("ERROR in GarleVikUI_SearchStarted() - " + ex.Message);
                    GarleVikUI.SearchFinishedDelegate();
                    oleDB.Close();
                }
            }
            else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
            {             
                try
                {
                    // This is the SQL Server version of the same loop. Numeric columns are checked
                    // for null through ToString() being empty instead of by comparing with DBNull.
                    drBackupSetSQL = RestoreQuery_SQL(lngBackupID, e.Latest, e.SearchString, e.DateFrom, e.DateTo, AllBkpSet, e.AllDate, e.SearchDate, e.BackupLocation);
                    if (drBackupSetSQL != null)
                    {
                        while (drBackupSetSQL.Read())
                        {
                            // The ID, OrigName and LPathID rules are the same as in the Access
                            // branch. Only the order of the OrigName and LPathID reads differs,
                            // and that does not change the result.
                            if (!drBackupSetSQL["ID"].Equals(DBNull.Value) && Convert.ToString(drBackupSetSQL["ID"]) != "")
                            {
                                BackupID = Convert.ToInt32(drBackupSetSQL["ID"]);
                            }
                            else
                            {
                                BackupID = 0;
                            }

                            // A null OrigName becomes string.Empty here.
                            if (drBackupSetSQL.GetValue(drBackupSetSQL.GetOrdinal("OrigName")) == DBNull.Value)
                            {
                                strLongPathName = string.Empty;
                            }
                            else
                            {
                                strLongPathName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("OrigName"));
                            }

                            string sLongPathID = Convert.ToString(drBackupSetSQL.GetValue(drBackupSetSQL.GetOrdinal("LPathID")));
                            bool bLPPresent = false;
                            long lngLPathID1 = 0;
                            // As in the Access branch, a row with neither an LPathID nor an
                            // OrigName falls back to the older LongPath table, using the first
                            // returned row.
                            if (string.IsNullOrEmpty(sLongPathID) && string.IsNullOrEmpty(strLongPathName))
                            {
                                // This log call passes no level, unlike the matching call in the
                                // Access branch.
                                Manager.WriteLog("Inside LongPaths OLD DEFINITION SECTION...");

                                dtLongPath = GetLongPathFile(BackupID);
                                if (dtLongPath != null && dtLongPath.Rows.Count > 0)
                                {
                                    strLongPathName = dtLongPath.Rows[0]["LongPath"].ToString();
                                    Manager.WriteLog("File Name From LongPath Table" + strLongPathName);
                                }
                                else
                                {
                                    strLongPathName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("OrigName"));
                                }
                            }


                            // LongPath ...
                            if (!string.IsNullOrEmpty(sLongPathID) && sLongPathID.Trim() != "0")
                            {
                                bLPPresent = true;
                                lngLPathID1 = Convert.ToInt32(sLongPathID);
                            }

                            if (!bLPPresent)
                            {
                                if (string.IsNullOrEmpty(strLongPathName))
                                    strLongPathName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("OrigName"));
                            }
                            else
                            {
                                if (dsLongPaths256 != null && dsLongPaths256.Rows.Count > 0)
                                {
                                    for (int il = 0; il < dsLongPaths256.Rows.Count; il++)
                                    {
                                        if (lngLPathID1 == Convert.ToInt32(dsLongPaths256.Rows[il]["LPathID"]))
                                        {
                                            strLongPathName = Convert.ToString(dsLongPaths256.Rows[il]["SourceFolder"]) + "\\" + Convert.ToString(dsLongPaths256.Rows[il]["SourceFile"]);
                                            break;
                                        }
                                    }
                                }
                                else
                                {
                                    strLongPathName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("OrigName"));
                                }
                            }
                            // Unlike the Access branch, this check compares with string.Empty
                            // only, not with null.
                            if (strLongPathName == string.Empty)
                                strLongPathName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("OrigName"));

                            if (drBackupSetSQL.GetValue(drBackupSetSQL.GetOrdinal("File")) == DBNull.Value)
                            {
                                VMSourceName = strLongPathName;
                                HvSourceName = strLongPathName;
                            }
                            else
                            {
                                VMSourceName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("File"));
                                HvSourceName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("File"));
                            }

                            // As in the Access branch, sFileName holds the Extension column until
                            // the item is built.
                            sFileName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("Extension"));
                            lngBackupID = drBackupSetSQL.GetInt32(drBackupSetSQL.GetOrdinal("SetNameID"));
                            dtFileDateStamp = drBackupSetSQL.GetDateTime(drBackupSetSQL.GetOrdinal("DateStamp"));
                            // DateStamp and Attributes have no null check in this branch either.
                            strAttributes = GarleVikUI.DecryptString(drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("Attributes")));
                            // A null column converts to an empty string, so null store, encrypt,
                            // size and patch values all become 0.
                            if (string.IsNullOrEmpty(drBackupSetSQL["StoreMethod"].ToString()))
                            {
                                lStoreMthd = 0;
                            }
                            else
                            {
                                // Convert.ToInt32 accepts any numeric column type here, whereas
                                // GetInt32 in the Access branch needs an int column.
                                lStoreMthd = Convert.ToInt32(drBackupSetSQL["StoreMethod"]);
                            }
                            if (lStoreMthd == 0)
                            {
                                strStoreName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("Filename")) + "." + sFileName;
                            }
                            else
                            {
                                strStoreName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("StoreName"));
                            }
                            if (string.IsNullOrEmpty(drBackupSetSQL["EncryptMethod"].ToString()))
                            {
                                lEncryptMthd = 0;
                            }
                            else
                            {
                                lEncryptMthd = Convert.ToInt32(drBackupSetSQL["EncryptMethod"]);
                            }

                            
                            if (drBackupSetSQL.GetValue(drBackupSetSQL.GetOrdinal("SubFolder")) == DBNull.Value)
                            {
                                sSubFolder = "";
                            }
                            else
                            {
                                sSubFolder = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("SubFolder"));
                            }
                            if (string.IsNullOrEmpty(drBackupSetSQL["OrigSize"].ToString()))
                            {
                                OrigSize = 0;
                            }
                            else
                            {
                                OrigSize = Convert.ToDouble(drBackupSetSQL["OrigSize"]);
                            }
                            if (string.IsNullOrEmpty(drBackupSetSQL["PrepSize"].ToString()))
                            {
                                lPrepSize = 0;
                            }
                            else
                            {
                                lPrepSize = Convert.ToDouble(drBackupSetSQL["PrepSize"]);
                            }
                            if (string.IsNullOrEmpty(drBackupSetSQL["Patch"].ToString()))
                            {
                                PatchID = 0;
                            }
                            else
                            {
                                PatchID = Convert.ToInt32(drBackupSetSQL["Patch"]);
                            }
                            if (drBackupSetSQL.GetValue(drBackupSetSQL.GetOrdinal("Plugin")) == DBNull.Value)
                            {
                                strPlugIn = "";
                            }
                            else
                            {
                                strPlugIn = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("Plugin"));
                            }

                            if (drBackupSetSQL.GetValue(drBackupSetSQL.GetOrdinal("DependentFolder")) == DBNull.Value)
                            {
                                strDepFolder = "";
                            }
                            else
                            {
                                strDepFolder = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("DependentFolder"));
                            }
                            if (strDepFolder == "Full")
                            {
                                strDepFolder = "";
                            }

                            if (drBackupSetSQL.GetValue(drBackupSetSQL.GetOrdinal("FullPFolder")) == DBNull.Value)
                            {
                                strFullPFolder = "";
                            }
                            else
                            {
                                strFullPFolder = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("FullPFolder"));
                            }

                            if (drBackupSetSQL.GetValue(drBackupSetSQL.GetOrdinal("PatchName")) == DBNull.Value)
                            {
                                PatchName = null;
                            }
                            else
                            {
                                // In this branch the PatchName column is read into strPatchName,
                                // then resolved against the patch reference path.
                                strPatchName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("PatchName"));
                                PatchName = GarleVikUI.AppendBS(getPatchRefPath()) + strPatchName;
                            }

                            bPatchExists = false;
                            if (PatchName != null && File.Exists(PatchName))
                                bPatchExists = true;

                            if (drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("SetName")) == "VMware")
                            {
                                if (vmCache == "")
                                {
                                    vmCache = VMSourceName;
                                    // The VMware cache and duplicate rules match the Access
                                    // branch. vmlst is the same list, though only one branch runs
                                    // per search.
                                    strPlugIn = vmCache.Replace(GarleVikUI.FileNameOnly(vmCache), GarleVikUI.FileNameOnly(strLongPathName));
                                }
                                else
                                {
                                    if (strPlugIn == vmCache)
                                    {
                                        strPlugIn = vmCache.Replace(GarleVikUI.FileNameOnly(vmCache), GarleVikUI.FileNameOnly(strLongPathName));
                                    }
                                    else
                                    {
                                        vmCache = VMSourceName;
                                        strPlugIn = vmCache.Replace(GarleVikUI.FileNameOnly(vmCache), GarleVikUI.FileNameOnly(strLongPathName));
                                    }
                                }

                                // Replace removes every ".vmx" occurrence in the file name, not
                                // only a trailing one.
                                strVmSrtPath = "VMware - " + GarleVikUI.FileNameOnly(vmCache).Replace(".vmx", "");

                                if (PatchName != null)
                                    PatchName = PatchName.Replace("BitBackup", "VMBackup");
                                PatchName = "VMBackup";

                                if (vmlst.Count > 0)
                                {
                                    if (!vmlst.Contains(strPlugIn))
                                    {
                                        vmlst.Add(strPlugIn);
                                        bVMAdd = true; 
                                    }
                                    else
                                    {
                                        bVMAdd = false;
                                    }
                                }
                                else
                                {
                                    vmlst.Add(strPlugIn);
                                    bVMAdd = true; 
                                }
                            }
                            else
                            {
                                strVmSrtPath = "";
                                vmCache = "";
                            }

                            if (drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("SetName")) == "Hyper-V")
                            {
                                if (hvCache == "")
                                {
                                    hvCache = HvSourceName;
                                    // The Hyper-V cache works as in the Access branch, and a
                                    // VMware row in between clears it.
                                    strPlugIn = hvCache.Replace(GarleVikUI.FileNameOnly(hvCache), GarleVikUI.FileNameOnly(strLongPathName));
                                }
                                else
                                {
                                    if (strPlugIn == hvCache)
                                    {
                                        strPlugIn = hvCache.Replace(GarleVikUI.FileNameOnly(hvCache), GarleVikUI.FileNameOnly(strLongPathName));
                                    }
                                    else
                                    {
                                        hvCache = HvSourceName;
                                        strPlugIn = hvCache.Replace(GarleVikUI.FileNameOnly(hvCache), GarleVikUI.FileNameOnly(strLongPathName));
                                    }
                                }

                                hvSrc = "Hyper-V - " + GarleVikUI.FileNameOnly(hvCache).Replace(".vhdx", "");

                                if (PatchName != null)
                                    PatchName = PatchName.Replace("BitBackup", "Hyperv");
                                PatchName = "Hyperv";

                                if (vmlst.Count > 0)
                                {
                                    if (!vmlst.Contains(strPlugIn))
                                    {
                                        vmlst.Add(strPlugIn);
                                        bHVAdd = true;
                                    }
                                    else
                                    {
                                        bHVAdd = true;
                                    }
                                }
                                else
                                {
                                    vmlst.Add(strPlugIn);
                                    bHVAdd = true;
                                }
                            }
                            else
                            {
                                hvSrc = "";
                                hvCache = "";
                            }

                            // Unlike the Access branch, this branch constructs the cRestore object
                            // only once.
                            cRestoreItem = new cRestore(BackupID, strLongPathName,
                                                    sFileName, sSubFolder, lngBackupID,
                                                    dtFileDateStamp, strAttributes, strLongPathName, lStoreMthd,
                                                    strStoreName, lEncryptMthd, strPlugIn, VMSourceName, OrigSize,
                                                    lPrepSize, PatchID, "", false, "", 0);

                            cRestoreItem.bPathID = bLPPresent;
                            cRestoreItem.FullPFolder = strFullPFolder;
                            cRestoreItem.PatchName = PatchName;
                            cRestoreItem.bPatchExists = bPatchExists;
                            cRestoreItem.DependentFolder = strDepFolder;

                            // Here too, the display name, date and type come back from the item
                            // rather than from the raw columns.
                            sFileName = cRestoreItem.FileName;
                            dtFileDateStamp = cRestoreItem.DateStamp;
                            TypeName = cRestoreItem.PlugIn;

                            if (TypeName != "")
                            {
                                if (TypeName == "System State" || TypeName == "Active Directory"
                                    || TypeName == "Exchange Server(VSS)" || TypeName == "Exchange Server-Database Level"
                                    || TypeName == "Active Directory(VSS)")
                                {
                                    GroupName = TypeName;
                                    sFileName = TypeName;
                                }
                                else if (TypeName == "SQL Server")
                                {
                                    GroupName = TypeName;
                                }
                                else if (TypeName == "SharePoint")
                                {
                                    GroupName = TypeName;
                                    string sDirectoryName = Path.GetDirectoryName(sFileName);
                                    string sUpOneFolder = Manager.GetUpOneFolderLevel(sDirectoryName);
                                    if (sUpOneFolder == "Site Collections")
                                    {
                                        string sNameOnly = Path.GetFileNameWithoutExtension(sFileName);
                                        sFileName = GroupName + @"\" + Manager.ConvertSPWebsite(sNameOnly,true);
                                    }
                                    else
                                    {
                                        sFileName = GroupName + @"\" + TypeName + " (Full)";
                                    }
                                }
                                else if (TypeName == "Exchange Server")
                                {
                                    GroupName = @"Exchange Server";
                                    sFileName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("File"));
                                }
                                else if (TypeName == "Full Image Backup")
                                {
                                    GroupName = @"Full Image Backup";
                                    sFileName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("File"));
                                }
                                else if (TypeName.Length > 15)
                                {
                                    if (TypeName.Substring(1, 15) == @"Exchange Server")
                                    {
                                        GroupName = @"Exchange Server";
                                        sFileName = drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("File"));
                                    }
                                    else
                                    {
                                        GroupName = TypeName;
                                        sFileName = TypeName;
                                    }
                                }
                                else
                                {
                                    GroupName = TypeName;
                                    sFileName = TypeName;
                                }
                                if (GroupName == @"SQL Server")
                                {
                                    sFileName = System.IO.Path.Combine(GroupName, GarleVikUI.OnlyFileName(GarleVikUI.FileNameOnly(sFileName)));
                                }
                                else if (TypeName == "System State" || TypeName == "Active Directory"
                                    || TypeName == "Exchange Server(VSS)" || TypeName == "Exchange Server-Database Level"
                                    || TypeName == "Active Directory(VSS)")
                                {
                                    TypeName = GroupName;
                                    sFileName = GroupName + "\\" + TypeName;
                                }
                            }
                            else
                            {
                                GroupName = sFileName.Substring(0, 3);
                            }

                            // The grouping and add rules below are identical to the Access branch.
                            if (GroupName == @"Exchange Server")
                            {
                                GarleVikUI.DelegateAddItem(GroupName, sFileName, cRestoreItem);
                            }
                            else
                            {
                                // The date suffix is added before the VMware and Hyper-V checks,
                                // so every non-Exchange item carries it.
                                sFileName = sFileName + " - " + dtFileDateStamp.ToString();

                                if (drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("SetName")) == "VMware")
                                {
                                    if (bVMAdd)
                                    {
                                        GarleVikUI.DelegateAddItem(strVmSrtPath, sFileName, cRestoreItem);
                                    }
                                    else
                                    {
                                        lngCount--;
                                    }
                                }
                                else
                                {
                                    if (drBackupSetSQL.GetString(drBackupSetSQL.GetOrdinal("SetName")) == "Hyper-V")
                                    {
                                        if (bHVAdd)
                                        {
                                            GarleVikUI.DelegateAddItem(hvSrc, sFileName, cRestoreItem);
                                        }
                                        else
                                        {
                                            lngCount--;
                                        }
                                    }
                                    else
                                    {
                                        GarleVikUI.DelegateAddItem(GroupName, sFileName, cRestoreItem);
                                    }
                                }
                                
                            }

                            // The count and loading text follow the same per-row rule as the
                            // Access branch.
                            lngCount++;
                            if (bLoadCustom)
                            {
                                sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", @"Loading Please Wait ...");
                            }
                            else
                            {
                                sMsg1 = @"Loading Please Wait ...";
                            }
                            GarleVikUI.AddStatus(sMsg1 + @" (" + lngCount + @")");
                        }

                        // The reader is closed after the last row. If the loop throws, the catch
                        // closes sqlConn instead.
                        drBackupSetSQL.Close();
                    }



                    if (bLoadCustom)
                    {
                        if (bSwitchDelete)
                        {
                            sMsg1 = GetIniFileString(langfile, "delete", "MsMsgRestore", @"Select files to delete");
                            sMsg2 = @" " + GetIniFileString(langfile, "delete", "Msg7", @" Files)");
                        }
                        else
                        {
                            sMsg1 = GetIniFileString(langfile, "restore", "MsMsgRestore", @"Select files to restore");
                            sMsg2 = @" " + GetIniFileString(langfile, "restore", "Msg7", @" Files)");
                        }
                    }
                    else
                    {
                        if (bSwitchDelete)
                        {
                            sMsg1 = @"Select files to delete";
                            sMsg2 = @" Files)";
                        }
                        else
                        {
                            sMsg1 = @"Select files to restore";
                            sMsg2 = @" Files)";
                        }
                    }
                    // The final status uses the same wording rules as the Access branch.
                    GarleVikUI.AddStatus(sMsg1 + @" (" + lngCount + sMsg2);
                    GarleVikUI.SearchFinishedDelegate();
                    // As in the Access branch, the connection is closed only after the UI has been
                    // told the search is done.
                    sqlConn.Close();
                }
                catch (Exception ex)
                {
                    // The log text is the same as in the Access branch. The Manager.DBType line
                    // logged earlier tells the two apart.
                    Manager.WriteLog("ERROR in GarleVikUI_SearchStarted() - " + ex.Message);
                    GarleVikUI.SearchFinishedDelegate();
                    sqlConn.Close();
                }
            }
        }

        /// <summary>
        /// Handles a check-box change on a listed file. Checking a file marks its catalog row for
        /// deletion, and unchecking it calls ResetMarkedFile. A FileID of 0 or less is ignored, and
        /// all errors end silently.
        /// </summary>
        private void GarleVikUI_Checked(object sender, FileIDEventArgs e)
        {
            Manager.WriteLog("CALLING - GarleVikUI_Checked()...", 3);
            long lngFileID = 0;
            string sUpdateQuery = "";

            try
            {
                lngFileID = e.FileID;

                if (lngFileID > 0)
                {
                    if (e.Checked == true)
                    {
                        // While a delete is being resumed, checking a file writes nothing, but
                        // unchecking still resets the mark.
                        if (Manager.ResumeRestore == false)
                        {
                            // The ID is a long, so the concatenation can only insert digits. A
                            // Delete value of -1 is the true value in an Access Yes/No field.
                            sUpdateQuery = "UPDATE [Catalog] Set [Delete] = -1 Where [ID] = " + lngFileID;
                            // The query text is logged before it runs, so a failed update can be
                            // matched to its ID in the log.
                            Manager.WriteLog("QUERY - " + sUpdateQuery, 3);

                            if (Manager.DBType == Manager.eDataBaseType.MDB)
                            {
                                // The command is created before the try, so the catch can drop its
                                // reference.
                                OleDbCommand cmdDBCommand = new OleDbCommand();
                                try
                                {
                                    // The same two-step reconnect as in the search handler runs
                                    // before each update.
                                    if (oleDB == null)
                                    {
                                        InitiateConnection();
                                    }
                                    if (oleDB.State != ConnectionState.Open)
                                    {
                                        InitiateConnection();
                                    }
                                    // The command runs on the shared connection field, the same
                                    // one the search used to read the catalog.
                                    cmdDBCommand.Connection = oleDB;
                                    cmdDBCommand.CommandText = sUpdateQuery;
                                    // A CommandTimeout of 0 means the update waits with no time
                                    // limit.
                                    cmdDBCommand.CommandTimeout = 0;
                                    // On success the OleDb connection stays open, while the
                                    // SqlClient branch closes its connection after every update.
                                    cmdDBCommand.ExecuteNonQuery();
                                }
                                catch (Exception ex)
                                {
                                    Manager.WriteLog("ERROR in GarleVikUI_Checked() - " + ex.Message, 0);
                                    // After a failed update the connection is closed, and the next
                                    // call reopens it through InitiateConnection.
                                    oleDB.Close();
                                    cmdDBCommand = null;
                                }
                            }
                            else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                            {
                                SqlCommand cmdDBCommand = new SqlCommand();
                                try
                                {
                                    if (sqlConn == null)
                                    {
                                        InitiateConnection();
                                    }
                                    if (sqlConn.State != ConnectionState.Open)
                                    {
                                        InitiateConnection();
                                    }
                                    cmdDBCommand.Connection = sqlConn;
                                    cmdDBCommand.CommandText = sUpdateQuery;
                                    cmdDBCommand.CommandTimeout = 0;
                                    cmdDBCommand.ExecuteNonQuery();
                                    // Because the connection is closed after each update, the next
                                    // check or search has to reopen it.
                                    sqlConn.Close();
                                    cmdDBCommand = null;
                                }
                                catch (Exception ex)
                                {
                                    Manager.WriteLog("ERROR in GarleVikUI_Checked() - " + ex.Message, 0);
                                    sqlConn.Close();
                                    cmdDBCommand = null;
                                }
                            }
                        }
                    }
                    else
                    {
                        // The reset runs even while ResumeRestore is true, and any error it raises
                        // is swallowed by the outer catch.
                        ResetMarkedFile(lngFileID);
                    }
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
