/*
 * Adds an integer FileIndex column to the Catalog table of an MDB database (through OleDb) or an
 * MSSQL database (through SqlClient) and sets it to 0 on every row, and holds _bkup variants of
 * the restore timer tick, the list refresh and the progress row update. add_FileIndex_Column reads
 * one Catalog row through get_Data, tests it with CheckColumnExists, then calls
 * AddFieldsWithDefault and UpdateFieldsWithDefault, and each helper opens its own connection from
 * _ConnString. The timer variant steps a restore forward using shared fields: bOperationinProgress
 * guards its body, cRestoreList holds the counters and the DownloadinProgress flag, and downloads
 * are queued on the thread pool. The refresh methods copy each cRestore's status and sizes into
 * the ProgressGLList and RProgressGLList grids.
 */
using System;
using System.Collections;
using System.Threading;
using System.Windows.Forms;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Security.Cryptography;
using Microsoft.Win32;
using GlacialComponents.Controls;

namespace Restore.UIControls
{
    /// <summary>
    /// Summary description for RestoreUIControl.
    /// </summary>
    public partial class RestoreUIControl : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Adds an integer FileIndex column to Catalog, set to 0 on every row, unless the column
        /// already exists. The table is filled with at most one row of Catalog, so nothing is added
        /// while Catalog has no rows.
        /// </summary>
        void add_FileIndex_Column()
        {
            // A SELECT * result carries every Catalog column even when it holds one row, so one
            // row is enough to read the column list; the row itself matters only because
            // CheckColumnExists needs Rows.Count above zero.
            DataTable dtCatalog = get_Data("SELECT TOP 1 * FROM Catalog");
            string colExists = "";
            int retVal = 0;
            int retFDVal = 0;

            try
            {
                // The null test covers a get_Data call that yields no table; in that case, as with
                // an empty table, nothing is added and nothing is logged.
                if (dtCatalog != null && dtCatalog.Rows.Count > 0)
                {
                    // The name test is case-sensitive, so a column spelled "fileindex" is reported
                    // missing and the ALTER TABLE below is tried against it anyway.
                    colExists = CheckColumnExists(dtCatalog, "FileIndex");
                    if (String.IsNullOrEmpty(colExists))
                    {
                        // The MSSQL-style type name is passed as the SQL type, and
                        // AddFieldsWithDefault uses that one for both database kinds.
                        retVal = AddFieldsWithDefault("Catalog", "FileIndex", "Number", "Int");
                        // The UPDATE runs whether or not the ALTER succeeded; if the column was
                        // not added, the UPDATE fails inside UpdateFieldsWithDefault, is logged
                        // there, and returns 0 rather than throwing into this catch.
                        try
                        {
                            // The default is passed as the string "0", so AddWithValue makes a
                            // string parameter and the database converts it to the Int column.
                            retFDVal = UpdateFieldsWithDefault("Catalog", "FileIndex", "0");
                        }
                        catch (Exception ex)
                        {
                            Manager.WriteLog("Excp(add_FileIndex) - " + ex.Message);
                        }
                        // This message is written even when the add or the update failed, because
                        // both helpers log their errors and return instead of throwing.
                        Manager.WriteLog("Column FileIndex added successfully to Catalog table.");
                    }
                }
            }
            catch (Exception e)
            {
                // Exceptions from get_Data or from the logging calls above end here, so a failed
                // column check only writes a log line.
                Manager.WriteLog("Excp(add_FileIndex) - " + e.Message);
            }
        }

        /// <summary>
        /// Returns "Exists" when the table has at least one row and a column named colName. It
        /// returns null for a missing column, for a table with no rows even if the column is there,
        /// and on any exception. The name comparison is ordinal and case-sensitive.
        /// </summary>
        private string CheckColumnExists(DataTable dTable, string colName)
        {
            // retStr stays null unless a match is found; "Exists" is the only non-null value this
            // method returns.
            string retStr = null;
            // The loop resets found to 0 on each column that does not match and breaks on the
            // first match, so found ends at 1 only when the loop stopped on the match. For columns
            // ID, Name, FileIndex it goes 0, 0, 1, then breaks.
            int found = 0;
            try
            {
                // With no rows the loop is skipped and found stays 0, so the method returns null
                // even when the column is in the schema.
                if (dTable.Rows.Count > 0)
                {
                    foreach (DataColumn column in dTable.Columns)
                    {
                        if (column.ColumnName == colName)
                        {
                            retStr = "Exists";
                            found = 1;
                            break;
                        }
                        else
                        {
                            found = 0;
                        }
                    }
                }
                if (found == 0)
                {
                    retStr = null;
                }
            }
            catch (Exception)
            {
                // A null dTable throws NullReferenceException at dTable.Rows and lands here,
                // giving null just as a missing column does.
                retStr = null;
            }
            return retStr;
        }

        /// <summary>
        /// Runs ALTER TABLE ... ADD against the database kind in Manager.DBType and returns the
        /// ExecuteNonQuery result. For any other kind it does nothing and returns 0. The names are
        /// joined into the SQL text directly, so they must be valid identifiers.
        /// </summary>
        private int AddFieldsWithDefault(string TableName, string FieldName, string MDBType, string SQLType)
        {
            // retVal stays 0 for a DBType that is neither MDB nor MSSQL and for any failure caught
            // inside either branch.
            int retVal = 0;
            string strSQL = "";
            try
            {
                // strSQL, built with the SQL type, is the text that always runs. testSQL, built
                // with the MDB type, is never executed.
                strSQL = @"ALTER TABLE [" + TableName + "] ADD " + FieldName + " " + SQLType;
                string testSQL = @"ALTER TABLE [" + TableName + "] ADD " + FieldName + " " + MDBType;

                // The branch is chosen from Manager.DBType alone; the same strSQL text runs on
                // both kinds.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    OleDbConnection connection;
                    OleDbCommand command;
                    try
                    {
                        // The using block disposes, and so closes, the connection even when
                        // ExecuteNonQuery throws, so the explicit Close below matters only on
                        // success.
                        using (connection = new OleDbConnection(_ConnString))
                        {
                            command = new OleDbCommand(strSQL, connection);
                            connection.Open();
                            // ExecuteNonQuery returns -1 for statements other than INSERT, UPDATE
                            // and DELETE, so a successful ALTER TABLE leaves retVal at -1 and a
                            // failure caught just below leaves it at 0.
                            retVal = command.ExecuteNonQuery();
                            connection.Close();
                            command = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        // Logging here keeps the failure from reaching the outer catch, so retVal
                        // is not changed by this path.
                        Manager.WriteLog("Excp(AddFieldsWithDefault) - " + ex.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    // Same steps as the MDB branch using SqlClient, with an unlimited command
                    // timeout added.
                    SqlConnection connection;
                    SqlCommand command;
                    try
                    {
                        using (connection = new SqlConnection(_ConnString))
                        {
                            command = new SqlCommand(strSQL, connection);
                            // A CommandTimeout of 0 means the command waits with no time limit,
                            // because altering a large table can take a long time.
                            command.CommandTimeout = 0;
                            connection.Open();
                            retVal = command.ExecuteNonQuery();
                            connection.Close();
                            command = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(AddFieldsWithDefault) - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                // Only an exception outside both inner try blocks reaches here; retVal then
                // becomes 1 when the exception carries a message and 0 when the message is empty.
                Manager.WriteLog("Excp(AddFieldsWithDefault) - " + ex.Message);
                if (ex.Message == "")
                {
                    retVal = 0;
                }
                else
                {
                    retVal = 1;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Sets the column to Value on every row of the table, because the UPDATE has no WHERE
        /// clause. The value goes in as a parameter, and a null Value becomes an empty string.
        /// Returns the number of rows affected, or 0 on failure.
        /// </summary>
        private int UpdateFieldsWithDefault(string TableName, string FieldName, string Value)
        {
            // 0 is also the result for a DBType that is neither MDB nor MSSQL, so a caller cannot
            // tell "no rows" from "not run".
            int retVal = 0;
            string strSQL = "";
            try
            {
                // With TableName Catalog and FieldName FileIndex this builds UPDATE [Catalog] SET
                // [FileIndex] = @Value; unlike the ALTER text, the field name is bracketed here.
                strSQL = @"UPDATE [" + TableName + "] SET [" + FieldName + "] = @Value";
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    OleDbConnection connection;
                    OleDbCommand command;
                    try
                    {
                        using (connection = new OleDbConnection(_ConnString))
                        {
                            command = new OleDbCommand(strSQL, connection);
                            // OleDb binds parameters by their position, not their name, so the
                            // single @Value placeholder still lines up with this one parameter.
                            command.Parameters.AddWithValue("@Value", Value ?? "");
                            connection.Open();
                            // With no WHERE clause the count is the table's row count, so a
                            // Catalog of 1,200 rows returns 1200.
                            retVal = command.ExecuteNonQuery();
                            connection.Close();
                            command = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(UpdateFieldsWithDefault) - " + ex.Message);
                    }

                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    SqlConnection connection;
                    SqlCommand command;
                    try
                    {
                        using (connection = new SqlConnection(_ConnString))
                        {
                            command = new SqlCommand(strSQL, connection);
                            command.Parameters.AddWithValue("@Value", Value ?? "");
                            // Only the MSSQL command drops its time limit; the OleDb command in
                            // the other branch keeps its default timeout.
                            command.CommandTimeout = 0;
                            connection.Open();
                            retVal = command.ExecuteNonQuery();
                            connection.Close();
                            command = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(UpdateFieldsWithDefault) - " + ex.Message);
                    }
                }
            }
            catch (Exception)
            {

            }
            return retVal;
        }

        /// <summary>
        /// This is an older copy of tmrRestore_Tick that picks the next file inline instead of
        /// calling RestoreLoop. When the restore finishes with errors, it reports that status
        /// instead of retrying.
        /// </summary>
        private void tmrRestore_Tick_bkup(object sender, System.EventArgs e)
        {
            // bFirstRun is never cleared in this method, so the old permission files are deleted
            // on every tick for as long as that flag stays set.
            if (bFirstRun)
            {
                DeleteOldPermissionFiles();
            }
            // bOperationinProgress is the reentry guard: a tick that arrives before an earlier
            // tick has finished its body skips all of it instead of running the steps twice.
            if (!bOperationinProgress)
            {
                bOperationinProgress = true;
                // bLoginStatus caches a successful login, so DoLogin(true) is called only until it
                // first returns true.
                if ((!bLoginStatus))
                    bLoginStatus = DoLogin(true);

                // The result of FTPConnected is not used here; the connect decision below reads
                // Manager.bSReConnect instead.
                cRestoreList.FTPConnected();

                // On a failed connection the list logs out, releases its FTP component, and the
                // grids are refreshed before the timer stops.
                if (!Manager.bSReConnect)
                {
                    AddStatus("Failed to connect to server");
                    cRestoreList.Logout();
                    cRestoreList.ReleaseFTPComponent();
                    UpdateAllItems();
                    tmrRestore.Enabled = false;
                    // The guard must be cleared before returning, or a later re-enabled timer
                    // would skip its body on every tick.
                    bOperationinProgress = false;
                    return;
                }

                try
                {
                    // On cancel the timer is left enabled, so later ticks take this branch again
                    // while ProcessCancelled stays set.
                    if (Manager.ProcessCancelled == true)
                    {
                        cRestoreList.Logout();
                        Manager.CanClose = true;
                        cRestoreList.ReleaseFTPComponent();
                        OnCancelled(e);
                    }
                    else if (cRestoreList.Count > 0)
                    {
                        // Downloads keep running while either the ordinary files or the base
                        // downloads are short of their totals. A base download is always taken
                        // first, and ordinary files start only after every base download has
                        // finished or failed.
                        if (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count || cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
                        {
                            // New work is picked only while no download is marked in progress, so
                            // at most one download starts per tick.
                            if ((!cRestoreList.DownloadinProgress))
                            {
                                // The next file is fetched and FileInfoRequested is raised for it
                                // first; cRestItem is then replaced by whichever base or ordinary
                                // download is picked below.
                                cRestItem = cRestoreList.getNextFile();
                                if (cRestItem != null)
                                {
                                    fArgs = new FileEventArgs(cRestItem);
                                    OnFileInfoRequested(fArgs);
                                }
                                // With bLoadCustom set, the status text comes from the language
                                // file's restore section under key Msg2, falling back to the
                                // built-in text.
                                if (bLoadCustom) AddStatus(GetIniFileString(langfile, "restore", "Msg2", "Restore in Progress..."));
                                else AddStatus("Restore in Progress...");

                                if (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
                                {
                                    cRestItem = cRestoreList.getNextBaseDownload();
                                    if (cRestItem != null)
                                    {
                                        // Setting DownloadinProgress before queuing keeps the next
                                        // tick from picking a second item while this one is being
                                        // started.
                                        cRestoreList.DownloadinProgress = true;
                                        cRestoreList.RestoreClass = cRestItem;

                                        // bLocal and bCloud are tested right after this call, so
                                        // UpdateLocations must run before that branch.
                                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                                        Manager.WriteLog("UpdateLocations(1) - " + cRestoreList.bLocal);

                                        // A local or cloud store needs no server login. When
                                        // bSkipServerAuth is set and the store is neither local
                                        // nor cloud, nothing is queued, but DownloadinProgress
                                        // stays true.
                                        if (cRestoreList.bLocal || cRestoreList.bCloud)
                                        {
                                            // RestoreBaseFTP runs on a pool thread with the shared
                                            // state object, so the tick returns while the download
                                            // is still going.
                                            ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                        }

                                        else if (!cRestoreList.bSkipServerAuth)
                                        {
                                            if ((!bLoginStatus))
                                                bLoginStatus = DoLogin(true);

                                            if (cRestoreList.FTPConnected())
                                            {
                                                ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                            }
                                            else
                                            {
                                                // The item stays undownloaded and the flag is
                                                // cleared, so the next tick picks a file again after
                                                // this forced logout and login.
                                                AddStatus("Unable to connect to server..");
                                                cRestoreList.DownloadinProgress = false;
                                                DoLogin(false);
                                                DoLogin(true);
                                                cRestoreList.FTPConnected();
                                            }
                                        }


                                        // The progress row is refreshed even when nothing was
                                        // queued, so the item shows its current stage in the grid.
                                        UpdateProgressItem(cRestItem);
                                    }
                                }
                                else
                                {
                                    // Ordinary downloads are picked only once every base download
                                    // has finished or failed.
                                    cRestItem = cRestoreList.getNextDownload();
                                    if (cRestItem != null)
                                    {
                                        cRestoreList.DownloadinProgress = true;
                                        cRestoreList.RestoreClass = cRestItem;

                                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                                        Manager.WriteLog("UpdateLocations(2) - " + cRestoreList.bLocal);

                                        if (cRestoreList.bLocal || cRestoreList.bCloud)
                                        {
                                            Manager.WriteLog("Local & Cloud - " + cRestoreList.bLocal + ", " + cRestoreList.bCloud);
                                            // RestoreFTP is the ordinary-file counterpart of
                                            // RestoreBaseFTP and is queued the same way.
                                            ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreFTP), state);
                                        }
                                        else if (!cRestoreList.bSkipServerAuth)
                                        {
                                            if ((!bLoginStatus))
                                                bLoginStatus = DoLogin(true);

                                            if (cRestoreList.FTPConnected())
                                            {
                                                ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreFTP), state);
                                            }
                                            else
                                            {
                                                AddStatus("Unable to connect to server..");
                                                cRestoreList.DownloadinProgress = false;
                                                DoLogin(false);
                                                DoLogin(true);
                                                cRestoreList.FTPConnected();
                                            }
                                        }

                                        UpdateProgressItem(cRestItem);
                                    }
                                }
                            }
                        }
                        // One extraction starts per tick while fewer items are restored or failed
                        // than downloaded or failed. With 3 downloads done and 1 restore done, 1 <
                        // 3, so an extraction starts; while Manager.bBlockingDecryption is set
                        // none starts and the counts stay put.
                        if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
                        {
                            try
                            {
                                if (!Manager.bBlockingDecryption)
                                {
                                    // The extract count is raised before StartRestore, and any
                                    // exception from either call is swallowed, so a failed start
                                    // does not end the tick.
                                    cRestoreList.IncrementExtractCount();
                                    StartRestore();
                                }
                            }
                            catch (Exception) { }
                        }
                        else if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0 && cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)
                        {

                            // This branch needs at least one finished restore, restore totals
                            // equal to download totals, and downloads covering Count. With Count
                            // 5, 4 downloads done and 1 failed, 4 restores done and 1 failed: 5
                            // equals 5 and 5 >= 5, so it is taken.
                            Manager.WriteLog("Step 2");

                            // bExchRestoreinProgress lets ExchangeRestore start only once, and the
                            // finish branch below waits until that flag is false.
                            if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
                            {
                                bExchRestoreinProgress = true;
                                ExchangeRestore();
                            }
                            else if (cRestoreList.ExchRestoreCount() == 0 && !bExchRestoreinProgress && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)
                            {

                                // Completion refreshes the grids, shows the progress tab in the
                                // visible window, raises RestoreFinished and then picks the status
                                // message.
                                UpdateAllItems();
                                if (!bSilentInterface)
                                {
                                    tabRestoreProgress.Show();

                                }
                                OnRestoreFinished();
                                Manager.WriteLog("cRestoreList.RestoreErrorCount - " + cRestoreList.RestoreErrorCount.ToString());
                                Manager.WriteLog("hasExchangeRestoreErrors - " + hasExchangeRestoreErrors.ToString());
                                // A single file restore error or any Exchange restore error gives
                                // the with-errors message, and then the permission files are not
                                // restored.
                                if (cRestoreList.RestoreErrorCount > 0 || hasExchangeRestoreErrors)
                                {
                                    if (bLoadCustom) AddStatus(GetIniFileString(langfile, "restore", "Msg3", "Restore Completed With Errors."));
                                    else AddStatus("Restore Completed With Errors.");
                                }
                                else
                                {
                                    if (bLoadCustom) AddStatus(GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Complete."));
                                    else AddStatus("Restore Complete.");
                                    RestorePermissionFiles();
                                }
                                // Disabling the timer ends the tick loop; the List and Restore
                                // buttons are enabled again only in the visible window.
                                tmrRestore.Enabled = false;
                                if (!bSilentInterface)
                                {
                                    btnList.Enabled = true;
                                    btnRestore.Enabled = true;
                                }

                                if (Manager.bSysStateRestoreCompleted)
                                {
                                    if (bSilentInterface)
                                    {
                                        Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
                                    }
                                    else
                                    {
                                        MessageBox.Show("The Machine has to be restarted for the System State Restore to take effect.", "System State Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    }
                                    // The flag is reset after one notice, so the restart message
                                    // appears once per completed System State restore.
                                    Manager.bSysStateRestoreCompleted = false;
                                }
                            }
                        }
                        UpdateAllItems();
                    }
                    UpdateAllItems();
                }
                catch (Exception ex)
                {
                    // Exceptions from any step above are logged, and the guard is still cleared
                    // below, so one failed tick does not block later ones.
                    Manager.WriteLog("Error in Timer_Event, Error: " + ex.Message, 0);
                }
                bOperationinProgress = false;
            }
        }

        /// <summary>
        /// Older copy of UpdateAllItems. It refreshes each row of the per-file list, then updates
        /// the "Files" and "Bytes" total rows, creating them the first time. bUpdateAllItemRunning
        /// stops a nested call from running at the same time.
        /// </summary>
        private void UpdateAllItems_bkup()
        {
            // The silent window has no grids, so nothing is refreshed there.
            if (!bSilentInterface)
            {
                GLItem gli = null;
                cRestore cSRest;
                ArrayList gliRemove = new ArrayList();

                // bUpdateAllItemRunning stops a nested call from walking the grids while this one
                // is still running.
                if (!bUpdateAllItemRunning)
                {
                    bUpdateAllItemRunning = true;
                    GLItemCollection items = ProgressGLList.Items;
                    System.Collections.IEnumerator e = items.GetEnumerator();
                    // The first MoveNext only tests for an empty grid; Reset then rewinds so the
                    // while loop starts at the first row.
                    if (e.MoveNext())
                    {
                        e.Reset();
                        while (e.MoveNext())
                        {
                            gli = (GLItem)e.Current;
                            // The cast assumes every row's Tag holds a cRestore; a row tagged
                            // otherwise throws here.
                            cSRest = (cRestore)gli.Tag;
                            // Passing the row itself lets the update reuse it instead of searching
                            // the grid by tag.
                            UpdateProgressItem(cSRest, gli);

                            // A status of 4 or more means the item is finished. Status 5 is an
                            // error, so it is not marked as restored, but it is still removed from
                            // the list.
                            if (cSRest.Status >= 4)
                            {
                                Manager.WriteLog("cSRest.Status - " + cSRest.Status.ToString());
                                Manager.WriteLog("cSRest.FileName - " + cSRest.FileName.ToString());
                                if (cSRest.Status != 5)
                                    MarkFileRestored(cSRest.RcdID);

                                gliRemove.Add(gli);
                            }
                        }
                    }
                    // Rows are removed after the loop ends, because removing them while
                    // enumerating the collection would break the enumerator.
                    if (gliRemove.Count > 0)
                    {
                        foreach (GLItem gli1 in gliRemove)
                        {
                            ProgressGLList.Items.Remove(gli1);
                        }
                    }


                    // The totals grid either has its rows updated in place or, when it is empty,
                    // gets its two rows created.
                    items = RProgressGLList.Items;
                    System.Collections.IEnumerator enumerator = items.GetEnumerator();
                    if (enumerator.MoveNext())
                    {
                        enumerator.Reset();
                        while (enumerator.MoveNext())
                        {
                            gli = (GLItem)enumerator.Current;
                            // Rows are matched by their Text, so only rows named exactly "Files"
                            // and "Bytes" are updated.
                            if (gli.Text == "Files")
                            {
                                gli.SubItems[1].Text = cRestoreList.FileCount.ToString();
                                gli.SubItems[2].Text = cRestoreList.RestoreDoneCount.ToString();
                                gli.SubItems[3].Text = cRestoreList.RestoreErrorCount.ToString();
                            }
                            else if (gli.Text == "Bytes")
                            {
                                gli.SubItems[1].Text = Manager.FileSize(cRestoreList.RestoreSize);
                                gli.SubItems[2].Text = Manager.FileSize(cRestoreList.RestoredSize);
                                gli.SubItems[3].Text = Manager.FileSize(cRestoreList.NotRestoredSize);
                            }
                        }
                    }
                    else
                    {
                        // The first pass fills in only the total and done columns. The error
                        // column is filled in on later refreshes.
                        gli = RProgressGLList.Items.Add("Files");
                        gli.SubItems[1].Text = cRestoreList.FileCount.ToString();
                        gli.SubItems[2].Text = cRestoreList.RestoreDoneCount.ToString();

                        gli = RProgressGLList.Items.Add("Bytes");
                        gli.SubItems[1].Text = Manager.FileSize(cRestoreList.RestoreSize);
                        gli.SubItems[2].Text = Manager.FileSize(cRestoreList.RestoredSize);
                    }

                    // The flag is cleared only when nothing above throws; after an exception it
                    // stays set and later calls do no work.
                    bUpdateAllItemRunning = false;
                }
            }
        }

        /// <summary>
        /// Finds the list row tagged with cRest, comparing by reference, or adds a new row if none
        /// exists. It then writes the size, the stage, and a percentage clamped to the range 0 to
        /// 100. Status 0 is initializing, 1 and 2 are download, 3 and 4 are extract, and 5 and 7
        /// are errors.
        /// </summary>
        private void UpdateProgressItem_bkup(cRestore cRest)
        {
            if (!bSilentInterface)
            {
                // Update list or add new item
                bool bFound = false;
                // Progress starts at 0, so any status not handled below shows 0%.
                int Progress = 0;
                int PerCent = 0;
                GLItem gli = null;
                cRestore cSRest;
                GLItemCollection items = ProgressGLList.Items;
                System.Collections.IEnumerator enumerator = items.GetEnumerator();
                if (enumerator.MoveNext())
                {
                    enumerator.Reset();
                    while (enumerator.MoveNext())
                    {
                        gli = (GLItem)enumerator.Current;
                        cSRest = (cRestore)gli.Tag;
                        // Rows are matched by reference, so a different cRestore object with the
                        // same file still gets its own new row.
                        if (cSRest == cRest)
                        {
                            bFound = true;
                            break;
                        }
                    }
                }

                if (!bFound)
                {
                    // A new row shows the file name, then its path, and keeps cRest in Tag so
                    // later refreshes can find it.
                    gli = ProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
                    gli.SubItems[1].Text = FilePath(cRest.FileName);
                    gli.Tag = cRest;
                }

                gli.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);
                if (cRest.Status == RestoreStatus.Pending)
                {
                    if (bLoadCustom) gli.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
                    else gli.SubItems[3].Text = "Initializing";
                }
                else if (cRest.Status == RestoreStatus.Download || cRest.Status == RestoreStatus.DownloadComp)
                {
                    if (bLoadCustom) gli.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
                    else gli.SubItems[3].Text = "Download";
                }
                else if (cRest.Status == RestoreStatus.Extract || cRest.Status == RestoreStatus.ExtractComp)
                {
                    if (bLoadCustom) gli.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
                    else gli.SubItems[3].Text = "Extract";
                }
                else if (cRest.Status == RestoreStatus.ErrorsInCRC || cRest.Status == RestoreStatus.ErrorsInSize)
                {
                    gli.SubItems[3].Text = "Error in process";

                    // The error statuses also pass the item to UpdateErrorProgressItem after the
                    // stage column is set.
                    UpdateErrorProgressItem(cRest);
                }

                if (cRest.Status == RestoreStatus.Pending)
                    Progress = 0;
                else if (cRest.Status == RestoreStatus.Download)
                {
                    // The percentage is the bytes downloaded divided by the total prepared size.
                    // For example, 50 of 200 gives 25%. If these sizes are integer types, the
                    // division truncates to 0 before the multiplication by 100.
                    if ((cRest.PrepSize + cRest.bPrepSize) > 0)
                        Progress = Convert.ToInt32((((cRest.TotalDownload) / (cRest.PrepSize + cRest.bPrepSize)) * 100));
                    else if (cRest.TotalDownload <= 0)
                        Progress = 100;
                }
                else if (cRest.Status == RestoreStatus.Extract)
                {
                    // The guard checks the original sizes, but the divisor also adds the prepared
                    // sizes. For example, 300 extracted out of 100 prepared plus 500 original
                    // gives 50%.
                    if ((cRest.OrigSize + cRest.bOrigSize) > 0)
                        Progress = Convert.ToInt32((((cRest.TotalExtract) / (cRest.PrepSize + cRest.bPrepSize + cRest.OrigSize + cRest.bOrigSize)) * 100));
                    else if (cRest.TotalExtract <= 0)
                        Progress = 100;
                }
                else if (cRest.Status == RestoreStatus.DownloadComp || cRest.Status == RestoreStatus.ExtractComp || cRest.Status == RestoreStatus.ErrorsInCRC)
                    Progress = 100;

                // The clamp keeps the shown value between 0 and 100: a computed 130 shows as 100,
                // and -5 shows as 0.
                if (Progress > 100)
                    PerCent = 100;
                else if (Progress < 0)
                    PerCent = 0;
                else
                    PerCent = Progress;

                // Only running downloads and extracts show a percentage, such as "(25%) " followed
                // by SubStatus; other statuses show a fixed text or SubStatus alone.
                if (cRest.Status == RestoreStatus.Download || cRest.Status == RestoreStatus.Extract)
                    gli.SubItems[4].Text = "(" + PerCent + "%) " + cRest.SubStatus;
                else if (cRest.Status == RestoreStatus.DownloadComp || cRest.Status == RestoreStatus.ExtractComp)
                {
                    if (cRest.Status == RestoreStatus.DownloadComp)
                    {
                        // The built-in texts end with a period, while the language file's fallback
                        // texts do not.
                        if (bLoadCustom) gli.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
                        else gli.SubItems[4].Text = "Download Completed.";
                    }
                    else
                    {
                        if (bLoadCustom) gli.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
                        else gli.SubItems[4].Text = "Restore Completed.";
                    }
                }
                else
                    gli.SubItems[4].Text = cRest.SubStatus;
            }
        }

        /// <summary>
        /// Same as the single-argument overload, except that when currentItem is given, its row is
        /// reused instead of searched for by tag.
        /// </summary>
        private void UpdateProgressItem_bkup(cRestore cRest, GLItem currentItem)
        {
            if (!bSilentInterface)
            {
                // Update list or add new item
                bool bFound = false;
                int Progress = 0;
                int PerCent = 0;
                GLItem gli = null;
                int liSel = 0;
                // Without a row to reuse, the grid is searched by reference on Tag and a row is
                // added when none matches.
                if (currentItem == null)
                {
                    cRestore cSRest;
                    GLItemCollection items = ProgressGLList.Items;
                    System.Collections.IEnumerator enumerator = items.GetEnumerator();
                    if (enumerator.MoveNext())
                    {
                        enumerator.Reset();
                        while (enumerator.MoveNext())
                        {
                            gli = (GLItem)enumerator.Current;
                            cSRest = (cRestore)gli.Tag;
                            if (cSRest == cRest)
                            {
                                bFound = true;
                                break;
                            }
                        }
                    }
                    if (!bFound)
                    {
                        gli = ProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
                        gli.SubItems[1].Text = FilePath(cRest.FileName);
                        gli.Tag = cRest;
                    }
                }
                else
                {
                    // The passed row is looked up by its index, so the same row object is written
                    // to as in the search path.
                    liSel = ProgressGLList.Items.FindItemIndex(currentItem);
                    gli = ProgressGLList.Items[liSel];
                }

                // From here on each step repeats the single-argument overload line for line.
                gli.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);
                if (cRest.Status == RestoreStatus.Pending)
                {
                    if (bLoadCustom) gli.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
                    else gli.SubItems[3].Text = "Initializing";
                }
                else if (cRest.Status == RestoreStatus.Download || cRest.Status == RestoreStatus.DownloadComp)
                {
                    if (bLoadCustom) gli.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
                    else gli.SubItems[3].Text = "Download";
                }
                else if (cRest.Status == RestoreStatus.Extract || cRest.Status == RestoreStatus.ExtractComp)
                {
                    if (bLoadCustom) gli.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
                    else gli.SubItems[3].Text = "Extract";
                }
                else if (cRest.Status == RestoreStatus.ErrorsInCRC || cRest.Status == RestoreStatus.ErrorsInSize)
                {
                    gli.SubItems[3].Text = "Error in process";

                    UpdateErrorProgressItem(cRest);
                }

                if (cRest.Status == RestoreStatus.Pending)
                    Progress = 0;
                else if (cRest.Status == RestoreStatus.Download)
                {
                    // When the prepared sizes add up to 0, nothing downloaded gives 100%, but a
                    // positive TotalDownload leaves Progress at 0.
                    if ((cRest.PrepSize + cRest.bPrepSize) > 0)
                        Progress = Convert.ToInt32((((cRest.TotalDownload) / (cRest.PrepSize + cRest.bPrepSize)) * 100));
                    else if (cRest.TotalDownload <= 0)
                        Progress = 100;
                }
                else if (cRest.Status == RestoreStatus.Extract)
                {
                    // When the original sizes add up to 0, TotalExtract 0 gives 100% and a
                    // positive TotalExtract leaves Progress at 0.
                    if ((cRest.OrigSize + cRest.bOrigSize) > 0)
                        Progress = Convert.ToInt32((((cRest.TotalExtract) / (cRest.PrepSize + cRest.bPrepSize + cRest.OrigSize + cRest.bOrigSize)) * 100));
                    else if (cRest.TotalExtract <= 0)
                        Progress = 100;
                }
                else if (cRest.Status == RestoreStatus.DownloadComp || cRest.Status == RestoreStatus.ExtractComp || cRest.Status == RestoreStatus.ErrorsInCRC)
                    Progress = 100;

                // The same clamp as the other overload keeps the percentage within 0 to 100 before
                // it is shown.
                if (Progress > 100)
                    PerCent = 100;
                else if (Progress < 0)
                    PerCent = 0;
                else
                    PerCent = Progress;

                // The text written here follows the same status choices as the other overload,
                // including the language-file keys.
                if (cRest.Status == RestoreStatus.Download || cRest.Status == RestoreStatus.Extract)
                    gli.SubItems[4].Text = "(" + PerCent + "%) " + cRest.SubStatus;
                else if (cRest.Status == RestoreStatus.DownloadComp || cRest.Status == RestoreStatus.ExtractComp)
                {
                    if (cRest.Status == RestoreStatus.DownloadComp)
                    {
                        if (bLoadCustom) gli.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
                        else gli.SubItems[4].Text = "Download Completed.";
                    }
                    else
                    {
                        if (bLoadCustom) gli.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
                        else gli.SubItems[4].Text = "Restore Completed.";
                    }
                }
                else
                    gli.SubItems[4].Text = cRest.SubStatus;
            }
        }
    }
}
