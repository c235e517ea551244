/*
 * Lets a user search the restore catalog shown in the paged grid sgFiles, and tick folders in
 * tvwSelection to mark files for restore. When dtFiles already holds the whole catalog, Enter in
 * txtSearchFile filters it in memory by FullPath; otherwise the key handler only sets the Manager
 * status pair to a database-search state. SearchFile_InGrid runs a catalog query on a worker
 * thread, rewrites each result row's display columns by its PlugIn value and binds the sorted
 * result to the grid. A tree tick reaches Folders_Check on the UI thread, which starts UpdateFiles
 * for the top node or MarkFilesForRestore for any other node, usually on a new thread held in
 * thMain. Folders_Check, CheckChildrenNew and getCountAtLevel share iSelectedNode_ChildCount,
 * iUpdated_ChildCount and bUpdating_ChildNodes, and the two counters being equal is what ends a
 * selection pass and re-enables grid navigation.
 */
using System;
using System.Data;
using System.CodeDom.Compiler;
using System.Linq;
using System.ComponentModel;
using System.Data.OleDb;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Resources;
using System.Windows.Forms;
using System.Security.Principal;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Threading;

using Microsoft.Win32;
using RemoteExchClient;
using System.Drawing.Printing;
using RBExch2010;
using System.Net.Sockets;


namespace Restore.UIControls
{
    public partial class NGRestoreUI : UserControl
    {

       

        /// <summary>
        /// Filters the grid in memory when Enter is pressed with non-blank text and no search is
        /// already under way; bGridSearchEvent is the re-entry guard, and the text box is disabled
        /// while the filter is built.
        /// </summary>
        private void txtSearchFile_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.KeyCode == Keys.Return)
                {
                    if (txtSearchFile.Text.Trim() != "" && !bGridSearchEvent)
                    {
                        
                        // Set before any work so that a second Enter, arriving through the
                        // DoEvents call below, fails the check above; the in-memory branch clears
                        // it again once the grid has been rebound or reloaded.
                        bGridSearchEvent = true;

                        txtSearchFile.Enabled = false;

                        if (dtFiles != null)
                        {
                       
                            // The in-memory filter runs only when dtFiles holds every catalog row,
                            // that is when its row count equals Manager.ENH_Total_Files_Count;
                            // e.g. a 5,000-row batch of a 20,000-file catalog takes the else
                            // branch instead.
                            if(dtFiles.Rows.Count == Manager.ENH_Total_Files_Count)
                            {

                                if (dtFiles.Rows.Count > 0)
                                {

                                    // BeginInvoke only posts this clearing to the UI message
                                    // queue, so it runs when messages are next pumped, at the
                                    // latest at the DoEvents call below, after the columns have
                                    // been rebuilt.
                                    BeginInvoke((Action)(delegate
                                    {
                                        sgFiles.DataSource = null;
                                        sgFiles.Rows.Clear();
                                        sgFiles.Clear_BindingList();
                                        sgFiles.Refresh();
                                    }));

                                    try
                                    {
                                        // Columns are recreated by Grid_Add_Columns and the header
                                        // checkbox is added again; any failure is swallowed so the
                                        // rest of the search still runs with whatever columns
                                        // exist.
                                        sgFiles.Columns.Clear();
                                        Grid_Add_Columns();

                                        Add_Header_CheckBox();
                                        // The handler is detached before Checked is set to true,
                                        // so this programmatic tick does not run
                                        // checkboxHeader_CheckedChanged; it is attached again
                                        // right after the filtered table is bound, in both binding
                                        // paths.
                                        checkboxHeader.CheckedChanged -= checkboxHeader_CheckedChanged;
                                        checkboxHeader.Checked = true;
                                    }
                                    catch
                                    {
                                    }

                                    sgFiles.Enabled = true;
                                    btnRestore.Enabled = true;
                                    sgFiles.AutoGenerateColumns = false;
                                    bindingNavigator1.Enabled = true;
                                    // DoEvents pumps the queue, which runs the grid clearing
                                    // posted above before the page size is set and the columns are
                                    // configured.
                                    Application.DoEvents();

                                    Manager.WriteLog("Files count(KeyDown) - " + dtFiles.Rows.Count);

                                    sgFiles.PageSize = Manager.Grid_PageSize;


                                    try
                                    {
                                        // The indexes rely on the column order Grid_Add_Columns
                                        // creates: 1, 5 and 6 are hidden, 0 becomes a narrow
                                        // 20-pixel column, and 2 to 4 are shown read-only. If
                                        // fewer columns exist, the first out-of-range index throws
                                        // and the catch skips every setting after it.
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
                                    {

                                    }

                                    sgFiles.Visible = true;
                                    lblSearchFile.Enabled = true;
                                    txtSearchFile.Enabled = true;
                                    btnFileSearch.Enabled = true;
                                    btnRestore.Enabled = true;


                                    DataTable dtFilter = new DataTable();
                                    // Quotes are doubled so a name like O'Brien stays inside the
                                    // RowFilter string literal. Leading and trailing % and *
                                    // are dropped, as the pattern already matches any text there;
                                    // brackets and inner % and * are bracket-escaped so they match
                                    // literally. Example: a
                                    // search for "rep" matches any FullPath that contains "rep".
                                    DataView dvwFilter = new DataView(dtFiles);
                                    dtFilter = dtFiles.DefaultView.ToTable();
                                    dvwFilter.RowFilter = "[FullPath] LIKE '%" + string.Concat(txtSearchFile.Text.Replace("'", "''").Trim('*', '%').Select(c => c == '[' || c == ']' || c == '*' || c == '%' ? "[" + c + "]" : c.ToString())) + "%'";
                                    // ToTable copies only the rows that pass RowFilter into a new
                                    // table, so dtFiles keeps every row and the next search starts
                                    // again from the full catalog; e.g. 20,000 rows with 12
                                    // matching paths give a 12-row dtFilter.
                                    dtFilter = dvwFilter.ToTable();

                                    // DataSource is set to null before Rows.Clear because a
                                    // DataGridView refuses to clear its rows while it is
                                    // data-bound.
                                    if (sgFiles != null)
                                    {
                                        if (sgFiles.Rows.Count > 0)
                                        {
                                            sgFiles.DataSource = null;
                                            sgFiles.Rows.Clear();
                                        }
                                    }

                                    try
                                    {
                                        checkboxHeader.Visible = true;

                                        Manager.WriteLog("bs.Count - " + sgFiles.bs.Count);

                                    }
                                    catch
                                    {
                                    }

                                    Manager.WriteLog("Binding Grid(KeyDown)");
                                    // SetPagedDataSource touches the grid, so from a worker thread
                                    // it is marshalled with Invoke, which waits until binding
                                    // finishes; in either path ClearSelection and the reattached
                                    // header handler come after the filtered rows are bound.
                                    if (sgFiles.InvokeRequired)
                                    {
                                        sgFiles.Invoke((MethodInvoker)delegate
                                        {
                                            sgFiles.SetPagedDataSource(dtFilter, bindingNavigator1);
                                        });
                                        sgFiles.ClearSelection();
                                        checkboxHeader.CheckedChanged += checkboxHeader_CheckedChanged;
                                    }
                                    else
                                    {
                                        sgFiles.SetPagedDataSource(dtFilter, bindingNavigator1);
                                        sgFiles.ClearSelection();
                                        checkboxHeader.CheckedChanged += checkboxHeader_CheckedChanged;
                                    }


                                    
                                }
                                else
                                {
                                    // Reached when dtFiles is empty and the catalog total is also
                                    // 0, so there is nothing to filter; the message is logged,
                                    // shown in the status area and shown in a message box.
                                    Manager.WriteLog(sGridSearch_NoData_Msg);
                                    AddStatus(sGridSearch_NoData_Msg);
                                    // Once the box is dismissed, the search text is emptied, a
                                    // grid clearing is posted to the UI queue and
                                    // BindGrid_NEW(false) reloads the grid.
                                    if (MessageBox.Show(sGridSearch_NoData_Msg, "", MessageBoxButtons.OK) == DialogResult.OK)
                                    {
                                        txtSearchFile.Text = "";

                                        BeginInvoke((Action)(delegate
                                        {
                                            sgFiles.DataSource = null;
                                            sgFiles.Columns.Clear();
                                            sgFiles.Rows.Clear();
                                            sgFiles.Clear_BindingList();

                                            Manager.WriteLog("Grid Cleared(KeyDown)");
                                            sgFiles.Refresh();
                                        }));

                                        BindGrid_NEW(false);
                                    }
                                }
                                
                                // Both in-memory outcomes end here, so the guard is released and
                                // the search box re-enabled for the next Enter.
                                bGridSearchEvent = false;
                                txtSearchFile.Enabled = true;
                            }
                            else
                            {
                                // dtFiles holds only part of the catalog, so no filtering happens
                                // here. The Manager status pair is set on the UI thread, and the
                                // text is tested again inside the delegate because it may have
                                // changed before the delegate runs. This branch leaves
                                // bGridSearchEvent set and the search box disabled.
                                BeginInvoke((Action)(delegate
                                {
                                    if (txtSearchFile.Text.Trim() != "")
                                    {
                                        Manager.ENH_Status = "GRID-FILTER";
                                        Manager.ENH_SubStatus = "Search From DB";
                                    }
                                }));
                            }
                            

                        }

                    }
                }

            }
            catch (Exception ex)
            {
                // Failures are only logged; flags and control states stay as they were when the
                // exception occurred.
                Manager.WriteLog("Excp(txtSearchFile_KeyDown) - " + ex.Message);
            }
        }

        /// <summary>
        /// Empty handlers: clicking the search button or editing the text does nothing here.
        /// </summary>
        private void btnFileSearch_Click(object sender, EventArgs e)
        {

        }
        private void txtSearchFile_TextChanged(object sender, EventArgs e)
        {

        }
        /// <summary>
        /// After each data binding, the grid is re-enabled with only a vertical scroll bar, the
        /// header checkbox is shown and Restore is enabled; BeginInvoke defers these changes until
        /// the binding event has returned.
        /// </summary>
        private void sgFiles_DataBindingComplete(object sender, DataGridViewBindingCompleteEventArgs e)
        {
            try
            {
                BeginInvoke((Action)(delegate
                {
                    sgFiles.Enabled = true;
                    sgFiles.ScrollBars = ScrollBars.Vertical;
                    checkboxHeader.Visible = true;
                    btnRestore.Enabled = true;
                    
                }));

            }
            catch
            {

            }

        }

        /// <summary>
        /// Searches the catalog database rather than the in-memory table. It empties the grid and
        /// dtFiles, builds a query for the configured database type and waits for it on a worker
        /// thread. It then rewrites the display columns of each row and binds the result sorted by
        /// Filename. At most Manager.Grid_BatchSize rows come back.
        /// </summary>
        public void SearchFile_InGrid()
        {
            try
            {

                Manager.WriteLog("Calling SearchFile_InGrid()...");


                AddStatus("Searching a file from " + Manager.ENH_Total_Files_Count + " records.");
                // The flag is read again after the query. With rows and the flag still set, the
                // results are shown; with no rows and the flag set, the no-match message appears;
                // if the flag was cleared in the meantime, only the status is completed.
                bGridSearchEvent = true;
                Application.DoEvents();

                lblGridPage.Visible = false;

                // dtFiles is cleared, keeping its columns, because every step after the query
                // reads the result from dtFiles; a null or already empty table is left alone.
                sgFiles.Columns.Clear();
                sgFiles.DataSource = null;
                sgFiles.Rows.Clear();
                sgFiles.Clear_BindingList();

                if (dtFiles != null)
                {
                    if (dtFiles.Rows.Count > 0)
                    {
                        dtFiles.Clear();
                    }
                }

                // A second clearing pass removes rows only if the grid still holds any after the
                // first one, and DoEvents lets the repaint happen.
                if (sgFiles.Rows.Count > 0)
                {
                    sgFiles.DataSource = null;
                    sgFiles.Rows.Clear();
                    sgFiles.Clear_BindingList();
                    sgFiles.Refresh();
                    Application.DoEvents();
                }

                string strSQL = "";
                string filealldubs = "";
                // The two database types use different SQL: the MDB branch reads Origname from
                // FullCatalog and tests Restore = -1, while the other reads Catalog, tests Restore
                // = 1 and may take the path from LongPaths256.
                if (Manager.DBType == Manager.eDataBaseType.MDB /* MS-Access */)
                {
                    // Quotes in the search text are doubled so the text cannot end the SQL
                    // literal, and the % on both sides make this a contains match: "rep" matches
                    // the Origname "C:\data\rep1.txt".
                    filealldubs = " AND ([Origname] LIKE '%" + txtSearchFile.Text.Trim().Replace("'", "''") + "%') ";

                    // TOP limits the result to Manager.Grid_BatchSize rows ordered by ID; e.g.
                    // with a batch size of 5,000 and 8,000 matches, only the first 5,000 by ID
                    // come back. The empty Filename and FILES columns are filled in per row after
                    // the query.
                    strSQL = "Select TOP " + Manager.Grid_BatchSize + " [Restore] AS [Select], [ID] AS CatID, '' AS " +
                             "[Filename], [Origname] AS FullPath, [DateStamp],  PlugIn, '' AS FILES " +
                            " FROM [FullCatalog] " +
                            " WHERE [Restore] = -1 " + filealldubs + " ORDER BY [ID], [Origname]";

                }
                else
                {
                    // FullPath comes from the joined LongPaths256 row, built from SourceFolder and
                    // SourceFile, when the catalog row has an LPathID above 0 and a matching
                    // Extension and SetNameID; otherwise it is the catalog Filename. The search
                    // tests this computed path, and the N prefix makes the pattern a Unicode
                    // literal.
                    filealldubs = " AND ((CASE WHEN C.LPathID > 0 AND C.Extension = L.[Extension] AND C.SetNameID = L.SetNameID THEN (L.SourceFolder + '\' + L.SourceFile) ELSE C.[Filename] END) LIKE N'%" + txtSearchFile.Text.Trim().Replace("'", "''") + "%') ";

                    strSQL = "SELECT TOP " + Manager.Grid_BatchSize + " [Restore] AS [Select], [ID] AS CatID, '' AS " +
                             "[FILENAME], " +
                             " CASE WHEN C.LPathID > 0 AND C.Extension = L.[Extension] AND C.SetNameID = L.SetNameID THEN (L.SourceFolder + '\' + L.SourceFile) " +
                             " ELSE C.[Filename] END AS FullPath, [DateStamp], PlugIn, '' AS FILES " +
                             " FROM [Catalog] C " +
                             " LEFT OUTER JOIN LongPaths256 AS L ON C.LPathID = L.LPathID " +
                             " WHERE ([Restore] = 1) " + filealldubs +
                             " ORDER BY C.[ID], [FullPath] ";
                }

                // startThread runs on th_BindTreeView with the SQL text as its argument; Join
                // blocks here until that thread ends, so dtFiles is read only after the query has
                // finished.
                th_BindTreeView = new Thread(startThread);
                th_BindTreeView.Start(strSQL);
                th_BindTreeView.Join();

                try
                {
                    DataTable dtExchFiles = new DataTable();
                    if (dtExchFiles != null)
                    {
                        if (dtExchFiles.Rows.Count > 0)
                        {
                            for (int iR = 0; iR < dtExchFiles.Rows.Count; iR++)
                            {
                                DataRow dr = dtFiles.NewRow();
                                dr[0] = true;
                                dr[1] = dtExchFiles.Rows[iR]["CATID"];
                                dr[2] = dtExchFiles.Rows[iR]["ORIGNAME"];
                                dr[3] = dtExchFiles.Rows[iR]["ORIGNAME"];
                                dr[4] = dtExchFiles.Rows[iR]["DATESTAMP"];
                                dr[5] = "Full Image Backup";
                                dr[6] = dtExchFiles.Rows[iR]["ORIGNAME"];
                                dtFiles.Rows.Add(dr);
                                dtFiles.AcceptChanges();
                            }
                        }
                    }
                }
                catch
                {
                }

                Manager.WriteLog("GridSearchEvent(SFG) - " + bGridSearchEvent);
                // Results are shown only when the query produced rows and the search flag is still
                // set.
                if (dtFiles != null && dtFiles.Rows.Count > 0 && bGridSearchEvent)
                {
                    // lstCatIDs_In_Grid is rebuilt from scratch with the CatID of every result
                    // row, and the CatID range is reset to 0.
                    lstCatIDs_In_Grid.Clear();
                    lngMaxCatID = 0;
                    lngMinCatID = 0;

                    foreach (DataRow dr in dtFiles.Rows)
                    {
                        try
                        {
                            // The CatID is added before any plug-in handling, so a row whose later
                            // handling fails is still listed. A CatID that cannot convert to int
                            // throws, and the outer catch logs it and moves on to the next row.
                            lstCatIDs_In_Grid.Add(Convert.ToInt32(dr["CatID"]));
                            string sLongFileName = "";
                            string sExchFullPath = "";
                            try
                            {

                                // DataRow column lookups ignore case when there is no exact match,
                                // so FILENAME, Filename and Fullpath reach the query's Filename
                                // and FullPath columns. For a "Full Image Backup" row,
                                // sLongFileName keeps the whole path; for any other row it is the
                                // last segment, e.g. "C:\data\rep1.txt" gives "rep1.txt", which is
                                // also written to FILENAME.
                                if (Convert.ToString(dr["PlugIn"]) == "Full Image Backup")
                                {
                                    sLongFileName = Convert.ToString(dr["FullPath"]);
                                }
                                else
                                {
                                    sLongFileName = Path.GetFileName(Convert.ToString(dr["FullPath"]));
                                }

                                sExchFullPath = Convert.ToString(dr["FullPath"]);
                                dr["FILENAME"] = Path.GetFileName(Convert.ToString(dr["FullPath"]));
                            }
                            catch
                            {
                            }

                            // Every row with a non-empty PlugIn, other than the one exact value
                            // excluded here, takes its display name from sLongFileName with the
                            // last extension removed: "rep1.txt" gives "rep1" in both Filename and
                            // Fullpath, while FILES keeps the full name. With no dot, LastIndexOf
                            // returns -1, Substring throws and the catch leaves the name whole.
                            if (Convert.ToString(dr["PlugIn"]) != "" && Convert.ToString(dr["PlugIn"]) != "Exchange Server")
                            {
                                try
                                {
                                    dr["Fullpath"] = dr["Filename"];
                                    dr["FILES"] = sLongFileName;
                                    string strFileName = dr["FILES"].ToString();
                                    try
                                    {
                                        strFileName = strFileName.Substring(0, strFileName.LastIndexOf("."));
                                    }
                                    catch
                                    {
                                    }
                                    dr["Filename"] = strFileName;
                                    dr["Fullpath"] = strFileName;
                                }
                                catch
                                {

                                }

                            }

                            // Every matching branch below ends with continue, which skips the
                            // remaining tests and the PlugIn reset at the end of the loop, so
                            // those rows keep their PlugIn. Here ".rbsql" is removed wherever it
                            // occurs in the stored name, e.g. "sales.rbsql" becomes "sales".
                            if (Convert.ToString(dr["PlugIn"]) == "SQL Server")
                            {
                                try
                                {
                                    dr["Filename"] = dr["FILES"].ToString().Replace(".rbsql", "");
                                    dr["Fullpath"] = dr["Filename"].ToString();
                                    continue;
                                }
                                catch
                                {
                                    continue;
                                }
                            }

                            // For a full image row, Fullpath was already set to the full path
                            // without its extension above, and Filename now copies it, e.g.
                            // "D:\img\disk1.vhd" shows as "D:\img\disk1" in both columns.
                            if (Convert.ToString(dr["PlugIn"]) == "Full Image Backup")
                            {
                                try
                                {
                                    dr["Filename"] = dr["Fullpath"].ToString();
                                    Manager.WriteLog("dr[Filename] - " + dr["Filename"].ToString());
                                    continue;
                                }
                                catch
                                {
                                    continue;
                                }

                            }

                            // sExchFullPath still holds the path as queried, before the extension
                            // block replaced Fullpath, and both columns take it. Filename then
                            // becomes the segment two places after the one that equals the plug-in
                            // name, ignoring case; e.g. the segments "E:", that name, "Host1",
                            // "VM01" and "d1.vhdx" give "VM01". With no such segment, Filename
                            // stays the full path. When the match is one of the last two segments,
                            // the index runs past the array and the catch sets Filename to empty.
                            if (Convert.ToString(dr["PlugIn"]) == "Hyperv")
                            {
                                try
                                {
                                    dr["Fullpath"] = sExchFullPath;
                                    dr["Filename"] = sExchFullPath;
                                    string[] sFullpath = sExchFullPath.Split('\\');
                                    for (int i = 0; i < sFullpath.Length; i++)
                                    {
                                        if (sFullpath[i].ToLower() == "hyperv")
                                        {
                                            dr["Filename"] = sFullpath[i + 2];
                                            break;
                                        }
                                    }
                                    continue;
                                }
                                catch
                                {
                                    dr["Filename"] = "";
                                    continue;
                                }
                            }

                            // This branch and the next two show the plug-in name itself as
                            // Filename; the first two need an exact match, while the third catches
                            // any PlugIn containing its text.
                            if (Convert.ToString(dr["PlugIn"]) == "System State")
                            {
                                try
                                {
                                    dr["Filename"] = dr["PlugIn"].ToString();
                                    continue;
                                }
                                catch
                                {
                                    continue;
                                }
                            }


                            if (Convert.ToString(dr["PlugIn"]) == "Exchange Server-Database Level")
                            {
                                try
                                {
                                    dr["Filename"] = dr["PlugIn"].ToString();
                                    continue;
                                }
                                catch
                                {
                                    continue;
                                }
                            }

                            if (Convert.ToString(dr["PlugIn"]).Contains("Active Directory"))
                            {
                                try
                                {
                                    dr["Filename"] = dr["PlugIn"].ToString();
                                    continue;
                                }
                                catch
                                {
                                    continue;
                                }
                            }

                            // Any PlugIn containing this text that no earlier test caught lands
                            // here. Filename becomes the stored name cut at its first '#', so
                            // "Inbox#12" gives "Inbox"; a name without '#' is kept whole.
                            if (Convert.ToString(dr["PlugIn"]).Contains("Exchange Server"))
                            {
                                try
                                {
                                    dr["FILES"] = sLongFileName;
                                    string strFileName = dr["FILES"].ToString();
                                    if (strFileName.Contains("#"))
                                        strFileName = strFileName.Substring(0, strFileName.IndexOf('#'));
                                    dr["Filename"] = strFileName;

                                    // Fullpath loses its last segment and everything before the
                                    // folder named in the IndexOf literal: "D:\x\F\Mbx\Inbox#12",
                                    // with F being that folder, gives "F\Mbx". If the folder is
                                    // absent, IndexOf returns -1 and the +1 makes 0, keeping the
                                    // trimmed path. When Fullpath holds no backslash, as after the
                                    // extension block, LastIndexOf gives -1, Substring throws, and
                                    // only Filename has changed.
                                    strFileName = dr["Fullpath"].ToString();
                                    strFileName = strFileName.Substring(0, strFileName.LastIndexOf(@"\"));
                                    strFileName = strFileName.Substring(strFileName.IndexOf(@"\Exchange Server\") + 1);
                                    dr["Fullpath"] = strFileName;

                                    continue;


                                }
                                catch
                                {
                                    continue;
                                }
                            }

                            // Rows that matched none of the branches above reach this line and get
                            // an empty PlugIn; every matching branch skipped it with continue.
                            dr["PlugIn"] = "";
                        }
                        catch (Exception exx)
                        {
                            Manager.WriteLog("Excp(BindGrid_NEW(1)) - " + exx.Message);
                        }
                    }


                    // Same grid rebuild as the in-memory search: new columns, and the header
                    // checkbox re-added and ticked with its handler detached until after binding.
                    try
                    {
                        sgFiles.Columns.Clear();
                        Grid_Add_Columns();

                        Add_Header_CheckBox();
                        checkboxHeader.CheckedChanged -= checkboxHeader_CheckedChanged;
                        checkboxHeader.Checked = true;
                    }
                    catch
                    {
                    }

                    sgFiles.Enabled = true;
                    btnRestore.Enabled = true;
                    sgFiles.AutoGenerateColumns = false;
                    bindingNavigator1.Enabled = true;
                    Application.DoEvents();

                    Manager.WriteLog("Files count(SFG) - " + dtFiles.Rows.Count);

                    sgFiles.PageSize = Manager.Grid_PageSize;

                    /***************** Hide Grid Columns ********************/
                    try
                    {
                        // Same column layout as the in-memory search; an out-of-range index skips
                        // the remaining settings through the catch.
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
                    {

                    }

                    sgFiles.Visible = true;
                    lblSearchFile.Enabled = true;
                    txtSearchFile.Enabled = true;
                    btnFileSearch.Enabled = true;
                    btnRestore.Enabled = true;


                    DataTable dtFilter = new DataTable();
                    // The result is sorted by Filename ascending and dtFiles is replaced by the
                    // sorted copy, so the grid and later readers of dtFiles see that order; e.g.
                    // rows "b", "a", "c" bind as "a", "b", "c".
                    dtFiles.DefaultView.Sort = "[Filename] ASC";
                    dtFilter = dtFiles.DefaultView.ToTable();
                    dtFiles = dtFilter;
                    dtFilter = null;

                    if (sgFiles != null)
                    {
                        if (sgFiles.Rows.Count > 0)
                        {
                            sgFiles.DataSource = null;
                            sgFiles.Rows.Clear();
                        }
                    }

                    try
                    {
                        checkboxHeader.Visible = true;

                        Manager.WriteLog("bs.Count - " + sgFiles.bs.Count);

                    }
                    catch
                    {
                    }

                    Manager.WriteLog("Binding Grid(SFG)");
                    // Same marshalling as in the key handler: Invoke waits for SetPagedDataSource,
                    // then the selection is cleared and the header handler reattached.
                    if (sgFiles.InvokeRequired)
                    {
                        sgFiles.Invoke((MethodInvoker)delegate
                        {
                            sgFiles.SetPagedDataSource(dtFiles, bindingNavigator1);
                        });
                        sgFiles.ClearSelection();
                        checkboxHeader.CheckedChanged += checkboxHeader_CheckedChanged;
                    }
                    else
                    {
                        sgFiles.SetPagedDataSource(dtFiles, bindingNavigator1);
                        sgFiles.ClearSelection();
                        checkboxHeader.CheckedChanged += checkboxHeader_CheckedChanged;
                    }

                    // A result that is only part of the catalog gets custom paging: the page count
                    // is rows divided by page size, rounded up. Example: 250 rows at
                    // 100 per page shows "of 3", so a last partial page is counted.
                    if (dtFiles.Rows.Count != Manager.ENH_Total_Files_Count)
                    {
                        try
                        {
                            BeginInvoke((Action)(delegate
                            {
                                iCustom_GridCounter = (dtFiles.Rows.Count + Manager.Grid_PageSize - 1) / Manager.Grid_PageSize;

                                bindingNavigatorCountItem.Text = "of " + iCustom_GridCounter.ToString();

                                // These handlers are removed before being added on every partial
                                // search, so repeated searches do not stack them and one click
                                // runs each handler once.
                                bindingNavigatorMoveNextItem.Click -= bindingNavigatorMoveNextItem_Click;
                                bindingNavigatorMovePreviousItem.Click -= bindingNavigatorMovePreviousItem_Click;
                                bindingNavigatorMoveNextItem.Click += bindingNavigatorMoveNextItem_Click;
                                bindingNavigatorMovePreviousItem.Click += bindingNavigatorMovePreviousItem_Click;

                                bindingNavigatorMoveNextItem_Click(bindingNavigator1, EventArgs.Empty);
                                bindingNavigatorMovePreviousItem_Click(bindingNavigator1, EventArgs.Empty);
                            }));
                        }
                        catch
                        {

                        }
                    }

                    // The batch buttons are hidden for search results, and the substatus moves to
                    // Search Complete only if the status is GRID-FILTER, the value the key handler
                    // sets for a partial table.
                    BeginInvoke((Action)(delegate
                    {
                        btnNextBatch.Visible = false;
                        btnPrevBatch.Visible = false;

                        if (Manager.ENH_Status == "GRID-FILTER")
                        {
                            Manager.ENH_SubStatus = "Search Complete";
                        }

                    }));

                }
                else if (bGridSearchEvent)
                {
                    // The query returned nothing while the search was still active.
                    Manager.WriteLog("No items match your search");
                    if (MessageBox.Show(sGridSearch_NoData_Msg, "", MessageBoxButtons.OK) == DialogResult.OK)
                    {
                        txtSearchFile.Text = "";
                        BeginInvoke((Action)(delegate
                        {
                            sgFiles.DataSource = null;
                            sgFiles.Rows.Clear();
                            sgFiles.Columns.Clear();
                            sgFiles.Clear_BindingList();
                            Manager.WriteLog("Grid Cleared(SFG)");
                            sgFiles.Refresh();
                        }));

                        // The batch counter and the CatID range are zeroed before
                        // BindGrid_NEW(false) rebuilds the grid, after the search text has been
                        // emptied and a grid clearing posted.
                        iGridBatch_Counter = 0;
                        lngMinCatID = 0;
                        lngMaxCatID = 0;

                        BindGrid_NEW(false);
                    }
                }
                else
                {
                    // Reached when bGridSearchEvent has been cleared since it was set at the start
                    // of this method; the grid is left as it is and only the status is completed.
                    BeginInvoke((Action)(delegate
                    {
                        if (Manager.ENH_Status == "GRID-FILTER")
                        {
                            Manager.ENH_SubStatus = "Search Complete";
                        }

                    }));

                    Application.DoEvents();
                }

            }
            catch (Exception ex)
            {
                // Any failure is only logged, leaving bGridSearchEvent and the grid as they were
                // at that moment.
                Manager.WriteLog("Excp(SearchFile_InGrid) - " + ex.Message);
            }


        }


        /// <summary>
        /// Ticking a folder hands the marking work to a background thread, which queues
        /// Folders_Check onto the UI thread. The exception is Manager.RUN_Via_SourceCode, where it
        /// runs inline on the UI thread. Folders_Check reads e.Node and sets tree and control
        /// state, so it always runs on the UI thread.
        /// </summary>
        private void tvwSelection_AfterCheck(object sender, TreeViewEventArgs e)
        {
            try
            {
                // thMain is replaced by each new worker, so it refers only to the most recent one.
                if (!Manager.RUN_Via_SourceCode)
                {
                    ThreadStart TreeThreadStart = delegate
                    {
                        Delegeates(e);
                    };

                    thMain = new Thread(TreeThreadStart);
                    thMain.Start();
                }
                else
                {
                    Folders_Check(e);
                }
                // DoEvents pumps the message queue, which can run a Folders_Check that the worker
                // has already posted.
                Application.DoEvents();

            }
            catch (Exception ex)
            {
                Manager.WriteLog(ex.Message, Log.LogType.FileOnly);
            }
        }

        /// <summary>
        /// Starts a marking pass for the ticked node and, once the child counters agree, finishes
        /// it. A pass on the top node hands the node to UpdateFiles, and any other node passes its
        /// path to MarkFilesForRestore; both run on a new thread unless Manager.RUN_Via_SourceCode
        /// is set.
        /// </summary>
        public void Folders_Check(TreeViewEventArgs e)
        {

            try
            {

                try
                {
                    Application.DoEvents();

                    Manager.WriteLog("FC-bUpdating_ChildNodes     : " + bUpdating_ChildNodes, Log.LogType.FileOnly);
                    Manager.WriteLog("FC-bOTHER_EVENT_IN_PROGRESS : " + bOTHER_EVENT_IN_PROGRESS, Log.LogType.FileOnly);
                    // The marking block is skipped while CheckChildrenNew is ticking child nodes,
                    // during a resume restore, or while bOTHER_EVENT_IN_PROGRESS is set. Each
                    // programmatic tick raises AfterCheck again, so this test keeps those events
                    // from each starting their own pass while the flag is set.
                    if (!bUpdating_ChildNodes && !Manager.ENH_ResumeRestore && !bOTHER_EVENT_IN_PROGRESS)
                    {

                        Manager.WriteLog("FC-Update");
                        iSelectedNode_ChildCount = 0;
                        iUpdated_ChildCount = 0;

                        BeginInvoke((Action)(delegate
                        {
                            Grid_Navigation_Controls_Enable(false);
                        }));
                        if (!Manager.ENH_ResumeRestore)
                        {
                            Manager.ENH_Status = "Bind Grid";
                            Manager.ENH_SubStatus = "Mark Files";
                            Thread.Sleep(500);
                            EnableControls(false);
                        }
                        Manager.TVChecked = e.Node.Checked;
                        tvwSelection.SelectedNode = e.Node;
                        Manager.WriteLog("FC-Node - " + e.Node);
                        string sPath = e.Node.FullPath;
                        string sPlugIn = "";

                        if (e.Node.Tag != null)
                        {
                            sPlugIn = e.Node.Tag.ToString();
                        }

                        // The batch counter and the CatID range restart at 0 for every pass.
                        iGridBatch_Counter = 0;
                        lngMinCatID = 0;
                        lngMaxCatID = 0;

                        // A tick on the top node, whose FullPath equals strTopNode, passes the
                        // node itself to UpdateFiles; every other node is handled by
                        // MarkFilesForRestore with its path.
                        if (e.Node.FullPath == strTopNode)
                        {
                            TreeNode tn = e.Node;
                            tnCurrentNode = tn;
                            iSelectedNode_ChildCount = 0;
                            iUpdated_ChildCount = 0;
                            string strCheck = txtSearchString.Text.Trim();
                            // Child folders are counted only when txtSearchString holds a pattern
                            // other than blank or "*.*"; otherwise both counters stay 0 and the
                            // completion test below finds them equal at once.
                            if (!string.IsNullOrEmpty(strCheck) && strCheck != "*.*")
                            {
                                getCountAtLevel(tn, tnCurrentNode.Level, e.Node.Checked);
                            }
                            AddStatus("Updating Files, Please wait...");

                            if (!Manager.RUN_Via_SourceCode)
                            {
                                // The closure captures tn, sPlugIn and e, so e.Node.Checked is
                                // read on the worker thread when it runs.
                                ThreadStart ts = delegate
                                {
                                    UpdateFiles(tn, e.Node.Checked, sPlugIn);
                                };
                                thMain = new Thread(ts);
                                thMain.Start();
                            }
                            else
                            {
                                UpdateFiles(tn, e.Node.Checked, sPlugIn);
                            }

                            Application.DoEvents();

                        }
                        else

                        {

                            // Manager.UpdateInProgress is set only in this non-top-node branch.
                            Manager.UpdateInProgress = true;
                            AddStatus("Updating Files, Please wait...");
                            string strCheck = txtSearchString.Text.Trim();
                            if (!string.IsNullOrEmpty(strCheck) && strCheck != "*.*")
                            {
                                // With a pattern in txtSearchString, MarkFilesForRestore gets an
                                // empty path instead of the node's path.
                                sPath = "";
                            }

                            TreeNode tn = e.Node;
                            tnCurrentNode = tn;
                            iSelectedNode_ChildCount = 0;
                            iUpdated_ChildCount = 0;

                            string strSearch = txtSearchString.Text.Trim();
                            if (!string.IsNullOrEmpty(strSearch) && strSearch != "*.*")
                            {
                                getCountAtLevel(tn, tnCurrentNode.Level, e.Node.Checked);
                            }

                            if (!Manager.RUN_Via_SourceCode)
                            {
                                ThreadStart thUpdateFiles = delegate
                               {
                                   MarkFilesForRestore(sPath, e.Node.Checked, sPlugIn);
                               };
                                thMain = new Thread(thUpdateFiles);
                                thMain.Start();
                            }
                            else
                            {
                                MarkFilesForRestore(sPath, e.Node.Checked, sPlugIn);
                            }

                            Application.DoEvents();

                        }

                        // Ticking a node whose Tag equals this plug-in value sets
                        // bExchItemSelected; unticking such a node does not clear it here.
                        if (sPlugIn == "Exchange Server" && e.Node.Checked == true)
                        {
                            bExchItemSelected = true;
                        }

                    }
                }
                catch (Exception ex)
                {
                    Manager.WriteLog(ex.Message, Log.LogType.FileOnly);
                }
                try
                {
                    // Runs even when the marking block above was skipped. Equal counters end the
                    // pass: e.g. 3 children counted and 3 updated, or 0 and 0 when nothing was
                    // counted. The node then collapses, the substatus and messages are set,
                    // progress is shown and navigation is enabled again.
                    if (iSelectedNode_ChildCount == iUpdated_ChildCount)
                    {
                        AddStatus("");
                        Manager.WriteLog("FC-ChildComplete");

                        // The collapse is posted, and it happens only if the status is still Bind
                        // Grid when the delegate runs.
                        BeginInvoke((Action)(delegate
                       {
                           if (Manager.ENH_Status == "Bind Grid")
                           {
                               tnCurrentNode.Collapse();
                           }
                       }));


                        if (Manager.ENH_Status == "Bind Grid" && Manager.ENH_SubStatus == "Updating SubFolders")
                        {
                            Manager.ENH_SubStatus = "BindGrid Complete";
                        }

                        // With bLoadCustom, both message parts are read from langfile through
                        // getcultureText, falling back to the English text; either way, sMsg1 ends
                        // with " (" and sMsg2 starts with a space and ends with ")".
                        if (bLoadCustom)
                        {
                            sMsg1 = getcultureText(langfile, "NGRestore", "msgfileselection1", "File Selection Complete") + " (";
                            sMsg2 = " " + getcultureText(langfile, "NGRestore", "msgfileselection2", "Files") + ")";
                        }
                        else
                        {
                            sMsg1 = "File Selection Complete" + " (";
                            sMsg2 = " " + "Files" + ")";

                        }

                        Update_Progress();

                        Visible_Progress();

                        // Navigation is enabled once directly and once through BeginInvoke. Posted
                        // calls run in order, so the posted enable runs after the disabling call
                        // queued at the start of this method, and navigation ends up enabled when
                        // this method runs on the UI thread.
                        Grid_Navigation_Controls_Enable(true);

                        BeginInvoke((Action)(delegate
                        {
                            Grid_Navigation_Controls_Enable(true);
                        }));

                        // Releases the guard tested at the top of this method, so later ticks
                        // start passes again.
                        bUpdating_ChildNodes = false;
                    }
                }
                catch (Exception ex)
                {
                    Manager.WriteLog("Excp(tvwSelection_AfterCheck) - " + ex.Message, Log.LogType.FileOnly);
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(Folders_Check) - " + ex.Message);
            }
        }

        /// <summary>
        /// Sets every child of tnCurrent that lies within the level limit and is not already in the
        /// bChecked state, and recurses into those that have children. It moves iUpdated_ChildCount
        /// toward the total that getCountAtLevel put in iSelectedNode_ChildCount, and it ends the
        /// pass when the two are equal.
        /// </summary>
        public void CheckChildrenNew(TreeNode tnCurrent, bool bChecked, int iLevel)//Recursive directive
        {
            try
            {
                // Set for the whole pass so that Folders_Check calls raised by the ticks below
                // skip their marking block.
                bUpdating_ChildNodes = true;

                BeginInvoke((Action)(delegate
                {
                    Grid_Navigation_Controls_Enable(false);
                }));

                Manager.WriteLog("CCN : iSelectedNode_ChildCount : " + iSelectedNode_ChildCount);
                Manager.WriteLog("CCN : iUpdated_ChildCount : " + iUpdated_ChildCount);

                if (tnCurrentNode != null)
                {
                    // Nothing is ticked unless tnCurrentNode is set and a child count above 0 was
                    // recorded; the progress text appears only once at least one child has been
                    // updated.
                    if (iSelectedNode_ChildCount > 0)
                    {
                        if (iSelectedNode_ChildCount > 0 && iUpdated_ChildCount > 0 && iSelectedNode_ChildCount >= iUpdated_ChildCount)
                        {
                            AddStatus("Updating (#" + iUpdated_ChildCount + " of #" + iSelectedNode_ChildCount + ") Folders, Please wait . .");
                        }

                        foreach (TreeNode tnChild in tnCurrent.Nodes)
                        {
                            try
                            {
                                // This test matches the one in getCountAtLevel, so both counters
                                // reach the same total. A child passes when its Level is below
                                // iLevel + 2, and the recursion keeps iLevel; with iLevel equal to
                                // the ticked node's level, only its direct children change. For
                                // iLevel 1, level-2 children are ticked and level-3 grandchildren
                                // are left.
                                if (tnChild.Level < iLevel + 2 && tnChild.Checked != bChecked)
                                {

                                    Manager.WriteLog("CCN : " + tnChild.Text, Log.LogType.FileOnly);
                                    
                                    // Incremented only while it is not above
                                    // iSelectedNode_ChildCount.
                                    if (iUpdated_ChildCount <= iSelectedNode_ChildCount)
                                    {
                                        iUpdated_ChildCount += 1;
                                    }
                                    // Setting Checked raises AfterCheck for the child, which
                                    // tvwSelection_AfterCheck routes to Folders_Check again.
                                    tnChild.Checked = bChecked;
                                    
                                    BeginInvoke((Action)(delegate
                                    {
                                        tnChild.Collapse();
                                    }));

                                    if (tnChild.GetNodeCount(true) > 0)
                                    {
                                        CheckChildrenNew(tnChild, bChecked, iLevel);

                                    }

                                }

                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Excp(CheckChildren(1)) - " + ex.Message, Log.LogType.FileAndConsole);

                            }
                        }
                    }
                }

                // Same ending as in Folders_Check: equal counters, including 0 and 0 when no child
                // was counted, clear the status line, move the substatus and release
                // bUpdating_ChildNodes.
                if (iSelectedNode_ChildCount == iUpdated_ChildCount)
                {
                    AddStatus("");
                    if (Manager.ENH_SubStatus == "Updating SubFolders")
                    {
                        Manager.ENH_SubStatus = "BindGrid Complete";
                    }

                    Grid_Navigation_Controls_Enable(true);
                    bUpdating_ChildNodes = false;
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(CheckChildren) - " + ex.Message, Log.LogType.FileAndConsole);
            }
        }

        
        /// <summary>
        /// Adds one to iSelectedNode_ChildCount for each descendant that CheckChildrenNew will
        /// change, using the same Level and Checked tests and descending only through nodes that
        /// pass; the caller resets the count first. Example: a level-1 node with 4 children, 1 of
        /// them already in the target state, adds 3.
        /// </summary>
        private void getCountAtLevel(TreeNode tnNew, int iLevel, bool bStatus)
        {
            try
            {

                foreach (TreeNode tnCurrent in tnNew.Nodes)
                {
                    if (tnCurrent.Level < iLevel + 2 && tnCurrent.Checked != bStatus)
                    {

                        iSelectedNode_ChildCount += 1;

                        getCountAtLevel(tnCurrent, iLevel, bStatus);
                    }
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Returns true for every node except a root node.
        /// </summary>
        private bool HasParent(TreeNode node)
        {
            if (node.Parent != null)
                return true;
            return false;
        }

        public bool HasChildrens(TreeNode node)
        {
            if (node.Nodes == null)
                return false;
            return true;
        }

        /// <summary>
        /// Walks from the node itself up to the root, ticking each node that has any ticked
        /// descendant and setting every other node to check. Example: unticking leaf C under B
        /// under A, where B also has a ticked child D, leaves C unticked and B and A ticked. Each
        /// assignment raises AfterCheck.
        /// </summary>
        private void CheckAllParentNodes(TreeNode node, bool check)
        {
            for (; node != null; node = node.Parent)
            {

                bool blChecked = IsAnyChildChecked(node);
                if (blChecked)
                {
                    node.Checked = true;
                }
                else
                {
                    node.Checked = check;
                }
            }
        }

        /// <summary>
        /// Sets every descendant to check, depth-first, and each assignment raises AfterCheck. If
        /// an assignment throws, the catch skips that node's subtree and moves on to its next
        /// sibling.
        /// </summary>
        private void CheckAllChildNodes(TreeNode node, bool check)
        {
            foreach (TreeNode subNode in node.Nodes)
            {
                try
                {
                    subNode.Checked = check;
                    CheckAllChildNodes(subNode, check);

                }
                catch
                {
                }
            }
        }
        /// <summary>
        /// A depth-first search that returns at the first ticked descendant; the node itself is not
        /// tested, so a leaf always returns false.
        /// </summary>
        private bool IsAnyChildChecked(TreeNode node)
        {
            foreach (TreeNode subNode in node.Nodes)
            {
                if (subNode.Checked || IsAnyChildChecked(subNode))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Queues Folders_Check onto the UI thread. tvwSelection_AfterCheck uses it from its
        /// worker thread.
        /// </summary>
        private void Delegeates(TreeViewEventArgs e)
        {

            try
            {
                // BeginInvoke throws when the control has no window handle, e.g. after it is
                // disposed, and the catch then drops this check event.
                BeginInvoke((Action)(delegate
                {
                    Folders_Check(e);
                }));
            }
            catch
            {

            }
        }


    }
}
