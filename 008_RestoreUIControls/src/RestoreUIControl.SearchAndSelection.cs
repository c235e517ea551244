/*
 * Builds the restore search and tracks which catalogue entries are marked for restore.
 * RestoreQuery_SQL_NewUI turns a backup set, date range, backup location and name mask into a
 * chain of SQL Server views over FullCatalog, then returns a reader over the last view.
 * btnSearch_Click takes one of two paths: a restore-all path through SearchFiles and RestoreClick,
 * or a path that resets marks and passes the criteria to Bind_Treeview. btnAdd_Click puts the form
 * back to its defaults. Tree checks call MarkFilesForRestore on node paths and rebind the grid,
 * while grid check boxes mark single rows by the catalogue ID in column 1. The fields lngSetID,
 * sMultiDrives, strResumeMask, dtFiles and cRestoreList carry state between these handlers.
 */
namespace Restore.UIControls
{
    using Microsoft.Experimental.IO;
    using Microsoft.Win32;
    using System;
    using System.ComponentModel;
    using System.Data;
    using System.Data.OleDb;
    using System.Data.SqlClient;
    using System.Globalization;
    using System.IO;
    using System.Security;
    using System.Security.AccessControl;
    using System.Security.Principal;
    using System.ServiceProcess;
    using System.Windows.Forms;
    using Xceed.FileSystem;
    using Xceed.Zip;


    public partial class RestoreUIControl : UserControl
    {
        /// <summary>
        /// Returns an open SqlDataReader, or null when the selected query fails. SQL errors are
        /// written to the log and swallowed, so callers must check for null. A mask of "-1" goes
        /// straight to a folder list. Any other mask first rebuilds the views that the final SELECT
        /// (QUERY 8) reads from, so those steps must run before it. All criteria are concatenated
        /// into the SQL text.
        /// </summary>
        private SqlDataReader RestoreQuery_SQL_NewUI(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
        {
            Manager.WriteLog("CALLING RestoreQuery_SQL()...");
            int pos;
            string filter = null;
            string sExtension = null;
            string sSetClause = null;
            string sExtensionClause = null;
            string sStatusClause = null;
            string sNameClause = null;
            string view = null;
            SqlDataReader reader = null;
            string sDateClause = null;
            string query = null;
            // sJoin starts as " WHERE" so the first clause added to the qryGetLatest definition
            // opens its WHERE part. Each branch that appends a clause switches sJoin to " AND" so
            // that later clauses chain onto it.
            string sJoin = " WHERE";
            string sPattern = null;
            string sItem = null;
            // Formatting with en-US gives every date literal the same M/d/yyyy h:mm:ss tt pattern,
            // whatever culture the machine runs under, so the SQL text does not change with
            // regional settings.
            CultureInfo provider = new CultureInfo("en-US");
            // The "-1" mask skips every view rebuild and only lists the folders of rows whose
            // Restore column is -1.
            if (sMask == "-1")
            {
                // The folder is the path cut at its last backslash. REVERSE brings that backslash
                // to the front, CHARINDEX finds its position, and LEFT keeps LEN minus that
                // position. For C:\Data\a.txt (13 characters) the backslash sits at position 6 of
                // the reversed text, so LEFT keeps 7 characters: C:\Data.
                filter = "SELECT DISTINCT(LEFT([Filename], LEN([Filename]) - CHARINDEX('\\',REVERSE([Filename])))) AS FolderName FROM FullCatalog WHERE Restore=-1";
                Manager.WriteLog("QUERY 1 - " + filter);
                try
                {
                    SqlConnection connection = new SqlConnection(_ConnString);
                    SqlCommand cmd = new SqlCommand(filter, connection);
                    connection.Open();
                    // CloseConnection ties the connection to the reader, so closing the returned
                    // reader also closes the connection. The connection is not disposed here
                    // because the reader still needs it.
                    reader = cmd.ExecuteReader(CommandBehavior.CloseConnection);
                }
                catch (Exception exception)
                {
                    Manager.WriteLog("Error in QUERY 1 - " + exception.Message);
                }
            }
            else
            {
                try
                {
                    // Both views are removed before anything is recreated. Any failure is ignored
                    // so that a view that does not exist yet does not stop the rebuild.
                    DeleteQuery("qryGetLatestBySet");
                    DeleteQuery("qryGetLatest");
                }
                catch (Exception)
                {
                }
                try
                {
                    // view holds the name of the view being rebuilt. After the branches below, it
                    // also names the source that the final SELECT reads from.
                    view = "FullCatalogBySet";
                    // Each CREATE VIEW below is preceded by DeleteQuery on the same name. SQL
                    // Server rejects CREATE VIEW when a view of that name already exists.
                    DeleteQuery(view);
                    try
                    {
                        // Each view step has its own try/catch. A failed step is logged, and the
                        // next step still runs against whatever views exist at that point.
                        filter = "SELECT DISTINCT(LEFT([Filename], LEN([Filename]) - CHARINDEX('',REVERSE([Filename])))) AS FolderName" +
                            "  FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";
                        Manager.WriteLog("QUERY 2 - CREATE VIEW  FullCatalogBySet AS " + filter);
                        using (SqlConnection connection = new SqlConnection(_ConnString))
                        {
                            SqlCommand command = new SqlCommand("CREATE VIEW  FullCatalogBySet AS " + filter, connection);
                            connection.Open();
                            command.ExecuteNonQuery();
                            connection.Close();
                            command = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in QUERY 2 - " + ex.Message);
                    }
                    try
                    {
                        // qryGetLatestBySet selects from FullCatalogBySet, so it is created only
                        // after QUERY 2 has rebuilt that view.
                        filter = "CREATE VIEW qryGetLatestBySet AS SELECT DISTINCT(LEFT([Filename], LEN([Filename]) - CHARINDEX('',REVERSE([Filename])))) AS FolderName" +
                            "  From FullCatalogBySet ";
                        Manager.WriteLog("QUERY 3 - " + filter);
                        using (SqlConnection connection = new SqlConnection(_ConnString))
                        {
                            SqlCommand command = new SqlCommand(filter, connection);
                            connection.Open();
                            command.ExecuteNonQuery();
                            connection.Close();
                            command = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in QUERY 3 - " + ex.Message);
                    }
                    try
                    {
                        query = "CREATE VIEW qryGetLatest AS SELECT DISTINCT(LEFT([Filename], LEN([Filename]) - CHARINDEX('',REVERSE([Filename])))) AS FolderName" +
                            "  FROM FullCatalog ";
                        // Date clauses are added only when a date range was chosen. The same date
                        // and location rules are repeated in each later branch.
                        if (!bAllDate)
                        {
                            // "Before Date" uses dtFrom only as an upper bound. Every other mode
                            // starts with dtFrom as a lower bound and may then add an upper bound.
                            if (sDateSearch == "Before Date")
                            {
                                query = query + sJoin + " FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                                sJoin = " AND";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    query = query + sJoin + " FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";
                                    sJoin = " AND";
                                }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        query = query + sJoin + " FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    // "On Date" covers one day: the upper bound is dtFrom plus 24
                                    // hours. With dtFrom at midnight, the range runs to the next
                                    // midnight, inclusive at both ends. The dtTo parameter is
                                    // overwritten here.
                                    dtTo = dtFrom.AddDays(1.0);
                                    query = query + sJoin + " FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                    sJoin = " AND";
                                }
                            }
                        }
                        // BackupLocation is read as a string of flag characters, with SQL
                        // Substring counting from 1. Position 1 is Server, 2 is Local and 3 is
                        // Cloud, and each matches when it is '1'. So "011" passes the Local and
                        // Cloud filters but not Server. Any other non-null value adds no clause
                        // but still switches sJoin to AND.
                        if (sBackupLocation != null)
                        {
                            if (sBackupLocation == "Local")
                            {
                                query = query + sJoin + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                query = query + sJoin + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                query = query + sJoin + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                            sJoin = " AND";
                        }
                        Manager.WriteLog("QUERY 4 - " + query);
                        using (SqlConnection connection = new SqlConnection(_ConnString))
                        {
                            SqlCommand command = new SqlCommand(query, connection);
                            connection.Open();
                            command.ExecuteNonQuery();
                            connection.Close();
                            command = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in QUERY 4 - " + ex.Message);
                    }
                    // Latest-only searches rebuild extra views and put the date and location
                    // filters inside the view text. Other searches keep the filters for the final
                    // SELECT.
                    if (bLatestOnly)
                    {
                        Manager.WriteLog("Loading Most Recent files...");
                        // A set ID of 0 means no particular set. FullCatalogLatest joins
                        // FullCatalog to qryGetLatest on ID and keeps Status = 2. Later clauses
                        // start with "AND" because the base text already contains WHERE.
                        if (lngSetID == 0L)
                        {
                            Manager.WriteLog("Filter by SetID - " + lngSetID);
                            try
                            {
                                view = "FullCatalogLatest";
                                DeleteQuery(view);
                                filter = "SELECT DISTINCT(LEFT([Filename], LEN([Filename]) - CHARINDEX('',REVERSE([Filename])))) AS FolderName" +
                                    "  FROM FullCatalog INNER JOIN qryGetLatest ON qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
                                if (!bAllDate)
                                {
                                    if (sDateSearch == "Before Date")
                                    {
                                        filter = filter + "AND FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                                    }
                                    else
                                    {
                                        if (dtFrom.ToString() != null)
                                        {
                                            filter = filter + "AND FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";
                                        }
                                        if (sDateSearch == "Between Dates")
                                        {
                                            if (dtTo.ToString() != null)
                                            {
                                                filter = filter + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                            }
                                        }
                                        else if (sDateSearch == "On Date")
                                        {
                                            dtTo = dtFrom.AddDays(1.0);
                                            filter = filter + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                        }
                                    }
                                    if (sBackupLocation != null)
                                    {
                                        if (sBackupLocation == "Local")
                                        {
                                            filter = filter + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Cloud")
                                        {
                                            filter = filter + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Server")
                                        {
                                            filter = filter + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                        }
                                    }
                                }
                                else if (sBackupLocation != null)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        filter = filter + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        filter = filter + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        filter = filter + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                                Manager.WriteLog("QUERY 5 - CREATE VIEW " + view + " AS " + filter);
                                using (SqlConnection connection = new SqlConnection(_ConnString))
                                {
                                    SqlCommand command = new SqlCommand("CREATE VIEW " + view + " AS " + filter, connection);
                                    connection.Open();
                                    command.ExecuteNonQuery();
                                    connection.Close();
                                    command = null;
                                }
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Error in QUERY 5 - " + ex.Message);
                            }
                        }
                        else
                        {
                            // With a set chosen, FullCatalogBySet is rebuilt again, this time
                            // limited to that SetNameID and the date and location filters. The
                            // view definition from QUERY 2 is replaced.
                            view = "FullCatalogBySet";
                            DeleteQuery(view);
                            filter = "SELECT DISTINCT(LEFT([Filename], LEN([Filename]) - CHARINDEX('',REVERSE([Filename])))) AS FolderName" +
                                " FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID;";
                            // The template ends in ';'. IndexOf finds it, and Substring(0, pos)
                            // keeps the text before it so the WHERE clause can follow directly.
                            pos = filter.IndexOf(';');
                            if (pos == 0)
                            {
                                pos = filter.Length;
                            }
                            // An extension clause, when set, takes the place of the set filter.
                            // Otherwise the view is limited to lngSetID.
                            if (sExtension != null)
                            {
                                filter = filter.Substring(0, pos) + " WHERE FullCatalog.Extension " + sExtension;
                            }
                            else
                            {
                                filter = filter.Substring(0, pos) + " WHERE FullCatalog.SetNameID = " + lngSetID;
                            }
                            if (!bAllDate)
                            {
                                if (sDateSearch == "Before Date")
                                {
                                    filter = filter + " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                                }
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    {
                                        filter = filter + " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";
                                    }
                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        {
                                            filter = filter + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                        }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1.0);
                                        filter = filter + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                    }
                                }
                            }
                            if (sBackupLocation != null)
                            {
                                // The substring function depends on intDBType: Mid for an MDB
                                // database, Substring for MSSQL. With any other type, no location
                                // clause is added.
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        filter = filter + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        filter = filter + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        filter = filter + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        filter = filter + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        filter = filter + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        filter = filter + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                            }
                            try
                            {
                                Manager.WriteLog("QUERY 6 - CREATE VIEW " + view + " AS " + filter);
                                using (SqlConnection connection = new SqlConnection(_ConnString))
                                {
                                    SqlCommand command = new SqlCommand("CREATE VIEW " + view + " AS " + filter, connection);
                                    connection.Open();
                                    command.ExecuteNonQuery();
                                    connection.Close();
                                    command = null;
                                }
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Error in QUERY 6 - " + ex.Message);
                            }
                            // FullCatalogLatestBySet keeps the Status = 2 rows of the
                            // FullCatalogBySet view just rebuilt, so QUERY 6 must run before QUERY
                            // 7.
                            view = "FullCatalogLatestBySet";
                            DeleteQuery(view);
                            filter = "SELECT DISTINCT(LEFT([Filename], LEN([Filename]) - CHARINDEX('',REVERSE([Filename])))) AS FolderName" +
                                " From FullCatalogBySet WHERE FullCatalogBySet.Status = 2 ";
                            try
                            {
                                Manager.WriteLog("QUERY 7 - CREATE VIEW " + view + " AS " + filter);
                                using (SqlConnection connection = new SqlConnection(_ConnString))
                                {
                                    SqlCommand command = new SqlCommand("CREATE VIEW " + view + " AS " + filter, connection);
                                    connection.Open();
                                    command.ExecuteNonQuery();
                                    connection.Close();
                                    command = null;
                                }
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Error in QUERY 7 - " + ex.Message);
                            }
                        }
                    }
                    else
                    {
                        // Without latest-only, no filtered view is built. The date and location
                        // tests are gathered into sDateClause, each starting with AND, and
                        // appended to the final SELECT over FullCatalog.
                        view = "FullCatalog";
                        if (!bAllDate)
                        {
                            if (sDateSearch == "Before Date")
                            {
                                sDateClause = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    sDateClause = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";
                                }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        sDateClause = sDateClause + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    dtTo = dtFrom.AddDays(1.0);
                                    sDateClause = sDateClause + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                }
                            }
                        }
                        if (sBackupLocation != null)
                        {
                            if (sBackupLocation == "Local")
                            {
                                sDateClause = sDateClause + " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                sDateClause = sDateClause + " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                sDateClause = sDateClause + " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                            sJoin = " AND";
                        }
                    }
                    // From here on, view is FullCatalogLatest, FullCatalogLatestBySet or
                    // FullCatalog, and every clause is qualified with that name.
                    if (lngSetID != 0L)
                    {
                        // Example: view FullCatalog and set 7 give "(FullCatalog.SetNameID = 7)".
                        sSetClause = string.Concat(new object[] { "(", view, ".SetNameID = ", lngSetID, ")" });
                    }
                    else
                    {
                        sSetClause = null;
                    }
                    if (sExtension != null)
                    {
                        sExtensionClause = "(" + view + ".Extension " + sExtension + ")";
                    }
                    string sMasks = sMask;
                    char[] separator = new char[] { ';' };
                    // The mask is split on ';' and each item has its apostrophes doubled so it
                    // stays inside the SQL string literal. Empty items and the wildcards "*.*" and
                    // "*" add nothing. An item containing '*' loses all its asterisks and becomes
                    // a substring match, so "*.doc" gives Like '%.doc%'. A plain "report" gives
                    // Like '%report%'. Items are joined with OR, so "*.doc;*.xls" matches either.
                    foreach (string sPart in sMasks.Split(separator))
                    {
                        sItem = sPart;
                        sItem = sItem.Replace("'", "''");
                        if ((sItem != "") && (sItem != "*.*") && (sItem != "*"))
                        {
                            if (sItem.IndexOf('*') >= 0)
                            {
                                sPattern = sItem.Replace("*", "");
                                if (sNameClause != null)
                                {
                                    sNameClause = sNameClause + " OR ";
                                }
                                sNameClause = sNameClause + "(" + view + ".OrigName Like '%" + sPattern + "%')";
                            }
                            else
                            {
                                if (sNameClause != null)
                                {
                                    sNameClause = sNameClause + " OR ";
                                }
                                sNameClause = sNameClause + "(" + view + ".OrigName Like '%" + sItem + "%')";
                            }
                        }
                    }
                    if (sNameClause != null)
                    {
                        // The outer parentheses keep the OR chain grouped when it is ANDed with
                        // the status test.
                        sNameClause = "(" + sNameClause + ")";
                    }
                    // Status = 2 is part of the WHERE clause in both final query forms below.
                    sStatusClause = "(" + view + ".Status = 2) ";
                    // Without a set, the mask text decides whether the name clause is used. For
                    // set 0, mask "*.doc" and view FullCatalog, the result reads "SELECT
                    // FullCatalog.* from FullCatalog WHERE (((FullCatalog.OrigName Like '%.doc%'))
                    // AND (FullCatalog.Status = 2) )", followed by any sDateClause.
                    if (lngSetID == 0L)
                    {
                        filter = "SELECT " + view + ".* from " + view;
                        if ((sMask == "") || ((sMask == "*.*") || (sMask == "*")))
                        {
                            filter = filter + " WHERE " + sStatusClause;
                        }
                        else
                        {
                            filter = filter + " WHERE (" + sNameClause + " AND " + sStatusClause + ")";
                        }
                        if (sDateClause != null)
                        {
                            filter = filter + sDateClause;
                        }
                    }
                    else
                    {
                        // With a set, the clauses go inside one parenthesised group: the set test
                        // first, then the optional extension and name tests, then status and any
                        // sDateClause, then the closing parenthesis.
                        filter = "SELECT " + view + ".* from " + view + " WHERE (";
                        if (sSetClause != null)
                        {
                            filter = filter + sSetClause;
                        }
                        if (sExtension != null)
                        {
                            filter = filter + " AND " + sExtensionClause;
                        }
                        if (sNameClause != null)
                        {
                            filter = filter + " AND " + sNameClause;
                        }
                        filter = filter + " AND " + sStatusClause;
                        if (sDateClause != null)
                        {
                            filter = filter + sDateClause;
                        }
                        filter = filter + ") ";
                    }
                    try
                    {
                        Manager.WriteLog("QUERY 8 - " + filter);
                        // The connection stays open so the returned reader can read from it.
                        SqlConnection connection = new SqlConnection(_ConnString);
                        SqlCommand command = new SqlCommand(filter, connection);
                        connection.Open();
                        reader = command.ExecuteReader();
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in QUERY 8 - " + ex.Message);
                    }
                }
                catch (Exception ex)
                {
                    Manager.WriteLog("Error in RestoreQuery_SQL() - " + ex.Message);
                }
            }
            // reader is null when the "-1" query, QUERY 8, or any earlier unhandled step failed.
            return reader;
        }


        /// <summary>
        /// Puts the search form back to its starting state. It clears the tree, the restore list,
        /// the grid, the progress lists and the stored clauses, returns the combos to their first
        /// entry, and clears the file marks. Exceptions are swallowed, so a failed step leaves the
        /// rest of the reset undone.
        /// </summary>
        private void btnAdd_Click(object sender, EventArgs e)
        {
            try
            {
                btnSearch.Enabled = true;
                tvwSelection.Nodes.Clear();
                cRestoreList.Clear();
                lblFilesSelected.Text = "";
                lblDFilesSelected.Visible = false;
                lblBytesSelected.Text = "";
                lblDBytesSelected.Visible = false;
                // The grid is torn down only when it has rows. Its columns and child controls are
                // removed as well, so the next bind rebuilds them.
                if (sgFiles.Rows.Count > 0)
                {
                    sgFiles.DataSource = null;
                    sgFiles.Rows.Clear();
                    sgFiles.Clear_BindingList();
                    sgFiles.Refresh();
                    sgFiles.Enabled = false;
                    sgFiles.Columns.Clear();
                    sgFiles.Controls.Clear();
                }
                lblSearchFile.Visible = false;
                txtSearchFile.Visible = false;
                chkRestoreAll.Enabled = true;
                txtSearchString.Text = "";
                cmbBackupset.SelectedIndex = 0;
                cmbDate.SelectedIndex = 0;
                cmbBackupLocation.SelectedIndex = 0;
                chkLatest.Checked = true;
                chkRestoreAll.Checked = false;
                chkShowPermission.Checked = false;
                chkRestorePermissionFile.Checked = false;
                EProgressGLList.Items.Clear();
                RProgressGLList.Items.Clear();
                sWhereClause = "";
                sGroupByClause = "";
                sOrderByClause = "";
                // Resetting lngSetID matters because btnSearch_Click replaces it only when a
                // specific backup set is chosen.
                lngSetID = 0L;
                lblStatus.Text = "";
                ClearMarkedFiles();
                // Clearing ResumeRestore makes the next search start fresh rather than resume.
                Manager.ResumeRestore = false;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Runs a search from the current form values. Controls are disabled while it works and
        /// re-enabled at the end of the handler. The restore-all path marks files through
        /// SearchFiles and starts the restore straight away. The other path rebuilds the tree so
        /// the user can pick files.
        /// </summary>
        private void btnSearch_Click(object sender, EventArgs e)
        {
            this.EnableControls(false);
            Manager.strLPBSID = "";
            tvwSelection.Nodes.Clear();
            cRestoreList.Clear();
            lblFilesSelected.Text = "";
            lblBytesSelected.Text = "";
            string sMask = txtSearchString.Text;
            EProgressGLList.Items.Clear();
            RProgressGLList.Items.Clear();
            Manager.RestoreAll = false;
            btnSearch.Enabled = false;
            chkRestoreAll.Enabled = false;
            this.Refresh();
            // For restore-all, the tree is disabled because selection is not made by hand, and
            // SearchFiles is called with mask and 0.
            if (chkRestoreAll.Checked)
            {
                Manager.RestoreAll = true;
                tvwSelection.Enabled = false;
                this.SearchFiles(sMask, 0);
            }
            else
            {
                this.InitiateConnection();
                this.Reset_Marked_Files();
                chkRestoreAll.Enabled = false;
                tvwSelection.Enabled = true;
                // Date drops the time of day, so both bounds are midnight. The text round trip
                // formats and parses with the same cEnglishCulture, so the date itself is
                // unchanged.
                dtFrom = Convert.ToDateTime(dtpFrom.Value.Date.ToString(cEnglishCulture), cEnglishCulture.DateTimeFormat);
                dtTo = Convert.ToDateTime(dtpTo.Value.Date.ToString(cEnglishCulture), cEnglishCulture.DateTimeFormat);
                this.AddView_FullCatalog();
                this.check_View_Marked_Count();
                bAllDate = false;
                bAllSets = false;
                // When the set combo says "All", lngSetID keeps its current value, which
                // btnAdd_Click resets to 0.
                if (cmbBackupset.Text.Trim() != "All")
                {
                    lngSetID = this.getBackupSetID(cmbBackupset.Text.Trim());
                }
                Manager.WriteLog("lngSetID - " + lngSetID.ToString());
                sBackupLoc = cmbBackupLocation.Text;
                Manager.BackupLocation = sBackupLoc;
                // bAllDate and bAllSets come from the combo text "All". bAllDate makes the query
                // skip every date clause.
                if (cmbDate.Text == "All")
                {
                    bAllDate = true;
                }
                if (cmbBackupset.Text == "All")
                {
                    bAllSets = true;
                }
                sWhereClause = "";
                sOrderByClause = "";
                sGroupByClause = "";
                if (sgFiles.Rows.Count > 0)
                {
                    sgFiles.DataSource = null;
                    sgFiles.Rows.Clear();
                    sgFiles.Clear_BindingList();
                    sgFiles.Refresh();
                    sgFiles.Enabled = false;
                }
                // The mask is passed twice, once as the search mask and once as the final
                // argument.
                this.Bind_Treeview(lngSetID, chkLatest.Checked, sMask, dtFrom, dtTo, bAllSets, bAllDate, cmbDate.Text, sBackupLoc, sMask);
            }
            // After restore-all, the selected count and size are shown, RestoreClick starts the
            // restore, and tmrRestore is enabled.
            if (chkRestoreAll.Checked)
            {
                Manager.WriteLog("cRestoreList Count - " + cRestoreList.Count.ToString());
                lblFilesSelected.Text = cRestoreList.Count.ToString();
                lblBytesSelected.Text = Manager.FileSize(cRestoreList.RestoreSize);
                lblFilesSelected.Visible = true;
                lblDFilesSelected.Visible = true;
                lblDBytesSelected.Visible = true;
                lblBytesSelected.Visible = true;
                lblStatus.Text = "File(s) selected for restore : " + cRestoreList.Count.ToString() + " file(s).";
                this.Refresh();
                this.RestoreClick(e);
                tmrRestore.Enabled = true;
                this.OnRestoreStarted(e);
            }
            this.EnableControls(true);
        }
        /// <summary>
        /// Only nodes whose text has no ':' and does not contain strTopNode change image. Such a
        /// node takes image 1 unless it already shows image 2, which it keeps.
        /// </summary>
        private void tvwSelection_AfterSelect(object sender, TreeViewEventArgs e)
        {
            try
            {
                if (!e.Node.Text.Contains(":") && !e.Node.Text.Contains(strTopNode))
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
            }
            catch
            {
            }
        }
        /// <summary>
        /// Marks or unmarks files when a tree node's check changes, then rebinds the grid and
        /// refreshes the marked count. Exceptions are logged. The cursor is restored, and the
        /// status line is updated afterwards in every case.
        /// </summary>
        private void tvwSelectionAfterCheck(object sender, TreeViewEventArgs e)
        {
            Cursor cursor = this.Cursor;
            this.Cursor = Cursors.WaitCursor;
            try
            {
                // DoEvents lets the form repaint and handle input between the marking steps.
                Application.DoEvents();
                if (e.Node.Checked)
                {
                    tvwSelection.SelectedNode = e.Node;
                    if (e.Node.Parent != null)
                    {
                        // On check, only a child whose parent is unchecked is marked here. For a
                        // child of a checked parent, nothing is marked in this branch.
                        if (!e.Node.Parent.Checked)
                        {
                            string fullPath = e.Node.FullPath;
                            // The "Data Files\" root text is removed so the path passed to
                            // MarkFilesForRestore and BindGrid starts below that root.
                            if (fullPath.StartsWith("Data Files\\"))
                            {
                                fullPath = fullPath.Replace("Data Files\\", "");
                            }
                            Manager.WriteLog("Node checked(1) - " + fullPath);
                            Application.DoEvents();
                            this.MarkFilesForRestore(fullPath, true);
                            Application.DoEvents();
                            this.BindGrid(fullPath, e.Node.Checked, this.strResumeMask);
                            Application.DoEvents();
                            this.get_Marked_Count();
                        }
                    }
                    else if (e.Node.Nodes.Count > 0)
                    {
                        // A checked root node with children marks each child path separately and
                        // collects the paths for a single grid bind.
                        string path = "";
                        for (int index = 0; index < e.Node.Nodes.Count; index++)
                        {
                            Application.DoEvents();
                            try
                            {
                                path = e.Node.Nodes[index].FullPath;
                                if (path.StartsWith("Data Files\\"))
                                {
                                    path = path.Replace("Data Files\\", "");
                                }
                                Manager.WriteLog("Node checked(1) - " + path);
                                // When strResumeMask contains "-1", marking is skipped, but the
                                // paths are still collected for the grid.
                                if (!this.strResumeMask.Contains("-1"))
                                {
                                    this.MarkFilesForRestore(path, true);
                                }
                                // sMultiDrives joins the paths with '*'. "C:" followed by "D:"
                                // gives "C:*D:", and a path already contained in the string is not
                                // added twice. The field is not cleared in this handler, so it
                                // keeps paths from earlier checks.
                                if (string.IsNullOrEmpty(this.sMultiDrives))
                                {
                                    this.sMultiDrives = path;
                                }
                                else if (!this.sMultiDrives.Contains(path))
                                {
                                    this.sMultiDrives = this.sMultiDrives + "*" + path;
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }
                        this.BindGrid(this.sMultiDrives, e.Node.Checked, this.strResumeMask);
                        this.get_Marked_Count();
                    }
                }
                else
                {
                    tvwSelection.SelectedNode = e.Node;
                    // Unchecking a child unmarks its path and rebinds the grid; the checked-parent
                    // and unchecked-parent branches do the same work.
                    if (e.Node.Parent != null)
                    {
                        if (!e.Node.Parent.Checked)
                        {
                            string sNodePath = e.Node.FullPath;
                            if (sNodePath.StartsWith("Data Files\\"))
                            {
                                sNodePath = sNodePath.Replace("Data Files\\", "");
                            }
                            Manager.WriteLog("Node checked(2) - " + sNodePath);
                            this.MarkFilesForRestore(sNodePath, false);
                            this.BindGrid(sNodePath, e.Node.Checked, this.strResumeMask);
                            this.get_Marked_Count();
                        }
                        else
                        {
                            string nodePath = e.Node.FullPath;
                            if (nodePath.StartsWith("Data Files\\"))
                            {
                                nodePath = nodePath.Replace("Data Files\\", "");
                            }
                            Manager.WriteLog("Node checked(2) - " + nodePath);
                            this.MarkFilesForRestore(nodePath, false);
                            this.BindGrid(nodePath, e.Node.Checked, this.strResumeMask);
                            this.get_Marked_Count();
                        }
                    }
                    else if (e.Node.Nodes.Count > 0)
                    {
                        // Unchecking a root unmarks every child path. BindGrid then receives
                        // childPath, which holds the last child's path after the loop.
                        string childPath = "";
                        for (int childIndex = 0; childIndex < e.Node.Nodes.Count; childIndex++)
                        {
                            Application.DoEvents();
                            try
                            {
                                childPath = e.Node.Nodes[childIndex].FullPath;
                                if (childPath.StartsWith("Data Files\\"))
                                {
                                    childPath = childPath.Replace("Data Files\\", "");
                                }
                                Manager.WriteLog("Node checked(1) - " + childPath);
                                this.MarkFilesForRestore(childPath, false);
                            }
                            catch (Exception)
                            {
                            }
                        }
                        this.BindGrid(childPath, e.Node.Checked, this.strResumeMask);
                        this.get_Marked_Count();
                    }
                }
            }
            catch (Exception exception)
            {
                Manager.WriteLog(exception.Message);
            }
            // While CheckChildren runs, bLoading is true, so any AfterCheck raised for other nodes
            // during it skips this block. The cascade therefore runs only from the outermost call.
            // The node is collapsed before and after.
            if (!bLoading)
            {
                bLoading = true;
                e.Node.Collapse();
                if (e.Node.Checked)
                {
                    this.CheckChildren(e.Node);
                }
                else
                {
                    this.CheckChildren(e.Node);
                }
                e.Node.Collapse();
                bLoading = false;
            }
            this.Cursor = cursor;
            // With bLoadCustom, the status texts come from the restore section of the language
            // file, with the English strings as defaults.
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
            // A non-zero cRestoreList count is shown and also calls SearchFinishedDelegate.
            // Otherwise lngFilesSelected is shown and that delegate is not called.
            if ((cRestoreList != null) && (cRestoreList.FileCount != 0L))
            {
                this.AddStatus(sMsg1 + cRestoreList.FileCount.ToString() + sMsg2);
                this.SearchFinishedDelegate();
            }
            else
            {
                this.AddStatus(sMsg1 + this.lngFilesSelected + sMsg2);
            }
            // Once the selection is handled, the tree-binding thread is aborted if it is still
            // running.
            if (this.th_BindTreeView.IsAlive)
            {
                this.th_BindTreeView.Abort();
            }
        }

        /// <summary>
        /// The table is cached in dtFiles so that txtSearchFile_KeyDown can filter it without
        /// another database call.
        /// </summary>
        public DataTable LoadDatas(string squery)
        {
            this.dtFiles = this.get_Data(squery);
            return this.dtFiles;
        }
        /// <summary>
        /// The header checkbox applies its state to every row in the grid and marks each row by the
        /// value in column 1, its catalogue ID.
        /// </summary>
        private void chkboxSelect_CheckedChanged(object sender, EventArgs e)
        {
            try
            {
                for (int i = 0; i < this.sgFiles.RowCount; i++)
                {
                    // Controls.Find searches the grid's child controls recursively and takes the
                    // first match named chkboxSelect. Its state is copied into column 0 of each
                    // row.
                    this.sgFiles[0, i].Value = ((CheckBox)this.sgFiles.Controls.Find("chkboxSelect", true)[0]).Checked;
                    // Converting a bool Value with ToString passes "True" or "False" as the mark
                    // flag.
                    this.MarkFilesForRetore(Convert.ToInt32(this.sgFiles[1, i].Value), this.sgFiles[0, i].Value.ToString(), "");
                }
                Application.DoEvents();
                // EndEdit commits the cell changes before get_Marked_Count refreshes the totals.
                this.sgFiles.EndEdit();
                this.get_Marked_Count();
            }
            catch (Exception)
            {
            }
        }
        private void sgFiles_CellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
        }

        /// <summary>
        /// Handles clicks on the check box column only and marks that row by its ID in column 1.
        /// </summary>
        private void sgFiles_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            try
            {
                Manager.WriteLog("sgFiles_CellContentClick");
                if (e.ColumnIndex == 0)
                {
                    // FormattedValue still holds the value from before this click, so the opposite
                    // is passed. A box that was checked is unmarked with "false", and an unchecked
                    // one is marked with "true".
                    bool bChecked = (bool)this.sgFiles[0, e.RowIndex].FormattedValue;
                    if (bChecked)
                    {
                        this.MarkFilesForRetore(Convert.ToInt32(this.sgFiles[1, e.RowIndex].Value), "false", "");
                    }
                    else
                    {
                        this.MarkFilesForRetore(Convert.ToInt32(this.sgFiles[1, e.RowIndex].Value), "true", "");
                    }
                    this.sgFiles.EndEdit();
                    this.get_Marked_Count();
                }
            }
            catch (Exception)
            {
            }
        }
        private void tvwSelection_Click(object sender, EventArgs e)
        {
        }
        /// <summary>
        /// Acts only on Enter. It filters the cached dtFiles by file name and rebinds the paged
        /// grid.
        /// </summary>
        private void txtSearchFile_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                this.lblStatusMessage.Visible = false;
                try
                {
                    // Nothing is filtered until LoadDatas has filled dtFiles with at least one
                    // row.
                    if ((this.dtFiles != null) && (this.dtFiles.Rows.Count > 0))
                    {
                        this.lblStatusMessage.Text = "Loading file(s),Please Wait...";
                        this.lblStatusMessage.Visible = true;
                        this.sgFiles.DataSource = null;
                        this.sgFiles.Rows.Clear();
                        this.sgFiles.Clear_BindingList();
                        this.sgFiles.Refresh();
                        this.sgFiles.Visible = false;
                        if (this.txtSearchFile.Text.Trim() != "")
                        { 
                            DataTable dt = new DataTable();
                            // The DataView filter is a LIKE on the Files column with '%' on both
                            // sides, so "report" matches any name containing it. Apostrophes are
                            // doubled to keep the filter string valid. ToTable copies only the
                            // matching rows.
                            this.dtFiles.DefaultView.RowFilter = $"Files Like '%{this.txtSearchFile.Text.Trim().Replace("'", "''")}%'";
                            dt = this.dtFiles.DefaultView.ToTable();
                            this.sgFiles.PageSize = 1000;
                            this.sgFiles.SetPagedDataSource(dt, this.bindingNavigator1);
                        }
                        else
                        {
                            // A blank search binds the whole dtFiles table instead of the filtered
                            // view, so every row comes back.
                            this.sgFiles.PageSize = 1000;
                            this.sgFiles.SetPagedDataSource(this.dtFiles, this.bindingNavigator1);
                        }
                        // Column layout: 0 is the 40-pixel check box, 1 is the hidden ID, 2 is the
                        // read-only date, and 3 takes the remaining width. On an 800-pixel grid,
                        // column 3 gets 800 - 130 - 40 = 630.
                        if ((this.sgFiles.RowCount > 0) && (this.sgFiles != null))
                        {
                            this.lblStatusMessage.Visible = true;
                            this.sgFiles.Columns[0].Width = 40;
                            this.sgFiles.Columns[1].Visible = false;
                            this.sgFiles.Columns[2].Width = 130;
                            this.sgFiles.Columns[2].DefaultCellStyle.Format = "MM/dd/yyyy hh:mm:ss tt";
                            this.sgFiles.Columns[2].ReadOnly = true;
                            this.sgFiles.Columns[2].Visible = true;
                            this.sgFiles.Columns[3].Visible = true;
                            this.sgFiles.Columns[3].ReadOnly = true;
                            this.sgFiles.Columns[3].Width = (this.sgFiles.Width - this.sgFiles.Columns[2].Width) - this.sgFiles.Columns[0].Width;
                            this.sgFiles.Visible = true;
                            this.lblStatusMessage.Visible = false;
                        }
                        else
                        {
                            this.lblStatusMessage.Text = "No matching records found...";
                            this.lblStatusMessage.Visible = true;
                        }
                    }
                }
                catch (Exception exception)
                {
                    MessageBox.Show(exception.Message);
                }
            }
            // This line runs after every key, not only Enter, so the status message is hidden when
            // the handler returns.
            this.lblStatusMessage.Visible = false;
        }
    }
}
