/*
 * Loads the catalog rows marked for restore into the paged file grid, one batch at a time. It
 * rewrites each row's display name and path according to its plug-in, and keeps the batch buttons,
 * labels and shared status strings in step. BindGrid_NEW builds a keyset-paged TOP query from
 * lngMinCatID, lngMaxCatID and the bPrevClick/bNextClick flags, runs startThread on a worker
 * thread and waits for it, then reshapes dtFiles and binds it. The batch button handlers only set
 * those flags, the batch counter and Manager.ENH_Status/ENH_SubStatus. get_Marked_Count totals all
 * marked rows into Manager.ENH_Total_Files_Count, which is compared with the loaded rows to decide
 * whether batch navigation is shown. Much UI work is queued with BeginInvoke, so it runs later on
 * the control's thread, after the code that follows the call.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Drawing.Imaging;
using System.Threading;
using System.Data;

using System.Windows.Forms;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Reflection;


namespace Restore.UIControls
{
    public partial class NGRestoreUI:UserControl
    {
        #region "GRID - BindGrid - Updated"

        /// <summary>
        /// Clears the grid and picks the next, previous or first batch from the click flags and the
        /// current ID bounds. It then loads that batch through startThread, rewrites each row's
        /// display columns by plug-in, and binds the result page by page. bShowMsg only chooses the
        /// status text: true for a normal load, false when the grid is being cleared. An exception
        /// ends the method with a log entry, leaving whatever UI state had been reached.
        /// </summary>
        public void BindGrid_NEW(bool bShowMsg)
        {
            try
            {
                string sQuery = string.Empty;

                Manager.WriteLog("ENH_Status    : " + Manager.ENH_Status);
                Manager.WriteLog("ENH_SubStatus : " + Manager.ENH_SubStatus);
                
                Manager.WriteLog("lngMinCatID   : " + lngMinCatID);
                Manager.WriteLog("lngMaxCatID   : " + lngMaxCatID);
                Manager.WriteLog("Grid_BatchSize: " + Manager.Grid_BatchSize);
                Manager.WriteLog("Grid_PageSize : " + Manager.Grid_PageSize);

                Manager.WriteLog("Batch-Counter : " + iGridBatch_Counter);
                Manager.WriteLog("PrevClick     : " + bPrevClick + "; NextClick : " + bNextClick);

                Manager.WriteLog("Calling => BindGridNEW()...", 4);

                if (bShowMsg)
                    Manager.StatusMessage = "Loading file(s), Please Wait...";
                else
                    Manager.StatusMessage = "Please wait until the files are Cleared";

                Manager.WriteLog("BG 1", 4);

                // This is queued, not run in line. The navigator sits at x 372 when Next Batch is
                // visible and at x 452 otherwise, and the same rule is applied again in the final
                // queued step below.
                this.BeginInvoke(new Action(() =>
                {
                    AddStatus(CultureText.sLoad);

                    if (btnNextBatch.Visible)
                        bindingNavigator1.Location = new Point(372, 453);
                    else
                        bindingNavigator1.Location = new Point(452, 453);

                    Application.DoEvents();
                }));

                Manager.WriteLog("BG 2", 4);

                
                // The grid is emptied before the query runs. dtFiles is cleared so that, if the
                // load fails before startThread replaces it, the row-count checks below see an
                // empty table rather than the previous batch.
                Grid_Navigation_Controls_Enable(false);
                lblGridPage.Visible = false;
                sgFiles.Columns.Clear();
                sgFiles.DataSource = null;
                sgFiles.Rows.Clear();
                sgFiles.Clear_BindingList();

                if (dtFiles != null && dtFiles.Rows.Count > 0)
                    dtFiles.Clear();

                // This second clear, with Refresh and DoEvents, runs only if rows survived the
                // first one.
                if (sgFiles.Rows.Count > 0)
                {
                    sgFiles.DataSource = null;
                    sgFiles.Rows.Clear();
                    sgFiles.Clear_BindingList();
                    sgFiles.Refresh();
                    Application.DoEvents();
                }
                
                Manager.WriteLog("BG 3", 4);

                string sCndtn = "";
                string sOrdr = "";

                // Keyset paging on catalog ID. With no bounds yet (lngMaxCatID 0) or no batch
                // click, no ID condition is added and the first batch is taken. Next asks for IDs
                // above the current maximum in ascending order. Previous asks for IDs below the
                // current minimum in descending order, so TOP picks the rows nearest the current
                // batch. Example with batch size 500 and the grid showing IDs 1001 to 1500: Next
                // gives 1501 upward, Previous gives 1000 down to 501. Access uses the bare [ID],
                // SQL Server the C alias.
                if (lngMaxCatID > 0)
                {
                    if (bPrevClick || bNextClick)
                    {
                        if (bPrevClick)
                        {
                            sOrdr = " DESC ";

                            if (Manager.DBType == Manager.eDataBaseType.MDB)
                                sCndtn = " AND ([ID] < " + lngMinCatID + ") ";
                            else
                                sCndtn = " AND (C.[ID] < " + lngMinCatID + ") ";
                        }
                        else
                        {
                            if (Manager.DBType == Manager.eDataBaseType.MDB)
                                sCndtn = " AND ([ID] > " + lngMaxCatID + ") ";
                            else
                                sCndtn = " AND (C.[ID] > " + lngMaxCatID + ") ";
                        }
                    }
                    else
                        sCndtn = "";
                }
                else
                    sCndtn = "";

                // Both queries return the same seven columns in the same order, and Filename and
                // FILES start empty to be filled in the row loop. Access stores true as -1, hence
                // Restore = -1 here and = 1 in the SQL Server branch.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                    sQuery = "Select TOP " + Manager.Grid_BatchSize + " [Restore] AS [Select], [ID] AS CatID, " +
                                "'' AS [Filename], [Origname] AS FullPath, [DateStamp],  " +
                                "PlugIn, '' AS FILES " +
                                "FROM [FullCatalog]  " +
                                "WHERE [Restore] = -1 " + sCndtn + " " +
                                "ORDER BY [ID]" + sOrdr + ", [Origname]";
                else
                {
                    // The full path comes from LongPaths256 when the catalog row points at a
                    // long-path entry whose extension and set name match; otherwise the catalog's
                    // own Filename is used. The LEFT OUTER JOIN keeps rows that have no long-path
                    // entry.
                    sQuery = "SELECT TOP " + Manager.Grid_BatchSize + " [Restore] AS [Select], [ID] AS CatID, " +
                                "'' AS [FILENAME], " + 
                                " CASE WHEN C.LPathID > 0 AND C.Extension = L.[Extension] AND C.SetNameID = L.SetNameID THEN (L.SourceFolder + '' + L.SourceFile) " + 
                                " ELSE C.[Filename] END AS FullPath, " + 
                                "[DateStamp], PlugIn, '' AS FILES " +
                                " FROM [Catalog] C " + 
                                " LEFT OUTER JOIN LongPaths256 AS L ON C.LPathID = L.LPathID " + 
                                " WHERE ([Restore] = 1) " + sCndtn + " " +
                                "ORDER BY C.[ID]" + sOrdr + ", [FullPath] ";
                }

                // The query runs on a new thread, but Join blocks here until startThread has
                // assigned dtFiles, so everything below sees the loaded table. When this method
                // runs on the control's thread, a blocking Invoke inside startThread would wait on
                // this thread while it sits in Join; startThread therefore only posts with
                // BeginInvoke.
                th_BindTreeView = new System.Threading.Thread
                    (new System.Threading.ParameterizedThreadStart(startThread));

                th_BindTreeView.Start(sQuery);
                th_BindTreeView.Join();

                // The click flags have been consumed by the condition built above. They are
                // cleared so that a later call without a new click adds no ID condition.
                bNextClick = false;
                bPrevClick = false;

                Manager.WriteLog("BG 4", 4);

                Manager.WriteLog("BG 5", 4);

                // Everything up to the else runs only when the query returned rows. The empty case
                // only disables the search controls and hides the header checkbox.
                if (dtFiles != null && dtFiles.Rows.Count > 0)
                {
                    // The new ID bounds come from the loaded rows, not from the query direction.
                    // After a Previous load fetched in descending order, the minimum and maximum
                    // therefore still bracket the batch for the next click. lstCatIDs_In_Grid is
                    // rebuilt with each ID of the batch.
                    lstCatIDs_In_Grid.Clear();
                    var oMax = from row in dtFiles.AsEnumerable()
                               select row["CatID"];
                    lngMaxCatID = Convert.ToInt32(oMax.Max());

                    var oMin = from row in dtFiles.AsEnumerable()
                               select row["CatID"];
                    lngMinCatID = Convert.ToInt32(oMin.Min());

                    Manager.WriteLog("BG 6", 4);
                    
                    foreach (DataRow dr in dtFiles.Rows)
                    {
                        try
                        {
                            lstCatIDs_In_Grid.Add(Convert.ToInt32(dr["CatID"]));

                            // sFname is the full path for Full Image Backup rows and the bare file
                            // name otherwise. ofname keeps the untouched full path for the Hyperv
                            // branch, because the block below overwrites FullPath.
                            String sFname = "";
                            String ofname = "";
                            try
                            {
                                
                                if (Convert.ToString(dr["PlugIn"]) == "Full Image Backup")
                                {
                                    sFname = Convert.ToString(dr["FullPath"]);
                                }
                                else
                                {
                                    sFname = Path.GetFileName(Convert.ToString(dr["FullPath"]));
                                }

                                ofname = Convert.ToString(dr["FullPath"]);

                                // Column lookups by name on a DataRow ignore case when no exact
                                // match exists, so FILENAME, Filename and Fullpath reach the
                                // Filename and FullPath columns of either query. A failure in this
                                // block is swallowed and leaves the empty defaults.
                                dr["FILENAME"] = Path.GetFileName(Convert.ToString(dr["FullPath"]));
                            }
                            catch
                            { }

                            // Every non-empty plug-in except plain Exchange Server first gets
                            // Filename and FullPath set to the name with its last extension
                            // removed, e.g. report.docx becomes report. With no dot, LastIndexOf
                            // gives -1, Substring throws and the name is kept whole. The branches
                            // below may overwrite these values.
                            if (Convert.ToString(dr["PlugIn"]) != "" && Convert.ToString(dr["PlugIn"]) != "Exchange Server")
                            {
                                try
                                {

                                    dr["Fullpath"] = dr["Filename"];
                                    dr["FILES"] = sFname;
                                    string spath = dr["FILES"].ToString();
                                    try { spath = spath.Substring(0, spath.LastIndexOf(".")); }
                                    catch { }
                                    dr["Filename"] = spath;
                                    dr["Fullpath"] = spath;
                                }
                                catch
                                { }
                            }

                            // The branches are tested in order. The exact Exchange Server-Database
                            // Level test must stay ahead of Contains("Exchange Server"), which
                            // would also match it. Any plug-in not listed, including an empty one,
                            // falls to the final else and has PlugIn blanked.
                            if (Convert.ToString(dr["PlugIn"]) == "SQL Server")
                            {
                                try
                                {
                                    // FILES holds the file name set above, so e.g. sales.rbsql
                                    // becomes sales in both columns.
                                    dr["Filename"] = dr["FILES"].ToString().Replace(".rbsql", "");
                                    dr["Fullpath"] = dr["Filename"].ToString();
                                }
                                catch
                                { }
                            }
                            else if (Convert.ToString(dr["PlugIn"]) == "Full Image Backup")
                            {
                                try
                                {
                                    // FullPath already has its extension cut by the block above,
                                    // e.g. D:\Images\disk1.vhd shows as D:\Images\disk1, and
                                    // Filename takes the same value.
                                    dr["Filename"] = dr["Fullpath"].ToString();
                                    Manager.WriteLog("dr[Filename] - " + dr["Filename"].ToString());
                                }
                                catch
                                { }
                            }
                            else if (Convert.ToString(dr["PlugIn"]) == "Hyperv")
                            {
                                try
                                {
                                    // Restores the unmodified path from ofname. Filename becomes
                                    // the segment two levels below the first segment equal to
                                    // hyperv in any case, e.g.
                                    // C:\Backup\HyperV\Host1\VM01\disk.vhdx gives VM01. Without
                                    // such a segment Filename stays the full path; when the
                                    // segment sits too near the end, i + 2 is out of range and the
                                    // catch sets Filename to empty.
                                    dr["Fullpath"] = ofname;
                                    dr["Filename"] = ofname;

                                    String[] sPath = ofname.Split(Convert.ToChar(@"\"));

                                    for (int i = 0; i < sPath.Length; i++)
                                    {
                                        if (sPath[i].ToLower() == "hyperv")
                                        {
                                            dr["Filename"] = sPath[i + 2];
                                            break;
                                        }
                                    }
                                }
                                catch
                                {
                                    dr["Filename"] = "";                                    
                                }
                            }
                            else if (Convert.ToString(dr["PlugIn"]) == "System State")
                            {
                                try
                                {
                                    // System State, database-level Exchange and Active Directory
                                    // rows show the plug-in name itself as their file name.
                                    dr["Filename"] = dr["PlugIn"].ToString();
                                }
                                catch
                                { }
                            }
                            else if (Convert.ToString(dr["PlugIn"]) == "Exchange Server-Database Level")
                            {
                                try
                                {
                                    dr["Filename"] = dr["PlugIn"].ToString();
                                }
                                catch
                                { }
                            }
                            else if (Convert.ToString(dr["PlugIn"]).Contains("Active Directory"))
                            {
                                try
                                {
                                    dr["Filename"] = dr["PlugIn"].ToString();
                                }
                                catch
                                { }
                            }
                            else if (Convert.ToString(dr["PlugIn"]).Contains("Exchange Server"))
                            {
                                try
                                {
                                    // A plug-in of exactly Exchange Server skipped the extension
                                    // block, so this works from the raw file name: text from the
                                    // first # on is dropped, e.g. Inbox#12.eml gives Inbox.
                                    // FullPath loses its last segment and then everything before
                                    // the backslash that opens \Exchange Server\, e.g.
                                    // C:\Store\Exchange Server\Mbx1\Inbox#12.eml gives Exchange
                                    // Server\Mbx1. If that marker is absent, IndexOf gives -1, the
                                    // +1 makes it 0, and the shortened path is kept whole.
                                    dr["FILES"] = sFname;
                                    string spath = dr["FILES"].ToString();
                                    if (spath.Contains("#"))
                                        spath = spath.Substring(0, spath.IndexOf('#'));

                                    dr["Filename"] = spath;

                                    spath = dr["Fullpath"].ToString();

                                    spath = spath.Substring(0, spath.LastIndexOf(@"\"));
                                    spath = spath.Substring(spath.IndexOf(@"\Exchange Server\") + 1);
                                    dr["Fullpath"] = spath;
                                }
                                catch
                                { }
                            }
                            else
                            {
                                dr["PlugIn"] = "";
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failure in one row is logged and the loop moves on to the next
                            // row.
                            Manager.WriteLog("Excp(BindGrid_NEW(1)) - " + ex.Message);
                        }
                    }
                    
                    Manager.WriteLog("BG 7", 4);
                    
                    try
                    {
                        // Columns are rebuilt for each load. The header checkbox's CheckedChanged
                        // handler is detached before it is set to checked, so that assignment does
                        // not run the handler; it is attached again after binding in either branch
                        // below.
                        sgFiles.Columns.Clear();

                        Grid_Add_Columns();
                        Add_Header_CheckBox();
                        checkboxHeader.CheckedChanged -= new System.EventHandler(checkboxHeader_CheckedChanged);
                        checkboxHeader.Checked = true;
                    }
                    catch
                    { }

                    Manager.WriteLog("BG 8", 4);
                    sgFiles.AutoGenerateColumns = false;
                    Application.DoEvents();
                    
                    Manager.WriteLog("Files count(BGN) - " + dtFiles.Rows.Count);
                    sgFiles.PageSize = Manager.Grid_PageSize;

                    try
                    {
                        Manager.WriteLog("BG 8.1", 4);
                        // These indexes must match the order in which Grid_Add_Columns adds
                        // columns. A missing index throws, and the catch leaves the remaining
                        // settings unapplied.
                        sgFiles.Columns[1].Visible = false;
                        sgFiles.Columns[5].Visible = false;
                        sgFiles.Columns[6].Visible = false;

                        sgFiles.Columns[0].Visible = true;
                        sgFiles.Columns[0].Width = 20;

                        sgFiles.Columns[2].Visible = true;
                        sgFiles.Columns[2].ReadOnly = true;

                        sgFiles.Columns[3].Visible = true;
                        sgFiles.Columns[3].ReadOnly = true;

                        sgFiles.Columns[4].Visible = true;
                        sgFiles.Columns[4].Width = 120;
                        sgFiles.Columns[4].ReadOnly = true;
                    }
                    catch
                    { }

                    Manager.WriteLog("BG 8.2", 4);
                    DataTable dtTmpData = new DataTable();
                    // Sorting the default view and copying it with ToTable gives a new table in
                    // file-name order, which replaces dtFiles. This also removes the descending ID
                    // order of a Previous load from the display.
                    dtFiles.DefaultView.Sort = "[Filename] ASC";
                    dtTmpData = dtFiles.DefaultView.ToTable();
                    dtFiles = dtTmpData;
                    dtTmpData = null;

                    Manager.WriteLog("BG 8.3", 4);

                    if (sgFiles != null && sgFiles.Rows.Count > 0)
                    {
                        sgFiles.DataSource = null;
                        sgFiles.Rows.Clear();
                    }

                    try
                    {
                        checkboxHeader.Visible = true;
                        Manager.WriteLog("bs.Count - " + sgFiles.bs.Count);
                    }
                    catch
                    { }

                    Manager.WriteLog("BG 8.4", 4);
                    Manager.WriteLog("Binding Grid(BGN)");
                    
                    // SetPagedDataSource binds dtFiles through bindingNavigator1 with the page
                    // size set above. It is marshalled with Invoke when called off the control's
                    // thread.
                    if (sgFiles.InvokeRequired)
                    {
                        sgFiles.Invoke(new MethodInvoker(delegate()
                        {
                            sgFiles.SetPagedDataSource(dtFiles, bindingNavigator1);
                        }));
                        sgFiles.ClearSelection();
                        checkboxHeader.CheckedChanged += new System.EventHandler(checkboxHeader_CheckedChanged);
                    }
                    else
                    {
                        sgFiles.SetPagedDataSource(dtFiles, bindingNavigator1);
                        sgFiles.ClearSelection();
                        checkboxHeader.CheckedChanged += new System.EventHandler(checkboxHeader_CheckedChanged);
                    }

                    Grid_Navigation_Controls_Enable(true);

                    Manager.WriteLog("BG 8.5", 4);

                    Manager.WriteLog("BG 9", 4);
                }
                else
                {
                    // With no rows, search is turned off; startThread turns txtSearchFile back on
                    // after a later load that returns rows.
                    lblSearchFile.Enabled = false;
                    txtSearchFile.Enabled = false;
                    btnFileSearch.Enabled = false;
                    checkboxHeader.Visible = false;
                }

                Manager.WriteLog("BG 10", 4);
                //Populate Grid - For Grid Prev & Next
                try
                {
                    // Runs only when the loaded rows differ from the marked total that
                    // get_Marked_Count stores, as when the marked set spans several batches.
                    // iCustom_GridCounter is the number of whole pages by integer division: 950
                    // rows with page size 100 gives 9. Each navigator handler is removed before
                    // being added, so repeated loads keep one subscription each, and then each is
                    // called once directly.
                    if (dtFiles.Rows.Count != Manager.ENH_Total_Files_Count)
                    {
                        this.BeginInvoke(new Action(() =>
                        {
                            try
                            {
                                iCustom_GridCounter = dtFiles.Rows.Count / Manager.Grid_PageSize;

                                bindingNavigatorMoveNextItem.Click -= new System.EventHandler(bindingNavigatorMoveNextItem_Click);
                                bindingNavigatorMovePreviousItem.Click -= new System.EventHandler(bindingNavigatorMovePreviousItem_Click);
                                bindingNavigatorMoveNextItem.Click += new System.EventHandler(bindingNavigatorMoveNextItem_Click);
                                bindingNavigatorMovePreviousItem.Click += new System.EventHandler(bindingNavigatorMovePreviousItem_Click);

                                bindingNavigatorMoveNextItem_Click(bindingNavigator1, EventArgs.Empty);
                                bindingNavigatorMovePreviousItem_Click(bindingNavigator1, EventArgs.Empty);
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Excp(BindGrid_NEW(2)) - " + ex.Message);
                            }
                        }));
                    }
                }
                catch
                { }

               Manager.WriteLog("BG 11 - " + dtFiles.Rows.Count, 4);

                // Batch button visibility; the two branches apply the same rules and differ only
                // in what follows. A batch smaller than Grid_BatchSize is taken as the last one,
                // so Next is hidden and Previous shown, e.g. 320 rows with batch size 500.
                // Previous is then hidden if lngMinCatID is below the batch size, but the batch
                // counter check runs last and wins: a counter above zero shows Previous and zero
                // hides it.
                if (Manager.ENH_Status == "GE-NextBatch")
                {
                    Manager.WriteLog("BG-Batch-1", 4);

                    if (dtFiles.Rows.Count != Manager.ENH_Total_Files_Count)
                    {
                        this.BeginInvoke(new Action(() =>
                        {
                            Manager.WriteLog("BG-Batch-2", 4);

                            lblGridPage.Visible = false;

                            if (dtFiles.Rows.Count < Manager.Grid_BatchSize)
                            {
                                btnNextBatch.Visible = false;
                                btnPrevBatch.Visible = true;
                            }
                            else
                                btnNextBatch.Visible = true;

                            Manager.WriteLog("BG-Batch-3(Min) - " + lngMinCatID, 4);
                            if (btnPrevBatch.Visible && lngMinCatID < Manager.Grid_BatchSize)
                                btnPrevBatch.Visible = false;

                            Manager.WriteLog("BG-Batch-4 - " + iGridBatch_Counter, 4);
                            if (iGridBatch_Counter > 0)
                                btnPrevBatch.Visible = true;
                            else if (iGridBatch_Counter == 0)
                                btnPrevBatch.Visible = false;
                        }));
                    }
                }
                else
                {
                    try
                    {
                        Manager.WriteLog("BG-Batch-1", 4);
                        if (dtFiles.Rows.Count != Manager.ENH_Total_Files_Count)
                        {
                            this.BeginInvoke(new Action(() =>
                            {
                                Manager.WriteLog("BG-Batch-2", 4);
                                lblGridPage.Visible = false;

                                if (dtFiles.Rows.Count < Manager.Grid_BatchSize)
                                {
                                    btnNextBatch.Visible = false;
                                    btnPrevBatch.Visible = true;
                                }
                                else
                                    btnNextBatch.Visible = true;

                                Manager.WriteLog("BG-Batch-3(Min) - " + lngMinCatID, 4);
                                if (btnPrevBatch.Visible && lngMinCatID < Manager.Grid_BatchSize)
                                    btnPrevBatch.Visible = false;

                                Manager.WriteLog("BG-Batch-4 - " + iGridBatch_Counter, 4);
                                if (iGridBatch_Counter > 0)
                                    btnPrevBatch.Visible = true;
                                else if (iGridBatch_Counter == 0)
                                    btnPrevBatch.Visible = false;
                            }));
                        }
                    }
                    catch
                    { }

                    // Outside batch navigation, a normal load pauses this thread for half a
                    // second. A forced restart instead re-enables the grid, updates counters
                    // through update_Counters_For_ForceResume and sets the force-resume
                    // sub-status.
                    if (!Manager.ForceRestart)
                        System.Threading.Thread.Sleep(500);
                    else if (Manager.ForceRestart)
                    {
                        sgFiles.Enabled = true;
                        update_Counters_For_ForceResume();
                        Manager.ENH_SubStatus = "Start ForceResume";
                    }

                    
                }


                

                Manager.WriteLog("BG 12", 4);

                //for Grid Prev & Next - set the location of prev & next btn - after binding grid
                this.BeginInvoke(new Action(() =>
                {
                    if (btnNextBatch.Visible)
                    {
                        bindingNavigator1.Location = new Point(372, 453);

                        if (btnPrevBatch.Visible)
                            btnPrevBatch.Location = new Point(262, 453);
                    }
                    else
                    {
                        bindingNavigator1.Location = new Point(452, 453);

                        if (btnPrevBatch.Visible)
                            btnPrevBatch.Location = new Point(342, 453);
                    }


                    

                    if (bPrevClick || bNextClick)
                    {
                        System.Threading.Thread.Sleep(1000);

                        if (btnNextBatch.Visible)
                            btnNextBatch.Enabled = true;

                        if (btnPrevBatch.Visible)
                            btnPrevBatch.Enabled = true;

                        Manager.ENH_SubStatus = "NB-End";
                    }
                }));

                // The selection tree, disabled by the batch click handlers, is re-enabled unless a
                // restore-all is active.
                if(!Manager.ENH_RestoreAll)
                tvwSelection.Enabled = true;

                // After a GRID-FILTER load, the sub-status is moved on to report that binding is
                // done.
                if (Manager.ENH_Status == "GRID-FILTER")
                {
                    Manager.ENH_SubStatus = "BindGrid Complete";
                }

                Application.DoEvents();
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(BindGrid_NEW) - " + ex.Message);
            }
        }

        #endregion

        #region "GRID - get_Marked_Count"

        /// <summary>
        /// Totals every catalog row marked for restore, accepting both 1 and -1 to match the two
        /// conventions BindGrid_NEW queries with. It publishes the file count and byte total to the
        /// labels, to Manager's shared totals and to the Restore button. The ENH_Total_Files_Count
        /// set here is what BindGrid_NEW and this method compare with dtFiles to decide whether
        /// batch navigation applies.
        /// </summary>
        public void get_Marked_Count()
        {
            DataTable dt = new DataTable();

            // The counters are reset first, so a failed or empty query leaves zero in them; the
            // labels keep their old text in that case.
            lngFilesSelected = 0;
            dblBytesSelected = 0;

            try
            {
                Manager.WriteLog("Calling => get_Marked_Count()...");
                String sQuery;

                sQuery = "SELECT Count(*) As [Files], Sum(OrigSize) As [Bytes] FROM [Catalog]  " +
                        "WHERE (([Restore] = 1) OR ([Restore] = -1))";

                Manager.WriteLog("sQuery - " + sQuery);
                dt = get_Data(sQuery);
                if (dt != null && dt.Rows.Count > 0)
                {
                    // SUM over no rows returns NULL, which Convert.ToString turns into an empty
                    // string, so the byte total stays 0. COUNT returns 0 rather than NULL.
                    string sVal = Convert.ToString(dt.Rows[0]["Files"]);
                    if (!string.IsNullOrEmpty(sVal))
                        lngFilesSelected = Convert.ToInt64(sVal);

                    sVal = Convert.ToString(dt.Rows[0]["Bytes"]);
                    if (!string.IsNullOrEmpty(sVal))
                        dblBytesSelected = Convert.ToInt64(sVal);

                    Manager.WriteLog("Files - (" + lngFilesSelected + ", " + Manager.FileSize(dblBytesSelected) + ")");

                    lblFilesSelected.Text = lngFilesSelected.ToString();
                    lblBytesSelected.Text = Manager.FileSize(dblBytesSelected);

                    Manager.ENH_Total_Files_Count = lngFilesSelected;
                    Manager.ENH_Total_Bytes_Count = Manager.FileSize(dblBytesSelected);

                    Manager.RES_Total_Bytes_Selected = dblBytesSelected;

                    lblFilesSelected.Visible = true;
                    lblBytesSelected.Visible = true;

                    if (lngFilesSelected > 0)
                        btnRestore.Enabled = true;
                    else
                        btnRestore.Enabled = false;

                    // A non-zero selection marks the current set through Update_SetNames_Status
                    // with status 1.
                    if (lngFilesSelected > 0)
                        Update_SetNames_Status(1, lngSetID);

                    // The status line prefers the restore list's own file count when a list exists
                    // and its count is non-zero; otherwise it uses the catalog count.
                    if (cRestoreList != null)
                    {
                        if (cRestoreList.FileCount != 0)
                            AddStatus(sMsg1 + cRestoreList.FileCount.ToString() + sMsg2);
                        else
                            AddStatus(sMsg1 + lngFilesSelected + sMsg2);
                    }
                    else
                        AddStatus(sMsg1 + lngFilesSelected + sMsg2);

                    // With a marked total different from the loaded rows, Next Batch is shown
                    // unless the loaded batch was smaller than Grid_BatchSize. A batch-navigation
                    // load is then marked NB-End.
                    if (dtFiles.Rows.Count != Manager.ENH_Total_Files_Count)
                    {
                        this.BeginInvoke(new Action(() =>
                        {
                            lblGridPage.Visible = false;
                            btnNextBatch.Visible = true;

                            if (dtFiles.Rows.Count < Manager.Grid_BatchSize)
                                btnNextBatch.Visible = false;
                        }));

                        if (Manager.ENH_Status == "GE-NextBatch")
                            Manager.ENH_SubStatus = "NB-End";
                    }

                    this.BeginInvoke(new Action(() =>
                    {
                        bindingNavigatorMoveLastItem.Visible = true;
                    }));
                }
                
                // Status hand-offs. A grid event waiting on this count is closed: the edit is
                // committed, the flags are cleared and the sub-status becomes GE-End. The Resume
                // Restore, Bind Grid and Grid Header Events statuses are advanced; for Bind Grid,
                // a current tree node with children moves on to updating subfolders, and otherwise
                // binding is complete.
                if (Manager.GridEventsInProgress && Manager.ENH_SubStatus == "GE-getCount")
                {
                    Manager.GridEventsInProgress = false;
                    Manager.Grid_RowClick = false;
                    sgFiles.EndEdit();
                    Manager.ENH_SubStatus = "GE-End";
                }

                if (Manager.ENH_Status == "Resume Restore")
                    Manager.ENH_Status = "BindGrid Complete";

                if (Manager.ENH_Status == "Bind Grid")
                {
                    if (tnCurrentNode.Nodes.Count > 0)
                    {
                        Manager.ENH_SubStatus = "Update SubFolders";
                    }
                    else
                        Manager.ENH_SubStatus = "BindGrid Complete";
                }


                if (Manager.ENH_Status == "Grid Header Events")
                    Manager.ENH_Status = "BindGrid Complete";
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(getMarked_Count) - " + ex.Message);
            }
        }

        #endregion

        #region "Grid - Read data from database"

        /// <summary>
        /// Runs on the worker thread started by BindGrid_NEW and replaces dtFiles with the query
        /// result. In both outcomes the sub-status ends as NB-End for batch navigation and Get
        /// Files Count otherwise.
        /// </summary>
        private void startThread(object Query)
        {
            try
            {
                dtFiles = get_Data((string)Query);

                if (dtFiles != null && dtFiles.Rows.Count > 0)
                {
                    if (Manager.ENH_Status != "GE-NextBatch")
                        Manager.ENH_SubStatus = "Get Files Count";
                    else
                        Manager.ENH_SubStatus = "NB-End";

                    Manager.WriteLog("Gridview files count(ST) - " + dtFiles.Rows.Count);
                    bGridSearchEvent = false;
                    this.BeginInvoke(new Action(() => { txtSearchFile.Enabled = true; }));
                }
                else
                {
                    Manager.WriteLog(sGridSearch_NoData_Msg);
                    AddStatus(sGridSearch_NoData_Msg);

                    // Only a load started by a grid search shows the no-data box. After OK, the
                    // grid is cleared, the batch counter and ID bounds are reset to 0, and
                    // BindGrid_NEW(false) is queued; with lngMaxCatID at 0 it adds no ID condition
                    // and loads the first batch. bGridSearchEvent is cleared first, so that reload
                    // does not show the box again.
                    if (bGridSearchEvent && MessageBox.Show(sGridSearch_NoData_Msg, "", MessageBoxButtons.OK) == DialogResult.OK)
                    {
                        bGridSearchEvent = false;
                        this.BeginInvoke(new Action(() =>
                        {
                            txtSearchFile.Text = "";
                            sgFiles.DataSource = null;
                            sgFiles.Rows.Clear();
                            sgFiles.Columns.Clear();
                            sgFiles.Clear_BindingList();
                            Manager.WriteLog("Grid Cleared(ST)");
                            sgFiles.Refresh();
                        }));

                        iGridBatch_Counter = 0;
                        lngMinCatID = 0;
                        lngMaxCatID = 0;
                        this.BeginInvoke(new Action(() => BindGrid_NEW(false)));
                    }

                    if (Manager.ENH_Status != "GE-NextBatch")
                        Manager.ENH_SubStatus = "Get Files Count";
                    else
                        Manager.ENH_SubStatus = "NB-End";
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(startThread): " + ex.Message);
            }
        }
        #endregion


        #region "EVENTS & Methods"

        /// <summary>
        /// Requests the previous batch and does nothing when the grid has no rows. Both batch
        /// buttons and the tree are disabled here. The tree is re-enabled at the end of
        /// BindGrid_NEW, and the buttons in its final queued step when a click flag is set.
        /// </summary>
        private void btnPrevBatch_Click(object sender, EventArgs e)
        {
            try
            {
                if (sgFiles != null && sgFiles.Rows.Count > 0)
                {
                    Manager.WriteLog("PB - "+iGridBatch_Counter);
                    btnNextBatch.Enabled = false;
                    btnPrevBatch.Enabled = false;

                    tvwSelection.Enabled = false;
                    
                    // The flag, counter and status are set in a queued action on the control's
                    // thread. With ENH_Status GE-NextBatch, startThread reports NB-End and
                    // BindGrid_NEW takes its batch branch. bPrevClick makes the next query fetch
                    // IDs below lngMinCatID, and a counter brought back to 0 hides Previous after
                    // that load.
                    this.BeginInvoke(new Action(() =>
                    {
                            bPrevClick = true;
                            bNextClick = false;

                            AddStatus("Loading Previous Batch...");

                        Manager.ENH_Status = "GE-NextBatch";
                        Manager.ENH_SubStatus = "NB-Start";
                        iGridBatch_Counter--;
                    }));
                }
            }
            catch
            { }
        }

        private void btnNextBatch_Click(object sender, EventArgs e)
        {
            try
            {
                if (sgFiles != null && sgFiles.Rows.Count > 0)
                {
                    Manager.WriteLog("NB - " + iGridBatch_Counter);
                    btnNextBatch.Enabled = false;
                    btnPrevBatch.Enabled = false;

                    tvwSelection.Enabled = false;

                    // Mirrors the Previous handler. bNextClick makes the next query fetch IDs
                    // above lngMaxCatID, and the raised counter keeps Previous Batch visible after
                    // that load.
                    this.BeginInvoke(new Action(() =>
                    {
                        bPrevClick = false;
                        bNextClick = true;
                        AddStatus("Loading Next Batch...");
                        
                        Manager.ENH_Status = "GE-NextBatch";
                        Manager.ENH_SubStatus = "NB-Start";
                        iGridBatch_Counter++;
                    }));
                }
            }
            catch
            { }
        }
        #endregion
    }
}
