/*
 * Builds the restore control's folder tree and file grid from a backup catalog database, which may
 * be Access through OleDb or SQL Server, and writes the Restore flag that marks catalog rows for
 * restore. Bind_Treeview first prepares the catalog's FileIndex column, then loads distinct folder
 * names into the shared dtFolders and lstFolders fields and passes them to Try_New to fill
 * tvwSelection. BindGrid_Old builds a date- and path-filtered file query and runs it on the
 * th_BindTreeView worker thread, which fills the shared dtFiles field; after Join it pages that
 * table into sgFiles. MarkFilesForRestore (by folder prefix) and MarkFilesForRetore (by ID or
 * path) write -1 for marked and 0 for cleared, and GetLongPaths256 reloads dsLPaths256. Most
 * failures are written to Manager.WriteLog and not rethrown.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using System.Collections.Generic;

namespace Restore.UIControls
{
    public partial class RestoreUIControl : UserControl
    {
        #region Functions

        /// <summary>
        /// Used to mark the files for restore
        /// </summary>
        /// <param name="sPath">Used to set path</param>
        /// <param name="sStatus">Used to set status</param>
        private void MarkFilesForRestore(string sPath, bool sStatus)
        {
            string lQry = "";
            try
            {
                Manager.WriteLog("Calling MarkFilesForRestore()..");

                // The tree shows catalog paths under a "Data Files\" root, so that text is removed
                // before the path is matched against ORIGNAME. Replace removes every occurrence,
                // not only the leading one; "Data Files\C:\Docs" becomes "C:\Docs".
                if (sPath.StartsWith(@"Data Files\"))
                {
                    sPath = sPath.Replace(@"Data Files\", "");
                }
                else if (sPath == strTopNode)
                {
                    sPath = "";
                }
                // The trailing backslash confines the prefix match to one folder and its
                // subfolders: "C:\Doc\" does not match "C:\Documents\x.txt", but "C:\Doc" would.
                if (!string.IsNullOrEmpty(sPath) && !sPath.EndsWith(@"\"))
                {
                    sPath = sPath + @"\";
                }

                if (!string.IsNullOrEmpty(sPath))
                {
                    // Single quotes are doubled so a name such as O'Brien stays inside the SQL
                    // literal, and % makes this a prefix match. From here on sPath holds the whole
                    // WHERE clause, and the log message below prints that clause rather than the
                    // folder.
                    sPath = " WHERE [ORIGNAME] LIKE '" + sPath.Replace("'", "''") + "%'";
                }

                // A true status writes -1 and a false status writes 0 into [RESTORE].
                if (sStatus)
                {
                    if (!chkLatest.Checked)
                    {
                        lQry = "UPDATE [CATALOG] SET [RESTORE] = -1 WHERE [ID] IN  (SELECT CATID AS [ID] FROM VW_FULL_CATALOG " + sPath + ")";
                    }
                    else
                    {
                        lQry = "UPDATE [CATALOG] SET [RESTORE] = -1 WHERE [ID] IN  (SELECT CATID AS [ID] FROM VW_FULL_CATALOG " + sPath + ")";
                    }
                }
                else
                {
                    if (!chkLatest.Checked)
                    {
                        lQry = "UPDATE [CATALOG] SET [RESTORE] = 0 WHERE [ID] IN  (SELECT CATID AS [ID] FROM VW_FULL_CATALOG " + sPath + ")";
                    }
                    else
                    {
                        lQry = "UPDATE [CATALOG] SET [RESTORE] = 0 WHERE [ID] IN  (SELECT CATID AS [ID] FROM VW_FULL_CATALOG " + sPath + ")";
                    }
                }

                // While a restore is being resumed, the flags already recorded are left as they
                // are and no update is sent.
                if (!Manager.ResumeRestore)
                {
                    // The log entry is written only when set_Data returns a positive count.
                    if (set_Data(lQry) > 0)
                    {
                        if (!string.IsNullOrEmpty(sPath))
                        {
                            Manager.WriteLog("Files marked - " + sPath);
                        }
                        else
                        {
                            Manager.WriteLog("All Files marked");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so the caller gets no signal that marking
                // failed.
                Manager.WriteLog("Error(MarkFilesForRestore) - " + ex.Message);
            }
        }

        /// <summary>
        /// Responds to a tree node's check change: it cascades the state to the node's children and
        /// parents, reports how many files are selected, and stops the grid-loading thread if it is
        /// still running.
        /// </summary>
        private void tvwSelectionAfterCheck_Old(object sender, TreeViewEventArgs e)
        {
            Cursor lcsCurInitCursor = Cursor;
            Cursor = Cursors.WaitCursor;
            int iImageIndex = e.Node.ImageIndex;
            string sMarkStatus = string.Empty;
            string lPath = e.Node.Text;

            // bIsAutoCheckNode is false only when the top node itself was checked or unchecked.
            if (e.Node.Text == strTopNode)
            {
                bIsAutoCheckNode = false;
            }
            else
            {
                bIsAutoCheckNode = true;
            }

            // If loading, no need it to process
            if (!bLoading)
            {
                // Setting Checked on other nodes inside CheckChildren and CheckParent raises
                // further AfterCheck events on the tree. While this flag is true, those nested
                // calls skip the cascade and only refresh the status text.
                bLoading = true;

                // Collapse the parent mode before processing
                e.Node.Collapse();

                // Mark all child items of current node
                if (e.Node.Checked)
                {
                    CheckChildren(e.Node);
                    CheckParent(e.Node);
                }
                else
                {
                    CheckChildren(e.Node);
                    CheckParent(e.Node);
                }

                e.Node.Collapse();
                bLoading = false;
            }

            this.Cursor = lcsCurInitCursor;
            // When bLoadCustom is set, the message parts come from the language file, with English
            // defaults used if a key is missing.
            if (bLoadCustom)
            {
                sMsg1 = GetIniFileString(langfile, "restore", "Msg6", "File Selection Complete (");
                sMsg2 = " " + GetIniFileString(langfile, "restore", "Msg7", " Files)");
            }
            else
            {
                sMsg1 = "File Selection Complete (";
                sMsg2 = " Files)";
            }

            // The count from cRestoreList is preferred when it is nonzero. With 12 files the
            // status reads "File Selection Complete (12 Files)"; otherwise lngFilesSelected
            // supplies the number.
            if (cRestoreList != null && cRestoreList.FileCount != 0)
            {
                AddStatus(sMsg1 + cRestoreList.FileCount.ToString() + sMsg2);
                SearchFinishedDelegate();
            }
            else
            {
                AddStatus(sMsg1 + lngFilesSelected + sMsg2);
            }

            // th_BindTreeView is the worker that BindGrid_Old starts. If it is still alive, it is
            // aborted so that no further rows are loaded after the selection changes.
            if (th_BindTreeView.IsAlive)
            {
                th_BindTreeView.Abort();
            }
            lblStatusMessage.Visible = false;
        }

        /// <summary>
        /// Restore UIControl BindTreeview  function
        /// </summary>
        /// <param name="lngSetID">Used to set SetID</param>
        /// <param name="bLatestOnly">Used to set type of views</param>
        /// <param name="sMask">Used to set path</param>
        /// <param name="dtFrom">Used to set FROM date</param>
        /// <param name="dtTo">Used to set TO date</param>
        /// <param name="bAllSets">Used to set all set</param>
        /// <param name="bAllDate">Used to set all date</param>
        /// <param name="sDateSearch">Used to set search option</param>
        /// <param name="sBackupLocation">Used to set backup location</param>
        /// <param name="strMask">Used to set mask</param>
        public void Bind_Treeview(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation, string strMask)
        {
            // Applies the Explorer visual style to the tree each time it is bound.
            SetTreeViewTheme(tvwSelection.Handle);
            string sQuery = string.Empty;

            Manager.WriteLog("Calling => Bind_Treeview()...");

            try
            {
                // Here the user resume the restore operation in that case no need to update the file index table.
                if (strMask.Contains("-1"))
                {
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        // Mid and SubString are 1-based and keep the first FileIndex characters of
                        // Filename. The queries treat FileIndex as the length of the folder part:
                        // for "C:\Docs\a.txt" with FileIndex 7, the result is "C:\Docs". Any other
                        // DBType leaves sQuery empty.
                        sQuery = "SELECT DISTINCT(Mid([Filename], 1, [FileIndex])) as FolderName FROM [Catalog] WHERE [Restore]= -1 or [Restore]= 1";
                    }
                    else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                    {
                        sQuery = "SELECT DISTINCT(SubString([Filename], 1, [FileIndex])) as FolderName FROM [Catalog] WHERE [Restore]= -1 or [Restore]= 1";
                    }

                    Manager.WriteLog("Calling Resume Restore Query(Resume) => Bind_Treeview()..." + sQuery);
                }
                else
                {
                    // Add File Index Column in Catalog Table
                    Manager.WriteLog("Updating catalog file index...", 0);
                    lblStatus.Text = "Adding  File Index,Please Wait...";
                    // The order matters: the column must exist before it is reset, filled for each
                    // database type, and then finalized by update_FileIndex.
                    this.add_FileIndex_Column();

                    lblStatus.Text = "File Index reset...";
                    this.FileIndex_Reset();
                    //Update Catalog table and add File Index
                    lblStatus.Text = "Updating File Index, Please Wait...";
                    switch (Manager.DBType)
                    {
                        case Manager.eDataBaseType.MDB:
                            // Update_FileIndex_MDB is called again for as long as it leaves
                            // lngFileIndexCatID nonzero. DoEvents keeps the UI responsive between
                            // calls; the counter is cleared first so the loop has a defined start.
                            lngFileIndexCatID = 0;
                            this.Update_FileIndex_MDB();

                            while (lngFileIndexCatID != 0)
                            {
                                Application.DoEvents();
                                if (lngFileIndexCatID == 0)
                                {
                                    break;
                                }

                                this.Update_FileIndex_MDB();
                            }

                            break;

                        case Manager.eDataBaseType.MSSQL:
                            // On SQL Server, a single call computes the index for the whole
                            // catalog.
                            this.Update_FileIndex_BackEnd();
                            break;
                    }

                    this.update_FileIndex();

                    Manager.WriteLog("Catalog file index updated.", 0);

                    lblStatus.Text = "Loading folder(s) please wait...";
                    this.Refresh();
                    DateTime qStart = DateTime.Now;

                    sOrderByClause = " ORDER BY FolderName";
                    sWhereClause = "";
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        // Access derives the folder from the FileIndex prepared above and uses it
                        // as the prefix length.
                        sQuery = "SELECT DISTINCT(Mid([OrigName], 1, [FileIndex])) as FolderName  FROM VW_FULL_CATALOG ";
                    }
                    else
                    {
                        // On SQL Server the folder is computed directly: CHARINDEX over the
                        // reversed name finds the last backslash counted from the end. For
                        // "C:\Docs\a.txt", the length is 13, the backslash is 6th in the reversed
                        // string, and LEFT(13-6=7) gives "C:\Docs". The C# string '\\' is a single
                        // backslash in SQL.
                        sQuery = "SELECT DISTINCT(LEFT([OrigName], LEN([OrigName]) - CHARINDEX('\\',REVERSE([OrigName])))) AS FolderName  "
                               + "FROM VW_FULL_CATALOG ";
                    }
                    Manager.WriteLog("sQuery - " + sQuery);
                }
                // The result is stored in the shared dtFolders field. Failures in
                // get_LongPathFolders are ignored so that the tree can still be built.
                dtFolders = this.get_Data(sQuery);
                try
                {
                    this.get_LongPathFolders(lngSetID); 
                }
                catch { }

                if (dtFolders != null && dtFolders.Rows.Count > 0)
                {
                    Manager.WriteLog("Folders count - " + dtFolders.Rows.Count.ToString());
                    // lstFolders is replaced only when rows came back; otherwise it keeps the
                    // previous list and the tree is not rebuilt.
                    lstFolders = dtFolders.AsEnumerable().Select(r => r.Field<string>("FolderName")).ToList();
                }
                // With a backslash separator, TreeNode.FullPath values are joined the same way
                // catalog paths are, which MarkFilesForRestore relies on when it strips the root
                // text.
                tvwSelection.PathSeparator = @"\";
                Manager.WriteLog("Start...");
                if (dtFolders != null && dtFolders.Rows.Count > 0)
                {
                    // The tree is filled and enabled only when at least one folder was found.
                    Try_New(tvwSelection, lstFolders, strMask);
                    tvwSelection.Enabled = true;
                }
                Manager.WriteLog("End...");
            }
            catch (System.Exception ex)
            {
                // Any failure is shown to the user; the status label is cleared afterwards either
                // way.
                MessageBox.Show(ex.Message);
            }
            lblStatus.Text = "";
            this.Refresh();
        }

        /// <summary>
        /// To SetTreeViewTheme
        /// </summary>
        /// <param name="treeHandle">Specifies value in IntPtr</param>
        public static void SetTreeViewTheme(IntPtr treeHandle)
        {
            // SetWindowTheme with the "explorer" class gives the tree the Explorer look; the null
            // sub-ID list applies no further restriction.
            SetWindowTheme(treeHandle, "explorer", null);
        }

        /// <summary>
        /// PopulateTreeView - To Poppulate Tree View
        /// </summary>
        /// <param name="treeView"> Used to set treeview</param>
        /// <param name="paths">IEnumerable of paths</param>
        /// <param name="pathSeparator"> Used to set path separator</param>
        /// <param name="iNLevel">Used to Set Level</param>
        private void PopulateTreeView(TreeView treeView, IEnumerable<string> paths, char pathSeparator, int iNLevel)
        {
            // lastNode is the parent for the next path segment. It is reset after each path so
            // that every path starts searching from the roots.
            TreeNode lastNode = null;
            try
            {
                string subPathAgg;
                TreeNode[] matches;
                foreach (string path in paths)
                {
                    subPathAgg = string.Empty;
                    // Each segment is added to a cumulative key that ends with the separator.
                    // "C:\Docs" yields the key "C:\" with text "C:", then the key "C:\Docs\" with
                    // text "Docs". A path that ends with the separator also gets a final node with
                    // empty text.
                    foreach (string subPath in path.Split(pathSeparator))
                    {
                        subPathAgg += subPath + pathSeparator;
                        // Find searches the whole tree by key, so folders that share a prefix
                        // reuse one existing node instead of creating duplicates. Every segment
                        // scans all nodes.
                        matches = treeView.Nodes.Find(subPathAgg, true);
                        if (matches.Length == 0)
                        {
                            if (lastNode == null)
                            {
                                // A segment with no parent yet becomes a root node.
                                lastNode = treeView.Nodes.Add(subPathAgg, subPath);
                            }
                            else
                            {
                                lastNode = lastNode.Nodes.Add(subPathAgg, subPath);
                            }
                        }
                        else
                        {
                            lastNode = matches[0];
                        }
                    }
                    // Clearing the parent makes the next path start at the top level.
                    lastNode = null;
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog(ex.Message);
            }
        }

        /// <summary>
        /// load_Nodes - To Load Nodes
        /// </summary>
        /// <param name="treeView">Used to set treeview</param>
        /// <param name="subPath">Used to set subpath</param>
        /// <param name="subPathAgg">Used to set subpathAgg</param>
        /// <param name="lastNode">Used to set lastnode</param>
        private static void load_Nodes(TreeView treeView, string subPath, string subPathAgg, TreeNode lastNode)
        {
            // Performs one lookup-or-add step of the same keyed scheme. The node it finds or adds
            // is assigned only to the local lastNode parameter, so the caller's variable does not
            // change.
            try
            {
                TreeNode[] matches = treeView.Nodes.Find(subPathAgg, true);
                if (matches.Length == 0)
                {
                    if (lastNode == null)
                    {
                        lastNode = treeView.Nodes.Add(subPathAgg, subPath);
                    }
                    else
                    {
                        lastNode = lastNode.Nodes.Add(subPathAgg, subPath);
                    }
                }
                else
                {
                    lastNode = matches[0];
                }
            }
            catch (System.Exception ex)
            {
                Manager.WriteLog(ex.Message);
            }
        }

        /// <summary>
        /// BindGrid - To Bind grid
        /// </summary>
        /// <param name="sPath">Used to set path</param>
        /// <param name="bChecked">Used to set checked status</param>
        /// <param name="strMask">Used to set mask</param>
        private void BindGrid_Old(string sPath, bool bChecked, string strMask)
        {
            string lQry = string.Empty;
            string lQryFill = string.Empty;

            Manager.WriteLog("Calling => BindGrid()...");
            try
            {
                // Resume mode is read here from the strResumeMask field, not from the strMask
                // parameter.
                if (strResumeMask.Contains("-1"))
                {
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        // Mid starts two characters after FileIndex, which skips the folder and
                        // its backslash: for "C:\Docs\a.txt" with FileIndex 7, it starts at
                        // position 9 and gives "a.txt".
                        lQry = "Select [Restore] as [Select],[CatID],[DateStamp],Mid([Filename], FileIndex + 2) AS FILES from [vw_Full_Catalog]" +
                            "where [Restore]=-1 or [Restore]=1 ";
                    }
                    else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                    {
                        // RIGHT keeps the characters after the last backslash. For
                        // "C:\Docs\a.txt", the reversed position is 6, so RIGHT takes 5
                        // characters, giving "a.txt".
                        lQry = "Select [Restore] as [Select],[CatID],[DateStamp],RIGHT([Filename],CHARINDEX('\\', REVERSE([Filename])) - 1) as [Files] from [vw_Full_Catalog]" +
                            " where [Restore]=-1 or [Restore]=1 ";
                    }
                }
                else
                {
                    // Dates are formatted with cEnglishCulture so that the SQL text does not
                    // depend on the user's UI culture.
                    string sDT1 = dtFrom.ToString(cEnglishCulture);
                    string sDT2 = dtTo.ToString(cEnglishCulture);
                    string sFolderSearch = cmbDate.Text;

                    lblStatus.Text = "Loading file(s) please wait...";
                    // This runs before the query is built, and the query reads from
                    // vw_Full_Catalog_Latest.
                    this.AddView_FullCatalogLatest(sPath);
                    this.Refresh();

                    DateTime qStart = DateTime.Now;

                    // The previous results and the grid's bound rows are cleared before the worker
                    // replaces dtFiles.
                    dtFiles.Clear();
                    if (sgFiles.Rows.Count > 0)
                    {
                        sgFiles.DataSource = null;
                        sgFiles.Rows.Clear();
                        sgFiles.Clear_BindingList();
                        sgFiles.Refresh();
                        Application.DoEvents();
                    }

                    // The column order Select, CatID, DATESTAMP, FILES is what the grid setup
                    // below relies on when it addresses columns 0 to 3. The two views are joined
                    // by the CatID condition in the WHERE clause.
                    lQry = "SELECT vw_Full_Catalog.[Restore] as [Select], vw_Full_Catalog_Latest.CatID, vw_Full_Catalog_Latest.DATESTAMP, vw_Full_Catalog_Latest.FILES " +
                        " FROM vw_Full_Catalog_Latest, vw_Full_Catalog ";

                    sOrderByClause = " ORDER BY [Files] ";

                    // Access date literals need # delimiters, and SQL Server takes quoted strings.
                    // Only sDT1 and sDT2 are wrapped here; some cases below format the dates
                    // inline.
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        sDT1 = "#" + sDT1 + "#";
                        sDT2 = "#" + sDT2 + "#";
                    }
                    else
                    {
                        sDT1 = "'" + sDT1 + "'";
                        sDT2 = "'" + sDT2 + "'";
                    }

                    if (sPath != null)
                    {
                        // Quotes in the path are doubled so the LIKE literal stays intact.
                        // "C:\Docs" becomes Filename Like 'C:\Docs\%', which matches that folder
                        // and its subfolders.
                        sPath = sPath.Replace("'", "''");
                    }

                    // With no multi-drive list, the filter is a single path prefix; otherwise each
                    // listed drive is matched.
                    if (string.IsNullOrEmpty(sMultiDrives))
                    {
                        switch (sFolderSearch)
                        {
                            case "On Date":
                                // "On Date" overwrites the shared dtTo field with dtFrom plus one
                                // day, and that value remains afterwards. Both ends are inclusive,
                                // so a midnight dtFrom covers up to and including the next
                                // midnight.
                                dtTo = dtFrom.AddDays(1);
                                if (Manager.DBType == Manager.eDataBaseType.MDB)
                                {
                                    lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND Filename Like '" + sPath
                                               + @"\%' AND vw_Full_Catalog.DateStamp >= #" + dtFrom.ToString(cEnglishCulture) + "#" +
                                                " AND vw_Full_Catalog.DateStamp <= #" + dtTo.ToString(cEnglishCulture) + "# ";

                                    break;
                                }
                                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                                {
                                    lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND Filename Like '" + sPath +
                                                @"\%'AND vw_Full_Catalog.DateStamp >= '" + dtFrom.ToString(cEnglishCulture) + "'" +
                                                "  AND vw_Full_Catalog.DateStamp <= '" + dtTo.ToString(cEnglishCulture) + "' ";

                                    break;
                                }
                                break;
                            case "Before Date":
                                // On SQL Server the date is quoted; Access wraps it in #.
                                if (Manager.DBType != Manager.eDataBaseType.MDB)
                                {
                                    lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND Filename Like '" + sPath
                                              + @"\%' AND vw_Full_Catalog.[DateStamp] <= '" + dtFrom.ToString(cEnglishCulture) + "'";

                                    break;
                                }

                                lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND Filename Like '" + sPath
                                              + @"\%' AND vw_Full_Catalog.[DateStamp] <= #" + dtFrom.ToString(cEnglishCulture) + "# ";
                                break;
                            // "After Date" is inclusive and uses the sDT1 value that was already
                            // delimited for the database type.
                            case "After Date":
                                lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND Filename Like '" + sPath
                                              + @"\%' AND vw_Full_Catalog.[DateStamp] >=" + sDT1;
                                break;
                            // "Between Dates" is inclusive at both ends, using the delimited sDT1
                            // and sDT2.
                            case "Between Dates":
                                lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND Filename Like '" + sPath
                                              + @"\%' AND vw_Full_Catalog.[DateStamp] >=" + sDT1 + " AND vw_Full_Catalog.[DateStamp] <= " + sDT2;
                                break;
                            default:
                                // Any other combo text, such as "All", applies only the path
                                // filter.
                                lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND Filename Like '" + sPath
                                              + @"\%'";
                                break;
                        }
                    }
                    else
                    {
                        // Drives are separated by '*'. Each becomes a LIKE clause, and the clauses
                        // are joined with OR, with no OR after the last. "C:*D:" gives ([FILENAME]
                        // LIKE 'C:\%') OR ([FILENAME] LIKE 'D:\%').
                        string[] sDriveList = sMultiDrives.Split('*');
                        string sMultiDrivesEx = "";
                        if (sDriveList.Length > 0)
                        {
                            for (int ikc = 0; ikc < sDriveList.Length; ikc++)
                            {
                                if (ikc != sDriveList.Length - 1)
                                {
                                    sMultiDrivesEx = sMultiDrivesEx + " ([FILENAME] LIKE '" + sDriveList[ikc].ToString().Replace("'", "''") + @"\%') OR ";
                                }
                                else
                                {
                                    sMultiDrivesEx = sMultiDrivesEx + " ([FILENAME] LIKE '" + sDriveList[ikc].ToString().Replace("'", "''") + @"\%') ";
                                }
                            }
                        }
                        // Each case wraps the OR list in parentheses so that it is combined with
                        // the date condition as one unit.
                        switch (sFolderSearch)
                        {
                            case "On Date":
                                dtTo = dtFrom.AddDays(1);
                                if (Manager.DBType == Manager.eDataBaseType.MDB)
                                {
                                    lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + sMultiDrivesEx +
                                                    ") AND vw_Full_Catalog.DateStamp >= #" + dtFrom.ToString(cEnglishCulture) + "#" +
                                                    " AND vw_Full_Catalog.DateStamp <= #" + dtTo.ToString(cEnglishCulture) + "# ";

                                    break;
                                }
                                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                                {
                                    lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + sMultiDrivesEx +
                                             @") AND vw_Full_Catalog.DateStamp >= '" + dtFrom.ToString(cEnglishCulture) + "' AND vw_Full_Catalog.DateStamp <= '" + dtTo.ToString(cEnglishCulture) + "' ";
                                    break;
                                }

                                break;
                            case "Before Date":

                                if (Manager.DBType != Manager.eDataBaseType.MDB)
                                {
                                    lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + sMultiDrivesEx +
                                                   ") AND vw_Full_Catalog.[DateStamp] <= '" + dtFrom.ToString(cEnglishCulture) + "'";

                                    break;
                                }

                                lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + sMultiDrivesEx +
                                               ") AND vw_Full_Catalog.[DateStamp] <= #" + dtFrom.ToString(cEnglishCulture) + "# ";
                                break;
                            case "After Date":
                                lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + sMultiDrivesEx + ")" +
                                               " AND  vw_Full_Catalog.[DateStamp] >=" + sDT1;
                                break;
                            case "Between Dates":
                                lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + sMultiDrivesEx + ")" +
                                               " AND  vw_Full_Catalog.[DateStamp] >=" + sDT1 + " AND vw_Full_Catalog.[DateStamp] <= " + sDT2;
                                break;
                            default:
                                lQryFill = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND (" + sMultiDrivesEx + ") ";
                                break;
                        }
                    }
                }

                // In resume mode lQryFill stays empty, and sOrderByClause keeps whatever value it
                // last held.
                lQry = lQry + lQryFill + sOrderByClause;

                // The query runs on a worker thread that fills dtFiles. Join blocks the UI thread
                // until that thread finishes, so the checks below see the new table;
                // tvwSelectionAfterCheck_Old checks the same thread field.
                th_BindTreeView = new Thread(new ParameterizedThreadStart(startThread));
                th_BindTreeView.Start(lQry);
                th_BindTreeView.Join();

                if (dtFiles != null && dtFiles.Rows.Count > 0)
                {
                    sgFiles.Enabled = true;
                    Application.DoEvents();
                    Manager.WriteLog("Files count - " + dtFiles.Rows.Count);
                    // The table is shown 1000 rows at a time through bindingNavigator1.
                    sgFiles.PageSize = 1000;
                    sgFiles.SetPagedDataSource(dtFiles, bindingNavigator1);
                    if (!strResumeMask.Contains("-1"))
                    {
                        // Column 0 holds the Select checkbox and column 1 holds CatID, which is
                        // hidden. Column 2 shows the date in 12-hour US format, and column 3 shows
                        // the file name; both are read-only.
                        sgFiles.Columns[0].Width = 40;
                        sgFiles.Columns[1].Visible = false;
                        sgFiles.Columns[2].Width = 130;
                        sgFiles.Columns[2].DefaultCellStyle.Format = "MM/dd/yyyy hh:mm:ss tt";
                        
                        sgFiles.Columns[2].ReadOnly = true;
                        sgFiles.Columns[2].Visible = true;

                        sgFiles.Columns[3].Width = 228;
                        sgFiles.Columns[3].ReadOnly = true;
                        sgFiles.Columns[3].Visible = true;
                    }
                    else
                    {

                        sgFiles.Columns[0].Width = 40;
                        sgFiles.Columns[1].Visible = false;
                        sgFiles.Columns[2].Width = 130;
                        sgFiles.Columns[2].DefaultCellStyle.Format = "MM/dd/yyyy hh:mm:ss tt";
                        sgFiles.Columns[2].ReadOnly = true;
                        sgFiles.Columns[2].Visible = true;

                        sgFiles.Columns[3].Width = 228;
                        sgFiles.Columns[3].ReadOnly = true;
                        sgFiles.Columns[3].Visible = true;
                    }

                    sgFiles.Enabled = true;
                    sgFiles.ScrollBars = ScrollBars.Vertical;

                    // The file search box appears only after files have been loaded.
                    lblSearchFile.Visible = true;
                    txtSearchFile.Visible = true;
                }

                sgFiles.Refresh();
            }
            catch (System.Exception ex)
            {
                Manager.WriteLog(ex.Message);
            }

            lblStatus.Text = "";
            this.Refresh();
            Application.DoEvents();
        }

        /// <summary>
        /// startThread - To load the files on a thread
        /// </summary>
        private void startThread(object Query)
        {
            // This runs on the worker thread. The table it assigns to the shared dtFiles field is
            // read by BindGrid_Old after Join.
            dtFiles = this.get_Data((string)Query);
        }

        /// <summary>
        /// Reads through a SqlConnection whatever DBType is set and appends the first four columns
        /// of each row straight into sgFiles. The local reader hides the dtFiles field inside this
        /// method.
        /// </summary>
        private void BindData_Reader(string sQuery)
        {
            SqlDataReader dtFiles;

            using (SqlConnection con = new SqlConnection(_ConnString))
            {
                SqlCommand cmd = new SqlCommand(sQuery, con);
                con.Open();
                dtFiles = cmd.ExecuteReader();

                if (dtFiles != null)
                {
                    while (dtFiles.Read())
                    {
                        sgFiles.Rows.Add(dtFiles[0], dtFiles[1], dtFiles[2], dtFiles[3]);
                    }
                }

                con.Close();
                cmd = null;
            }
        }

        /// <summary>
        /// CleanUp - To CleanUp
        /// </summary>
        private void CleanUp()
        {
            // Puts the filter combos back to "All", zeroes the selection labels and empties the
            // tree; any exception is ignored.
            try
            {
                cmbBackupset.Text = string.Empty;
                cmbDate.Text = string.Empty;
                cmbBackupset.Text = "All";
                cmbDate.Text = "All";
                cmbBackupLocation.Text = "All";
                lblBytesSelected.Text = "0 Byte(s)";
                lblFilesSelected.Text = "0 File(s)";

                tvwSelection.Nodes.Clear();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// AddCheckboxHeader - To Add check box Header
        /// </summary>
        private void AddCheckboxHeader()
        {
            try
            {
                // Existing columns and child controls are removed so that repeated calls do not
                // stack checkbox columns or header checkboxes.
                sgFiles.Columns.Clear();
                sgFiles.Controls.Clear();

                // Update the column style, to allow selection
                DataGridViewCheckBoxColumn lchkCol = new DataGridViewCheckBoxColumn();
                lchkCol.Width = 30;
                lchkCol.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
                sgFiles.Columns.Insert(0, lchkCol);

                // Get the location of the first column
                Rectangle rect = sgFiles.GetCellDisplayRectangle(0, -1, true);
                // Set the design of the Select header
                // Move checkbox right by 1/4 width of cell
                rect.X = rect.Location.X + (rect.Width / 4);
                CheckBox chkBox = new CheckBox();
                // The name "chkboxSelect" allows the header box to be found among
                // sgFiles.Controls. It starts hidden, and its changes go to
                // chkboxSelect_CheckedChanged.
                chkBox.Name = "chkboxSelect";
                chkBox.Size = new Size(18, 18);
                chkBox.Location = rect.Location;
                chkBox.CheckedChanged += new EventHandler(chkboxSelect_CheckedChanged);
                chkBox.Visible = false;
                sgFiles.Controls.Add(chkBox);
            }
            catch (Exception)
            {
            }
        }
        /// <summary>
        /// MarkFilesForRetore - To Mark files For Restore
        /// </summary>
        /// <param name="lngID"> Used to set catalog id</param>
        /// <param name="sStatus"> Used to set status</param>
        /// <param name="sPath"> Used to set path</param>
        private void MarkFilesForRetore(long lngID, string sStatus, string sPath)
        {
            try
            {
                // With neither an ID nor a path there is nothing to update. A null sPath combined
                // with a nonzero ID reaches StartsWith and throws, and the outer catch logs it.
                if (lngID == 0 && string.IsNullOrEmpty(sPath))
                {
                    return;
                }

                Manager.WriteLog("MarkFilesForRetore()- " + sStatus);

                if (sPath.StartsWith(@"Data Files\"))
                {
                    sPath = sPath.Replace(@"Data Files\", "");
                }
                // Only "true", in any case, gives -1; every other text, including "False", gives
                // 0.
                if (sStatus.ToUpper() == "TRUE")
                {
                    sStatus = "-1";
                }
                else
                {
                    sStatus = "0";
                }

                string sUpdateQry = "";
                // A positive ID takes precedence over the path. A negative ID falls through to the
                // path branch.
                if (lngID > 0)
                {
                    sUpdateQry = "UPDATE [CATALOG] SET [Restore] = " + sStatus + " WHERE [ID] = " + lngID;
                }
                else if (!string.IsNullOrEmpty(sPath))
                {
                    // The path branch applies the requested status to every file under the path.
                    sUpdateQry = "UPDATE [CATALOG] SET [Restore] = " + sStatus + " WHERE [Filename] LIKE '" + sPath.Replace("'", "''") + "%'";
                }

                Manager.WriteLog("sQuery - " + sUpdateQry);

                OleDbCommand iCmd;
                // On Access, the shared oleDB connection is opened if needed, but the update
                // itself runs on a new OleDbConnection built from _ConnString. On failure, the
                // shared connection is closed.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    iCmd = new OleDbCommand();
                    try
                    {
                        if (oleDB == null)
                        {
                            InitiateConnection();
                        }

                        if (oleDB.State != ConnectionState.Open)
                        {
                            InitiateConnection();
                        }

                        OleDbConnection iCon = new OleDbConnection(_ConnString);
                        OleDbCommand iCmd1 = new OleDbCommand(sUpdateQry, iCon);
                        iCon.Open();
                        iCmd1.ExecuteNonQuery();

                        iCmd1.Dispose();
                        iCon.Close();
                    }
                    catch (Exception ex)
                    {
                        oleDB.Close();
                        Manager.WriteLog("Error in MarkFilesForRetore() - " + ex.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    // <--SQL SERVER
                    try
                    {
                        // On SQL Server, each call opens its own connection, and failures are only
                        // logged.
                        SqlConnection sCon = new SqlConnection(_ConnString);
                        SqlCommand sCmd = new SqlCommand(sUpdateQry, sCon);
                        sCon.Open();
                        sCmd.ExecuteNonQuery();
                        sCon.Close();
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in MarkFilesForRetore() - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in MarkFilesForRetore() - " + ex.Message);
            }
        }

        /// <summary>
        /// Reterieve 256 byte paths from the LongPaths256 table
        /// </summary>
        /// <param name="lngSetID">Used to set SetID</param>
        /// <param name="lngCatID">Used to set catalog id(s)</param>
        private void GetLongPaths256(string lngSetID, string lngCatID)
        {
            Manager.WriteLog("CALLING GetLongPaths256()...");
            string sQry = "";
            try
            {
                // A new table is assigned before querying, so after any failure callers see an
                // empty dsLPaths256 rather than stale rows.
                dsLPaths256 = new DataTable();

                // A set ID of "0" is treated the same as no set filter.
                if (lngSetID.Trim() == "0")
                    lngSetID = "";

                // lngCatID is a comma-separated ID list placed inside IN (...); "12,15" gives
                // Cat.ID in (12,15). Without a set, only catalog rows with LPathID greater than 0
                // are joined.
                if (lngSetID == "")
                {
                    if (lngCatID == "")
                        sQry = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat" +
                               " INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID" +
                               " Where Cat.LPathID > 0";
                    else
                        sQry = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat" +
                               " INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID" +
                               " Where Cat.LPathID > 0" +
                               " And Cat.ID in (" + lngCatID + ")";
                }
                else
                {
                    if (lngCatID == "")
                        sQry = "Select LPathID, SourceFolder, SourceFile, DestFolder, DestFile, '' as [File], '' as StoreName, '' as SubFolder, 0 as ID from LongPaths256 LP" +
                               " Where SetNameID = " + lngSetID;
                    else
                        sQry = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat" +
                               " INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID" +
                               " Where Cat.LPathID > 0" +
                               " And Cat.SetNameID = " + lngSetID +
                               " And Cat.ID in (" + lngCatID + ")";
                }

                Manager.WriteLog("QUERY - " + sQry);
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {

                    // <-- Access DB
                    try
                    {
                        using (OleDbConnection aCon = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand aCmd = new OleDbCommand(sQry, aCon);
                            aCon.Open();

                            OleDbDataAdapter oDA = new OleDbDataAdapter();
                            oDA.SelectCommand = aCmd;
                            // Fill adds the result rows to dsLPaths256; the SQL Server branch
                            // below fills the same table the same way.
                            oDA.Fill(dsLPaths256);
                            aCon.Close();
                            oDA = null;
                            aCmd = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in GetLongPaths256() - " + ex.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    // <-- SQL DB
                    try
                    {
                        using (SqlConnection aCon = new SqlConnection(_ConnString))
                        {
                            SqlCommand aCmd = new SqlCommand(sQry, aCon);
                            aCon.Open();

                            SqlDataAdapter oDA = new SqlDataAdapter();
                            oDA.SelectCommand = aCmd;
                            oDA.Fill(dsLPaths256);
                            aCon.Close();
                            oDA = null;
                            aCmd = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in GetLongPaths256() - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in GetLongPaths256() - " + ex.Message);
            }
        }

        #endregion Functions
    }
}
