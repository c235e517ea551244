/*
 * Keeps the restore selection tree, the file grid and the catalog's Restore flags in step. Check
 * changes in the tree climb through CheckParent and descend through CheckChildren and
 * CheckUncheckTreeNodes. Grid row clicks and header checkbox clicks write the Restore flag through
 * MarkFilesForRetore or GHEvents_MarkFiles, on a new thread stored in thMain unless
 * Manager.RUN_Via_SourceCode is set. Shared flags such as Manager.Grid_RowClick,
 * bOTHER_EVENT_IN_PROGRESS and bUpdating_ChildNodes stop one handler's own checkbox changes from
 * re-running another handler's work. Bind_Treeview reads distinct folders from the catalog, folds
 * plug-in rows into group entries and passes the folder list to Try_New to build the tree.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Threading;
using System.Data.OleDb;
using System.Data.SqlClient;

namespace Restore.UIControls
{
    public partial class NGRestoreUI : UserControl
    {
        #region Data Operations

        /// <summary>
        /// Updates the check state of each ancestor of nodeSource after nodeSource's own state has
        /// changed. It works one level per call and recurses until it reaches a node whose parent
        /// is a root of tvwSelection. Errors are reported in a message box instead of being logged.
        /// </summary>
        private void CheckParent(TreeNode nodeSource)
        {
            TreeNode oNode;
            TreeNodeCollection trNodeC = tvwSelection.Nodes;
            int iTemp;
            bool bTopLevel = false;

            try
            {
                // A root node has no parent to update, so the walk stops at once for it.
                foreach (TreeNode currNode in trNodeC)
                {
                    if (currNode == nodeSource)
                        return;
                }

                // A node with no parent, such as one not yet placed in a tree, also ends the walk.
                if (nodeSource.Parent == null)
                    return;

                iTemp = 0;

                if (nodeSource.Checked == true) //Only if Node is checked then the if condition is executed.
                {
                    oNode = nodeSource.FirstNode; // Get first child node

                    if (oNode != null)
                    {
                        while (oNode != null) // Loop thru' child nodes
                        {
                            if (oNode.Checked == true)
                                iTemp++;

                            oNode = oNode.NextNode;
                        }

                        // A checked node with children keeps its parent checked only if at least
                        // one child is checked. For example, with child A checked and child B
                        // unchecked, iTemp is 1 and the parent is checked.
                        if (iTemp > 0)
                            nodeSource.Parent.Checked = true;
                        else
                            nodeSource.Parent.Checked = false;
                    }
                    else
                    {
                        // A checked leaf checks its parent, except when the parent's text is
                        // "MailBoxes"; that parent is left as it is.
                        if (nodeSource.Checked == true && (nodeSource.Parent.Text != "MailBoxes"))
                        {
                            nodeSource.Parent.Checked = true;
                        }
                    }
                }
                else
                {
                    iTemp = 0;

                    // An unchecked node leaves its parent checked while any of the parent's
                    // children is still checked. If none is checked, the parent is cleared.
                    foreach (TreeNode currNode in nodeSource.Parent.Nodes)
                    {
                        if (currNode.Checked == true)
                            iTemp++;
                    }

                    if (iTemp > 0)
                        nodeSource.Parent.Checked = true;
                    else
                        nodeSource.Parent.Checked = false;
                }

                // break out of recursion once we reach the top
                foreach (TreeNode currNode in trNodeC)
                {
                    // When the parent is itself a root, the walk ends after that parent is
                    // updated. Otherwise the walk repeats one level up, so a change reaches the
                    // top-level ancestor.
                    if (nodeSource.Parent == currNode)
                        bTopLevel = true;
                }

                if (bTopLevel == false)
                    CheckParent(nodeSource.Parent);
            }
            catch (Exception ex)
            {
                // When bLoadCustom is set, the text comes from getcultureText with langfile.
                // Otherwise the English message is shown directly.
                if (bLoadCustom == true)
                    MessageBox.Show(getcultureText(langfile, "NGRestore", "sMsg32", "Error in making selection (parent node), Error Information:") + " " + ex.Message);
                else
                    MessageBox.Show("Error in making selection (parent node), Error Information: " + ex.Message);
            }
        }

        /// <summary>
        /// Posts one UI-thread action for each node in tnColl. Each action sets that node's check
        /// state and, if the node has descendants, hands it to CheckChildren. BeginInvoke only
        /// posts the work, so this method returns before any node changes. Since C# 5 the foreach
        /// variable is captured per iteration, so each action works on its own node. Exceptions
        /// raised while posting are logged and the loop continues.
        /// </summary>
        private void CheckChildrens(TreeNodeCollection tnColl, bool bStatus)
        {
            try
            {
                Manager.WriteLog("CheckChildrens...");
                foreach (TreeNode tnCurrent in tnColl)
                {
                    try
                    {
                        Action act = () =>
                        {
                            Manager.WriteLog("Updating Node - " + tnCurrent.FullPath);
                            tnCurrent.Checked = bStatus;
                            if (tnCurrent.GetNodeCount(true) > 0)
                            {
                                // This nested call runs on the UI thread, inside the posted
                                // action.
                                CheckChildren(tnCurrent, bStatus);
                            }
                            return;
                        };
                        BeginInvoke(act);
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(CheckChildren) - " + ex.Message, 0);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(CheckChildren) - " + ex.Message, 0);
            }
        }

        /// <summary>
        /// Sets bStatus on every descendant of nodeSource, depth first. The steps that disable and
        /// re-enable tvwSelection and sgFiles are posted with BeginInvoke, so they run on the UI
        /// thread in the order they were posted. Each nested call posts its own pair, and the
        /// re-enable posted last belongs to the outermost call. A failure on one child is logged,
        /// and its siblings are still processed.
        /// </summary>
        private void CheckChildren(TreeNode nodeSource, bool bStatus)
        {
            try
            {
                Manager.WriteLog("CheckChildren - " + nodeSource.FullPath, 4);
                Action act = () =>
                {
                    tvwSelection.Enabled = false;
                    sgFiles.Enabled = false;
                    return;
                };
                // Because the disable step is posted before the loop, it runs before every
                // re-enable posted later, whichever thread calls this method.
                BeginInvoke(act);
                
                foreach (TreeNode tnCurrent in nodeSource.Nodes)
                {
                    try
                    {
                        // Checked is set on the calling thread, unlike the enable and collapse
                        // steps.
                        tnCurrent.Checked = bStatus;
                        if (tnCurrent.GetNodeCount(true) > 0)
                        {
                            CheckChildren(tnCurrent, bStatus);
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(CheckChildren) - " + ex.Message, 0);
                    }
                }
                Action act1 = () =>
                {
                    // These steps run only after the whole subtree has been set: the tree is
                    // collapsed and both controls are enabled again.
                    nodeSource.Collapse();
                    tvwSelection.CollapseAll();
                    tvwSelection.Enabled = true;
                    sgFiles.Enabled = true;
                    return;
                };
                BeginInvoke(act1);
                AddStatus("");
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(CheckChildren) - " + ex.Message, 0);
            }
        }

        private void Update_Nodes()
        {

        }

        /// <summary>
        /// Picks the selected node's image from its text and path, then keeps the header checkbox
        /// off when the node is unchecked. A node whose text has no ':' and doesn't contain
        /// strTopNode, but whose full path does, gets image 1 unless it already shows 2. Other
        /// paths are matched against fixed group names, ignoring case, to choose image 3, image 5,
        /// or image 10 or 11. The first matching branch wins, so a folder under the top node keeps
        /// image 1 even if its path also contains one of those names.
        /// </summary>
        private void tvwSelection_AfterSelect(object sender, TreeViewEventArgs e)
        {
            try
            {
                if (!e.Node.Text.Contains(":") && !e.Node.Text.Contains(strTopNode) && e.Node.FullPath.Contains(strTopNode))
                {
                    if (e.Node.ImageIndex != 2)
                    {
                        e.Node.ImageIndex = 1;
                        e.Node.SelectedImageIndex = 1;
                    }
                    else
                    {
                        e.Node.ImageIndex = 2;
                        e.Node.SelectedImageIndex = 2;
                    }
                }
                else if (e.Node.FullPath.Trim().ToLower().Contains("system state"))
                {
                    e.Node.ImageIndex = 3;
                    e.Node.SelectedImageIndex = 3;
                }
                else if (e.Node.FullPath.Trim().ToLower().Contains("sql server"))
                {
                    e.Node.ImageIndex = 5;
                    e.Node.SelectedImageIndex = 5;
                }
                else if (e.Node.FullPath.Trim().ToLower().Contains("exchange server"))
                {
                    // Image 10 is kept when it is already set; any other index is replaced by 11.
                    if (e.Node.ImageIndex == 10)
                    {
                        e.Node.ImageIndex = 10;
                        e.Node.SelectedImageIndex = 10;
                    }
                    else
                    {
                        e.Node.ImageIndex = 11;
                        e.Node.SelectedImageIndex = 11;
                    }
                }

                if (e.Node.Checked == false)
                {
                    // To avoid event recursive calling when user clicks directly on treeview and not on row header
                    Manager.Grid_RowClick = true;
                    ((CheckBox)sgFiles.Controls.Find("cbSelect", true)[0]).Checked = false;
                    // Clearing the flag straight away lets later header clicks by the user reach
                    // checkboxHeader_CheckedChanged again, which returns early while the flag is
                    // set.
                    Manager.Grid_RowClick = false;
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(tvwSelection_AfterSelect) - " + ex.Message, 4);
            }
        }

        /// <summary>
        /// Handles clicks on the checkbox column (index 0) of the file grid and ignores every other
        /// column. The catalog ID in column 1 of the clicked row goes to MarkFilesForRetore with
        /// "false" when the row is being unchecked and "true" when it is being checked. The header
        /// checkbox is then set to show whether every row is now checked.
        /// </summary>
        private void sgFiles_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            ThreadStart thrmarkfiles = null;
            try
            {
                
                Manager.WriteLog("sgFiles_CellContentClick", 4);
                if (e.ColumnIndex == 0)
                {
                    // ENH_Status and ENH_SubStatus record the progress of this grid event, and
                    // GridEventsInProgress is raised here.
                    Manager.ENH_Status = "Grid Events";
                    Manager.ENH_SubStatus = "GE-Start";
                    Manager.GridEventsInProgress = true;
                    Manager.WriteLog("e.ColumnIndex : " + e.ColumnIndex);
                    // During CellContentClick the cell's FormattedValue still holds the state from
                    // before the click. A value of true here therefore means the user is
                    // unchecking the row.
                    bool bStatus = Convert.ToBoolean(sgFiles[0, e.RowIndex].FormattedValue);
                    Manager.WriteLog("Checked : " + bStatus);

                    if (bStatus == true)
                    {
                        Manager.Grid_ProcessA = true;

                        Manager.WriteLog("ID : " + Convert.ToInt32(sgFiles[1, e.RowIndex].Value));

                        // Unless RUN_Via_SourceCode is set, the database update runs on a new
                        // thread, so this handler returns without waiting for it. Otherwise the
                        // update runs inline.
                        if (Manager.RUN_Via_SourceCode == false)
                        {
                            if (thrmarkfiles == null)
                                thrmarkfiles = new ThreadStart(() => MarkFilesForRetore(Convert.ToInt32(sgFiles[1, e.RowIndex].Value), "false",""));
                            // Each click replaces thMain with a new thread, and the earlier thread
                            // is not waited for.
                            thMain = new Thread(thrmarkfiles);
                            thMain.Start();
                        }
                        else
                        {
                            MarkFilesForRetore(Convert.ToInt32(sgFiles[1, e.RowIndex].Value), "false","");
                        }

                        //Considering Grid_Rowclick as true and unselecting Header checkbox so that header\tree checkbox events wont restore of files which are unchecked manually!
                        Manager.Grid_RowClick = true;
                        ((CheckBox)sgFiles.Controls.Find("cbSelect", true)[0]).Checked = false;
                    }
                    else
                    {
                        Manager.Grid_ProcessA = true;

                        Manager.WriteLog("ID : " + Convert.ToInt32(sgFiles[1, e.RowIndex].Value));

                        if (Manager.RUN_Via_SourceCode == false)
                        {
                            if (thrmarkfiles == null)
                                thrmarkfiles = new ThreadStart(() => MarkFilesForRetore(Convert.ToInt32(sgFiles[1, e.RowIndex].Value), "true", ""));
                            thMain = new Thread(thrmarkfiles);
                            thMain.Start();
                        }
                        else
                        {
                            MarkFilesForRetore(Convert.ToInt32(sgFiles[1, e.RowIndex].Value), "true","");
                        }
                    }

                    // Grid_ProcessB is cleared here, as Update_TreeNode also does when it
                    // finishes.
                    Manager.Grid_ProcessB = false;

                    #region Check Header Chk

                    bLoading = false;
                    try
                    {
                        // bFlag starts true and turns false at the first row whose edited value is
                        // unchecked. EditedFormattedValue is used because it already includes this
                        // click. With three rows where only the second is unchecked, the loop
                        // stops there and the header is cleared. An empty grid leaves the header
                        // checked.
                        bool bFlag = true;

                        foreach (DataGridViewRow currentRow in sgFiles.Rows)
                        {
                            try
                            {
                                if (!Convert.ToBoolean(currentRow.Cells[0].EditedFormattedValue))
                                {
                                    bFlag = false;
                                    break;
                                }
                            }
                            catch
                            { }
                        }

                        checkboxHeader.Checked = bFlag;
                    }
                    catch
                    { }
                    #endregion
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(sgFiles_CellContentClick) - " + ex.Message);
            }
            
        }

        /// <summary>
        /// Finds the tree node for the folder of a file path and sets its check to the opposite of
        /// bStatus. Example: C:\Data\Docs\a.txt is cut to C:\Data\Docs, and the last segment, Docs,
        /// is the key searched at every level. Only the hit whose FullPath equals C:\Data\Docs is
        /// changed, and bStatus true unchecks it. Matching on FullPath relies on PathSeparator
        /// being a backslash, which Bind_Treeview sets.
        /// </summary>
        private void Update_TreeNode(string sPath, bool bStatus)
        {
            try
            {
                Manager.WriteLog("UTN - " + bStatus + " : " + sPath);
                try
                {
                    // A path with no backslash makes Substring throw. The exception is swallowed,
                    // and the whole path is then used as the folder.
                    sPath = sPath.Substring(0, sPath.LastIndexOf("\\"));
                }
                catch { }
               
                string[] sT = sPath.Split(new[] { '\\' });
                // Nodes.Find matches node keys (Name), not the displayed text, and with true it
                // searches every level.
                TreeNode[] tn = tvwSelection.Nodes.Find(sT[sT.Length - 1], true);

                foreach (TreeNode node in tn)
                {
                    try
                    {
                        if (node.FullPath == sPath)
                        {
                            if (bStatus)
                                node.Checked = false;
                            else
                                node.Checked = true;
                            node.Collapse();
                            // Only the first node with exactly this full path is changed.
                            break;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(Update_TreeNode) - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(Update_TreeNode) - " + ex.Message);
            }
            // Grid_ProcessB is cleared even when the lookup fails.
            Manager.Grid_ProcessB = false;
        }

        /// <summary>
        /// Applies the header checkbox to every grid row and to the catalog. It is skipped while
        /// Manager.Grid_RowClick is set, which row clicks and tree selection do when they change
        /// the header themselves, and when the grid has no rows. Each row's checkbox cell takes the
        /// header state, and its column-1 ID is added to a comma list; rows with IDs 5, 9 and 12
        /// give "5,9,12". That list and the state of cbSelect go to GHEvents_MarkFiles, on a new
        /// thread unless RUN_Via_SourceCode is set.
        /// </summary>
        private void checkboxHeader_CheckedChanged(object sender, EventArgs e)
        {
            try
            {
                Manager.WriteLog("Calling checkboxHeader_CheckedChanged()...");
                if (!Manager.Grid_RowClick && sgFiles.RowCount > 0)
                {
                    // bOTHER_EVENT_IN_PROGRESS and the disabled navigation controls cover the span
                    // of this bulk change, and both are reset near the end of the handler.
                    bOTHER_EVENT_IN_PROGRESS = true;
                    Grid_Navigation_Controls_Enable(false);
                    Manager.ENH_Status = "Grid Header Events";
                    Manager.ENH_SubStatus = "GH-Start";
                    sgFiles.ClearSelection();
                    string sCatIDs = "";
                    try
                    {
                        foreach (DataGridViewRow currentRow in sgFiles.Rows)
                        {
                            try
                            {
                                //Mark File checkbox irrespective whether haeader is selected regardless of header click event completion
                                DataGridViewCheckBoxCell chkCell = currentRow.Cells[0] as DataGridViewCheckBoxCell;
                                chkCell.Value = checkboxHeader.Checked;

                                try
                                {
                                    DataGridViewTextBoxCell txtCell = currentRow.Cells[1] as DataGridViewTextBoxCell;

                                    // The first ID starts the list with no leading comma. A row
                                    // whose ID cell can't be read is skipped.
                                    if (string.IsNullOrEmpty(sCatIDs))
                                        sCatIDs = sCatIDs + txtCell.Value;
                                    else
                                        sCatIDs = sCatIDs + "," + (txtCell.Value);
                                }
                                catch
                                { }
                            }
                            catch { }
                        }
                    }
                    catch { }

                    // The mark value is read from the cbSelect control found inside the grid, not
                    // from the sender.
                    bool bStatus = ((CheckBox)sgFiles.Controls.Find("cbSelect", true)[0]).Checked;
                    if (!string.IsNullOrEmpty(sCatIDs))
                    {
                        Manager.WriteLog("SG-HeaderCheck Count : " + lstCatIDs_In_Grid.Count);
                        ThreadStart thrmarkfiles = null;
                        if (Manager.RUN_Via_SourceCode == false)
                        {
                            if (thrmarkfiles == null)
                                thrmarkfiles = new ThreadStart(() => GHEvents_MarkFiles(bStatus.ToString(), sCatIDs));
                            thMain = new Thread(thrmarkfiles);
                            thMain.Start();
                        }
                        else
                        {
                            GHEvents_MarkFiles(bStatus.ToString(), sCatIDs);
                        }
                    }

                    #region Code

                    int iTotal = lstFolders.Count;

                    #endregion Code

                    // DoEvents lets pending UI messages, including actions posted with
                    // BeginInvoke, run before the controls are enabled again.
                    Application.DoEvents();

                    Grid_Navigation_Controls_Enable(true);

                    bOTHER_EVENT_IN_PROGRESS = false;

                    // EndEdit commits the checkbox values set in the loop above.
                    sgFiles.EndEdit();
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(checkboxHeader_CheckedChanged) - " + ex.Message);
            }
        }

        /// <summary>
        /// Runs one UPDATE that sets the Restore flag on every catalog ID in sCatIDs, then logs the
        /// number of affected rows. An sStatus of "True", in any case, becomes -1, and any other
        /// value becomes 0. For example, "True" with " 5, 9,x" gives UPDATE [CATALOG] SET [Restore]
        /// = -1 WHERE [ID] IN (5,9), because each token is trimmed and only tokens that parse as
        /// long are kept. The ACCESS branch runs the command over OleDb and the MSSQL branch over
        /// SqlClient, each on a new connection built from _ConnString.
        /// </summary>
        private void GHEvents_MarkFiles(string sStatus, string sCatIDs)
        {
            Int32 ResultMark = 0;
            try
            {
                Manager.WriteLog("GHEvents_MarkFiles()- " + lstCatIDs_In_Grid.Count);
                string sQuery = "";
                if (sStatus.ToUpper() == "TRUE")
                    sStatus = "-1";
                else
                    sStatus = "0";

                if (!string.IsNullOrEmpty(sCatIDs))
                {
                    string sSafeCatIDs = string.Join(",", sCatIDs.Split(',').Select(s => s.Trim()).Where(s => { long lngCatID; return long.TryParse(s, out lngCatID); }));
                    sQuery = "UPDATE [CATALOG] SET [Restore] = " + sStatus + " WHERE [ID] IN (" + sSafeCatIDs + ")";
                }
                Manager.WriteLog("sQuery - " + sQuery);
                if (Manager.DBType == (int)Manager.dbType.ACCESS)
                {
                    OleDbCommand cmd = new OleDbCommand();
                    try
                    {
                        // The shared oleDB connection is initiated again when it is null or not
                        // open. The update itself runs on the separate oledbConn, and oleDB is
                        // used again only to close it after a failure.
                        if (oleDB == null)
                            InitiateConnection();
                        if (oleDB.State != ConnectionState.Open)
                            InitiateConnection();
                        OleDbConnection oledbConn = new OleDbConnection(_ConnString);
                        OleDbCommand useCommand = new OleDbCommand(sQuery, oledbConn);
                        // A CommandTimeout of 0 lets the update run with no time limit; the MSSQL
                        // branch does the same.
                        useCommand.CommandTimeout = 0;
                        oledbConn.Open();
                        ResultMark = useCommand.ExecuteNonQuery();
                        useCommand.Dispose();
                        oledbConn.Close();
                    }
                    catch (Exception ex)
                    {
                        oleDB.Close();
                        Manager.WriteLog("Excp(GHEvents_MarkFiles) - " + ex.Message);
                    }
                }
                else if (Manager.DBType == (int)Manager.dbType.MSSQL)
                {
                    try
                    {
                        // This local oleDB is a SqlConnection that hides the field of the same
                        // name within this block.
                        SqlConnection oleDB = new SqlConnection(_ConnString);
                        SqlCommand cmd = new SqlCommand(sQuery, oleDB);
                        cmd.CommandTimeout = 0;
                        oleDB.Open();
                        ResultMark = cmd.ExecuteNonQuery();
                        oleDB.Close();
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(GHEvents_MarkFiles) - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(GHEvents_MarkFiles) - " + ex.Message);
            }

            // sStatus already holds the converted value here, so "0" means the rows were unmarked.
            if (sStatus == "0")
                Manager.WriteLog("GH-MarkFiles : Unmarked -" + ResultMark);
            else
                Manager.WriteLog("GH-MarkFiles : Marked -" + ResultMark);
            // The sub-status moves to GH-GetFilesCount only while the header event still owns
            // ENH_Status. A status set by another event in the meantime is left alone.
            if (Manager.ENH_Status == "Grid Header Events")
                Manager.ENH_SubStatus = "GH-GetFilesCount";
        }

        /// <summary>
        /// Turns the grid, tree, header checkbox, navigator, batch buttons, restore button and
        /// search box on or off together. Any failure is swallowed, so a partial change can remain.
        /// </summary>
        private void Grid_Navigation_Controls_Enable(bool bStatus)
        {
            try
            {
                sgFiles.Enabled = bStatus;
                tvwSelection.Enabled = bStatus;
                checkboxHeader.Enabled = bStatus;

                bindingNavigator1.Enabled = bStatus;
                btnPrevBatch.Enabled = bStatus;
                btnNextBatch.Enabled = bStatus;
                btnRestore.Enabled = bStatus;
                txtSearchFile.Enabled = bStatus;
            }
            catch
            { }
        }

        /// <summary>
        /// Sets isCheck on each node whose Text or Tag is in lstPlugIns_Exist, and visits every
        /// child collection whether or not the parent matched. While it runs, the tree is disabled
        /// and bUpdating_ChildNodes and bOTHER_EVENT_IN_PROGRESS are set. The earlier values are
        /// saved first, so each nested call restores the values it found. Only a call that started
        /// with bUpdating_ChildNodes false enables the tree again.
        /// </summary>
        private void CheckUncheckTreeNodes(TreeNodeCollection trNodeCollection, bool isCheck)
        {
            bool bPrevUpdating = bUpdating_ChildNodes;
            bool bPrevOtherEvent = bOTHER_EVENT_IN_PROGRESS;
            tvwSelection.Enabled = false;
            bUpdating_ChildNodes = true;
            bOTHER_EVENT_IN_PROGRESS = true;
            try
            {
                Manager.WriteLog("CU - Start");
                foreach (TreeNode trNode in trNodeCollection)
                {
                    try
                    {
                        // Text is tested before Tag. If a node's Text doesn't match and its Tag is
                        // null, Tag.ToString throws; the error is logged, and that node's children
                        // are not visited.
                        if (lstPlugIns_Exist.Contains(trNode.Text.ToString()) == true)
                        {
                            trNode.Checked = isCheck;
                        }
                        else if (lstPlugIns_Exist.Contains(trNode.Tag.ToString()) == true)
                        {
                            trNode.Checked = isCheck;
                        }
                        else if (lstPlugIns_Exist.Contains(trNode.Text.ToString()) == true)
                        {
                            trNode.Checked = isCheck;
                        }
                        if (trNode.Nodes.Count > 0)
                        {
                            CheckUncheckTreeNodes(trNode.Nodes, isCheck);
                        }
                        Action act = () =>
                        {
                            trNode.Collapse();
                            return;
                        };
                        // Each node's collapse is posted to the UI thread, so it runs after this
                        // walk has returned.
                        BeginInvoke(act);
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(CheckUncheckTreeNodes) - " + ex.Message);
                    }
                }
                tvwSelection.CollapseAll();
                Manager.WriteLog("CU - End");
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(CheckUncheckTreeNodes) - " + ex.Message);
            }
            // The flags are restored after the try/catch, so the outer call clears them even if the walk fails.
            bUpdating_ChildNodes = bPrevUpdating;
            bOTHER_EVENT_IN_PROGRESS = bPrevOtherEvent;
            if (!bPrevUpdating)
                tvwSelection.Enabled = true;
        }

        private void sgFiles_CellContentDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            GridView_DoubleClick = false;
        }

        private void bindingNavigatorMoveNextItem_Click(object sender, EventArgs e)
        {
        }

        private void bindingNavigatorMovePreviousItem_Click(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Returns the catalog rows marked for restore that belong to the Full Image Backup
        /// plug-in. The table is empty when lngSetID is not positive or the query fails. The ACCESS
        /// query reads FullCatalog and treats Restore -1 as marked. The other branch reads Catalog
        /// with Restore 1 and takes the original name from LongPaths256 when the row's long-path
        /// ID, extension and set all match; otherwise it uses Filename.
        /// </summary>
        private DataTable get_FIB_Data()
        {
            DataTable dtFIBData = new DataTable();
            try
            {
                if (lngSetID > 0)
                {
                    string sQuery = "";
                    if (Manager.DBType == (int)Manager.dbType.ACCESS)
                    {
                        sQuery = "SELECT [ID] AS CatID, [DateStamp], '' AS [Filename], [OrigName] AS FullPath, [FileIndex], [PlugIn], '' AS [Files] " +
                                    " FROM [FullCatalog] C " +
                                    " WHERE ([Restore] = -1) " +
                                    " AND ([PlugIn] Like 'Full Image Backup') ";
                    }
                    else
                    {
                        sQuery = @"SELECT [ID] AS CatID, [DateStamp], " +
                                    " CASE WHEN C.LPathID > 0 AND C.Extension = L.[Extension] AND C.SetNameID = L.SetNameID THEN (L.SourceFolder + '' + L.SourceFile) " +
                                    " ELSE C.[Filename] END AS [ORIGNAME], [FILEINDEX], [PLUGIN] " +
                                    " FROM [Catalog] C " +
                                    " LEFT OUTER JOIN LongPaths256 AS L ON C.LPathID = L.LPathID " +
                                    " WHERE ([Restore] = 1) " +
                                    " AND ([PlugIn] Like 'Full Image Backup') ";
                    }

                    dtFIBData = get_Data(sQuery);
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(get_FIB_Data) - " + ex.Message);
            }
            return dtFIBData;
        }

        /// <summary>
        /// Upper-cases only the first character of a string longer than one character, so "docs"
        /// becomes "Docs". A single character or an empty string is upper-cased whole, and null is
        /// returned as null.
        /// </summary>
        private string FirstLetterToUpper(string str)
        {
            try
            {
                if (str == null)
                    return null;

                if (str.Length > 1)
                    return char.ToUpper(str[0]) + str.Substring(1);
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(FirstLetterToUpper) - " + ex.Message);
            }
            return str.ToUpper();
        }

        /// <summary>
        /// Returns the child of node stored under key, adding it when missing; node.Nodes[key]
        /// gives null when no child has that key. Key lookups on a TreeNodeCollection ignore case.
        /// So in mailbox sub-item mode (bMailbox_SubItems set, key not "mailboxes"), a hit whose
        /// Text differs from key only in case is not reused. Instead node.NextNode, node.LastNode
        /// or node.PrevNode is used if its Text equals key ordinally; otherwise a new child named
        /// and labelled key is added. Errors are swallowed, and the first lookup, possibly null, is
        /// returned.
        /// </summary>
        private TreeNode AddNode(TreeNode node, string key)
        {
            TreeNode tnNew = node.Nodes[key];
            try
            {
                if (node.Nodes.ContainsKey(key))
                {
                    if (bMailbox_SubItems == true && key.ToLower() != "mailboxes")
                    {
                        if (string.Equals(node.Nodes[key].Text, key, StringComparison.Ordinal) == false)
                        {
                            if (node.NextNode != null)
                            {
                                if (string.Equals(node.NextNode.Text, key, StringComparison.Ordinal) == true)
                                {
                                    tnNew = node.NextNode;
                                }
                                else
                                {
                                    tnNew = node.Nodes.Add(key, key);
                                }
                            }
                            else
                            {
                                if (node.LastNode != null)
                                {
                                    if (string.Equals(node.LastNode.Text, key, StringComparison.Ordinal) == true)
                                    {
                                        tnNew = node.LastNode;
                                    }
                                    else
                                    {
                                        tnNew = node.Nodes.Add(key, key);
                                    }

                                }
                                else if (node.PrevNode != null)
                                {
                                    if (string.Equals(node.PrevNode.Text, key, StringComparison.Ordinal) == true)
                                    {
                                        tnNew = node.PrevNode;
                                    }
                                    else
                                    {
                                        tnNew = node.Nodes.Add(key, key);
                                    }
                                }
                                else
                                {
                                    tnNew = node.Nodes.Add(key, key);
                                }
                            }
                        }
                        else
                        {
                            tnNew = node.Nodes[key];
                        }
                    }
                    else
                    {
                        tnNew = node.Nodes[key];
                    }
                }
                else
                {
                    tnNew = node.Nodes.Add(key, key);
                }
            }
            catch (Exception)
            {

            }

            return tnNew;
        }

        /// <summary>
        /// Searches every level below node, depth first, for a node whose Text equals key exactly,
        /// with case counting. The node itself is not compared. Returns false when nothing matches,
        /// or when an error occurs; the error is logged.
        /// </summary>
        private bool NodeExists(TreeNode node, string key)
        {
            try
            {
                foreach (TreeNode tnTemp in node.Nodes)
                {
                    if (tnTemp.Text == key)
                    {
                        return true;
                    }
                    if (tnTemp.Nodes.Count > 0)
                    {
                        if (NodeExists(tnTemp, key))
                            return true;
                    }
                }

            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(NodeExists) - " + ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Loads distinct folder rows and plug-in names from the catalog, groups the plug-in rows
        /// and builds the selection tree from them. When strMask contains "-1", only rows already
        /// flagged for restore are read. Otherwise the catalog's file index is rebuilt first, and
        /// folders are read from VW_FULL_CATALOG. lblStatus shows each stage and is cleared at the
        /// end, even after an error.
        /// </summary>
        public void Bind_Treeview(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation, string strMask)
        {
            string sQuery = string.Empty;
            Application.DoEvents();
            Manager.WriteLog("Calling => Bind_Treeview()...");
            try
            {
                SetTreeViewTheme(tvwSelection.Handle);
                Application.DoEvents();
                // On this path the folder is the first FileIndex characters of Filename, taken
                // from rows whose Restore is -1 or 1.
                if (strMask.Contains("-1"))
                {
                    if (Manager.DBType == (int)Manager.dbType.ACCESS)
                    {
                        sQuery = "SELECT DISTINCT(Mid([Filename], 1, [FileIndex])) as FolderName, [PlugIn] AS IsPlugIn " +
                        " FROM [Catalog] WHERE [Restore]= -1 or [Restore]= 1";
                    }
                    else if (Manager.DBType == (int)Manager.dbType.MSSQL)
                    {
                        sQuery = "SELECT DISTINCT(SubString([Filename], 1, [FileIndex])) as FolderName, [PlugIn] AS IsPlugIn " +
                    " FROM [Catalog] WHERE [Restore]= -1 or [Restore]= 1";
                    }
                    
                    Manager.WriteLog("Calling Resume Restore Query(Resume) => Bind_Treeview()..." + sQuery);
                    
                }
                else
                {
                    // The index is prepared in three steps: add_FileIndex_Column, FileIndex_Reset,
                    // then a backend-specific fill. This must finish before folder names can be
                    // cut at FileIndex.
                    Manager.WriteLog("Updating catalog file index...", 0);
                    lblStatus.Text = CultureText.sFileIndex;

                    add_FileIndex_Column();
                    Application.DoEvents();

                    lblStatus.Text = CultureText.sFileindex_Reset;
                    FileIndex_Reset();
                    Application.DoEvents();

                    lblStatus.Text = CultureText.sFileindex_Update;
                    switch (Manager.DBType)
                    {
                        case (int)Manager.dbType.ACCESS:
                            // Starting from 0, the ACCESS update is called again as long as
                            // lngFileIndexCatID is non-zero after a pass. DoEvents runs between
                            // passes so the UI keeps painting. A pass that leaves the value at 0
                            // ends the loop.
                            lngFileIndexCatID = 0;
                            Update_FileIndex_MDB();

                            while (lngFileIndexCatID != 0)
                            {
                                Application.DoEvents();
                                if (lngFileIndexCatID == 0)
                                    break;
                                Update_FileIndex_MDB();
                            }
                            break;

                        case (int)Manager.dbType.MSSQL:
                            Update_FileIndex_BackEnd();
                            break;
                    }

                    Manager.WriteLog("Catalog file index updated.", 0);
                    lblStatus.Text = CultureText.sLoad_Folders;
                    Application.DoEvents();

                    DateTime dtStarting = DateTime.Now;

                    sOrderByClause = " ORDER BY FolderName";
                    sWhereClause = "";

                    if (Manager.DBType == (int)Manager.dbType.ACCESS)
                    {
                        // The ACCESS query cuts OrigName at the FileIndex computed above.
                        sQuery = "SELECT DISTINCT(Mid([OrigName], 1, [FileIndex])) as FolderName, IsPlugIn " +
                        " FROM VW_FULL_CATALOG ";
                    }
                    else
                    {
                        // Keeps everything before the last backslash. For C:\A\b.txt, REVERSE puts
                        // a backslash at position 6, and LEN 10 minus 6 is 4, so the folder is
                        // C:\A. A name with no backslash gives a CHARINDEX of 0 and is kept whole.
                        sQuery = "SELECT DISTINCT(LEFT([OrigName], LEN([OrigName]) - CHARINDEX('\\',REVERSE([OrigName]))))" +
                            " AS FolderName, IsPlugIn " +
                        " FROM VW_FULL_CATALOG ";
                    }
                    Manager.WriteLog("sQuery - " + sQuery);
                }
                // dtFolders is cleared first, so a query that throws leaves it null instead of
                // holding the rows of an earlier load.
                dtFolders = null;
                dtFolders = get_Data(sQuery);
                try
                {
                    // Errors from get_LongPathFolders are ignored, so the tree can still be built.
                    get_LongPathFolders(lngSetID);
                }
                catch
                {
                    
                }
                if (dtFolders != null)
                {
                    if (dtFolders.Rows.Count > 0)
                    {
                        #region FIB
                       
                            try
                            {
                                // Every Full Image Backup row is replaced by one row whose folder
                                // and plug-in columns both read "Full Image Backup". The tree then
                                // gets a single entry for it.
                                DataRow[] rowsFIB = dtFolders.Select("IsPlugIn='Full Image Backup'");
                                if (rowsFIB.Length > 0)
                                {
                                    foreach (DataRow rowFIB in rowsFIB)
                                    {
                                        rowFIB.Delete();
                                    }
                                    
                                        DataRow drNewFIB = dtFolders.NewRow();
                                        drNewFIB[0] = "Full Image Backup";
                                        drNewFIB[1] = "Full Image Backup";
                                        dtFolders.Rows.Add(drNewFIB);
                                        dtFolders.AcceptChanges();
                                    
                                }
                            }
                            catch (Exception exFIB)
                            {
                                Manager.WriteLog("Excp(FIB) " + exFIB.Message);
                            }
                       
                        #endregion

                        #region HyperV
                      
                            try
                            {
                                string sHyperv = "";
                                // All Hyperv rows are folded into one row labelled with a fixed
                                // prefix and the FolderName of the last matching row. For example,
                                // folders X\A and X\B leave only the prefix plus X\B.
                                DataRow[] rowsHyperv = dtFolders.Select("IsPlugIn='Hyperv'");
                                if (rowsHyperv.Length > 0)
                                {
                                    sHyperv = "";
                                    foreach (DataRow rowHyperv in rowsHyperv)
                                    {
                                        sHyperv = rowHyperv["FolderName"].ToString();
                                        rowHyperv.Delete();
                                    }
                                    if (string.IsNullOrEmpty(sHyperv) == false)
                                    {
                                        DataRow drNewHyperV = dtFolders.NewRow();
                                        drNewHyperV[0] = "Hyper-V - " + sHyperv;
                                        drNewHyperV[1] = "Hyperv";
                                        dtFolders.Rows.Add(drNewHyperV);
                                        dtFolders.AcceptChanges();
                                    }
                                }
                            }
                            catch (Exception ExHyperV)
                            {
                                Manager.WriteLog("Excp(Hyper-V) " + ExHyperV.Message);
                            }
                  
                        #endregion

                        #region VMBackup
                      
                            try
                            {
                                string sVMBackup = "";
                                // VMBackup rows are folded in the same way; the extra IsPlugIn
                                // test repeats the Select filter.
                                DataRow[] rowsVMBackup = dtFolders.Select("IsPlugIn='VMBackup'");
                                if (rowsVMBackup.Length > 0)
                                {
                                    foreach (DataRow rowVMBackup in rowsVMBackup)
                                    {
                                        if (rowVMBackup["IsPlugIn"].ToString() == "VMBackup")
                                        {
                                            sVMBackup = rowVMBackup["FolderName"].ToString();
                                            rowVMBackup.Delete();
                                        }
                                    }
                                    if (string.IsNullOrEmpty(sVMBackup) == false)
                                    {
                                        DataRow drNewVMBackup = dtFolders.NewRow();
                                        drNewVMBackup[0] = "VMware - " + sVMBackup;
                                        drNewVMBackup[1] = "VMBackup";
                                        dtFolders.Rows.Add(drNewVMBackup);
                                        dtFolders.AcceptChanges();
                                    }
                                }
                            }
                            catch (Exception ExVMBackup)
                            {
                                Manager.WriteLog("Excp(VMBackup) " + ExVMBackup.Message);
                            }
                   

                        #endregion

                        #region Exchange Server

                        
                            try
                            {
                                List<string> sMailBoxs = new List<string>();
                                string sMailbox = string.Empty;
                                // Each mailbox plug-in row's FolderName is cut to start at the
                                // plug-in name, which drops any drive or folder before it. The
                                // rows are then deleted and added again with the shortened names.
                                // If a FolderName lacks the plug-in name, Substring throws and the
                                // error for the whole block is logged.
                                DataRow[] rowsExchangeServer = dtFolders.Select("IsPlugIn='Exchange Server'");
                                if (rowsExchangeServer.Length > 0)
                                {
                                    foreach (DataRow rowExchangeServer in rowsExchangeServer)
                                    {
                                        if (rowExchangeServer["IsPlugIn"].ToString() == "Exchange Server")
                                        {
                                            sMailbox = rowExchangeServer["FolderName"].ToString();
                                            sMailbox = sMailbox.Substring(sMailbox.IndexOf("Exchange Server"));
                                            sMailbox = sMailbox.Replace("Exchange Server\\MailBoxes\\", "");
                                            sMailBoxs.Add("Exchange Server\\MailBoxes\\" + sMailbox);

                                            if (!sMailBoxs.Contains("Exchange Server\\MailBoxes\\" + sMailbox))
                                            {
                                                sMailBoxs.Add("Exchange Server\\MailBoxes\\" + sMailbox);
                                            }

                                            rowExchangeServer.Delete();
                                        }
                                    }

                                    if (sMailBoxs.Count > 0)
                                    {
                                        foreach (string sMailBox in sMailBoxs)
                                        {
                                            DataRow drNewEXs = dtFolders.NewRow();
                                            drNewEXs[0] = sMailBox;
                                            drNewEXs[1] = "Exchange Server";
                                            dtFolders.Rows.Add(drNewEXs);
                                            dtFolders.AcceptChanges();
                                        }
                                    }
                                }
                            }
                            catch (Exception ExVMBackup)
                            {
                                Manager.WriteLog("Excp(VMBackup) " + ExVMBackup.Message);
                            }
                        #endregion

                        Manager.WriteLog("Folders count - " + dtFolders.Rows.Count.ToString());
                        // Field<string> maps DBNull to null, so a row with no plug-in gets a null
                        // PlugInType.
                        lstFolders = (from r in dtFolders.AsEnumerable()
                                      select new Folders
                                      {
                                          FolderName = r.Field<string>("FolderName"),
                                          PlugInType = r.Field<string>("IsPlugIn")
                                      }).ToList();
                    }
                }

                // A backslash separator makes node FullPath values match catalog paths such as
                // C:\Data, which Update_TreeNode compares against.
                tvwSelection.PathSeparator = @"\";

                Manager.WriteLog("Start...");

                bWildCardSearch = false;

                if (dtFolders != null)
                {
                    if (dtFolders.Rows.Count > 0)
                    {

                        // The tree is built from lstFolders only when dtFolders holds at least one
                        // row.
                        Try_New(tvwSelection, lstFolders, strMask, false);

                        tvwSelection.Enabled = true;
                    }
                }

                if (strMask != null && strMask != string.Empty && strMask != "*.*")
                {
                    // Any mask other than empty or *.* checks the top node. If the tree is empty,
                    // TopNode is null and the resulting exception is logged by the catch below.
                    tvwSelection.TopNode.Checked = true;
                }
                Manager.WriteLog("End...");
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(Bind_Treeview) - " + ex.Message);
            }

            // lblStatus is cleared whether the load succeeded or failed.
            lblStatus.Text = "";
        }
        
        #endregion
    }
}
