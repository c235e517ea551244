/*
 * Loads backup-set names and catalog folder paths from either an Access or a SQL Server catalog
 * database and turns them into a checkable folder tree for restore. BindBackupSets fills the
 * backup-set combo and, when not restoring all, sets Manager.ENH_ResumeRestore if any set has
 * RStatus "1". The steps then run in order over shared fields: BuildQuery_ForBindTree writes
 * sQuery_BindTree, Try_Binding_Tree runs it into dtFolders, merges plug-in rows and projects them
 * into lstFolders, and Bind_Folders hands lstFolders to Try_New, which builds the nodes.
 * Manager.ENH_SubStatus is set to strings such as "BuildQuery Started", "Load Folders Start" and
 * "Bind Folders" as each step finishes. The rest raises the control's events and toggles the date
 * pickers for the date search.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Data;
using System.Drawing;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Linq;
using System.ServiceProcess;

namespace Restore.UIControls
{
    public partial class NGRestoreUI : UserControl
    {
        #region Private Methods

        /// <summary>
        /// Adds an int RStatus column to Catalog, with every row defaulted to 0, only when a probe
        /// row exists. If no Catalog row has Restore 1 or -1, dt has no rows and nothing is added,
        /// even when the column is missing. All errors are logged and swallowed.
        /// </summary>
        private void AddColumn_RStatus_In_Catalog()
        {
            DataTable dt = new DataTable();
            try
            {
                Manager.WriteLog("Calling AddColumn_RStatus_In_Catalog()...");
                // Only the returned column set is needed for the check, so TOP 1 keeps the read to
                // a single row.
                string sQuery = "SELECT TOP 1 * FROM [CATALOG] WHERE (([RESTORE] = 1) OR ([RESTORE] = -1))";
                dt = get_Data(sQuery);
                Manager.WriteLog("Calling AddColumn_RestoreStatus()...");
                // Exit if already done
                if (dt != null && dt.Rows.Count > 0)
                {
                    // The check is made against the probe table's columns, which is why the
                    // row-count guard above must pass first.
                    if (!Manager.CheckColumnExists(dt, "RStatus"))
                    {
                        Manager.AddColumnToTable("Catalog", "RStatus", "Number", "int");
                        // The success line is logged only when the default-value update reports at
                        // least one changed row.
                        if (Manager.UpdateFieldsWithDefault("Catalog", "RStatus", 0) > 0)
                            Manager.WriteLog("RStatus column added sucessfully in Catalog.");
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(AddColumn_RStatus_In_Catalog) - " + ex.Message);
            }
        }


        /// <summary>
        /// Builds the UPDATE by concatenating numbers. A set ID of 0 or less omits the WHERE
        /// clause, so every set gets the status. Example: (1, 7) gives "UPDATE SETNAMES SET
        /// [RStatus] = 1 WHERE [ID] = 7", while (0, 0) resets all sets to 0.
        /// </summary>
        public void Update_SetNames_Status(int iStatus, long lngSetID)
        {
            try
            {
                Manager.WriteLog("Calling Update_SetNames_Status()...");

                string sQuery = "UPDATE SETNAMES SET [RStatus] = " + iStatus;

                if (lngSetID > 0)
                    sQuery = sQuery + " WHERE [ID] = " + lngSetID;

                // The affected count is only logged. Failures are logged and swallowed, and
                // nothing is returned to the caller.
                int iAffected = set_Data(sQuery);
                Manager.WriteLog("SetNames records affected - " + iAffected);
                
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(Update_SetNames_Status) - " + ex.Message);
            }
        }

        /// <summary>
        /// Reloads dtBackupSets sorted by NAME, puts an "All" row first and binds the table to
        /// cmbBackupset, then works out the resume state. Controls are disabled at the start, and
        /// this method does not enable them again.
        /// </summary>
        public void BindBackupSets()
        {
            try
            {
                Manager.WriteLog("Calling BindBackupSets()...");
                
                try
                {
                    EnableControls(false);

                    string sQuery = "Select * FROM SetNames ORDER BY [NAME]";
                    dtBackupSets = get_Data(sQuery);
                    // Runs after the load and before the "All" row is built.
                    AddColumn_RestoreStatus();
                    if (dtBackupSets != null && dtBackupSets.Rows.Count > 0)
                    {
                        DataRow dr = this.dtBackupSets.NewRow();
                        // ItemArray fills the first three columns in order. Assigning more values
                        // than the table has columns throws, so the table needs at least three
                        // columns for this to succeed.
                        dr.ItemArray = new object[] { 0, "All", 0 };
                        // Inserting at index 0 puts "All" ahead of the name-sorted sets in the
                        // combo.
                        this.dtBackupSets.Rows.InsertAt(dr, 0);
                        cmbBackupset.Items.Clear();
                        // ValueMember and DisplayMember are set before DataSource, so the binding
                        // uses ID and NAME from the start.
                        cmbBackupset.ValueMember = "ID";
                        cmbBackupset.DisplayMember = "NAME";
                        cmbBackupset.DataSource = dtBackupSets;


                        // There are three outcomes. ForceRestart sets the sub-status to "Update
                        // Fields". If restore-all is off, the sets are scanned and the sub-status
                        // becomes "Resume Check". With restore-all on and no forced restart,
                        // neither the sub-status nor ENH_ResumeRestore is touched.
                        if (Manager.ForceRestart)
                        {
                            Manager.ENH_SubStatus = "Update Fields";
                        }
                        else if (!Manager.ENH_RestoreAll)
                        {
                            try
                            {
                                // Resetting first means a true value from an earlier call never
                                // carries over when no set qualifies now.
                                Manager.ENH_ResumeRestore = false;
                                for (int rowindex = 0; rowindex < this.dtBackupSets.Rows.Count; rowindex++)
                                {
                                    // Convert.ToString turns DBNull into "", so sets with a null
                                    // RStatus never count, while an int 1 becomes "1". The first
                                    // match ends the scan. A missing RStatus column throws into
                                    // the empty catch, which leaves the flag false.
                                    if (Convert.ToString(this.dtBackupSets.Rows[rowindex]["RStatus"]) == "1")
                                    {
                                        Manager.ENH_ResumeRestore = true;
                                        break;
                                    }
                                }
                            }
                            catch
                            {

                            }
                            // This is set whether or not a resumable set was found.
                            Manager.ENH_SubStatus = "Resume Check";
                        }
                    }
                }
                catch(Exception ex)
                {
                    Manager.WriteLog("Excp(BindBackupSets) - " + ex.Message);
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(BindBackupSets) - " + ex.Message);
            }
        }
        
        /// <summary>
        /// Function to Fetch Backup Set data from database.
        /// </summary>
        private void getBackupsets()
        {
            // Fills the dtBackupSets field directly, using the provider chosen by Manager.DBType.
            // For any DBType other than ACCESS or MSSQL, only the log lines run. Fill adds rows to
            // whatever the table already holds.
            Manager.WriteLog("CALLING getBackupsets()...");
            string sQuery = "Select * FROM SetNames ORDER BY [NAME]";

            Manager.WriteLog("QUERY - " + sQuery);

            try
            {
                if (Manager.DBType == (int)Manager.dbType.ACCESS)
                {
                    try
                    {
                        using (OleDbConnection myConn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand myCmd = new OleDbCommand(sQuery, myConn);
                            myConn.Open();
                            OleDbDataAdapter myAdp = new OleDbDataAdapter(myCmd);
                            myAdp.Fill(this.dtBackupSets);
                            //Insert All Row
                            DataRow dr = this.dtBackupSets.NewRow();
                            // This "All" row sets only the first two columns.
                            dr.ItemArray = new object[] { 0, "All" };
                            this.dtBackupSets.Rows.InsertAt(dr, 0);
                            myConn.Close();
                            myAdp = null;
                            myCmd = null;
                        }
                    }
                    catch (Exception exx)
                    {
                        Manager.WriteLog("Excp(getBackupsets) - " + exx.Message);
                    }
                }
                else if (Manager.DBType == (int)Manager.dbType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection myConn = new SqlConnection(_ConnString))
                        {
                            SqlCommand myCmd = new SqlCommand(sQuery, myConn);
                            // A CommandTimeout of 0 removes the time limit on SQL Server. The
                            // OleDb path keeps its provider default.
                            myCmd.CommandTimeout = 0;
                            myConn.Open();
                            SqlDataAdapter myAdp = new SqlDataAdapter(myCmd);
                            myAdp.Fill(this.dtBackupSets);
                            //Insert All Row
                            DataRow dr = this.dtBackupSets.NewRow();
                            dr.ItemArray = new object[] { 0, "All" };
                            this.dtBackupSets.Rows.InsertAt(dr, 0);
                            myConn.Close();
                            myAdp = null;
                            myCmd = null;
                        }
                    }
                    catch (Exception exms)
                    {
                        // Provider errors are caught here with the "Excp" prefix. The outer "Error
                        // in" handler sees only what escapes these inner blocks.
                        Manager.WriteLog("Excp(getBackupsets) - " + exms.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in getBackupsets() - " + ex.Message);
            }
        }

        /// <summary>
        /// Sets FILEINDEX to 0 on image-backup rows. The tree query takes the first FileIndex
        /// characters of Filename, so these rows yield an empty FolderName (a length of 0 gives "")
        /// and DISTINCT collapses them. LIKE without wildcards matches the whole value.
        /// </summary>
        private void Update_FileIndex_BMR()
        {
            try
            {
                Manager.WriteLog("Calling Update_FileIndex_BMR()...");
                
                string sQuery = "UPDATE [CATALOG] SET [FILEINDEX] = 0 WHERE [PLUGIN] LIKE 'Full Image Backup'";
                
                int iUpateCount = set_Data(sQuery);
                if (iUpateCount > 0)
                    Manager.WriteLog("BMR FileIndex Updated : " + iUpateCount);
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(Update_FileIndex_BMR) - " + ex.Message);
            }
        }

        /// <summary>
        /// Only builds the text of sQuery_BindTree, which Try_Binding_Tree runs later. The folder
        /// is the first FileIndex characters of Filename. For example, "C:\Data\a.txt" with
        /// FileIndex 8 gives "C:\Data\". DISTINCT yields one row per folder and plug-in pair.
        /// </summary>
        public void BuildQuery_ForBindTree()
        {
            try
            {
                Manager.WriteLog("Calling BuildQuery_ForBindTree()...");

                Manager.ENH_SubStatus = "BuildQuery Started";

                // The grid is cleared only when it holds rows, and it is left disabled.
                if (sgFiles.Rows.Count > 0)
                {
                    sgFiles.DataSource = null;
                    sgFiles.Rows.Clear();
                    sgFiles.Clear_BindingList();
                    sgFiles.Refresh();
                    sgFiles.Enabled = false;
                }
                //Settigs Theme
                SetTreeViewTheme(tvwSelection.Handle);

                // SetID stays "" here, so the concatenations below add only spaces before
                // DISTINCT.
                string SetID = "";
                // In resume mode only rows marked for restore are read. The Access text accepts
                // Restore -1 only and has no ORDER BY. The SQL Server text accepts 1 or -1 and
                // sorts by FolderName. sQuery_Filters is not applied in this branch.
                if (Manager.ENH_ResumeRestore)
                {
                    if (Manager.DBType == (int)Manager.dbType.ACCESS)
                    {
                        sQuery_BindTree = "SELECT DISTINCT(Mid([Filename], 1, [FileIndex])) as FolderName, [PlugIn] AS IsPlugIn  FROM [Catalog] WHERE [Restore]= -1";
                    }
                    else if (Manager.DBType == (int)Manager.dbType.MSSQL)
                    {
                        sQuery_BindTree = "SELECT DISTINCT(SubString([Filename], 1, [FileIndex])) as FolderName, [PlugIn] AS IsPlugIn  FROM [Catalog] " +
                                          "WHERE [Restore]= -1 or [Restore]= 1 ORDER BY FolderName ";
                    }
                    // The set name is matched after trimming and lower-casing. A Hyper-V or VMware
                    // set replaces the query built above and lists whole [File] values instead of
                    // path prefixes, without ordering.
                    if (cmbBackupset.Text.Trim().ToLower() == "hyper-v" || cmbBackupset.Text.Trim().ToLower() == "vmware")
                    {
                        sQuery_BindTree = "SELECT DISTINCT([File]) as FolderName, [PlugIn] AS IsPlugIn  FROM [Catalog]  WHERE ([Restore] = -1 or [Restore] = 1)";
                    }
                    Manager.WriteLog("Query(Resume) => " + sQuery_BindTree);
                }
                else
                {
                    // The Hyper-V/VMware check comes before the DB-type check here. If DBType
                    // matches neither provider for another set, sQuery_BindTree keeps its previous
                    // text.
                    if (cmbBackupset.Text.Trim().ToLower() == "hyper-v" || cmbBackupset.Text.Trim().ToLower() == "vmware")
                    {
                        sQuery_BindTree = "SELECT DISTINCT([File]) as FolderName, [PlugIn] AS IsPlugIn  FROM [Catalog] ";
                    }
                    else if (Manager.DBType == (int)Manager.dbType.ACCESS)
                    {
                        sQuery_BindTree = "SELECT " + SetID + " DISTINCT(Mid([Filename], 1, [FileIndex])) as FolderName, [PlugIn] AS IsPlugIn  FROM [Catalog] ";
                    }
                    else if (Manager.DBType == (int)Manager.dbType.MSSQL)
                    {
                        sQuery_BindTree = "SELECT " + SetID + " DISTINCT(SubString([Filename], 1, [FileIndex])) as FolderName, [PlugIn] AS IsPlugIn  FROM [Catalog] ";
                    }

                    // The filter text is appended verbatim after WHERE.
                    if (!string.IsNullOrEmpty(sQuery_Filters))
                        sQuery_BindTree = sQuery_BindTree + " WHERE " + sQuery_Filters;

                    // ORDER BY is added after the WHERE clause, so the clause order stays valid,
                    // and only for SQL Server.
                    if (Manager.DBType == (int)Manager.dbType.MSSQL)
                        sQuery_BindTree = sQuery_BindTree + " ORDER BY FolderName";

                    // Every "FC." in the whole text is removed, including any inside filter
                    // values. For example, FC.[Filename] becomes [Filename] against the unaliased
                    // Catalog table.
                    sQuery_BindTree = sQuery_BindTree.Replace("FC.", "");
                    Manager.WriteLog("sQuery - " + sQuery_BindTree);
                }

                Manager.ENH_SubStatus = "Load Folders Start";
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(BuildQuery_ForBindTree) - " + ex.Message);
            }
        }
        
        /// <summary>
        /// Runs sQuery_BindTree into dtFolders, then makes four separate passes that rewrite
        /// plug-in rows (image backup, Hyper-V, VMware, Exchange). Each pass has its own try, so a
        /// failure in one leaves the others running. The surviving rows are projected into
        /// lstFolders for Bind_Folders.
        /// </summary>
        public void Try_Binding_Tree()
        {
            try
            {
                Manager.WriteLog("Calling Try_Binding_Tree()...");

                Manager.ENH_SubStatus = "Load Folders Started";
                sFunction = "Loading folders";
                Manager.WriteLog("Calling Try_Binding_Tree()...");

                dtFolders = null;               // Deleting Previous Data
                dtFolders = get_Data(sQuery_BindTree);
                Manager.WriteLog("Folders count - " + dtFolders.Rows.Count.ToString());

                try
                {
                    // Any exception from this call is ignored, so the tree still loads without it.
                    get_LongPathFolders(lngSetID);
                }
                catch { }

                Manager.WriteLog("Qry executed");
                // This is the raw count before plug-in rows are merged, and Try_New shows it as
                // the progress total. For example, 10 image-backup rows plus 5 folders give a
                // total of 15, even though only 6 items get bound.
                Manager.Folders_Count = dtFolders.Rows.Count;

                if (dtFolders != null && dtFolders.Rows.Count > 0)
                {
                    try
                    {
                        DataRow[] foundRows;
                        // All image-backup rows are replaced by one row with both columns set to
                        // "Full Image Backup". AcceptChanges drops the deleted rows, and the new
                        // row sits at the end.
                        foundRows = dtFolders.Select("IsPlugIn='Full Image Backup'");
                        if (foundRows.Length > 0)
                        {
                            foreach (DataRow drr in foundRows)
                                drr.Delete();

                            var firow = dtFolders.NewRow();
                            firow[0] = "Full Image Backup";
                            firow[1] = "Full Image Backup";

                            dtFolders.Rows.Add(firow);
                            dtFolders.AcceptChanges();
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(FIB) " + ex.Message);
                    }
                    try
                    {
                        string hypervmachinename = "";
                        // For a Hyper-V set, the rows are kept and renamed, for example "Server01"
                        // becomes "Hyper-V - Server01". For any other set they are deleted and
                        // rebuilt, one per distinct FILE value of that plug-in, with the same
                        // prefix.
                        DataRow[] rows = this.dtFolders.Select("IsPlugIn='Hyperv'");
                        if (rows.Length > 0)
                        {
                            if (cmbBackupset.Text.Trim().ToLower() == "hyper-v")
                            {
                                foreach (DataRow drr in rows)
                                {

                                    hypervmachinename = drr[0].ToString();
                                    drr[0] = "Hyper-V - " + hypervmachinename;
                                    drr[1] = "Hyperv";
                                }
                            }
                            else
                            {
                                // The deletions are committed only by the AcceptChanges inside the
                                // add loop below, which runs only when the plug-in query returns
                                // rows.
                                foreach (DataRow drr in rows)
                                    drr.Delete();
                                AddStatus("Loading Hyper-V files...");
                                DataTable dt = get_Filename_For_Plugin("Hyperv");
                                if (dt != null && dt.Rows.Count > 0)
                                {
                                    for (int vmrow = 0; vmrow < dt.Rows.Count; vmrow++)
                                    {
                                        DataRow firow = dtFolders.NewRow();
                                        firow[0] = "Hyper-V - " + dt.Rows[vmrow].ItemArray[0].ToString();
                                        firow[1] = "Hyperv";
                                        dtFolders.Rows.Add(firow);
                                        dtFolders.AcceptChanges();
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(Hyper-V) " + ex.Message);
                    }
                    try
                    {
                        string vmwaremachinename = "";
                        // Same scheme as the Hyper-V pass, with the "VMware - " prefix and the
                        // VMBackup plug-in name.
                        DataRow[] rows = this.dtFolders.Select("IsPlugIn='VMBackup'");
                        if (rows.Length > 0)
                        {
                            if (cmbBackupset.Text.Trim().ToLower() == "vmware")
                            {
                                foreach (DataRow drr in rows)
                                {
                                    vmwaremachinename = drr[0].ToString();
                                    drr[0] = "VMware - " + vmwaremachinename;
                                    drr[1] = "VMBackup";
                                }
                            }
                            else
                            {
                                foreach (DataRow drr in rows)
                                    drr.Delete();

                                DataTable dt = get_Filename_For_Plugin("VMBackup");
                                if (dt != null && dt.Rows.Count > 0)
                                {
                                    for (int vmrow = 0; vmrow < dt.Rows.Count; vmrow++)
                                    {
                                        DataRow firow = dtFolders.NewRow();
                                        firow[0] = "VMware - " + dt.Rows[vmrow].ItemArray[0].ToString();
                                        firow[1] = "VMBackup";
                                        dtFolders.Rows.Add(firow);
                                        dtFolders.AcceptChanges();
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(VMBackup) " + ex.Message);
                    }

                    try
                    {
                        List<string> exchMaibox = new List<string>();
                        string fileName = "";
                        // Reduces each Exchange row to the text from "Exchange Server" onward and
                        // keeps one row per distinct path. For example, "D:\x\Exchange
                        // Server\MailBoxes\UserA" becomes "UserA" after the prefix is stripped,
                        // and then "Exchange Server\MailBoxes\UserA" again. A name lacking that
                        // text makes IndexOf return -1, and Substring throws, which ends this
                        // pass.
                        DataRow[] rowsExch = this.dtFolders.Select("IsPlugIn='Exchange Server'");
                        if (rowsExch.Length > 0)
                        {
                            foreach (DataRow drr in rowsExch)
                            {
                                if (drr["IsPlugIn"].ToString() == "Exchange Server")
                                {
                                    fileName = drr["FolderName"].ToString();
                                    fileName = fileName.Substring(fileName.IndexOf("Exchange Server"));
                                    fileName = fileName.Replace("Exchange Server\\MailBoxes\\", "");
                                    if (!exchMaibox.Contains(@"Exchange Server\MailBoxes\" + fileName))
                                        exchMaibox.Add(@"Exchange Server\MailBoxes\" + fileName);
                                    // Each original row is deleted after its path is recorded. The
                                    // recorded list is always non-empty once a row was seen, so
                                    // the AcceptChanges below commits these deletions.
                                    drr.Delete();
                                }

                            }
                            if (exchMaibox.Count > 0)
                            {
                                foreach (string drr in exchMaibox)
                                {
                                    DataRow firow = dtFolders.NewRow();
                                    firow[0] = drr;
                                    firow[1] = "Exchange Server";
                                    dtFolders.Rows.Add(firow);
                                    dtFolders.AcceptChanges();
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(VMBackup) " + ex.Message);
                    }
                    // The 100000 limit is checked after the merges above.
                    if (dtFolders.Rows.Count > 100000)
                    {
                        Shrink_DB();
                    }
                    // Field<string> returns null for DBNull values. Each list item carries the
                    // folder path and plug-in name that Try_New reads.
                    lstFolders = dtFolders.AsEnumerable().Select(r => new Folders
                    {
                        FolderName = r.Field<string>("FolderName"),
                        PlugInType = r.Field<string>("IsPlugIn")
                    }).ToList();

                    if (lstFolders.Count > 0)
                        lstFolders.RemoveAll(item => item.FolderName == "" && item.PlugInType == "");
                }
                else
                {
                    // With no rows, lstFolders is not reassigned and keeps its earlier contents.
                    Manager.WriteLog(sGridSearch_NoData_Msg);
                    AddStatus(sGridSearch_NoData_Msg);
                }

                bWildCardSearch = false;
                // This sub-status is set whether or not folders were found.
                Manager.ENH_SubStatus = "Bind Folders";
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(Try_Binding_Tree) - " + ex.Message);
            }
        }

        private DataTable get_Filename_For_Plugin(string sPlugIn)
        {
            string sQuery = "";
            DataTable dt = null;
            try
            {
                // Single quotes are doubled, so "O'Brien" becomes 'O''Brien', and a null plug-in
                // becomes ''. In resume mode only rows marked for restore are listed.
                sQuery = "SELECT DISTINCT([FILE]) FROM [CATALOG] WHERE PLUGIN = '" + (sPlugIn ?? "").Replace("'", "''") + "'";
                if (Manager.ENH_ResumeRestore)
                    sQuery += " AND (([RESTORE] = 1) OR ([RESTORE] = -1))";

                Manager.WriteLog("sQuery - " + sQuery);
                dt = get_Data(sQuery);
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(get_Filename_For_Plugin) - " + ex.Message);
            }

            // Returns null when an exception stopped the query. Both callers check for null before
            // reading.
            return dt;
        }

        /// <summary>
        /// Copies each dtFolders path (column 0) into a CatalogFolders table with Status 0. The
        /// IDENTITY, NVarChar(Max), Bit and IF NOT EXISTS … BEGIN … END syntax is T-SQL. CREATE
        /// TABLE is sent on every call.
        /// </summary>
        public void add_CatalogFolders()
        {
            try
            {
                string sQuery = "";
                sQuery = "CREATE TABLE CatalogFolders ( FID int IDENTITY(1,1),  FolderPath NVarChar(Max),  [Status] Bit  )";
                set_Data(sQuery);
                if (dtFolders.Rows.Count > 0)
                {
                    for (int rowindex = 0; rowindex < dtFolders.Rows.Count; rowindex++)
                    {
                        string sFolderPath = dtFolders.Rows[rowindex].ItemArray[0].ToString();
                        sFolderPath = "'" + sFolderPath.Replace("'", "''") + "'";
                        // The NOT EXISTS guard stores each path once even when dtFolders repeats
                        // it. Each row costs one round trip.
                        sQuery = "If Not Exists(SELECT FolderPath FROM CatalogFolders WHERE FolderPath = " + sFolderPath + ") BEGIN INSERT INTO CatalogFolders Values (" + sFolderPath + ", 0) END";
                        set_Data(sQuery);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(add_CatalogFolders) - " + ex.Message);
            }
        }

        /// <summary>
        /// The mask is the search text, or "-1" in resume mode. Any mask other than empty or "*.*",
        /// including "-1", makes the first visible node start checked after Try_New builds the
        /// tree.
        /// </summary>
        public void Bind_Folders()
        {
            try
            {
                string sMask = txtSearchString.Text;
                if (Manager.ENH_ResumeRestore)
                    sMask = "-1";

                tvwSelection.PathSeparator = "\\";
                Manager.WriteLog("Start...");
                tvwSelection.Enabled = false;

                if (dtFolders != null && dtFolders.Rows.Count > 0)
                {
                    Try_New(tvwSelection, lstFolders, sMask, false);
                    if (!string.IsNullOrEmpty(sMask) && sMask != "*.*")
                        tvwSelection.TopNode.Checked = true;
                }

                Manager.WriteLog("End...");
                AddStatus("");
                tvwSelection.Enabled = true;

                // In resume mode the sub-status is left at its previous value rather than "Show
                // Controls".
                if (!Manager.ENH_ResumeRestore)
                    Manager.ENH_SubStatus = "Show Controls";
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(Bind_Folders) - " + ex.Message);
            }
        }

        /// <summary>
        /// This Function is loading Filenames supposed TreeView object based on the datatable.
        /// </summary>
        /// <param name="treeView"></param>
        /// <param name="folders"></param>
        /// <param name="strMask"></param>
        /// <param name="bGridEvents"></param>
        private void Try_New(TreeView treeView, List<Folders> folders, string strMask, bool bGridEvents)
        {
            // Walks the folder list once. Items with a plug-in become top-level plug-in nodes.
            // Items without one become path chains under a root labelled strTopNode. When the mask
            // is a real filter, newly added plug-in nodes start checked.
            try
            {
                // HomeNode is created once per call but enters the tree only when the first plain
                // folder arrives and no node with the strTopNode text exists yet.
                TreeNode HomeNode = new TreeNode();
                TreeNode node = HomeNode;
                node.Text = strTopNode;
                int foldercount = 0;
                int scanincrement = 0;
                foreach (Folders f in folders)
                {
                    try
                    {
                        tvwSelection.Enabled = false;
                        try
                        {
                            if (bGridEvents)
                            {
                                AddStatus("Updating Folders, Please wait . . .");
                            }
                            else
                            {
                                // The counter advances for every item, plug-in ones included,
                                // against the pre-merge total in Folders_Count.
                                scanincrement++;
                                AddStatus("Binding (#" + scanincrement.ToString() + " of #" + Manager.Folders_Count.ToString() + ") folders, Please wait...");
                            }
                        }
                        catch (Exception e)
                        {
                            Manager.WriteLog("Excp(Try_New) - " + e.Message);
                        }

                        if (!string.IsNullOrEmpty(f.PlugInType))
                        {
                            if (folders.Count == 1)
                                treeView.Nodes.Remove(HomeNode);
                            //For SQL Server
                            if (f.PlugInType == "SQL Server")
                            {
                                TreeNode HomeNodeParent;
                                TreeNode nodeParent;
                                HomeNodeParent = new TreeNode();
                                nodeParent = HomeNodeParent;
                                nodeParent.Text = f.PlugInType;
                                nodeParent.Tag = f.PlugInType;
                                treeView.Nodes.Add(HomeNodeParent);
                                // ImageIndex picks an image from the tree's image list by
                                // position.
                                nodeParent.ImageIndex = 5;
                                if (!string.IsNullOrEmpty(strMask) && strMask != "*.*")
                                    nodeParent.Checked = true;
                            }
                            else if (f.PlugInType == "Full Image Backup")
                            {
                                TreeNode HomenodeBMR;
                                TreeNode nodeBMR;
                                HomenodeBMR = new TreeNode();
                                nodeBMR = HomenodeBMR;
                                nodeBMR.Text = f.PlugInType;
                                nodeBMR.Tag = f.PlugInType;
                                treeView.Nodes.Add(HomenodeBMR);
                                if (!string.IsNullOrEmpty(strMask) && strMask != "*.*")
                                    nodeBMR.Checked = true;
                            }

                            else if (f.PlugInType == "Hyperv")
                            {
                                TreeNode HomeNodeVHD;
                                TreeNode nodeVHD;
                                HomeNodeVHD = new TreeNode();
                                nodeVHD = HomeNodeVHD;
                                // Hyper-V and VMware nodes use the folder name, such as "Hyper-V -
                                // Server01", so each machine gets its own node.
                                nodeVHD.Text = f.FolderName;
                                nodeVHD.Tag = f.PlugInType;
                                treeView.Nodes.Add(HomeNodeVHD);
                                if (!string.IsNullOrEmpty(strMask) && strMask != "*.*")
                                {
                                    nodeVHD.Checked = true;
                                }
                            }//for exchange database
                            else if (f.PlugInType == "Exchange Server-Database Level")
                            {
                                TreeNode HomeExchangeDBNode;
                                TreeNode exchangeDBnode;
                                HomeExchangeDBNode = new TreeNode();
                                exchangeDBnode = HomeExchangeDBNode;
                                exchangeDBnode.Text = f.PlugInType;
                                exchangeDBnode.Tag = f.PlugInType;
                                treeView.Nodes.Add(HomeExchangeDBNode);
                                if (!string.IsNullOrEmpty(strMask) && strMask != "*.*")
                                {
                                    exchangeDBnode.Checked = true;
                                }
                            }
                            else if (f.PlugInType == "System State")
                            {
                                TreeNode HomenodeSS;
                                TreeNode nodeSS;
                                HomenodeSS = new TreeNode();
                                nodeSS = HomenodeSS;
                                nodeSS.Text = f.PlugInType;
                                nodeSS.Tag = f.PlugInType;
                                treeView.Nodes.Add(HomenodeSS);
                                nodeSS.ImageIndex = 3;
                                if (!string.IsNullOrEmpty(strMask) && strMask != "*.*")
                                {
                                    nodeSS.Checked = true;
                                }
                            }
                            else if (f.PlugInType == "VMBackup")
                            {
                                TreeNode HomenodeVM;
                                TreeNode nodeNodeVM;
                                HomenodeVM = new TreeNode();
                                nodeNodeVM = HomenodeVM;
                                nodeNodeVM.Text = f.FolderName;
                                nodeNodeVM.Tag = f.PlugInType;
                                treeView.Nodes.Add(HomenodeVM);
                                if (!string.IsNullOrEmpty(strMask) && strMask != "*.*")
                                {
                                    nodeNodeVM.Checked = true;
                                }
                            }
                            else if (f.PlugInType.Contains("Active Directory"))
                            {
                                TreeNode HomeNodeActiveDir;
                                TreeNode nodeAD;
                                HomeNodeActiveDir = new TreeNode();
                                nodeAD = HomeNodeActiveDir;
                                nodeAD.Text = f.PlugInType;
                                nodeAD.Tag = f.PlugInType;
                                treeView.Nodes.Add(HomeNodeActiveDir);
                                nodeAD.ImageIndex = 4;
                                if (!string.IsNullOrEmpty(strMask) && strMask != "*.*")
                                {
                                    nodeAD.Checked = true;
                                }
                            }
                            else if (f.PlugInType == "Exchange Server")
                            {
                                TreeNode HomeNodeExchange;
                                TreeNode nodeExchange;
                                HomeNodeExchange = new TreeNode();
                                nodeExchange = HomeNodeExchange;
                                nodeExchange.Text = f.PlugInType;
                                nodeExchange.Tag = f.PlugInType;
                                // An existing top-level "Exchange Server" node is reused, so all
                                // mailbox paths share one root.
                                bool isexist = false;
                                foreach (TreeNode tn in treeView.Nodes)
                                {
                                    if (tn.Text == f.PlugInType)
                                    {
                                        nodeExchange = tn;
                                        isexist = true;
                                        break;
                                    }
                                }
                                if (!isexist)
                                    treeView.Nodes.Add(HomeNodeExchange);
                                Application.DoEvents();
                                nodeExchange.ImageIndex = 6;
                                string dataexchange = f.FolderName;

                                bMailbox_SubItems = true;
                                // Split length minus one is the number of backslashes. "Exchange
                                // Server\MailBoxes\UserA" has 2, so its segments are treated as
                                // mailbox level: names other than "mailboxes" go through
                                // FirstLetterToUpper and are tagged "Exchange Server". With 3 or
                                // more backslashes, non-"mailboxes" segments are tagged "Exchange
                                // Server-Folders".
                                if (dataexchange.Split(new char[] { '\\' }).Length - 1 == 2)
                                {
                                    bMailbox_SubItems = false;
                                }
                                foreach (string subdi in dataexchange.Split(new char[] { '\\' }))
                                {
                                    Application.DoEvents();
                                    // Empty segments and the plug-in's own name are skipped, so
                                    // the root is not nested under itself. Each node returned by
                                    // AddNode becomes the parent of the next segment.
                                    if (!string.IsNullOrEmpty(subdi) && subdi != f.PlugInType && subdi != f.PlugInType)
                                    {
                                        string strNodeName = subdi;
                                        if (!bMailbox_SubItems && subdi.Trim().ToLower() != "mailboxes")
                                        {
                                            strNodeName = FirstLetterToUpper(subdi);
                                        }
                                        nodeExchange = AddNode(nodeExchange, strNodeName);
                                        if (!bMailbox_SubItems)
                                        {
                                            nodeExchange.Tag = f.PlugInType;
                                        }
                                        else if (subdi.Trim().ToLower() != "mailboxes")
                                        {

                                            nodeExchange.Tag = f.PlugInType + "-Folders";
                                        }
                                        else
                                        {
                                            nodeExchange.Tag = f.PlugInType;
                                        }
                                        // The image follows the node's final text, not the
                                        // segment's position in the path.
                                        if (nodeExchange.Text.Trim().ToLower() == "mailboxes")
                                        {
                                            nodeExchange.ImageIndex = 10;
                                        }
                                        else
                                        {
                                            nodeExchange.ImageIndex = 11;
                                        }
                                    }//inner if
                                }
                            }
                        }
                        else
                        {
                            // This checks for an existing strTopNode root, but the path walk below
                            // always starts from HomeNode.
                            bool isfoundHomeNodeText = false;
                            foreach (TreeNode tn in treeView.Nodes)
                            {
                                if (tn.Text == strTopNode)
                                {
                                    node = tn;
                                    isfoundHomeNodeText = true;
                                    break;
                                }
                            }
                            if (!isfoundHomeNodeText)
                                treeView.Nodes.Add(HomeNode);
                            foldercount++;
                            Application.DoEvents();
                            node = HomeNode;
                            node.ImageIndex = 0;
                            string sFolderName = f.FolderName;

                            // Unlike the Exchange branch, empty segments are passed to AddNode.
                            // "C:\Data\" yields "C:", "Data" and "".
                            foreach (string subdir in sFolderName.Split(new char[] { '\\' }))
                            {
                                Application.DoEvents();
                                node = AddNode(node, subdir);
                                node.Tag = strTopNode;
                                // Segments with a colon (drive names) or containing the top-node
                                // text keep the image AddNode gave them, and all other segments
                                // get image 1.
                                if (!node.Text.Contains(":"))
                                {
                                    if (!node.Text.Contains(strTopNode))
                                        node.ImageIndex = 1;
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(Try_New) - " + ex.Message);
                    }
                }
                bWildCardSearch = false;
                // A resume mask records strResumeMask and checks the first visible node.
                if (strMask.Contains("-1"))
                {
                    this.strResumeMask = "-1";
                    treeView.TopNode.Checked = true;
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(Try_New) - " + ex.Message);
            }
            // The status line is cleared only for grid-driven updates. The tree is enabled again
            // outside the try, so that happens even after an error.
            if (bGridEvents == true)
            {
                AddStatus("");
                bGridEvents = false;
            }
            this.tvwSelection.Enabled = true;
        }
        
        /// <summary>
        /// Resets selection state for a new resume pass. It clears the tree, the restore list and
        /// the query clauses, writes RestoreAll=False to the Login section of the ini file, and
        /// sets the sub-status to "BuildQuery Start". Any exception is silently ignored.
        /// </summary>
        public void Resume_Restore()
        {
            try
            {
                EnableControls(false);
                Manager.IsRestoreAll = false;
                IniFile ini = new IniFile(Manager.iniConfigDBpath);
                ini.IniWriteValue("Login", "RestoreAll", "False");
                bRestoreAll = false;
                Manager.strLPBSID = "";
                tvwSelection.Nodes.Clear();
                cRestoreList.Clear();
                string sSearch = txtSearchString.Text;
                Manager.RestoreAll = false;
                btnSearch.Enabled = false;
                Manager.ENH_SubStatus = "BuildQuery Start";
                tvwSelection.Enabled = true;
                Manager.isVHDVolumeCompleted = false;
                bBMRItemSelected = false;
                intPluginFiles = 0;

                // The picker dates are formatted and parsed back with the same culture, so dtFrom
                // and dtTo hold the date with no time part.
                string sFrom = dtpFrom.Value.Date.ToString(cEnglishCulture),
                       sTo = dtpTo.Value.Date.ToString(cEnglishCulture);
                //Re-Convert to the datetime based on US Format
                dtFrom = Convert.ToDateTime(sFrom, cEnglishCulture.DateTimeFormat);
                dtTo = Convert.ToDateTime(sTo, cEnglishCulture.DateTimeFormat);

                // bAllDate is set true and bAllSets false, alongside the cleared where, order and
                // group clauses.
                bAllDate = true;
                bAllSets = false;
                sWhereClause = "";
                sOrderByClause = "";
                sGroupByClause = "";
                //Resetting/clearing the data grid for re-use
                if (sgFiles.Rows.Count > 0)
                {
                    sgFiles.DataSource = null;
                    sgFiles.Rows.Clear();
                    sgFiles.Clear_BindingList();
                    sgFiles.Refresh();
                    sgFiles.Enabled = false;
                }
            }
            catch(Exception)
            {
            }
        }

        /// <summary>
        /// Function to Fetch data from database based on the parameter(query).
        /// </summary>
        /// <param name="sQuery"></param>
        /// <returns></returns>
        private DataTable get_Datas(string sQuery)
        {
            // Fills a DataSet and returns its first table. If Fill produced no table, because of
            // an error or a statement without a result set, an empty DataTable is returned, so
            // callers never get null.
            Manager.WriteLog("CALLING get_Data()...");

            DataSet dataSet = new DataSet();
            DataTable dttable = new DataTable();

            try
            {
                Manager.WriteLog("QUERY - " + sQuery);
                if (Manager.DBType == (int)Manager.dbType.ACCESS)
                {
                    try
                    {
                        using (OleDbConnection myConn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand myCmd = new OleDbCommand(sQuery, myConn);
                            myConn.Open();
                            OleDbDataAdapter myAdp = new OleDbDataAdapter();
                            myAdp.SelectCommand = myCmd;
                            myAdp.Fill(dataSet);
                            myConn.Close();
                            myAdp = null;
                            myCmd = null;
                        }
                    }
                    catch (Exception exx)
                    {
                        Manager.WriteLog("Excp(get_Data(M)) - " + exx.Message);
                    }
                }
                else if (Manager.DBType == (int)Manager.dbType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection myConn = new SqlConnection(_ConnString))
                        {
                            SqlCommand myCmd = new SqlCommand(sQuery, myConn);
                            // A timeout of 0 lets long catalog queries run without a limit on SQL
                            // Server.
                            myCmd.CommandTimeout = 0;
                            myConn.Open();
                            SqlDataAdapter myAdp = new SqlDataAdapter();
                            myAdp.SelectCommand = myCmd;
                            myAdp.Fill(dataSet);
                            myConn.Close();
                            myAdp = null;
                            myCmd = null;
                        }
                    }
                    catch (Exception exms)
                    {
                        Manager.WriteLog("Excp(get_Data(M)) - " + exms.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(get_Data) - " + ex.Message);
            }

            return dataSet.Tables.Count > 0 ? dataSet.Tables[0] : dttable;
        }

        #endregion

        #region Main class methods

        //Restore Loaded Event
        protected virtual void OnRestoreLoaded(System.EventArgs e)
        {
            // The event fires only when a handler is attached.
            if (evNGRestoreLoaded != null)
            {
                Manager.WriteLog("From - OnRestoreLoaded");
                evNGRestoreLoaded(this, e);
            }
        }

        //Restore Started Event
        protected virtual void OnRestoreStarted(System.EventArgs e)
        {
            if (evNGRestoreLoaded != null)
            {
                Manager.WriteLog("From - OnRestoreStarted");
                evNGRestoreLoaded(this, e);
            }
        }

        protected virtual void OnChecked(FileIDEventArgs e)
        {
            if (evNGSelectFile != null)
            {
                evNGSelectFile(this, e);
            }
        }

        protected virtual void OnFileRestoreFinished(FileIDEventArgs e)
        {
            if (evNGRestoreFinish != null)
            {
                evNGRestoreFinish(this, e);
            }
        }

        protected void OnRestoreFinished()
        {
            if (NGRestoreError != null)
            {
                // A new EventArgs is stored in eTemp before NGRestoreError is raised.
                eTemp = new EventArgs();
                NGRestoreError(this, eTemp);
            }
        }

        protected virtual void onSearchStarted(SelectInfoEventArgs e)
        {
            if (evNGSelectItems != null)
            {
                evNGSelectItems(this, e);
            }
        }

        /// <summary>
        /// Close User Control.
        /// </summary>
        /// <param name="e"></param>
        protected virtual void OnCancelled(System.EventArgs e)
        {
            // Copying the delegate to a local first means a handler removed between the check and
            // the call cannot cause a null invoke.
            EventHandler evNGCancelled = NGCancelled;
            if (evNGCancelled != null)
                evNGCancelled(this, e);
        }

        protected virtual void OnFileInfoRequested(FileEventArgs e)
        {
            if (evNGFileInfoRequested != null)
            {
                evNGFileInfoRequested(this, e);
            }
        }

        #endregion

        private void cmbDateSearch_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Index 0 hides both date pickers. Index 4 shows both (a range) and sets them to now.
            // Any other index shows only the From picker, labelled "Date:". When bLoadCustom is
            // set, label texts come from the language file, with English fallbacks.
            switch (cmbDate.SelectedIndex)
            {
                case 0:
                    lblDtFrom.Visible = false;
                    lblDtTo.Visible = false;
                    dtpFrom.Visible = false;
                    dtpTo.Visible = false;
                    break;

                case 4:
                    lblDtFrom.Visible = true;
                    lblDtTo.Visible = true;
                    dtpFrom.Visible = true;
                    dtpTo.Visible = true;
                    if (bLoadCustom)
                        lblDtFrom.Text = GetIniFileString(langfile, "restore", "lblDateFrom", "Date From:");//Date From
                    else
                        lblDtFrom.Text = "Date From:";
                    // The current time is assigned as text, which the picker parses with the
                    // current culture.
                    dtpFrom.Text = DateTime.Now.ToString();
                    dtpTo.Text = DateTime.Now.ToString();
                    break;

                default:
                    lblDtFrom.Visible = true;
                    lblDtTo.Visible = false;
                    dtpFrom.Visible = true;
                    dtpTo.Visible = false;
                    if (bLoadCustom)
                        lblDtFrom.Text = GetIniFileString(langfile, "restore", "Date", "Date:");
                    else
                        lblDtFrom.Text = "Date:";
                    dtpFrom.Text = DateTime.Now.ToString();
                    break;
            }
        }
    }
  }
