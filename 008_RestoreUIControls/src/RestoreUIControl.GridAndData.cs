/*
 * Builds and runs the catalog queries behind the restore file grid, against either an Access
 * (OleDb) or a SQL Server database as chosen by Manager.DBType. AddView_FullCatalog turns the
 * date, backup-set and location choices on the form into the SELECT text for vw_Full_Catalog and
 * hands it to CheckViewExists. BindGrid then joins that view with vw_Full_Catalog_Latest, runs the
 * query on a worker thread and pages the rows in dtFiles into sgFiles. The tree helpers add path
 * nodes, sharing lastNode across calls and threads. get_Data, set_Data and getBackupSetID each
 * open their own connection from _ConnString, getBRefPath reuses the open oleDB or sqlConn, and
 * each logs errors caught inside its try blocks instead of rethrowing them.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Text;
using System.Windows.Forms;
using Microsoft.Win32;
using System.IO;
using Microsoft.Experimental.IO;
using System.Data.OleDb;
using System.Threading;
using System.Linq;
using System.Data.SqlClient;
using System.Data.Sql;
using System.Security.Policy;
namespace Restore.UIControls
{
    public partial class RestoreUIControl : UserControl
    {

        /// <summary>
        /// Composes the SELECT behind vw_Full_Catalog from the form's filters and passes it to
        /// CheckViewExists. Its WHERE text is also kept in the sWhereClause field. It reads dtFrom
        /// and may overwrite dtTo, and BindGrid reads both fields later.
        /// </summary>
        private void AddView_FullCatalog()
        {
            string strQuery = "";
            string strViewName = "";
            string strWherePath = string.Empty;

            try
            {
                strViewName = "vw_Full_Catalog";

                // The two database types need different SQL: Access has the First() aggregate and
                // #date# literals, while SQL Server uses Min() and quoted strings.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    if (chkLatest.Checked)
                    {
                        // With "latest" checked, the GROUP BY ORIGNAME added near the end folds
                        // each original name into one row. MAX(ID) picks the highest catalog ID,
                        // and First() is the Access aggregate that takes the value from the first
                        // row of each group.
                        strQuery = " SELECT MAX(FC.[ID]) AS CatID, First(FC.[DATESTAMP]) AS [DATESTAMP], First(FC.[Restore]) AS [Restore],  FC.OrigName, FC.OrigName AS [Filename], First(FC.SetNameID) AS SetNameID, First(FileIndex) AS FileIndex  FROM [FullCatalog] FC ";
                    }
                    else
                    {
                        strQuery = " SELECT FC.[ID] AS CatID, FC.[DATESTAMP] AS [DATESTAMP], FC.[Restore], FC.OrigName, FC.OrigName AS [Filename], FC.SetNameID, FileIndex  FROM [FullCatalog] FC ";
                    }
                }
                else
                {
                   
                        // On SQL Server, Update_View_FullCatalog_SQL is called before any of the
                        // query text is built.
                        Update_View_FullCatalog_SQL();
                    
                    if (chkLatest.Checked)
                    {
                        // FC.[Restore] is not aggregated here, so the SQL Server GROUP BY further
                        // down must list it next to ORIGNAME, or the server rejects the query.
                        strQuery = " SELECT MAX(FC.[ID]) AS CatID, Min(FC.[DATESTAMP]) AS [DATESTAMP], FC.[Restore], FC.OrigName, FC.OrigName AS [Filename], Min(FC.SetNameID) AS SetNameID, Min(FC.FileIndex) AS FileIndex  FROM [FullCatalog] FC ";
                    }
                    else
                    {
                        strQuery = " SELECT FC.[ID] AS CatID, FC.[DATESTAMP] AS [DATESTAMP], FC.[Restore], FC.OrigName, FC.OrigName AS [Filename], FC.SetNameID, FileIndex  FROM [FullCatalog] FC ";
                    }
                }
                string strFrom;
                string strTo;
                string strDateSetting;

                // The picker values are cut to midnight with .Date and formatted with
                // cEnglishCulture, so the literal's layout does not depend on the user's regional
                // settings.
                strFrom = dtpFrom.Value.Date.ToString(cEnglishCulture);
                strTo = dtpTo.Value.Date.ToString(cEnglishCulture);
                strDateSetting = cmbDate.Text;


                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    // Access needs date literals wrapped in #, and SQL Server needs them in single
                    // quotes. strFrom and strTo are used only by the After and Between cases.
                    strFrom = "#" + strFrom + "#";
                    strTo = "#" + strTo + "#";
                }
                else
                {
                    strFrom = "'" + strFrom + "'";
                    strTo = "'" + strTo + "'";
                }

                // The text of cmbDate chooses the date filter. "On Date" and "Before Date" use the
                // dtFrom field rather than the pickers, so their time part is whatever dtFrom
                // holds.
                switch (strDateSetting)
                {
                    case "On Date":
                        // An "On Date" filter spans from dtFrom to exactly one day later, with
                        // both ends inclusive. A dtFrom at midnight therefore covers that whole
                        // day plus the instant of the next midnight. The new dtTo is stored in the
                        // field, and BindGrid reuses it.
                        dtTo = dtFrom.AddDays(1);
                        if (Manager.DBType == Manager.eDataBaseType.MDB)
                            strWherePath = " WHERE FC.DateStamp >= #" + dtFrom.ToString(cEnglishCulture) + "# AND FC.DateStamp <= #" + dtTo.ToString(cEnglishCulture) + "# ";
                        else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                            strWherePath = " WHERE FC.DateStamp BETWEEN '" + dtFrom.ToString(cEnglishCulture) + "' AND '" + dtTo.ToString(cEnglishCulture) + "' ";
                        break;
                    case "Before Date":
                        if (Manager.DBType == Manager.eDataBaseType.MDB)
                            strWherePath = " WHERE FC.[DateStamp] <= #" + dtFrom.ToString(cEnglishCulture) + "# ";
                        else
                            strWherePath = " WHERE FC.[DateStamp] <='" + dtFrom.ToString(cEnglishCulture) + "'";
                        break;
                    case "After Date":
                        // After Date keeps rows stamped on or after the midnight of dtpFrom's
                        // date.
                        strWherePath = " WHERE FC.[DateStamp] >=" + strFrom;
                        break;
                    case "Between Dates":
                        strWherePath = " WHERE FC.[DateStamp] >=" + strFrom + " AND FC.[DateStamp] <= " + strTo;
                        break;
                    // Any other text in cmbDate, including an empty box, adds no date filter.
                    default:
                        strWherePath = "";
                        break;
                }

                sWhereClause = strWherePath;
                // getBackupSetID returns 0 when no set has this name or the lookup fails, and then
                // no set filter is added.
                lngSetID = getBackupSetID(cmbBackupset.Text.Trim());
                //Filter based on SetID 
                if (lngSetID > 0)
                {
                    // Whether the clause already holds "WHERE" decides if the next condition
                    // starts with WHERE or AND. This test is repeated before every condition that
                    // is added.
                    if (!strWherePath.Contains("WHERE"))
                    {
                        sWhereClause = " WHERE SetNameID = " + lngSetID;
                    }
                    else
                    {
                        sWhereClause = strWherePath + " AND SetNameID = " + lngSetID;
                    }
                }
                //Filter based on Locations
                Manager.BackupLocation = this.cmbBackupLocation.Text;
                // BackupLocation is tested one character at a time. Position 1 marks Server,
                // position 2 marks Local and position 3 marks Cloud, and Mid and Substring both
                // count from 1. For example, a value of "011" passes both the Local filter and the
                // Cloud filter. Location text other than these three adds no filter.
                if (!string.IsNullOrEmpty(Manager.BackupLocation))
                {
                    switch (Manager.BackupLocation)
                    {
                        case "Local":
                            if (!sWhereClause.Contains("WHERE"))
                            {
                                sWhereClause = sWhereClause + (Manager.DBType == Manager.eDataBaseType.MDB ?
                                   " WHERE Mid(BackupLocation, 2, 1) = '1' " : " WHERE Substring(BackupLocation, 2, 1) = '1' ");
                            }
                            else
                            {
                                sWhereClause = sWhereClause + (Manager.DBType == Manager.eDataBaseType.MDB ?
                                " AND MID(BackupLocation, 2, 1) = '1' " : " AND Substring(BackupLocation, 2, 1) = '1' ");
                            }
                            break;
                        case "Cloud":
                            if (!sWhereClause.Contains("WHERE"))
                            {
                                sWhereClause = sWhereClause + (Manager.DBType == Manager.eDataBaseType.MDB ?
                                   " WHERE Mid(BackupLocation, 3, 1) = '1' " : " WHERE Substring(BackupLocation, 3, 1) = '1' ");
                            }
                            else
                            {
                                sWhereClause = sWhereClause + (Manager.DBType == Manager.eDataBaseType.MDB ?
                                " AND MID(BackupLocation, 3, 1) = '1' " : " AND Substring(BackupLocation, 3, 1) = '1' ");
                            }
                            break;
                        case "Server":
                            if (!sWhereClause.Contains("WHERE"))
                            {
                                sWhereClause = sWhereClause + (Manager.DBType == Manager.eDataBaseType.MDB ?
                                   " WHERE Mid(BackupLocation, 1, 1) = '1' " : " WHERE Substring(BackupLocation, 1, 1) = '1' ");
                            }
                            else
                            {
                                sWhereClause = sWhereClause + (Manager.DBType == Manager.eDataBaseType.MDB ?
                                " AND MID(BackupLocation, 1, 1) = '1' " : " AND Substring(BackupLocation, 1, 1) = '1' ");
                            }
                            break;


                    }
                }
                // The view text carries no ORDER BY. BindGrid adds the ordering to its final query
                // instead.
                sOrderByClause = "";

                // A non-empty OrigName condition and sPlugInCheck are always appended. Because
                // sPlugInCheck follows a bare AND, it must hold a complete condition.
                if (!sWhereClause.Contains("WHERE"))
                {
                    strQuery = strQuery + sWhereClause + " WHERE (([Origname] <> '') AND ([Origname] IS NOT NULL)) AND " + sPlugInCheck + sOrderByClause;
                }
                else
                {
                    strQuery = strQuery + sWhereClause + " AND (([Origname] <> '') AND ([Origname] IS NOT NULL)) AND " + sPlugInCheck + sOrderByClause;
                }


                // GROUP BY has to come after the whole WHERE clause, so it is appended last.
                if (chkLatest.Checked)
                {
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        strQuery = strQuery + " GROUP BY ORIGNAME ";
                    }
                    else
                    {
                        strQuery = strQuery + " GROUP BY ORIGNAME, FC.[Restore] ";
                    }
                }
                // CheckViewExists receives the finished SELECT and the view name vw_Full_Catalog.
                CheckViewExists(strQuery, strViewName);
            }
            catch (Exception ex)
            {
                // Any failure is only logged, and the method returns normally.
                Manager.WriteLog("Excp(AddView_FullCatalog) - " + ex.Message);
            }
        }

        /// <summary>
        /// sPath is a folder path that bChecked turns into a LIKE or NOT LIKE condition on
        /// [FILENAME]. The resulting rows are loaded into dtFiles and shown, 1000 per page, in
        /// sgFiles. Its caller on another thread reaches it through AddGridItems.
        /// </summary>
        private void BindGrid(string sPath, Boolean bChecked, string strMask)
        {
            string strQuery = string.Empty;
            string strWhereClause = string.Empty;
            Manager.WriteLog("Calling => BindGrid()...");
            try
            {
                if (bChecked==true) 
                {
                    // Single quotes are doubled so that a path containing one stays inside the
                    // literal. For example, C:\Data becomes [FILENAME] LIKE 'C:\Data\%', which
                    // matches everything below that folder.
                    sPath = " [FILENAME] LIKE '" + (sPath ?? string.Empty).Replace("'", "''") + "\\%' ";
                    this.lblStatusMessage.Visible = true;
                    lblStatusMessage.Text = "Loading file(S) ,Please wait...";
                }
                else
                {
                    // An unchecked node excludes its folder from the results instead.
                    sPath = " [FILENAME] NOT LIKE '" + (sPath ?? string.Empty).Replace("'", "''") + "\\%' ";
                }


                // When strResumeMask contains "-1", which Try_New sets, only rows already marked
                // for restore are listed. Both sPath and the date filter are ignored in that mode.
                if (strResumeMask.Contains("-1"))
                {
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        // Mid starts the shown name FileIndex + 2 characters into the full
                        // Filename, so FileIndex must point into the path stored for that row.
                        strQuery = "Select [Restore] as [Select],[CatID],[DateStamp],Mid([Filename], FileIndex + 2) AS FILES from [vw_Full_Catalog]" +
                            "where [Restore]=-1 or [Restore]=1 ";
                    }
                    else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                    {
                        // The text after the last backslash is taken as the file name. For
                        // C:\a\b.txt, REVERSE gives txt.b\a\:C, CHARINDEX finds the backslash at
                        // 6, and RIGHT(..., 5) returns b.txt.
                        strQuery = "Select [Restore] as [Select],[CatID],[DateStamp],RIGHT([Filename],CHARINDEX('\\', REVERSE([Filename])) - 1) " +
                            "as [Files] from [vw_Full_Catalog] where [Restore]=-1 or [Restore]=1 ";
                    }
                }
                else 
                {
                    // The dtFrom and dtTo fields, times included, are used here instead of the
                    // picker dates that AddView_FullCatalog used.
                    string strFrom = dtFrom.ToString(cEnglishCulture);
                    string strTo = dtTo.ToString(cEnglishCulture);
                    string strDateSetting = cmbDate.Text;

                    lblStatus.Text = "Loading file(s) please wait...";

                    // The latest view is rebuilt for this folder only when the node is checked.
                    // AddView_FullCatalogLatest receives the LIKE condition built above.
                    if (bChecked)
                    {
                        AddView_FullCatalogLatest(sPath);
                    }
                    this.Refresh();
                    // The previous results are cleared and the grid unbound before the new query
                    // runs. DoEvents lets the emptied grid repaint.
                    dtFiles.Clear();

                    if (this.sgFiles.Rows.Count > 0)
                    {
                        this.sgFiles.DataSource = null;
                        this.sgFiles.Rows.Clear();
                        this.sgFiles.Clear_BindingList();
                        this.sgFiles.Refresh();
                        System.Windows.Forms.Application.DoEvents();
                    }
                    
                        // The two views are joined through the WHERE clause, which is why every
                        // branch below starts with the CatID equality.
                        strQuery = "SELECT vw_Full_Catalog.[Restore] as [Select], vw_Full_Catalog_Latest.CatID, vw_Full_Catalog_Latest.DATESTAMP, vw_Full_Catalog_Latest.FILES  " +
                           "FROM vw_Full_Catalog_Latest, vw_Full_Catalog ";
                        sOrderByClause = " ORDER BY [Files] ";
                        if (Manager.DBType == Manager.eDataBaseType.MDB)
                        {
                            strFrom = "#" + strFrom + "#";
                            strTo = "#" + strTo + "#";
                        }
                        else
                        {
                            strFrom = "'" + strFrom + "'";
                            strTo = "'" + strTo + "'";
                        }

                        // When sMultiDrives is empty, the single sPath condition is used.
                        // Otherwise sMultiDrives replaces sPath entirely.
                        if (string.IsNullOrEmpty(sMultiDrives))
                        {
                            switch (strDateSetting)
                            {
                                case "On Date":
                                    dtTo = dtFrom.AddDays(1);
                                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                                        strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND " + sPath + " AND vw_Full_Catalog.DateStamp >= #" + dtFrom.ToString(cEnglishCulture) + "# AND vw_Full_Catalog.DateStamp <= #" + dtTo.ToString(cEnglishCulture) + "# ";
                                    else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                                        strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND " + sPath + " AND vw_Full_Catalog.DateStamp >= '" + dtFrom.ToString(cEnglishCulture) + "'" +
                                            "  AND vw_Full_Catalog.DateStamp <= '" + dtTo.ToString(cEnglishCulture) + "' ";
                                    break;
                                case "Before Date":
                                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                                        strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND " + sPath + " AND vw_Full_Catalog.[DateStamp] <= #" + dtFrom.ToString(cEnglishCulture) + "# ";
                                    else
                                        strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND " + sPath + " AND vw_Full_Catalog.[DateStamp] <='" + dtFrom.ToString(cEnglishCulture) + "'";
                                    break;
                                case "After Date":
                                    strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND " + sPath + " AND vw_Full_Catalog.[DateStamp] >=" + strFrom;
                                    break;
                                case "Between Dates":
                                    strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND " + sPath + " AND vw_Full_Catalog.[DateStamp] >=" + strFrom + " AND vw_Full_Catalog.[DateStamp] <= " + strTo;
                                    break;
                                default:
                                    strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND " + sPath;
                                    break;
                            }
                        }
                        else
                        {
                            // sMultiDrives holds roots separated by '*'. For example, "C:*D:"
                            // becomes ([FILENAME] LIKE 'C:\%') OR ([FILENAME] LIKE 'D:\%').
                            string[] sMulti = sMultiDrives.Split('*');
                            string strPath = string.Empty;

                            if (sMulti.Length > 0)
                            {
                                for (int i = 0; i < sMulti.Length; i++)
                                {
                                    // Every root except the last is followed by OR, so the list
                                    // never ends with a dangling OR.
                                    if (i != sMulti.Length - 1)
                                        strPath = strPath + " ([FILENAME] LIKE '" + sMulti[i].ToString().Replace("'", "''") + "\\%') OR ";
                                    else
                                        strPath = strPath + " ([FILENAME] LIKE '" + sMulti[i].ToString().Replace("'", "''") + "\\%') ";
                                }
                            }

                            switch (strDateSetting)
                            {
                                case "On Date":
                                    // Same one-day window as in AddView_FullCatalog, and it also
                                    // overwrites the dtTo field.
                                    dtTo = dtFrom.AddDays(1);
                                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                                        strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + strPath + ") AND vw_Full_Catalog.DateStamp >= #" + dtFrom.ToString(cEnglishCulture) + "# AND vw_Full_Catalog.DateStamp <= #" + dtTo.ToString(cEnglishCulture) + "# ";
                                    else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                                        strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + strPath + ") AND vw_Full_Catalog.DateStamp >= '" + dtFrom.ToString(cEnglishCulture) + "'" +
                                            " AND vw_Full_Catalog.DateStamp <= '" + dtTo.ToString(cEnglishCulture) + "' ";
                                    break;
                                case "Before Date":
                                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                                        strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + strPath + ") AND vw_Full_Catalog.[DateStamp] <= #" + dtFrom.ToString(cEnglishCulture) + "# ";
                                    else
                                        strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + strPath + ") AND vw_Full_Catalog.[DateStamp] <='" + dtFrom.ToString(cEnglishCulture) + "'";
                                    break;
                                case "After Date":
                                    strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + strPath + ") AND  vw_Full_Catalog.[DateStamp] >=" + strFrom;
                                    break;
                                case "Between Dates":
                                    strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND  (" + strPath + ") AND  vw_Full_Catalog.[DateStamp] >=" + strFrom + " AND vw_Full_Catalog.[DateStamp] <= " + strTo;
                                    break;
                                default:
                                    // Without a date filter, only the join and the drive condition
                                    // remain.
                                    strWhereClause = " WHERE vw_Full_Catalog.CatID = vw_Full_Catalog_Latest.CatID AND (" + strPath + ") ";
                                    break;
                            }
                        }
                    

                }
                // In resume mode strWhereClause stays empty and sOrderByClause keeps whatever
                // value the field already held.
                strQuery = strQuery + strWhereClause + sOrderByClause;

                // startThread runs on its own thread with the query as its argument. Join blocks
                // the calling thread until startThread returns, and only then is dtFiles read.
                th_BindTreeView = new Thread(new ParameterizedThreadStart(startThread));

                th_BindTreeView.Start(strQuery);
                th_BindTreeView.Join();

                if (dtFiles != null && dtFiles.Rows.Count > 0)
                {
                    sgFiles.Enabled = true;
                    System.Windows.Forms.Application.DoEvents();
                    Manager.WriteLog("Files count - " + dtFiles.Rows.Count);
                    // Only the first 1000 rows are shown per page. bindingNavigator1 moves between
                    // the pages.
                    this.sgFiles.PageSize = 1000;                                       //only set pagesize to be visibile defaultly 1000
                    this.sgFiles.SetPagedDataSource(dtFiles, this.bindingNavigator1);

                    if (!strResumeMask.Contains("-1"))
                    {
                        // Column indexes follow the SELECT order: the Select checkbox, the hidden
                        // CatID, DateStamp and the file name.
                        this.sgFiles.Columns[0].Width = 42;//checkbox
                        this.sgFiles.Columns[1].Visible = false;//catid
                        this.sgFiles.Columns[2].Width = 130;    //datetime

                        // The custom format shows dates as month/day/year with a 12-hour clock and
                        // AM/PM.
                        this.sgFiles.Columns[2].DefaultCellStyle.Format = "MM/dd/yyyy hh:mm:ss tt";

                        this.sgFiles.Columns[2].ReadOnly = true;
                        this.sgFiles.Columns[2].Visible = true;

                        this.sgFiles.Columns[3].Width = 228;

                        this.sgFiles.Columns[3].ReadOnly = true;
                        this.sgFiles.Columns[3].Visible = true;
                        lblStatusMessage.Visible = false;
                    }
                    else
                    {
                        this.sgFiles.Columns[0].Width = 40;//checkbox
                        this.sgFiles.Columns[1].Visible = false;//catid
                        this.sgFiles.Columns[2].Width = 130;
                        this.sgFiles.Columns[2].DefaultCellStyle.Format = "MM/dd/yyyy hh:mm:ss tt";
                        this.sgFiles.Columns[2].ReadOnly = true;
                        this.sgFiles.Columns[2].Visible = true;

                        this.sgFiles.Columns[3].Width = 228;
                        this.sgFiles.Columns[3].ReadOnly = true;
                        this.sgFiles.Columns[3].Visible = true;
                    }

                    this.sgFiles.Visible = true;
                    lblStatusMessage.Visible = false;
                    this.sgFiles.ScrollBars = ScrollBars.Vertical;
                    this.lblSearchFile.Visible = true;
                    this.txtSearchFile.Visible = true;
                }
                sgFiles.Refresh();
            }
            catch (Exception ex)
            {
                Manager.WriteLog(ex.Message);
            }
            // These lines run after the catch, so the status text is cleared even when loading
            // failed.
            lblStatus.Text = "";
            this.Refresh();
            System.Windows.Forms.Application.DoEvents();
        }

        /// <summary>
        /// The delegate's signature matches BindGrid, so AddGridItems can marshal the call to the
        /// UI thread.
        /// </summary>
        public delegate void BindGridItems(string strMain, Boolean bNodeStatus, string strMask);

        public void AddGridItems(string strRootNode, Boolean NodeStatus, string strMask)
        {
            // Invoke runs BindGrid on the thread that owns the control and blocks the caller until
            // BindGrid finishes. The control's handle must already exist for Invoke to work.
            this.Invoke(new BindGridItems(BindGrid), new object[] { strRootNode, NodeStatus, strMask });//call back datagrid 
        }

        /// <summary>
        /// Each path is split into pieces whose running prefixes serve as node keys. For example,
        /// C:\Data\a.txt gives the keys C:\, C:\Data\ and C:\Data\a.txt\. The first missing key,
        /// found while lastNode is null, is added at the root. Each later missing key is handed to
        /// a new thread that runs callThread.
        /// </summary>
        private void AddToTreeView(TreeView treeView, IEnumerable<string> paths, char pathSeparator, Int32 iNLevel)
        {
            TreeNode[] nodes;
            Thread trd;
            ThreadStart threadStarter=null;

            try
            {

                // These calls change the process-wide ThreadPool limits. The nodes themselves are
                // added on threads created with new Thread.
                ThreadPool.SetMinThreads(1, 0);
                ThreadPool.SetMaxThreads(3, 0);

                string subPathAgg;

                foreach (string path in paths)
                {
                    subPathAgg = String.Empty;
                    // threadStarter is reset for each path, so one delegate is built per path and
                    // reused for every missing piece of that path.
                    threadStarter = null;
                    string subPath;
                    foreach (string pathPiece in path.Split(pathSeparator))
                    {
                        subPath = pathPiece;
                        subPathAgg += subPath + pathSeparator;

                        // Find with true searches every level of the tree, matching the node's key
                        // rather than its text.
                        nodes = treeView.Nodes.Find(subPathAgg, true);

                        if (nodes.Length == 0)
                        {
                            if (lastNode == null)
                            {
                                Manager.WriteLog("1 - " + subPathAgg);
                                lastNode = treeView.Nodes.Add(subPathAgg, subPath);
                            }
                            else
                            {
                                if (threadStarter == null)
                                {
                                    threadStarter = delegate { callThread(subPathAgg, subPath); };
                                }
                                trd = new Thread(threadStarter);
                                trd.Start();
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog(ex.Message);
            }
        }

        /// <summary>
        /// Runs on a worker thread and passes the node to AddNodeToTreeView on the UI thread,
        /// blocking until it has been added. When called on the UI thread itself, InvokeRequired is
        /// false and nothing happens.
        /// </summary>
        private void callThread(string subPathAgg, string value)
        {
            try
            {
                if (InvokeRequired)
                {
                    this.Invoke(new AddNodeToTreeViewDelegate(AddNodeToTreeView), new object[] { subPathAgg, value });
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog(ex.Message);
            }
        }

        /// <summary>
        /// Checks again for the key, because another worker may already have added it. An existing
        /// node becomes lastNode. A missing node becomes a child of lastNode and then the new
        /// lastNode, so each later piece nests under the previous one. This method adds nodes to
        /// tvwSelection, not to the tree passed to AddToTreeView.
        /// </summary>
        private void AddNodeToTreeView(string subPathAgg, string value)
        {
            try
            {
                TreeNode[] nodes = tvwSelection.Nodes.Find(subPathAgg, true);
                if (nodes.Length == 0)
                {
                    // When lastNode is null, the missing key is only logged and no node is added.
                    if (lastNode == null)
                    {
                        Manager.WriteLog("2 - " + subPathAgg);
                    }
                    else
                    {
                        Manager.WriteLog("3 - " + subPathAgg);
                        lastNode = lastNode.Nodes.Add(subPathAgg, value);
                    }
                }
                else
                {
                    lastNode = nodes[0];
                }

            }
            catch (Exception ex)
            {
                Manager.WriteLog(ex.Message);
            }
        }

        /// <summary>
        /// Builds the tree under a new root whose text is strTopNode. Each path is split on
        /// backslashes, and each piece goes through AddNode, starting at the root. The node it
        /// returns becomes the parent for the next piece.
        /// </summary>
        private void Try_New(TreeView treeView, IEnumerable<string> paths, string strMask)
        {
            TreeNode root = new TreeNode();
            TreeNode curNode = root;

            root.Text = strTopNode;
            treeView.Nodes.Add(root);

            int iNLevel = 0;
            foreach (string path in paths)
            {
                iNLevel = iNLevel + 1;

                // DoEvents keeps the form responsive while a long list of paths is processed.
                Application.DoEvents();
                curNode = root;
                curNode.ImageIndex = 0;

                foreach (string pathPiece in path.Split('\\'))
                {
                    Application.DoEvents();

                    curNode = AddNode(curNode, pathPiece);
                    // Pieces whose text contains neither ':' nor strTopNode get image 1, while the
                    // root keeps image 0.
                    if (!curNode.Text.Contains(":") && !curNode.Text.Contains(strTopNode))
                    {
                        curNode.ImageIndex = 1;
                    }
                }
            }

            // A mask containing "-1" switches BindGrid into resume mode through strResumeMask. It
            // also checks TopNode, the first visible node of the tree.
            if (strMask.Contains("-1"))
            {
                this.strResumeMask = "-1";
                treeView.TopNode.Checked = true;//CheckAll
            }
        }

        /// <summary>
        /// Copies a reader into a DataTable. It first builds one column for each schema row,
        /// setting the name, the type resolved from the type name, and the read-only,
        /// auto-increment and unique flags, and then copies the values of each row by ordinal. A
        /// duplicate in a column flagged unique makes Rows.Add throw, and nothing here catches it.
        /// The caller still owns the reader and must close it.
        /// </summary>
        public System.Data.DataTable GetDataTableFromDataReader(System.Data.IDataReader dataReader)
        {
            System.Data.DataTable schemaTable = dataReader.GetSchemaTable();
            System.Data.DataTable resultTable = new System.Data.DataTable();

            foreach (System.Data.DataRow dataRow in schemaTable.Rows)
            {
                System.Data.DataColumn dataColumn = new System.Data.DataColumn();

                dataColumn.ColumnName = dataRow["ColumnName"].ToString();
                dataColumn.DataType = System.Type.GetType(dataRow["DataType"].ToString());
                dataColumn.ReadOnly = (bool)dataRow["IsReadOnly"];
                dataColumn.AutoIncrement = (bool)dataRow["IsAutoIncrement"];
                dataColumn.Unique = (bool)dataRow["IsUnique"];

                resultTable.Columns.Add(dataColumn);

            }

            while (dataReader.Read())
            {
                System.Data.DataRow dataRow = resultTable.NewRow();

                for (int i = 0; i <= resultTable.Columns.Count - 1; i++)
                {
                    dataRow[i] = dataReader[i];
                }

                resultTable.Rows.Add(dataRow);
            }


            return resultTable;
        }

        /// <summary>
        /// Runs a SELECT on a new connection and returns the first result table. After a failure,
        /// or when the query produced no table, it returns an empty DataTable, so callers cannot
        /// tell an error from an empty result.
        /// </summary>
        private System.Data.DataTable get_Data(string sQuery)
        {
            Manager.WriteLog("CALLING get_Data()...");

            System.Data.DataSet dsTemp = new System.Data.DataSet();


            // InitiateConnection is called outside the try, so an exception from it reaches the
            // caller.
            this.InitiateConnection();

            try
            {
                Manager.WriteLog("QUERY - " + sQuery);

                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                    using (OleDbConnection myAccessConn = new OleDbConnection(_ConnString))
                    {
                    OleDbCommand myAccessCommand = new OleDbCommand(sQuery, myAccessConn);
                    myAccessConn.Open();
                    OleDbDataAdapter dap = new OleDbDataAdapter();
                    dap.SelectCommand = myAccessCommand;
                    dap.Fill(dsTemp);
                    myAccessConn.Close();
                    dap = null;
                    myAccessCommand = null;
                    }
                    }
                    catch (Exception myAccesEx)
                    {
                        Manager.WriteLog("Error in get_Data() - " + myAccesEx.Message);
                    }     
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection mySqlConn = new SqlConnection(_ConnString))
                        {
                        SqlCommand mySqlCommand = new SqlCommand(sQuery, mySqlConn);
                        // A CommandTimeout of 0 lets a SQL Server query run without a time limit,
                        // which matters for large catalogs.
                        mySqlCommand.CommandTimeout = 0;
                        mySqlConn.Open();
                        SqlDataAdapter dap = new SqlDataAdapter();
                        dap.SelectCommand = mySqlCommand;
                        dap.Fill(dsTemp);
                        mySqlConn.Close();
                        dap = null;
                        mySqlCommand = null;
                        }

                    }
                    catch (Exception sqlEx)
                    {
                        Manager.WriteLog("Error in get_Data() - " + sqlEx.Message);
                    }
                }

                
               
            }
            catch (Exception Excp)
            {
                Manager.WriteLog("Error in get_Data() - " + Excp.Message);
            }

            return dsTemp.Tables.Count > 0 ? dsTemp.Tables[0] : new System.Data.DataTable();
        }


        /// <summary>
        /// Runs a statement that returns no rows and reports the affected row count, or 0 when the
        /// statement failed.
        /// </summary>
        private int set_Data(string sQuery)
        {
            Manager.WriteLog("CALLING set_Data()...");
            int iRecords = 0;

            try
            {
                Manager.WriteLog("QUERY - " + sQuery);
                System.Windows.Forms.Application.DoEvents();
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {

                    try
                    {
                        using (OleDbConnection myAccessConn = new OleDbConnection(_ConnString))
                        {
                        OleDbCommand myAccessCommand = new OleDbCommand(sQuery, myAccessConn);
                        myAccessConn.Open();
                        iRecords = myAccessCommand.ExecuteNonQuery();
                        Manager.WriteLog("Records Affected " + iRecords);
                        myAccessConn.Close();
                        myAccessCommand = null;
                        }

                    }
                    catch (Exception myAccessEx)
                    {
                        Manager.WriteLog("Error in set_Data() - " + myAccessEx.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection mySqlConn = new SqlConnection(_ConnString))
                        {
                        SqlCommand mySqlCommand = new SqlCommand(sQuery, mySqlConn);
                        mySqlCommand.CommandTimeout = 0;
                        mySqlConn.Open();
                        iRecords = mySqlCommand.ExecuteNonQuery();
                        Manager.WriteLog("Records Affected " + iRecords);
                        mySqlConn.Close();
                        mySqlCommand = null;
                        }
                    }
                    catch (Exception sqlEx)
                    {
                        Manager.WriteLog("Error in set_Data() - " + sqlEx.Message);
                    }
                }
                
            }
            catch (Exception Excp)
            {
                Manager.WriteLog("Error in set_Data() - " + Excp.Message);
            }
            System.Windows.Forms.Application.DoEvents();

            // ADO.NET returns -1 for statements that report no row count, such as CREATE VIEW.
            // That value is turned into 1, so callers read it as success. An UPDATE that matches
            // no rows still returns 0.
            if (iRecords == -1)
            {
                iRecords = 1;
            }

            return iRecords;
        }

        /// <summary>
        /// Looks up a backup set's ID by name with a parameter instead of pasting the name into the
        /// SQL. It returns 0 when the name is not found or the lookup fails.
        /// </summary>
        private long getBackupSetID(string stevvaNexSet)
        {
            Manager.WriteLog("CALLING getBackupSetID()...");

            long lngSetID = 0;
            string strQuery = "";
            strQuery = "Select [ID] FROM SetNames WHERE Name=@Name";
            Manager.WriteLog("QUERY - " + strQuery);

            try
            {
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection myAccessConn = new OleDbConnection(_ConnString))
                        {
                        OleDbCommand myAccessCommand;
                        myAccessCommand = new OleDbCommand(strQuery, myAccessConn);
                        // A null name is sent as DBNull. OleDb binds parameters by position, so
                        // this single value fills the query's only placeholder.
                        myAccessCommand.Parameters.AddWithValue("@Name", (object)stevvaNexSet ?? DBNull.Value);
                        myAccessConn.Open();
                        OleDbDataReader myAccessDR = myAccessCommand.ExecuteReader();
                        while (myAccessDR.Read())
                        {
                            // GetInt32 requires the ID column to be a 32-bit integer. If several
                            // sets share the name, the last row read wins.
                            lngSetID = myAccessDR.GetInt32(0);
                        }

                        myAccessDR.Close();
                        myAccessConn.Close();
                        myAccessDR = null;
                        myAccessCommand = null;
                        }
                    }
                    catch (Exception myAccessEx)
                    {
                        Manager.WriteLog("Error in getBackupSetID() - " + myAccessEx.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection mySqlConn = new SqlConnection(_ConnString))
                        {
                        SqlCommand mySqlCommand;
                        mySqlCommand = new SqlCommand(strQuery, mySqlConn);
                        mySqlCommand.Parameters.AddWithValue("@Name", (object)stevvaNexSet ?? DBNull.Value);
                        mySqlConn.Open();
                        SqlDataReader mySqlDR = mySqlCommand.ExecuteReader();
                        while (mySqlDR.Read())
                        {
                            lngSetID = mySqlDR.GetInt32(0);
                        }

                        mySqlDR.Close();
                        mySqlConn.Close();
                        mySqlDR = null;
                        mySqlCommand = null;
                        }
                    }
                    catch (Exception sqlEx)
                    {
                        Manager.WriteLog("Error in getBackupSetID() - " + sqlEx.Message);
                    }
                }
                
            }
            catch (Exception Excp)
            {
                Manager.WriteLog("Error in getBackupSetID() - " + Excp.Message);
            }

            return lngSetID;
        }

        private string getPatchRefPath()
        {
            string strPatchPath = "";
            if (strPatchPath == null)
                strPatchPath = Path.Combine(getBRefPath(), "BitBackup");
            return strPatchPath;           
        }

        /// <summary>
        /// Reads PatchRefPath from Preferences using the shared oleDB or sqlConn connection, which
        /// must already be open for ExecuteReader to work. With no rows it returns null. After an
        /// error, including a DBNull value that GetString cannot read, it falls back to a fixed
        /// local folder.
        /// </summary>
        private string getBRefPath()
        {
            Manager.WriteLog("CALLING getBRefPath()...");

            string strPatchPath = null;
            string strQuery = "";
            strQuery = "Select PatchRefPath FROM Preferences";
            Manager.WriteLog("QUERY - " + strQuery);

            try
            {
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    OleDbCommand oCommand = new OleDbCommand();
                    try
                    {
                    oCommand.Connection = oleDB;
                    oCommand.CommandText = strQuery;
                    OleDbDataReader dr;                     
                        dr = oCommand.ExecuteReader();
                        while (dr.Read())
                        {
                            // Each row overwrites the previous one, so the last preference row
                            // read is the one returned.
                            strPatchPath = dr.GetString(0);
                        }
                        dr.Close();
                    }
                    catch (Exception ex)
                    {
                        strPatchPath = @"C:\Temp\Evvanex\BitBackup";
                        oCommand = null;
                        // The error path closes the shared connection, so later code using oleDB
                        // finds it closed.
                        oleDB.Close();
                        Manager.WriteLog("Error in getBRefPath() - " + ex.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    SqlCommand mCommand = new SqlCommand();
                    try
                    {
                        mCommand.Connection = sqlConn;
                        mCommand.CommandText = strQuery;
                        SqlDataReader mydr = mCommand.ExecuteReader();
                        while (mydr.Read())
                        {
                            strPatchPath = mydr.GetString(0);
                        }
                        mydr.Close();
                    }
                    catch (Exception ex)
                    {
                        strPatchPath = @"C:\Temp\Evvanex\BitBackup";
                        mCommand = null;
                        // As on the Access path, the shared sqlConn is closed here after an error.
                        sqlConn.Close();
                        Manager.WriteLog("Error in getBRefPath() - " + ex.Message);
                    }
                }
                
            }
            catch (Exception Excp)
            {
                Manager.WriteLog("Error in getBRefPath() - " + Excp.Message);
                strPatchPath = @"C:\Temp\Evvanex\BitBackup";
            }
            return strPatchPath;
        }

    }
}
