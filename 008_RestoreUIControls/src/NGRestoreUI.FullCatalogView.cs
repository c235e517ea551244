/*
 * Builds the SQL behind the vw_Full_Catalog view from the restore screen's filter controls, lists
 * catalog entries from that view in a paged file grid, marks catalog rows for restore, counts
 * marked rows and handles tree view click, expand and collapse events. AddView_FullCatalog turns
 * the date, backup set, backup location, Latest and search-text controls into one SELECT and
 * passes it with the view name to CheckViewExists. showFilesInSeletedPath_TopLevel later selects
 * from vw_Full_Catalog, runs that query on the th_BindTreeView thread, joins it, and then rebuilds
 * sgFiles from the dtFiles field. Most SQL is written twice: once for Access (MDB: Mid,
 * #-delimited dates, Last) and once for SQL Server (Substring, quoted dates, Max/Min). Shared
 * fields such as sWhereClause, lngSetID, dtFiles, lstCatIDs_In_Grid and the child-count counters
 * carry state between these methods and the event handlers, and most methods log or swallow their
 * exceptions instead of passing them on.
 */
using System;
using System.IO;
using System.Data;
using System.Linq;
using System.Drawing;
using System.Threading;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Restore.UIControls
{
    public partial class NGRestoreUI : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Builds the view's SELECT in fixed stages: base columns, date filter, backup-set or
        /// plugin filter, backup-location flag, non-empty OrigName, search patterns, Status = 2,
        /// and an optional GROUP BY. Before adding a condition, each stage checks whether the text
        /// already contains "WHERE" to choose between WHERE and AND. Any exception is logged, and
        /// CheckViewExists is then not called.
        /// </summary>
        private void AddView_FullCatalog()
        {
            string strQuery = "";
            string sViewName = "";
            string strWhereClause = String.Empty;
            try
            {
                // This name must match the view that showFilesInSeletedPath_TopLevel selects from.
                sViewName = "vw_Full_Catalog";
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    // With Latest checked, each column is aggregated so the GROUP BY OrigName
                    // added at the end returns one row per original name. Access uses Last() for
                    // every column.
                    if (chkLatest.Checked)
                    {
                        strQuery = " SELECT Last(FC.[ID]) AS CatID, Last(FC.[DATESTAMP]) AS [DATESTAMP], "
                                    + "Last(FC.[Restore]) AS [Restore],  Last(FC.OrigName) AS OrigName, "
                                    + " Last(FileIndex) AS FileIndex, Last(FC.[PLUGIN]) AS IsPlugIn "
                                    + " FROM [FullCatalog] FC ";
                    }
                    else
                    {
                        strQuery = " SELECT FC.[ID] AS CatID, FC.[DATESTAMP] AS [DATESTAMP], "
                                    + "FC.[Restore], FC.OrigName, FileIndex, FC.[PLUGIN] AS IsPlugIn "
                                    + " FROM [FullCatalog] FC ";
                    }
                }
                else
                {
                    // This call runs only on the SQL Server path, before the query text is built.
                    Update_View_FullCatalog_SQL();
                    if (chkLatest.Checked)
                    {
                        // SQL Server has no Last(), so Max and Min are used. Each aggregate is
                        // computed separately within the OrigName group, so CatID and DATESTAMP
                        // are each the largest value in the group. Restore is converted to int
                        // before Max is applied.
                        strQuery = " SELECT Max(FC.[ID]) AS CatID, Max(FC.[DATESTAMP]) AS [DATESTAMP], "
                                    + "MAX(CONVERT(int, FC.[Restore])) AS [Restore],  Min(FC.OrigName) AS OrigName, "
                                    + " Min(FC.FileIndex) AS FileIndex, Min(FC.[PLUGIN]) AS IsPlugIn "
                                    + " FROM [FullCatalog] FC ";
                    }
                    else
                    {
                        strQuery = " SELECT FC.[ID] AS CatID, FC.[DATESTAMP] AS [DATESTAMP], "
                                    + "FC.[Restore], FC.OrigName, FileIndex, FC.[PLUGIN] AS IsPlugIn "
                                    + " FROM [FullCatalog] FC ";
                    }
                }

                //WHERE Clause
                string sFDate = dtpFrom.Value.Date.ToString(cEnglishCulture);
                // From is taken as midnight of the From picker's day. To is pushed to 23:59:59 so
                // a Between range covers the whole last day; for example, To = 5 March gives 5
                // March 23:59:59. Both dates are formatted with cEnglishCulture.
                string sTDate = dtpTo.Value.Date.AddHours(23).AddMinutes(59).AddSeconds(59).ToString(cEnglishCulture);
                string sDateOption = cmbDate.Text;

                // Access date literals are delimited with #, while SQL Server takes the date as a
                // quoted string.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    sFDate = "#" + sFDate + "#";
                    sTDate = "#" + sTDate + "#";
                }
                else
                {
                    sFDate = "'" + sFDate + "'";
                    sTDate = "'" + sTDate + "'";
                }

                // The date filter is chosen by the combo's visible text, so the case labels must
                // match the items in cmbDate exactly.
                switch (sDateOption)
                {
                    // On Date uses a half-open range of one day. From = 5 March gives DateStamp >=
                    // 5 March 00:00:00 and < 6 March 00:00:00. The field dtTo is also set here,
                    // from the field dtFrom and not from the picker.
                    case "On Date":
                        dtTo = dtFrom.AddDays(1);
                        string sNDate = dtpFrom.Value.Date.AddDays(1).ToString(cEnglishCulture);
                        sNDate = Manager.DBType == Manager.eDataBaseType.MDB ? "#" + sNDate + "#" : "'" + sNDate + "'";
                        strWhereClause = " WHERE FC.DateStamp >= " + sFDate + "  AND FC.DateStamp < " + sNDate + " ";
                        break;
                    // The comparison is against midnight of the From day, so rows stamped later on
                    // that same day are not included.
                    case "Before Date":
                        strWhereClause = " WHERE FC.[DateStamp] <= " + sFDate + " ";
                        break;
                    // Because the bound is midnight, every row from the From day onward is
                    // included.
                    case "After Date":
                        strWhereClause = " WHERE FC.[DateStamp] >=" + sFDate + " ";
                        break;
                    case "Between Dates":
                        strWhereClause = " WHERE FC.[DateStamp] >=" + sFDate + " AND FC.[DateStamp] <= " + sTDate;
                        break;
                    // Any other text, such as "All", adds no date condition.
                    default:
                        strWhereClause = "";
                        break;
                }

                //Backup set
                if (cmbBackupset.Text.Trim() == "All")
                    lngSetID = 0;
                else
                {
                    // Any set name other than "All" is resolved to its ID by getBackupSetID.
                    lngSetID = getBackupSetID(cmbBackupset.Text.Trim());
                }

                // For all sets, image, VM and Hyper-V catalog rows are excluded. The explicit NULL
                // test keeps rows with no plugin, because a <> comparison with NULL is not true in
                // SQL.
                if (lngSetID == 0)
                {
                    string sExchPluginQuery = " ((FC.[Plugin] <> 'Full Image Backup' AND FC.[Plugin] <> 'VMBackup' AND " +
                        " FC.[Plugin] <> 'Hyperv') OR ((FC.[Plugin] IS NULL) OR (FC.[Plugin] = ''))) ";

                    // sWhereClause is a class field. It is rebuilt here from the local date
                    // clause, so the date filter comes first in the combined condition.
                    if (!strWhereClause.Contains("WHERE"))
                    {
                        sWhereClause = " WHERE " + sExchPluginQuery;
                    }
                    else
                    {
                        sWhereClause = strWhereClause + " AND " + sExchPluginQuery;
                    }
                }
                else if (lngSetID > 0)
                {
                    // For a specific set, only its SetNameID is filtered on, and the plugin
                    // exclusion above is not applied.
                    if (!strWhereClause.Contains("WHERE"))
                        sWhereClause = " WHERE SetNameID = " + lngSetID;
                    else
                        sWhereClause = strWhereClause + " AND SetNameID = " + lngSetID;
                }

                //Backup location
                Manager.BackupLocation = cmbBackupLocation.Text;
                // BackupLocation is read as a string of flag characters: position 1 is Server, 2
                // is Local and 3 is Cloud, and a row qualifies when that character is '1'. For
                // example, "011" matches Local and Cloud but not Server. "All" or any unmatched
                // text adds no condition.
                if (!string.IsNullOrEmpty(Manager.BackupLocation))
                {
                    // Mid and Substring are both 1-based, so the same positions work on both
                    // database kinds.
                    switch (Manager.BackupLocation)
                    {
                        // Local tests the second flag character.
                        case "Local":
                            if (!sWhereClause.Contains("WHERE"))
                            {
                                sWhereClause = sWhereClause + (Manager.DBType == Manager.eDataBaseType.MDB ?
                                    " WHERE Mid(BackupLocation, 2, 1) = '1' " : " WHERE Substring(BackupLocation, 2, 1) = '1' ");
                            }
                            else
                            {
                                sWhereClause += Manager.DBType == Manager.eDataBaseType.MDB ?
                                    " AND MID(BackupLocation, 2, 1) = '1' " : " AND Substring(BackupLocation, 2, 1) = '1' ";
                            }
                            break;
                        // Cloud tests the third flag character.
                        case "Cloud":
                            if (!sWhereClause.Contains("WHERE"))
                            {
                                sWhereClause = sWhereClause + (Manager.DBType == Manager.eDataBaseType.MDB ?
                                    " WHERE Mid(BackupLocation, 3, 1) = '1' " : " WHERE Substring(BackupLocation, 3, 1) = '1' ");
                            }
                            else
                            {
                                sWhereClause += Manager.DBType == Manager.eDataBaseType.MDB ?
                                    " AND MID(BackupLocation, 3, 1) = '1' " : " AND Substring(BackupLocation, 3, 1) = '1' ";
                            }
                            break;
                        // Server tests the first flag character.
                        case "Server":
                            if (!sWhereClause.Contains("WHERE"))
                            {
                                sWhereClause = sWhereClause + (Manager.DBType == Manager.eDataBaseType.MDB ?
                                    " WHERE Mid(BackupLocation, 1, 1) = '1' " : " WHERE Substring(BackupLocation, 1, 1) = '1' ");
                            }
                            else
                            {
                                sWhereClause += Manager.DBType == Manager.eDataBaseType.MDB ?
                                    " AND MID(BackupLocation, 1, 1) = '1' " : " AND Substring(BackupLocation, 1, 1) = '1' ";
                            }
                            break;
                    }
                }
                //Order by
                sOrderByClause = "";

                // Both fields are emptied here, so they add nothing to the query text.
                sPlugInCheck = "";

                // Rows without an original name are always excluded. Once this step runs, the
                // query text contains a WHERE, so the later stages append with AND.
                if (!sWhereClause.Contains("WHERE"))
                {
                    strQuery = strQuery + sWhereClause + " WHERE (([Origname] <> '') AND ([Origname] IS NOT NULL)) " + sPlugInCheck + sOrderByClause;
                }
                else
                {
                    strQuery = strQuery + sWhereClause + " AND (([Origname] <> '') AND ([Origname] IS NOT NULL)) " + sPlugInCheck + sOrderByClause;
                }

                string strWhereClauseX = "";

                // The search box holds semicolon-separated terms. Each term becomes a LIKE on
                // OrigName, and the LIKE conditions are joined with OR.
                string sSearchStrings = txtSearchString.Text.Trim();
                if (!String.IsNullOrEmpty(sSearchStrings))
                {
                    // Terms are not trimmed before the skip test below. For example, " *" is not
                    // equal to "*", so it passes the test and becomes "%%%", which matches every
                    // name.
                    string[] lstStrings = sSearchStrings.Split(new char[] { ';' });
                    string sWhereGroup = "";
                    string sSearch;
                    for (int i = 0; i < lstStrings.Length; i++)
                    {
                        // sWhereGroup is reset for each term, so no pattern carries over from the
                        // previous term.
                        sSearch = lstStrings[i];
                        sWhereGroup = "";
                        // Single quotes are doubled so the term stays inside its SQL string
                        // literal.
                        sSearch = sSearch.Replace("'", "''");
                        // Empty terms, "*.*" and "*" are dropped because they would not narrow the
                        // result.
                        if (sSearch != "" && sSearch != "*.*" && sSearch != "*")
                        {
                            // In wildcard terms, * becomes the SQL % wildcard.
                            if (sSearch.IndexOf('*') >= 0)
                            {
                                // "report*" becomes "report%". Since it has no dot, the branch
                                // below wraps it to "%report%%", which matches the text anywhere
                                // in the path.
                                sWhereGroup = sSearch.Trim().Replace("*", "%");

                                // OR is inserted only between terms, never before the first one.
                                if (!string.IsNullOrEmpty(strWhereClauseX))
                                    strWhereClauseX = strWhereClauseX + " OR ";

                                // A term without a dot is treated as part of a name and matched
                                // anywhere.
                                if (!sWhereGroup.Contains("."))
                                {
                                    sWhereGroup = "%" + sWhereGroup + "%";
                                    strWhereClauseX = strWhereClauseX + " ([OrigName] Like '" + sWhereGroup + "') ";
                                }
                                else
                                {
                                    // A pattern that starts with a dot, such as ".txt", gets a
                                    // leading %. It then contains %, so it is not wrapped again
                                    // and works as an ends-with match.
                                    if (sWhereGroup.StartsWith("."))
                                    {
                                        sWhereGroup = "%" + sWhereGroup;
                                    }
                                    // A dotted pattern that still has no %, such as "a.txt", is
                                    // wrapped to "%a.txt%".
                                    if (!sWhereGroup.Contains("%"))
                                    {
                                        sWhereGroup = "%" + sWhereGroup + "%";
                                    }
                                    strWhereClauseX = strWhereClauseX + " ([OrigName] Like '" + sWhereGroup + "') ";
                                }
                            }
                            else
                            {
                                // sWhereGroup is still empty on this path, so the trimmed term
                                // itself becomes the pattern.
                                if (string.IsNullOrEmpty(sWhereGroup))
                                    sWhereGroup = sSearch.Trim();

                                if (!string.IsNullOrEmpty(strWhereClauseX))
                                    strWhereClauseX = strWhereClauseX + " OR ";
                                // Plain terms follow the same dot rules as wildcard terms. For
                                // example, "budget" becomes "%budget%" and ".pdf" becomes "%.pdf".
                                if (!sWhereGroup.Contains("."))
                                {
                                    sWhereGroup = "%" + sWhereGroup + "%";
                                    strWhereClauseX = strWhereClauseX + " ([OrigName] Like '" + sWhereGroup + "') ";
                                }
                                else
                                {
                                    if (sWhereGroup.StartsWith("."))
                                    {
                                        sWhereGroup = "%" + sWhereGroup;
                                    }
                                    if (!sWhereGroup.Contains("%"))
                                    {
                                        sWhereGroup = "%" + sWhereGroup + "%";
                                    }
                                    strWhereClauseX = strWhereClauseX + " ([OrigName] Like '" + sWhereGroup + "') ";
                                }
                            }
                        }
                    }
                }
                if (!string.IsNullOrEmpty(strWhereClauseX))
                {
                    // The terms are wrapped in parentheses before they are ANDed to the rest of
                    // the query.
                    strWhereClauseX = " (" + strWhereClauseX + ") ";

                    // The grouped search conditions are joined to the rest of the filter with AND,
                    // so a row must match at least one term as well as every earlier condition.
                    if (!strQuery.Contains("WHERE"))
                    {
                        strQuery = strQuery + " WHERE " + strWhereClauseX;
                    }
                    else
                    {
                        strQuery = strQuery + " AND " + strWhereClauseX;
                    }
                }

                // Only catalog rows with Status 2 are included in the view.
                if (!strQuery.Contains("WHERE"))
                {
                    strQuery = strQuery + " WHERE FC.[Status] = 2 ";
                }
                else
                {
                    strQuery = strQuery + " AND FC.[Status] = 2 ";
                }

                // The same GROUP BY text is used for both database kinds. It pairs with the
                // aggregated column lists chosen at the top of the method.
                if (chkLatest.Checked)
                {
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                        strQuery = strQuery + " GROUP BY FC.[ORIGNAME] ";
                    else
                        strQuery = strQuery + " GROUP BY FC.[ORIGNAME] ";
                }

                // The finished SELECT and the view name are both handed to CheckViewExists.
                CheckViewExists(strQuery, sViewName);
            }
            catch (Exception Ex)
            {
                // On failure, only the message is logged and CheckViewExists is not called.
                Manager.WriteLog("Excp(AddView_FullCatalog) - " + Ex.Message);
            }
        }

        /// <summary>
        /// Turns the selected tree path into a filter on vw_Full_Catalog and runs the query on
        /// th_BindTreeView, blocking until it ends. It then post-processes dtFiles row by row and
        /// binds the result to the paged grid. The query text is returned whether or not a later
        /// step fails.
        /// </summary>
        private string showFilesInSeletedPath_TopLevel(string sPath)
        {
            string sQuery = "";

            try
            {
                Manager.WriteLog("CALLING showFilesInSeletedPath_TopLevel()...");
                // A path under "Data Files\" is matched by prefix and by FileIndex equal to the
                // path's length. For example, "Data Files\C:\Docs" becomes "C:\Docs", which has
                // length 7, giving FileIndex = 7 AND Origname LIKE 'C:\Docs%'.
                if (sPath.Contains("Data Files\\"))
                {
                    sPath = sPath.Replace("Data Files\\", "");
                    // The length is measured before quotes are doubled, so it equals the number of
                    // characters in the real path.
                    sPath = " WHERE [FileIndex] = " + sPath.Length + " " + "AND [Origname] LIKE '" + sPath.Replace("'", "''") + "%' ";
                }
                else if (sPath != "Full Image Backup")
                {
                    // Any other label is taken as a plugin name and matched with LIKE but no
                    // wildcards, so it must equal IsPlugIn.
                    sPath = " WHERE IsPlugIn LIKE '" + sPath.Replace("'", "''") + "' ";
                }

                // Image backups show the full original name in every name column and ignore the
                // path filter.
                if (sPath == "Full Image Backup")
                {
                    sQuery = "Select [Restore] AS [Select], CatID, [Origname] AS [Filename], [Origname] AS FullPath, [DateStamp], "
                    + " IsPlugIn, [Origname] AS FILES "
                    + " FROM [vw_Full_Catalog] "
                    + " WHERE [IsPlugIn] LIKE 'Full Image Backup'";
                }
                else if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    // Mid from FileIndex + 2 skips the parent path and the following backslash.
                    // With FileIndex 7 and "C:\Docs\a.txt", characters 1 to 7 are "C:\Docs" and 8
                    // is "\", so Filename is "a.txt".
                    sQuery = "Select [Restore] AS [Select], CatID, Mid([Origname], FileIndex + 2) AS [Filename], [Origname] AS FullPath, [DateStamp], "
                    + " IsPlugIn, Mid([Origname], FileIndex + 2) AS FILES "
                    + " FROM [vw_Full_Catalog] " + sPath;
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    // The file name is taken from after the last backslash. For "C:\Docs\a.txt",
                    // the reversed string has '\' at position 6, so RIGHT(..., 5) gives "a.txt".
                    sQuery = "Select [Restore] as [Select], [CatID], "
                    + "RIGHT([Origname], CHARINDEX('\\', REVERSE([Origname])) - 1) AS [Filename], "
                    + "[Origname] AS FullPath, [DateStamp], IsPlugIn, "
                    + "RIGHT([Origname], CHARINDEX('\\', REVERSE([Origname])) - 1) AS FILES"
                    + " FROM [vw_Full_Catalog] " + sPath;
                }

                // The query runs on its own thread via startThread, and Join makes this method
                // wait for it. dtFiles is read only after the join returns.
                th_BindTreeView = new Thread(startThread);
                th_BindTreeView.Start(sQuery);
                th_BindTreeView.Join();

                // The grid's columns, data source, rows and binding list are all cleared before
                // rebinding. DoEvents then lets the cleared grid repaint.
                sgFiles.Columns.Clear();
                sgFiles.DataSource = null;
                sgFiles.Rows.Clear();
                sgFiles.Clear_BindingList(); ;
                sgFiles.Refresh();
                Application.DoEvents();

                // If there are no results, file search and the header checkbox are disabled, and
                // the grid stays empty.
                if (dtFiles != null && dtFiles.Rows.Count > 0)
                {
                    // This list is rebuilt from scratch, so it holds exactly the CatIDs of the
                    // rows now shown.
                    lstCatIDs_In_Grid.Clear();
                    foreach (DataRow r in dtFiles.Rows)
                    {
                        try
                        {
                            lstCatIDs_In_Grid.Add(Convert.ToInt32(r["CatID"]));
                            // For plugin rows other than plain "Exchange Server", the extension is
                            // removed from FILES to form Filename and Fullpath. For example,
                            // "db1.rbsql" becomes "db1".
                            if (Convert.ToString(r["IsPlugIn"]) != "" && Convert.ToString(r["IsPlugIn"]) != "Exchange Server")
                            {
                                r["Fullpath"] = r["Filename"];
                                string sFile = r["FILES"].ToString();
                                try
                                {
                                    // If the name has no dot, LastIndexOf returns -1 and Substring
                                    // throws. The empty catch then keeps the name unchanged.
                                    sFile = sFile.Substring(0, sFile.LastIndexOf("."));
                                }
                                catch { }

                                r["Filename"] = sFile;
                                r["Fullpath"] = sFile;
                            }

                            // The plugin-specific overrides below run after the extension step,
                            // and their order matters.
                            if (Convert.ToString(r["IsPlugIn"]) == "SQL Server")
                            {
                                r["Filename"] = r["FILES"].ToString().Replace(".rbsql", "");
                                r["Fullpath"] = r["Filename"].ToString();
                            }
                            else if (Convert.ToString(r["IsPlugIn"]) == "Full Image Backup")
                            {
                                r["Filename"] = r["Fullpath"].ToString();
                            }
                            else if (Convert.ToString(r["IsPlugIn"]) == "Hyperv")
                            {
                                r["Filename"] = r["Fullpath"].ToString();
                            }
                            else if (Convert.ToString(r["IsPlugIn"]) == "System State")
                            {
                                r["Filename"] = r["IsPlugIn"].ToString();
                            }
                            else if (Convert.ToString(r["IsPlugIn"]) == "Exchange Server-Database Level")
                            {
                                // This exact match must stay ahead of the Contains("Exchange
                                // Server") test, which would also match "Exchange Server-Database
                                // Level".
                                r["Filename"] = r["IsPlugIn"].ToString();
                            }
                            else if (Convert.ToString(r["IsPlugIn"]).Contains("Active Directory"))
                            {
                                r["Filename"] = r["IsPlugIn"].ToString();
                            }
                            else if (Convert.ToString(r["IsPlugIn"]).Contains("Exchange Server"))
                            {
                                // Filename is cut at the first '#'. For example, "Inbox#12"
                                // becomes "Inbox".
                                string sFileN = r["FILES"].ToString();
                                if (sFileN.Contains("#"))
                                    sFileN = sFileN.Substring(0, sFileN.IndexOf('#'));
                                r["Filename"] = sFileN;

                                // Fullpath first loses its last segment, then starts at the
                                // "Exchange Server\" folder. For example, "X\Exchange
                                // Server\Box\item" becomes "Exchange Server\Box". If that folder
                                // is absent, IndexOf returns -1, the +1 makes it 0, and the whole
                                // path is kept.
                                sFileN = r["Fullpath"].ToString();
                                sFileN = sFileN.Substring(0, sFileN.LastIndexOf("\\"));
                                sFileN = sFileN.Substring(sFileN.IndexOf("\\Exchange Server\\") + 1);
                                r["Fullpath"] = sFileN;
                            }
                        }
                        catch (Exception ex)
                        {
                            // The rethrown exception reaches the method's outer empty catch. The
                            // grid setup is then skipped, but the query is still returned.
                            throw ex;
                        }
                    }

                    #region Grid config
                    // Columns are set up by position below, so the column order from
                    // Grid_Add_Columns and the SELECT (Select, CatID, Filename, FullPath,
                    // DateStamp, IsPlugIn, FILES) must stay aligned.
                    Grid_Add_Columns();
                    Add_Header_CheckBox();

                    checkboxHeader.Visible = true;
                    sgFiles.Enabled = true;
                    btnRestore.Enabled = true;
                    sgFiles.AutoGenerateColumns = false;
                    bindingNavigator1.Enabled = true;
                    Application.DoEvents();
                    Manager.WriteLog("Files count - " + dtFiles.Rows.Count);

                    // The page size comes from Manager, and SetPagedDataSource ties dtFiles to
                    // bindingNavigator1 for paging.
                    sgFiles.PageSize = Manager.Grid_PageSize;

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

                    sgFiles.Visible = true;
                    lblSearchFile.Enabled = true;
                    txtSearchFile.Enabled = true;
                    btnFileSearch.Enabled = true;
                    btnRestore.Enabled = true;
                    sgFiles.SetPagedDataSource(dtFiles, bindingNavigator1);
                    sgFiles.ClearSelection();
                    #endregion
                }
                else
                {
                    // With nothing listed, the file search controls are disabled so the user
                    // cannot search an empty grid.
                    lblSearchFile.Enabled = false;
                    txtSearchFile.Enabled = false;
                    btnFileSearch.Enabled = false;
                    checkboxHeader.Visible = false;
                }
            }
            catch (Exception) { }

            return sQuery;
        }
        #region WriteLine Filter

        /// <summary>
        /// A plain click clears bUpdating_ChildNodes, the flag that tvwSelection_AfterExpand sets
        /// before it updates child nodes.
        /// </summary>
        private void tvwSelection_Click(object sender, System.EventArgs e)
        {
            try
            {
                bUpdating_ChildNodes = false;
            }
            catch { }
        }

        /// <summary>
        /// Clears the child-update flag and sets the separator, so node FullPath values use
        /// backslashes, as tvwSelection_AfterExpand and tvwSelection_AfterCollapse expect.
        /// </summary>
        private void tvwSelection_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            try
            {
                bUpdating_ChildNodes = false;
                tvwSelection.PathSeparator = @"\";

                // Root and child nodes are handled the same way: each is given its current
                // expanded or collapsed state again.
                if (e.Node.Parent == null)
                {
                    if (e.Node.IsExpanded)
                        e.Node.Expand();
                    else
                        e.Node.Collapse();
                }
                else
                {
                    if (e.Node.IsExpanded)
                        e.Node.Expand();
                    else
                        e.Node.Collapse();
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog(ex.Message);
            }
        }

        /// <summary>
        /// Puts the filters back to "All", zeroes the selection counters and empties the tree.
        /// Exceptions are swallowed.
        /// </summary>
        private void CleanUp()
        {
            Manager.WriteLog("CALLING CleanUp()...");
            try
            {
                // The backup set and date combos are emptied before being set to "All".
                cmbBackupset.Text = string.Empty;
                cmbDate.Text = string.Empty;

                cmbBackupset.Text = "All";
                cmbDate.Text = "All";
                cmbBackupLocation.Text = "All";
                lblBytesSelected.Text = "0 Byte(s)";
                lblFilesSelected.Text = "0 File(s)";
                tvwSelection.Nodes.Clear();

            }
            catch (Exception) { }

        }

        /// <summary>
        /// The first try sets the image; the second checks children. The two are kept separate, so
        /// a failed image update does not stop the child check.
        /// </summary>
        private void tvwSelection_AfterExpand(object sender, TreeViewEventArgs e)
        {
            try
            {
                // Nodes inside the top node whose text has no colon and is not the top node itself
                // get image 2 when expanded. tvwSelection_AfterCollapse sets them back to 1.
                if (!e.Node.Text.Contains(":") && !e.Node.Text.Contains(NGRestoreUI.strTopNode)
                    && e.Node.FullPath.Contains(NGRestoreUI.strTopNode))
                {
                    e.Node.ImageIndex = 2;
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(AE(1)) - " + ex.Message);
            }

            try
            {
                // The counters are zeroed on every expand, so values left from an earlier node
                // never reach the comparison below.
                iSelectedNode_ChildCount = 0;
                iUpdated_ChildCount = 0;

                // Children are considered only for checked nodes, and not while a grid
                // double-click is in progress.
                if (e.Node.Checked && !GridView_DoubleClick)
                {
                    Manager.WriteLog("Node - " + e.Node.Text);
                    Manager.WriteLog("Checked - " + e.Node.Checked);
                    Manager.WriteLog("Level - " + e.Node.Level);
                    tnCurrentNode = e.Node;
                    iSelectedNode_ChildCount = 0;
                    iUpdated_ChildCount = 0;
                    // getCountAtLevel fills iSelectedNode_ChildCount and iUpdated_ChildCount for
                    // this node.
                    getCountAtLevel(e.Node, tnCurrentNode.Level, e.Node.Checked);

                    // CheckChildrenNew runs only when there are children and the two counts
                    // differ. bUpdating_ChildNodes is set beforehand and cleared again by the
                    // click handlers.
                    if (iSelectedNode_ChildCount > 0 && iSelectedNode_ChildCount != iUpdated_ChildCount)
                    {
                        bUpdating_ChildNodes = true;
                        // Unless Manager.RUN_Via_SourceCode is set, the child update runs on the
                        // thMain thread so the expand returns at once.
                        if (!Manager.RUN_Via_SourceCode)
                        {
                            thMain = new Thread(() =>
                            {
                                CheckChildrenNew(e.Node, e.Node.Checked, e.Node.Level);
                            });
                            thMain.Start();
                        }
                        else
                            CheckChildrenNew(e.Node, e.Node.Checked, e.Node.Level);
                    }
                }
                Application.DoEvents();
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(AE(2)) - " + ex.Message);
            }
        }

        /// <summary>
        /// Within the top node's path, a collapsed node gets image 0 if its text has a colon or is
        /// the top node, and 1 otherwise. This pairs with image 2 from tvwSelection_AfterExpand.
        /// </summary>
        private void tvwSelection_AfterCollapse(object sender, TreeViewEventArgs e)
        {
            try
            {
                Manager.WriteLog("Calling tvwSelection_AfterCollapse()...");
                // Nodes outside the top node's path keep their image.
                if (e.Node.FullPath.Contains(NGRestoreUI.strTopNode))
                {
                    e.Node.ImageIndex = (e.Node.Text.Contains(":") || e.Node.Text.Contains(NGRestoreUI.strTopNode) ? 0 : 1);
                }
            }
            catch { }

        }

        /// <summary>
        /// Recreates vwGetMarkedCount, which returns the count and total OrigSize of catalog rows
        /// marked for restore. On SQL Server it is a view; on Access it is a saved query created
        /// with CREATE PROC.
        /// </summary>
        private void check_View_Marked_Count()
        {
            DataTable dt = new DataTable();
            try
            {
                string sQuery = "SELECT 1 FROM SYS.VIEWS WHERE [NAME] = 'vwGetMarkedCount'";
                bool bViewExists = false;

                // On SQL Server, an existing view is dropped first so that CREATE VIEW does not
                // fail on a name already in use.
                if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    dt = get_Data(sQuery);
                    if (dt != null && dt.Rows.Count > 0)
                    {
                        sQuery = "DROP VIEW vwGetMarkedCount";
                        if (set_Data(sQuery) > 0)
                            Manager.WriteLog("View deleted successfully.");
                    }
                }

                if (!bViewExists)
                {
                    if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                        sQuery = "SELECT Count(*) As Files, Sum(OrigSize) As Bytes "
                            + " FROM [Catalog] "
                            + " WHERE [Restore] = 1 ";
                    else
                        sQuery = "SELECT Count(*) As Files, Sum(OrigSize) As Bytes "
                            + " FROM [Catalog] "
                            + " WHERE [Restore] = -1 ";
                    // Marked rows are matched as Restore = 1 on SQL Server and -1 on Access, -1
                    // being Access's value for True.
                    if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                        sQuery = "CREATE VIEW vwGetMarkedCount AS " + sQuery;
                    else
                    {
                        // On Access, the old saved query is removed through DeleteQuery before it
                        // is recreated.
                        DeleteQuery("vwGetMarkedCount");
                        sQuery = "CREATE PROC vwGetMarkedCount AS " + sQuery;
                    }
                    Manager.WriteLog("sQuery - " + sQuery);
                    if (set_Data(sQuery) > 0)
                    {
                        Manager.WriteLog("View created successfully.");
                    }
                }
                else
                {
                    Manager.WriteLog("View already exists.");
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error(getMarked_Count) - " + ex.Message);
            }
        }

        /// <summary>
        /// Sets bExchItemSelected when any catalog row marked for restore has the plugin "Exchange
        /// Server". The flag is cleared first, so a failed query leaves it false.
        /// </summary>
        private void show_ExchangePSTPrompt()
        {
            DataTable dtMailBoxCount = new DataTable();
            string sQuery = "";
            try
            {
                bExchItemSelected = false;
                // The query accepts both 1 and -1 as marked, so the same text works with either
                // database encoding.
                sQuery = "SELECT COUNT(*) AS MailBoxCount FROM [CATALOG] WHERE ([RESTORE] = 1 OR [RESTORE] = -1) AND [PLUGIN] = 'Exchange Server'";
                Manager.WriteLog("sQuery - " + sQuery);
                dtMailBoxCount = get_Data(sQuery);
                if (dtMailBoxCount != null && dtMailBoxCount.Rows.Count > 0)
                {
                    // A DBNull count is read as 0.
                    int MailBox_Count = Convert.ToInt32(dtMailBoxCount.Rows[0]["MailBoxCount"] == DBNull.Value ? 0 : Convert.ToInt32(dtMailBoxCount.Rows[0]["MailBoxCount"]));
                    Manager.WriteLog("MailBoxCount - " + MailBox_Count);

                    if (MailBox_Count > 0)
                    {
                        bExchItemSelected = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(show_ExchangePSTPrompt) - " + ex.Message);
            }
        }

        /// <summary>
        /// Stores in intPluginFiles the number of marked catalog rows that belong to the System
        /// State, Active Directory, Share Point or SQL Server plugins. It is 0 when none match or
        /// the query fails.
        /// </summary>
        private void ShowPrompt_SQL_Plugins()
        {
            DataTable dtPlugins_Count = new DataTable();
            string sQuery = "";
            intPluginFiles = 0;
            string sPlugIns = " (([PLUGIN] = 'System State') OR ([PLUGIN] = 'Active Directory')"
                        + " OR ([PLUGIN] = 'Share Point') OR ([PLUGIN] = 'SQL Server')) ";
            try
            {
                // As in show_ExchangePSTPrompt, both 1 and -1 count as marked.
                sQuery = "SELECT COUNT(*) AS PlugIns_Count FROM [CATALOG] WHERE ([RESTORE] = 1 OR [RESTORE] = -1) AND " + sPlugIns;
                Manager.WriteLog("sQuery - " + sQuery);
                dtPlugins_Count = get_Data(sQuery);
                if (dtPlugins_Count != null && dtPlugins_Count.Rows.Count > 0)
                {
                    int PlugIns_Count = Convert.ToInt32(dtPlugins_Count.Rows[0]["PlugIns_Count"] == DBNull.Value ? 0 : Convert.ToInt32(dtPlugins_Count.Rows[0]["PlugIns_Count"]));
                    Manager.WriteLog("SQL PlugIns_Count - " + PlugIns_Count);

                    if (PlugIns_Count > 0)
                    {
                        intPluginFiles = PlugIns_Count;
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(ShowPrompt_SQL_Plugins) - " + ex.Message);
            }
        }

        private void sgFiles_DoubleClick(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Expands each direct child of node whose text equals key, and calls NodeExists(node, key)
        /// while node has children. The pass repeats once per root node in tvwSelection, and
        /// exceptions are swallowed.
        /// </summary>
        private void ExpandNode(TreeNode node, string key)
        {
            try
            {
                for (int j = 0; j < tvwSelection.Nodes.Count; j++)
                {
                    foreach (TreeNode n in node.Nodes)
                    {
                        if (n.Text == key)
                        {
                            n.Expand();
                        }
                        if (node.Nodes.Count > 0)
                            NodeExists(node, key);

                    }
                }
            }
            catch (Exception) { }
        }
        #endregion
        #region Private Members
        private void sgFiles_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {

        }
        /// <summary>
        /// Created/Added to adjust the content width of 3rd col - "Location".
        /// Expanding the grid view didn't work. Hence, the below method.
        /// </summary>
        private void sgFiles_CellToolTipTextNeeded(object sender, DataGridViewCellToolTipTextNeededEventArgs e)
        {
            try
            {
                Manager.WriteLog("sgFiles_CellToolTipTextNeeded", 4);
                // When column 5 of the row is empty text, the tooltip shows column 3's text. A
                // null cell value throws inside the try, so no tooltip is shown.
                if (sgFiles.Rows[e.RowIndex].Cells[5].Value.ToString() == "")
                {
                    e.ToolTipText = sgFiles.Rows[e.RowIndex].Cells[3].Value.ToString();
                }                
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Sets the Restore flag either for one catalog ID or for every row whose Filename starts
        /// with a path. It writes -1 for marked and 0 for unmarked.
        /// </summary>
        private void MarkFilesForRetore(long lngID, string sStatus, string sPath)
        {
            try
            {
                // With neither an ID nor a path, the method returns before Grid_ProcessA is reset.
                if (lngID == 0 && string.IsNullOrEmpty(sPath))
                    return;
                Manager.WriteLog("MarkFilesForRetore()- " + sStatus);

                // The "Data Files\" tree prefix is removed so the path matches the stored
                // Filename.
                if (sPath.StartsWith("Data Files\\"))
                    sPath = sPath.Replace("Data Files\\", "");

                // Only "true", in any case, marks a row; every other status text unmarks it.
                if (sStatus.ToUpper() == "TRUE")
                    sStatus = "-1";
                else
                    sStatus = "0";

                string sQuery = "";

                // An ID takes priority over a path. The path form can only mark rows, never unmark
                // them, because -1 is fixed in its SQL.
                if (lngID > 0)
                {
                    sQuery = "UPDATE [CATALOG] SET [Restore] = " + sStatus + " WHERE [ID] = " + lngID;
                }
                else if (!string.IsNullOrEmpty(sPath))
                {
                    // The prefix LIKE marks the given path and everything whose name starts with
                    // it, such as all files under a folder.
                    sQuery = "UPDATE [CATALOG] SET [Restore] = -1 WHERE [Filename] LIKE '" + sPath.Replace("'", "''") + "%'";
                }

                Manager.WriteLog("sQuery - " + sQuery);

                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    OleDbCommand oleDBCmd = new OleDbCommand();

                    try
                    {
                        // The shared oleDB connection is only made ready here. The update itself
                        // runs on a new connection opened from _ConnString.
                        if (oleDB == null)
                            InitiateConnection();

                        //If connection is closed

                        if (oleDB.State != ConnectionState.Open)
                            InitiateConnection();

                        OleDbConnection oleCon = new OleDbConnection(_ConnString);
                        oleDBCmd = new OleDbCommand(sQuery, oleCon);
                        // A CommandTimeout of 0 lets the update run without a time limit, which
                        // matters for a broad path LIKE.
                        oleDBCmd.CommandTimeout = 0;
                        oleCon.Open();
                        oleDBCmd.ExecuteNonQuery();
                        oleDBCmd.Dispose();
                        oleCon.Close();
                    }
                    catch (Exception Ex)
                    {
                        // On failure, the shared connection is closed and the error is logged; the
                        // caller does not see it.
                        oleDB.Close();
                        Manager.WriteLog("Error in MarkFilesForRetore() - " + Ex.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        SqlConnection sqlCon = new SqlConnection(_ConnString);
                        SqlCommand sqlCmd = new SqlCommand(sQuery, sqlCon);
                        // The SQL Server path also has no command timeout. Errors are logged and
                        // not rethrown.
                        sqlCmd.CommandTimeout = 0;
                        sqlCon.Open();
                        sqlCmd.ExecuteNonQuery();
                        sqlCon.Close();
                    }
                    catch (Exception Ex)
                    {
                        Manager.WriteLog("Error in MarkFilesForRetore() - " + Ex.Message);
                    }
                }
            }
            catch (Exception Ex)
            {
                Manager.WriteLog("Error in MarkFilesForRetore() - " + Ex.Message);
            }

            // This line is reached after success and after logged errors, but not after the early
            // return above.
            Manager.Grid_ProcessA = false;
        }


        #endregion

        /// <summary>
        /// Sets whether the node counts as auto-checked (false only for the top node) and reports
        /// the selection count in the status line. It also stops th_BindTreeView if that thread is
        /// still running.
        /// </summary>
        private void tvwSelectionAfterCheck_Old(object sender, TreeViewEventArgs e)
        {

            // The wait cursor is restored shortly after this, before the status message is built.
            Cursor cPrevious = this.Cursor;
            this.Cursor = Cursors.WaitCursor;
            
            string sKey;

            int iImageIndex = e.Node.ImageIndex;
            sKey = string.Empty;

            string sNodeText = e.Node.Text;

            if (e.Node.Text == strTopNode)
            {
                bIsAutoCheckNode = false;
            }
            else
            {
                bIsAutoCheckNode = true;
            }

            Cursor = cPrevious;
            // With custom language loading on, the message parts come from langfile's "restore"
            // section, and the English text is used as the default.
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


            // The restore list's file count is preferred when it is non-zero, and
            // SearchFinishedDelegate is then called. Otherwise lngFilesSelected is reported.
            if (cRestoreList != null && cRestoreList.FileCount != 0)
            {
                AddStatus(sMsg1 + cRestoreList.FileCount.ToString() + sMsg2);
                SearchFinishedDelegate();
            }
            else
            {
                AddStatus(sMsg1 + lngFilesSelected + sMsg2);
            }
            // Thread.Abort ends the bind thread if it is still running.
            if (th_BindTreeView.IsAlive)
                th_BindTreeView.Abort();
        }
        /// <summary>
        /// Gives the tree control the Windows Explorer visual style by passing its handle to
        /// SetWindowTheme with the class name "explorer" and no id list.
        /// </summary>
        public static void SetTreeViewTheme(IntPtr treeHandle)
        {
            SetWindowTheme(treeHandle, "explorer", null);
        }
        /// <summary>
        /// Builds a node hierarchy from path strings, reusing nodes for shared prefixes.
        /// </summary>
        private void PopulateTreeView(TreeView treeView, IEnumerable<string> paths, char pathSeparator, int iNLevel)
        {
            TreeNode lastNode = null;
            try
            {
                // lastNode is cleared after each path, so every path starts again from the root
                // level.
                foreach (var path in paths)
                {
                    string subPathAgg;
                    subPathAgg = string.Empty;
                    // Each segment's key is the whole prefix up to and including it, plus a
                    // trailing separator. "C:\A\b.txt" gives the keys "C:\", "C:\A\" and
                    // "C:\A\b.txt\", and the node texts "C:", "A" and "b.txt".
                    foreach (string subPath in path.Split(pathSeparator))
                    {
                        subPathAgg += subPath + pathSeparator;
                        // Find searches the whole tree by key, so two paths that share "C:\A\"
                        // reuse the same "A" node. A trailing separator in a path adds one more
                        // child with empty text.
                        TreeNode[] nodes = treeView.Nodes.Find(subPathAgg, true);
                        if (nodes.Length == 0)
                        {
                            if (lastNode == null)
                                lastNode = treeView.Nodes.Add(subPathAgg, subPath);
                            else
                                lastNode = lastNode.Nodes.Add(subPathAgg, subPath);
                        }
                        else
                            lastNode = nodes[0];
                    }
                    // Without this reset, the next path's first segment would be added under the
                    // previous path's last node.
                    lastNode = null;
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog(ex.Message);
            }
        }

        /// <summary>
        /// Runs a single step of the PopulateTreeView loop: it adds a node keyed subPathAgg under
        /// lastNode, or at root level when lastNode is null, unless a node with that key already
        /// exists anywhere in the tree.
        /// </summary>
        private static void load_Nodes(TreeView treeView, string subPath, string subPathAgg, TreeNode lastNode)
        {
            try
            {
                TreeNode[] nodes = treeView.Nodes.Find(subPathAgg, true);
                if (nodes.Length == 0)
                {
                    if (lastNode == null)
                        lastNode = treeView.Nodes.Add(subPathAgg, subPath);
                    else
                        lastNode = lastNode.Nodes.Add(subPathAgg, subPath);
                }
                else
                    lastNode = nodes[0];
            }
            catch (Exception e)
            {
                Manager.WriteLog(e.Message);
            }
        }

        /// <summary>
        /// Reads the query on SQL Server only and adds the first four columns of each row straight
        /// to sgFiles.Rows, so the grid must already have at least four columns. Exceptions are
        /// swallowed.
        /// </summary>
        private void BindData_Reader(string sQuery)
        {
            try
            {
                SqlDataReader sqlReader;
                // The using block disposes the connection even if reading throws.
                using (SqlConnection connection = new SqlConnection(_ConnString))
                {
                    var command = new SqlCommand(sQuery, connection);

                    connection.Open();
                    sqlReader = command.ExecuteReader();
                    if (sqlReader != null)
                    {
                        while (sqlReader.Read())
                        {
                            // Rows are added one by one while reading, with no binding list or
                            // paging.
                            sgFiles.Rows.Add(sqlReader[0], sqlReader[1], sqlReader[2], sqlReader[3]);
                        }
                    }
                    connection.Close();
                    command = null;
                }
            }
            catch (Exception Ex)
            {

            }
        }
    }
}
