/*
 * Runs a restore from a tree of search results: it downloads the chosen items, extracts them,
 * hands off any Exchange items, and supports the server login, search, redirect location and
 * batch-count steps around that. Restore_Start runs Restore_Tick on the calling thread.
 * Restore_Tick polls cRestoreList every 100 ms, queues one download at a time on the thread pool,
 * starts one extraction per pass as downloads complete, and raises the finish or cancel event when
 * done. DoLogin and CurrentServer share strFTPURL, mIPArray and miFailsafeIX, which they use to
 * walk a semicolon-separated server list stored by FTPParameters. Search results come back through
 * DelegateAddItem, which marshals AddItem onto the UI thread to build the selection tree;
 * SelectedNodes later reads the node tags back into cRestoreList. AddBatch, GetBatch and
 * GetBatchforSearch share one round-up division of set size by batch size.
 */
namespace Restore.UIControls
{
    using GlacialComponents.Controls;
    using Microsoft.Experimental.IO;
    using Microsoft.Win32;
    using SQLBackupAgent;
    using System;
    using System.Data;
    using System.Data.OleDb;
    using System.Data.SqlClient;
    using System.Globalization;
    using System.IO;
    using System.Security;
    using System.Threading;
    using System.Windows.Forms;
    using VssLibrary;

    public partial class NGRestoreUI : UserControl
    {
        /// <summary>
        /// Blocks the caller until the restore finishes, is cancelled or throws. Each pass re-reads
        /// the counters on cRestoreList, so progress comes entirely from the queued workers and
        /// StartRestore updating those counts.
        /// </summary>
        private void Restore_Tick()
        {
            Manager.WriteLog("Restore_Tick()");

            // Pending window messages are pumped only this once; the loop below sleeps between
            // passes and does not pump messages again.
            Application.DoEvents();
            bool bFinished = false;
            EventArgs e = new EventArgs();
            try
            {
                while (!bFinished)
                {
                    // Cancelling logs out, releases the FTP component and sets the finish flag, so
                    // the loop ends after OnCancelled.
                    if (Manager.ProcessCancelled)
                    {
                        this.cRestoreList.Logout();
                        Manager.CanClose = true;
                        this.cRestoreList.ReleaseFTPComponent();
                        this.OnCancelled(e);
                        bFinished = true;
                    }
                    else if (this.cRestoreList.Count > 0)
                    {
                        // Downloads continue while either the regular items or the base items are
                        // not all done or failed. For example, Count 5 with 3 done and 1 error
                        // gives 4 < 5, so another download can be started.
                        if (((this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount) < this.cRestoreList.Count) || ((this.cRestoreList.BaseDownloadDoneCount + this.cRestoreList.BaseDownloadErrorCount) < this.cRestoreList.BaseCount))
                        {
                            // DownloadinProgress works as a single slot. It is set just before a
                            // worker is queued, so later passes skip this block until the flag is
                            // cleared again.
                            if (!this.cRestoreList.DownloadinProgress)
                            {
                                // The item from getNextFile is used only to raise
                                // OnFileInfoRequested; cRestItem is replaced by the base or
                                // regular download item below.
                                this.cRestItem = this.cRestoreList.getNextFile();
                                if (this.cRestItem != null)
                                {
                                    this.fArgs = new FileEventArgs(this.cRestItem);
                                    this.OnFileInfoRequested(this.fArgs);
                                }
                                // Base downloads come first. The regular getNextDownload branch is
                                // reached only after every base item is done or failed.
                                if ((this.cRestoreList.BaseDownloadDoneCount + this.cRestoreList.BaseDownloadErrorCount) < this.cRestoreList.BaseCount)
                                {
                                    this.cRestItem = this.cRestoreList.getNextBaseDownload();
                                    if (this.cRestItem != null)
                                    {
                                        // The flag and RestoreClass are set before the worker is
                                        // queued, so the worker sees the current item and the next
                                        // pass does not queue a second download.
                                        this.cRestoreList.DownloadinProgress = true;
                                        this.cRestoreList.RestoreClass = this.cRestItem;
                                        this.cRestoreList.UpdateLocations(this.cRestItem.SubFolder, this.cRestItem.StoreName, this.cRestItem.BackupLoc);
                                        // Local and cloud sources are handed straight to the
                                        // worker with no server login.
                                        if (this.cRestoreList.bLocal || this.cRestoreList.bCloud)
                                        {
                                            ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreBaseFTP), this.state);
                                        }
                                        else if (!this.cRestoreList.bSkipServerAuth)
                                        {
                                            // Login is attempted lazily, once, and the result is
                                            // cached in bLoginStatus for later passes.
                                            if (!this.bLoginStatus)
                                            {
                                                this.bLoginStatus = this.DoLogin(true);
                                            }
                                            if (this.cRestoreList.FTPConnected())
                                            {
                                                ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreBaseFTP), this.state);
                                            }
                                            else
                                            {
                                                // On a failed connection the flag is cleared so a
                                                // later pass can pick an item again, and DoLogin is
                                                // run again with prompts so the user can retry or
                                                // pick another server.
                                                this.AddStatus(CultureText.s_Unabletoconnect);
                                                this.cRestoreList.DownloadinProgress = false;
                                                this.DoLogin(true);
                                                if (this.cRestoreList.FTPConnected())
                                                {
                                                }
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Mirrors the base branch above, but uses the regular download
                                    // queue and the RestoreFTP worker.
                                    this.cRestItem = this.cRestoreList.getNextDownload();
                                    if (this.cRestItem != null)
                                    {
                                        this.cRestoreList.DownloadinProgress = true;
                                        this.cRestoreList.RestoreClass = this.cRestItem;
                                        this.cRestoreList.UpdateLocations(this.cRestItem.SubFolder, this.cRestItem.StoreName, this.cRestItem.BackupLoc);

                                        if (this.cRestoreList.bLocal || this.cRestoreList.bCloud)
                                        {
                                            ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreFTP), this.state);
                                        }
                                        else if (!this.cRestoreList.bSkipServerAuth)
                                        {
                                            if (!this.bLoginStatus)
                                            {
                                                this.bLoginStatus = this.DoLogin(true);
                                            }
                                            if (this.cRestoreList.FTPConnected())
                                            {
                                                ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreFTP), this.state);
                                            }
                                            else
                                            {
                                                this.AddStatus(CultureText.s_Unabletoconnect);
                                                this.cRestoreList.DownloadinProgress = false;
                                                this.DoLogin(true);
                                                this.cRestoreList.FTPConnected();
                                            }
                                        }
                                    }
                                }
                            }
                        }

                        // Extraction trails the downloads: one restore is started per pass while
                        // fewer items are restored or failed than have been downloaded or failed
                        // to download (a failed download counts as a restore error too). It is
                        // skipped while Manager.bBlockingDecryption is set, and errors from
                        // StartRestore are swallowed so the loop keeps going.
                        if ((this.cRestoreList.DownloadDoneCount > 0) && ((this.cRestoreList.RestoreDoneCount + this.cRestoreList.RestoreErrorCount) < this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount))
                        {
                            try
                            {
                                if (!Manager.bBlockingDecryption)
                                {
                                    this.cRestoreList.IncrementExtractCount();
                                    this.StartRestore();
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }
                        else if (((((long)(this.cRestoreList.RestoreDoneCount + this.cRestoreList.RestoreErrorCount)) > 0) && ((this.cRestoreList.RestoreDoneCount + this.cRestoreList.RestoreErrorCount) == ((long)(this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount)))) && ((this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount) >= this.cRestoreList.Count))
                        {
                            // Reached once every download is done or failed and the
                            // restored-plus-failed count is non-zero and equals it. For example,
                            // Count 4 with downloads 3 done and 1 error, and restores 3 done and 1
                            // error, gives 4 == 4. The Exchange restore is started only once,
                            // guarded by bExchRestoreinProgress.
                            if ((this.cRestoreList.ExchRestoreCount() > 0) && !this.bExchRestoreinProgress)
                            {
                                this.bExchRestoreinProgress = true;
                                this.ExchangeRestore();
                            }
                            else if (((this.cRestoreList.ExchRestoreCount() == 0) && !this.bExchRestoreinProgress) && ((this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount) >= this.cRestoreList.Count))
                            {
                                // Finishing requires that no Exchange items are counted and no
                                // Exchange restore is running. The finish event is raised before
                                // the result is logged and the loop flag is set.
                                this.OnRestoreFinished();
                                // The run is reported as failed if any item failed to restore or
                                // the Exchange restore recorded errors.
                                if ((((long)(this.cRestoreList.RestoreErrorCount)) > 0L) || this.hasExchangeRestoreErrors)
                                {
                                    Manager.WriteLog("Restore Completed With Errors.", 0);
                                }
                                else
                                {
                                    Manager.WriteLog("Restore Complete.", 0);
                                }
                                bFinished = true;
                                // The system-state flag is cleared after its message is logged, so
                                // the reboot notice is written once per completed system-state
                                // restore.
                                if (Manager.bSysStateRestoreCompleted)
                                {
                                    Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
                                    Manager.bSysStateRestoreCompleted = false;
                                }
                            }
                        }
                    }
                    // A 100 ms sleep between passes stops the loop from spinning while workers
                    // run; it is skipped on the final pass so the method returns at once.
                    if (!bFinished)
                    {
                        Manager.WriteLog("Delay 0.1");
                        Thread.Sleep(100);
                    }
                }
            }
            catch (Exception exception)
            {
                // Any exception ends the loop after logging it. No finish or cancel event is
                // raised from this path.
                Manager.WriteLog("Error in Restore_Tick, Error: " + exception.Message, 0);
            }
        }

        private void UpdateAllItems_wrkn()
        {
        }

        /// <summary>
        /// Marks one catalog row by ID, setting Status to 3 and clearing Restore. The same
        /// statement runs through OleDb for an Access database or SqlClient for SQL Server, chosen
        /// by Manager.DBType. Returns true only when ExecuteNonQuery completes; it returns false on
        /// any exception or when DBType matches neither type.
        /// </summary>
        private bool UpdateStatusForSizeMismatch(long lngFileID)
        {
            Manager.WriteLog("CALLING UpdateStatusForSizeMismatch()...");
            bool bUpdated = false;
            string cmdText = "";
            try
            {
                // lngFileID is a long, so concatenating it gives only digits in the WHERE clause.
                cmdText = "UPDATE [Catalog] Set [Status] = " + 3 + ", [Restore] = 0 Where [ID] = " + lngFileID;
                Manager.WriteLog("QUERY - " + cmdText);
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        // The using block disposes the connection even when Open or
                        // ExecuteNonQuery throws. The catch then turns the failure into false.
                        using (OleDbConnection connection = new OleDbConnection(this._ConnString))
                        {
                            OleDbCommand command = new OleDbCommand(cmdText, connection);
                            connection.Open();
                            command.ExecuteNonQuery();
                            bUpdated = true;
                            connection.Close();
                            command = null;
                        }
                    }
                    catch (Exception)
                    {
                        bUpdated = false;
                    }
                    return bUpdated;
                }
                if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection connection = new SqlConnection(this._ConnString))
                        {
                            SqlCommand command = new SqlCommand(cmdText, connection);
                            connection.Open();
                            command.ExecuteNonQuery();
                            bUpdated = true;
                            connection.Close();
                            command = null;
                        }
                        return bUpdated;
                    }
                    catch (Exception)
                    {
                        bUpdated = false;
                        return bUpdated;
                    }
                }
            }
            catch (Exception)
            {
                bUpdated = false;
            }
            // Reached when DBType is neither MDB nor MSSQL, or when building the query throws.
            return bUpdated;
        }

        private void UpdateProgressItem_wrkn(cRestore cRest)
        {
        }

        private void UpdateProgressItem_wrkn(cRestore cRest, GLItem currentItem)
        {
        }

        private void UpdateErrorProgressItem(cRestore cRest)
        {
        }
        /// <summary>
        /// Stores the credentials on cRestoreList and keeps the URL and port in fields for
        /// CurrentServer and DoLogin. The bLocalTransfer and sLocalTransferPath arguments are
        /// replaced by what GetLocalBackupPath returns, so their incoming values are not used.
        /// </summary>
        public void FTPParameters(string sUser, string sPass, string sURL, string sPort, string sAccount, string sRefpath, string sPatchRefPath, bool bLocalTransfer, string sLocalTransferPath)
        {
            this.cRestoreList.FTPUser = sUser;
            this.cRestoreList.FTPPass = sPass;
            this.cRestoreList.FTPAccount = sAccount;
            this.strFTPURL = sURL;
            this.strFTPPort = sPort;
            this.strRefpath = sRefpath;
            this.strPatchRefPath = sPatchRefPath;

            this.cRestoreList.RefPath = sRefpath;
            this.cRestoreList.PatchRefPath = sPatchRefPath;

            bool bCS = false;
            string sCSLocalTransferPath = "";
            // GetLocalBackupPath fills the path through ref and returns the flag. The
            // "LocalTransfer" result drives cRestoreList.LocalBackup, and the "CS" result goes to
            // Manager.CSBackup and Manager.CSBackupDir.
            bLocalTransfer = this.GetLocalBackupPath(ref sLocalTransferPath, "LocalTransfer");
            bCS = this.GetLocalBackupPath(ref sCSLocalTransferPath, "CS");
            this.cRestoreList.LocalBackup = (bLocalTransfer);
            this.cRestoreList.LocalBackupDir = (sLocalTransferPath);

            Manager.RefPath = sRefpath;
            Manager.PatchRefPath = sPatchRefPath;
            Manager.CSBackup = bCS;
            Manager.CSBackupDir = sCSLocalTransferPath;

        }

        /// <summary>
        /// Picks a server from the semicolon-separated strFTPURL. A call with index 0 and no
        /// failover splits the list and returns the first entry. A failover call advances the index
        /// and returns that entry; past the end it sets the index to 1 and returns null. For
        /// example, with "a;b;c" the first call returns "a", failover calls return "b" and "c", and
        /// the next failover call returns null. Returns null when strFTPURL is null or empty.
        /// </summary>
        private string CurrentServer(bool bFailsafe)
        {
            string sURL = null;
            if ((this.strFTPURL != null) && (this.strFTPURL != ""))
            {
                if ((this.miFailsafeIX == 0) && !bFailsafe)
                {
                    this.mIPArray = this.strFTPURL.Split(new char[] { ';' });
                    this.miFailsafeCount = this.mIPArray.Length;
                    // IndexOf > 0 needs a separator after the first character. With no semicolon,
                    // or one in position 0, the whole URL string is returned.
                    if (this.strFTPURL.IndexOf(";") > 0)
                    {
                        sURL = this.mIPArray.GetValue(this.miFailsafeIX).ToString();
                        return sURL;
                    }
                    sURL = this.strFTPURL;
                    return sURL;
                }
                if (bFailsafe)
                {
                    this.miFailsafeIX++;
                    if (this.miFailsafeIX >= this.miFailsafeCount)
                    {
                        this.miFailsafeIX = 1;
                        return null;
                    }
                    sURL = this.mIPArray.GetValue(this.miFailsafeIX).ToString();
                    return sURL;
                }
                // Reached when the index is non-zero and no failover is requested: the current
                // entry is returned again without re-splitting the list.
                sURL = this.mIPArray.GetValue(this.miFailsafeIX).ToString();
            }
            return sURL;
        }

        /// <summary>
        /// Connects to the configured servers in turn until one succeeds, the user stops, or the
        /// server answers 530. It always starts from the first server because the failover index is
        /// reset to 0. With bPrompt false no dialogs are shown, and the loop ends only on success
        /// or a 530 reply. It sets bRestoreinProgress and returns the connection result.
        /// </summary>
        public bool DoLogin(bool bPrompt)
        {
            this.bRestoreinProgress = true;
            string sIP = null;
            string sPort = null;
            this.miFailsafeIX = 0;
            // FTP properties are pushed to cRestoreList before the first connect attempt.
            this.cRestoreList.SetFtpProperties();
            try
            {
                Manager.WriteLog("Calling DoLogin() - " + bPrompt);
            }
            catch (Exception exception)
            {
                Manager.WriteLog("Excp(DoLogin) - " + exception.Message, 0);
            }
            this.AddStatus(CultureText.sConnecting);
            string server = this.CurrentServer(false);
            bool bConnected = false;
            while (!bConnected)
            {
                if ((server != null) && (server != ""))
                {
                    string[] mNewIP;
                    // A "host:port" entry overrides strFTPPort. For example, "host:2121" gives sIP
                    // "host" and sPort "2121".
                    if (server.IndexOf(":") > 0)
                    {
                        mNewIP = server.Split(new char[] { ':' });
                        if (mNewIP.Length > 0)
                        {
                            sIP = mNewIP.GetValue(0).ToString();
                            sPort = mNewIP.GetValue(1).ToString();
                        }
                    }
                    else
                    {
                        sIP = server;
                        sPort = this.strFTPPort;
                    }
                }
                else
                {
                    // An empty or null server is passed through as the address, with the
                    // configured port.
                    sIP = server;
                    sPort = this.strFTPPort;
                }
                this.AddStatus(CultureText.sConnecting + sIP);
                Manager.WriteLog("Connecting to Server, Address: " + sIP + " ,Port: " + sPort, 0);
                // Convert.ToInt32 throws on a port that is not numeric. That exception is not
                // caught in this method and reaches the caller.
                bConnected = this.cRestoreList.ConnectToServer(sIP, Convert.ToInt32(sPort));
                Manager.WriteLog("Connected to server, Result: " + bConnected, 0);
                if (bConnected)
                {
                    // On success, continue goes back to the while check, which ends the loop
                    // because bConnected is now true.
                    continue;
                }
                // The next server is fetched before the error is checked, so the failover index
                // advances even when the 530 branch then stops.
                string next = this.CurrentServer(true);
                // A 530 reply is FTP's "not logged in" code. Trying another server or retrying
                // would not help, so the loop stops after reporting it.
                if (this.cRestoreList.FtpError.Substring(0, 3) == "530")
                {
                    if (!bPrompt)
                    {
                        this.AddStatus(this.cRestoreList.FtpError);
                        break;
                    }
                    MessageBox.Show(this.cRestoreList.FtpError, this.getcultureText(this.langfile, "NGRestore", "sMsg30", "Connection Failed"));
                    break;
                }
                // With another server available, Yes moves to it, No retries the current server,
                // and Cancel clears Manager.bSReConnect and stops.
                if (next != null)
                {
                    string message = this.getcultureText(this.langfile, "NGRestore", "sMsg25", "Failed to establish connection to the server, Error") + ": " + this.cRestoreList.FtpError + "\n";
                    message += this.getcultureText(this.langfile, "NGRestore", "sMsg26", "Would you like to connect to the next configured server? ") + "\n\n";
                    message += this.getcultureText(this.langfile, "NGRestore", "sMsg27", "Select Yes to connect to the next configured server") + ", \n";
                    message += this.getcultureText(this.langfile, "NGRestore", "sMsg28", "Select No to try the connection again to the current server") + "\n";
                    message += this.getcultureText(this.langfile, "NGRestore", "sMsg29", "Select Cancel to stop connecting to the server");
                    if (!bPrompt)
                    {
                        this.AddStatus(this.cRestoreList.FtpError);
                        server = next;
                        continue;
                    }
                    DialogResult result = MessageBox.Show(message, this.getcultureText(this.langfile, "NGRestore", "sMsg30", "Connection Failed"), MessageBoxButtons.YesNoCancel);
                    if (result == DialogResult.Yes)
                    {
                        server = next;
                        continue;
                    }
                    // No keeps server unchanged, but the failover index has already moved, so a
                    // later Yes skips one entry ahead.
                    if (result != DialogResult.Cancel)
                    {
                        continue;
                    }
                    Manager.bSReConnect = false;
                    break;
                }
                // With no other server left, the prompt only offers a retry. bLoadCustom selects
                // the text from the language file or the built-in English.
                string sPrompt = this.bLoadCustom ? (this.getcultureText(this.langfile, "NGRestore", "sMsg25", "Failed to establish connection to the server, Error") + ": " + this.cRestoreList.FtpError + "\n") : ("Failed to establish connection to the server, Error: " + this.cRestoreList.FtpError + "\n");
                sPrompt = this.bLoadCustom ? (sPrompt + this.getcultureText(this.langfile, "NGRestore", "sMsg25.1", "Would you like to try the connection again?") + "\n") : (sPrompt + "Would you like to try the connection again? \n");
                string sCaption = this.getcultureText(this.langfile, "NGRestore", "sMsg30", "Connection Failed");
                if (!bPrompt)
                {
                    this.AddStatus(this.cRestoreList.FtpError);
                    continue;
                }
                // Any answer other than No retries the same server.
                if (MessageBox.Show(sPrompt, sCaption, MessageBoxButtons.YesNo) != DialogResult.No)
                {
                    continue;
                }
                Manager.bSReConnect = false;
                break;
            }
            if (bConnected)
            {
                this.AddStatus(CultureText.sConnected);
            }
            else
            {
                this.AddStatus(CultureText.s_NotConnected);
            }
            return bConnected;
        }

        /// <summary>
        /// Disables the action buttons while a search runs; SearchFinished turns them back on.
        /// </summary>
        public void SearchStart()
        {
            this.btnAdd.Enabled = false;
            this.btnSearch.Enabled = false;
            this.btnRestore.Enabled = false;
        }

        /// <summary>
        /// Works only when cRestoreList has items. It raises OnRestoreStarted, copies the retry
        /// count, clears the Exchange error flag and then runs Restore_Tick synchronously, so it
        /// returns only after the whole restore has finished, been cancelled or failed.
        /// </summary>
        public void Restore_Start()
        {
            Manager.WriteLog("Restore_Start()", 0);
            bool bStart = true;
            EventArgs e = new EventArgs();
            try
            {
                if (this.cRestoreList.Count > 0)
                {
                    Manager.WriteLog("From - Restore_Start(UI)");
                    this.OnRestoreStarted(e);
                    this.cRestoreList.DownloadRetryCount = this.intDownloadRetryCount;
                    bStart = true;
                    if (bStart)
                    {
                        this.hasExchangeRestoreErrors = false;
                        this.Restore_Tick();
                    }
                }
                else
                {
                    Manager.WriteLog("No files marked for restore, Please mark the files in the database and try the restore again", 0);
                }
            }
            catch (Exception exception)
            {
                Manager.WriteLog("Error in Restore_Start, Error:" + exception.Message, 0);
            }
        }

        /// <summary>
        /// Invoke runs SearchFinished on the UI thread and blocks the calling thread until it
        /// completes.
        /// </summary>
        public void SearchFinishedDelegate()
        {
            this.Invoke(new DelSearchFinished(this.SearchFinished));
        }

        public void SearchFinished()
        {
            Manager.WriteLog("Calling SearchFinished()...");
            Manager.WriteLog("Manager.ENH_Status - " + Manager.ENH_Status);
            // The buttons come back only when ENH_Status is exactly "Completed". The loading form
            // is closed in every case.
            if (Manager.ENH_Status == "Completed")
            {
                this.btnAdd.Enabled = true;
                this.btnSearch.Enabled = true;
                this.btnRestore.Enabled = true;
                this.EnableControls(true);
            }
            this.fLoading.Close();
        }

        /// <summary>
        /// Recursively walks every descendant of tNode, but not tNode itself, and adds the tag of
        /// each checked node that is a real restore with a file name. Unchecked nodes are still
        /// searched below. The cast needs a cRestore tag on every checked node; any other tag type
        /// throws InvalidCastException, which is not caught here.
        /// </summary>
        private void SelectedNodes(TreeNode tNode)
        {
            foreach (TreeNode node in tNode.Nodes)
            {
                cRestore tag;
                if (node.Checked)
                {
                    tag = (cRestore)node.Tag;
                    if (tag.RealRestore && (tag.FileName != null))
                    {
                        this.cRestoreList.Add(tag);
                    }
                }
                this.SelectedNodes(node);
            }
        }

        /// <summary>
        /// Collects the filter values into SelectInfoEventArgs and starts the search. With intFast
        /// 0 the search runs asynchronously through the delegate's BeginInvoke and the controls are
        /// disabled. Any other value runs it synchronously on the caller. cSelect is assigned
        /// before StartSearch reads it in both paths.
        /// </summary>
        public void SearchFiles(string strMask, int intFast)
        {
            Manager.WriteLog("CALLING SearchFiles()...");
            CultureInfo provider = new CultureInfo("en-US");
            // Value.Date truncates to midnight. Formatting and parsing with the same en-US culture
            // gives back that date whatever the machine's culture is.
            string strFrom = this.dtpFrom.Value.Date.ToString(provider);
            string strTo = this.dtpTo.Value.Date.ToString(provider);
            DateTime dtFrom = Convert.ToDateTime(strFrom, provider.DateTimeFormat);
            DateTime dtTo = Convert.ToDateTime(strTo, provider.DateTimeFormat);
            Manager.SelectedBatch = this.cmbBatch.Text;
            SelectInfoEventArgs args = new SelectInfoEventArgs(strMask, this.cmbBackupset.Text, this.cmbDate.Text, dtFrom, dtTo, this.chkLatest.Checked, this.cmbBackupLocation.Text, this.chkRestorePermissionFile.Checked, this.chkShowPermission.Checked);
            if (intFast == 0)
            {
                IdleDelegate caller = new IdleDelegate(this.StartSearch);
                this.SearchStart();
                this.cSelect = args;
                caller.BeginInvoke(new AsyncCallback(this.DoNothingCallBack), null);
                this.EnableControls(false);
            }
            else
            {
                this.SearchStart();
                this.cSelect = args;
                this.StartSearch();
            }
        }

        /// <summary>
        /// Raises onSearchStarted with the arguments that SearchFiles stored in cSelect.
        /// </summary>
        private void StartSearch()
        {
            this.onSearchStarted(this.cSelect);
        }

        /// <summary>
        /// Toggles the redirect. With none set, it asks for a folder; Cancel returns with nothing
        /// changed, and OK stores the folder in strRedirect, Manager.strVMBackupPath and
        /// Manager.RestoreLocation. With a redirect already set, it clears it so files go back to
        /// their original location. The text box is then updated to match.
        /// </summary>
        private void UpdateRestoreLocation()
        {
            if (this.strRedirect == "")
            {
                if (DialogResult.OK != this.fldrRestore.ShowDialog())
                {
                    return;
                }
                this.strRedirect = this.fldrRestore.SelectedPath;
                Manager.strVMBackupPath = this.strRedirect;
                Manager.RestoreLocation = this.fldrRestore.SelectedPath;
                Registry.LocalMachine.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Settings");
            }
            else
            {
                this.strRedirect = "";
                Registry.LocalMachine.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Settings");
            }
            // An empty redirect shows "Original Location", taken from the language file when
            // bLoadCustom is set.
            if (this.strRedirect == "")
            {
                if (this.bLoadCustom)
                {
                    this.GetIniFileString(this.langfile, "restore", "lblRedirect", "Restore to: Original Location");
                    this.txtRedirectLocation.Text = this.getcultureText(this.langfile, "NGRestore", "lblAssignRedirectLocation", "Original Location");
                }
                else
                {
                    this.txtRedirectLocation.Text = "Original Location";
                }
            }
            else
            {
                Manager.sDPathNew = this.strRedirect;
                if (this.strRedirect.Length > 40)
                {
                    if (this.bLoadCustom)
                    {
                        this.txtRedirectLocation.Text = this.getcultureText(this.langfile, "NGRestore", "lblAssignRedirectLocation1", "Restore to:") + " " + this.strRedirect.Substring(0, 19);
                        this.txtRedirectLocation.Text = this.strRedirect;
                    }
                    else
                    {
                        this.txtRedirectLocation.Text = "Restore to: " + this.strRedirect.Substring(0, 19);
                        this.txtRedirectLocation.Text = this.strRedirect;
                    }
                }
                else if (this.bLoadCustom)
                {
                    this.txtRedirectLocation.Text = this.GetIniFileString(this.langfile, "restore", "RestoreTo", "Restore to: ") + this.strRedirect;
                }
                else
                {
                    this.txtRedirectLocation.Text = this.strRedirect;
                }
                // This final assignment overwrites the prefixed texts above, so the box ends up
                // holding the bare path whichever branch ran.
                this.txtRedirectLocation.Text = this.strRedirect;
            }
        }

        /// <summary>
        /// Fills the date-filter choices. SearchFiles passes the selected text through
        /// cmbDate.Text.
        /// </summary>
        private void BindDateSearch()
        {
            this.cmbDate.Items.Clear();
            this.cmbDate.Items.Add("All");
            this.cmbDate.Items.Add("On Date");
            this.cmbDate.Items.Add("Before Date");
            this.cmbDate.Items.Add("After Date");
            this.cmbDate.Items.Add("Between Dates");
        }

        /// <summary>
        /// Fills the backup-location choices, which SearchFiles passes on as
        /// cmbBackupLocation.Text.
        /// </summary>
        private void BindBackupLocation()
        {
            this.cmbBackupLocation.Items.Clear();
            this.cmbBackupLocation.Items.Add("All");
            this.cmbBackupLocation.Items.Add("Cloud");
            this.cmbBackupLocation.Items.Add("Have a Disk");
            this.cmbBackupLocation.Items.Add("Local");
            this.cmbBackupLocation.Items.Add("Server");
        }

        /// <summary>
        /// bLeast true sets the earliest selectable date, false the latest. DateTimePicker throws
        /// ArgumentOutOfRangeException if this makes MinDate later than MaxDate.
        /// </summary>
        public void FromDate(DateTime dtFrom, bool bLeast)
        {
            if (bLeast)
            {
                this.dtpFrom.MinDate = dtFrom;
            }
            else
            {
                this.dtpFrom.MaxDate = dtFrom;
            }
        }

        public void ToDate(DateTime dtTo, bool bLeast)
        {
            if (bLeast)
            {
                this.dtpTo.MinDate = dtTo;
            }
            else
            {
                this.dtpTo.MaxDate = dtTo;
            }
        }

        /// <summary>
        /// Fills cmbBatch with "Batch 1" to "Batch n", where n is the set size divided by the batch
        /// size and rounded up, and selects the first. For example, 450000 / 200000 = 2.25 gives
        /// "2" and "25", so n = 2 + 1 = 3, while 400000 / 200000 = 2 gives 2. A batch size larger
        /// than the set gives 0, which still lists a single "Batch 1" but sets IsBatch false.
        /// </summary>
        public void AddBatch(string strBackSetName, double dblBatchSize, double dblBackupSetSize)
        {
            this.cmbBatch.Items.Clear();
            this.cmbBatch.SelectedItem = "";
            this.cmbBatch.SelectedText = "";
            this.cmbBatch.Text = "";
            long lngBatches = 0L;
            string sQuotient = "";
            if (dblBatchSize > dblBackupSetSize)
            {
                lngBatches = 0L;
                sQuotient = "0.0";
            }
            else
            {
                // InvariantCulture makes the decimal separator '.', which the Split below relies
                // on.
                sQuotient = Convert.ToString(dblBackupSetSize / dblBatchSize, CultureInfo.InvariantCulture);
            }
            string[] arrQuotientParts = sQuotient.Split(new char[] { '.' });
            int iPart = 0;
            foreach (string sPart in arrQuotientParts)
            {
                string sFraction = "0";
                if (iPart == 0)
                {
                    lngBatches = Convert.ToInt64(sPart);
                }
                else if ((sFraction = sPart.Replace("0", "")) == "")
                {
                    sFraction = "0";
                }
                if ((Convert.ToInt64(sFraction) > 0L) && (iPart > 0))
                {
                    lngBatches += 1L;
                }
                iPart++;
            }
            try
            {
                if (lngBatches == 0L)
                {
                    Manager.IsBatch = false;
                    this.cmbBatch.Items.Add("Batch 1");
                    this.cmbBatch.Text = "Batch 1";
                }
                else
                {
                    Manager.IsBatch = true;
                    for (long i = 0L; i < lngBatches; i += 1L)
                    {
                        this.cmbBatch.Items.Add("Batch " + (i + 1).ToString());
                        if (i == 0)
                        {
                            this.cmbBatch.Text = "Batch " + (i + 1).ToString();
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                Manager.WriteLog("Error in AddBatch() - " + exception.Message, 3);
            }
        }

        /// <summary>
        /// Reads BatchSize from the Login section of the INI at Manager.iniConfigDBpath, using
        /// 200000 when it is empty. It reads the set size from BackupSet or BackupSetAll, keyed by
        /// the selected backup set name and chosen by chkLatest. It then rounds up as AddBatch
        /// does, sets Manager.IsBatch and returns the count, 0 when the batch size exceeds the set.
        /// Non-numeric INI values throw in Convert.ToInt64 before the try block.
        /// </summary>
        public int GetBatch()
        {
            string sSetSize = "";
            double dblBatchSize = 0.0;
            double dblSetSize = 0.0;
            IniFile file = new IniFile(Manager.iniConfigDBpath);
            string sBatchSize = "";
            sBatchSize = file.IniReadValue("Login", "BatchSize");
            if (sBatchSize == "")
            {
                dblBatchSize = 200000.0;
            }
            else
            {
                dblBatchSize = Convert.ToInt64(sBatchSize);
            }
            if (this.chkLatest.Checked)
            {
                sSetSize = file.IniReadValue("BackupSet", this.cmbBackupset.Text);
            }
            else
            {
                sSetSize = file.IniReadValue("BackupSetAll", this.cmbBackupset.Text);
            }
            if (sSetSize == "")
            {
                dblSetSize = 0.0;
            }
            else
            {
                dblSetSize = (double)Convert.ToInt64(sSetSize);
            }
            int iBatches = 0;
            try
            {
                string sQuotient = "";
                if (dblBatchSize > dblSetSize)
                {
                    iBatches = 0;
                    sQuotient = "0.0";
                }
                else
                {
                    sQuotient = Convert.ToString(dblSetSize / dblBatchSize, CultureInfo.InvariantCulture);
                }
                string[] arrQuotientParts = sQuotient.Split(new char[] { '.' });
                int iPart = 0;
                foreach (string sPart in arrQuotientParts)
                {
                    string sFraction = "0";
                    if (iPart == 0)
                    {
                        iBatches = Convert.ToInt32(sPart);
                    }
                    else if ((sFraction = sPart.Replace("0", "")) == "")
                    {
                        sFraction = "0";
                    }
                    if ((Convert.ToInt32(sFraction) > 0) && (iPart > 0))
                    {
                        iBatches++;
                    }
                    iPart++;
                }
                try
                {
                    if (iBatches == 0)
                    {
                        Manager.IsBatch = false;
                    }
                    else
                    {
                        Manager.IsBatch = true;
                    }
                }
                catch (Exception exception)
                {
                    Manager.WriteLog("Error in GetBatch() - " + exception.Message, 3);
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in GetBatch() -- " + ex.Message, 3);
            }
            return iBatches;
        }

        /// <summary>
        /// Does the same as GetBatch, but takes the set size from strFiles instead of the INI. An
        /// empty string counts as 0, and a non-numeric one throws before the try block.
        /// </summary>
        public int GetBatchforSearch(string strFiles)
        {
            string sSetSize = "";
            double dblBatchSize = 0.0;
            double dblSetSize = 0.0;
            IniFile file = new IniFile(Manager.iniConfigDBpath);
            string sBatchSize = "";
            sBatchSize = file.IniReadValue("Login", "BatchSize");
            if (sBatchSize == "")
            {
                dblBatchSize = 200000.0;
            }
            else
            {
                dblBatchSize = Convert.ToInt64(sBatchSize);
            }
            sSetSize = strFiles;
            if (sSetSize == "")
            {
                dblSetSize = 0.0;
            }
            else
            {
                dblSetSize = (double)Convert.ToInt64(sSetSize);
            }
            int iBatches = 0;
            try
            {
                string sQuotient = "";
                if (dblBatchSize > dblSetSize)
                {
                    iBatches = 0;
                    sQuotient = "0.0";
                }
                else
                {
                    sQuotient = Convert.ToString(dblSetSize / dblBatchSize, CultureInfo.InvariantCulture);
                }
                string[] arrQuotientParts = sQuotient.Split(new char[] { '.' });
                int iPart = 0;
                foreach (string sPart in arrQuotientParts)
                {
                    string sFraction = "0";
                    if (iPart == 0)
                    {
                        iBatches = Convert.ToInt32(sPart);
                    }
                    else if ((sFraction = sPart.Replace("0", "")) == "")
                    {
                        sFraction = "0";
                    }
                    if ((Convert.ToInt32(sFraction) > 0) && (iPart > 0))
                    {
                        iBatches++;
                    }
                    iPart++;
                }
                try
                {
                    if (iBatches == 0)
                    {
                        Manager.IsBatch = false;
                    }
                    else
                    {
                        Manager.IsBatch = true;
                    }
                }
                catch (Exception exception)
                {
                    Manager.WriteLog("Error in GetBatchforSearch() - " + exception.Message, 3);
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in GetBatchforSearch() -- " + ex.Message, 3);
            }
            return iBatches;
        }

        /// <summary>
        /// Forwards to AddStatus with no marshalling to the UI thread here.
        /// </summary>
        public void AddThreadStatus(string strStatus)
        {
            this.AddStatus(strStatus);
        }

        /// <summary>
        /// Invoke runs AddItem on the UI thread and blocks the caller until the node has been
        /// added.
        /// </summary>
        public void DelegateAddItem(string strRootNode, string strNode, cRestore cRest)
        {
            this.Invoke(new AddItemDelegate(this.AddItem), new object[] { strRootNode, strNode, cRest });
        }

        /// <summary>
        /// Adds one search result to the selection tree. It finds or creates the root node, then
        /// one node per backslash-separated segment of strNode, each keyed by the accumulated path
        /// with a trailing backslash. The final node gets cRest as its tag, or collects it in a
        /// colRestore for image indexes 6 to 11. Permission entries are added only when
        /// chkShowPermission is checked; otherwise they go to cTmpColRest if
        /// chkRestorePermissionFile is checked, and are dropped if neither is.
        /// </summary>
        public void AddItem(string strRootNode, string strNode, cRestore cRest)
        {
            string strTNode = "";
            string sNodePath = "";
            string sChild = "";
            string fullPath = "";
            int iIcon = 0;
            cRestore tmpRestore = new cRestore(false);
            colRestore tmpColRestore = new colRestore();
            try
            {
                Manager.WriteLog("CALLING AddItem(UI)...");
                if (!strNode.Contains("Permission Files:\\p@") || this.chkShowPermission.Checked)
                {
                    // The trailing backslash is removed only for the display text. The unmodified
                    // strRootNode is still passed to FindByText.
                    if (strRootNode.EndsWith("\\"))
                    {
                        strTNode = strRootNode.Substring(0, strRootNode.Length - 1);
                    }
                    else
                    {
                        strTNode = strRootNode;
                    }
                    if (strNode.EndsWith("\\"))
                    {
                        sNodePath = strNode.Substring(0, strNode.Length - 1);
                    }
                    else
                    {
                        sNodePath = strNode;
                    }
                    TreeNode node = this.FindByText(strTNode, strRootNode, true, null);
                    fullPath = strTNode + "\\";
                    if (node == null)
                    {
                        // These root names get fixed image indexes; any other root uses the tree's
                        // default image.
                        if (strTNode == "System State")
                        {
                            node = this.tvwSelection.Nodes.Add(fullPath, strTNode, 3, 3);
                        }
                        else if (strTNode == "Active Directory")
                        {
                            node = this.tvwSelection.Nodes.Add(fullPath, strTNode, 4, 4);
                        }
                        else if (strTNode == "SQL Server")
                        {
                            node = this.tvwSelection.Nodes.Add(fullPath, strTNode, 5, 5);
                        }
                        else if (strTNode == "SharePoint")
                        {
                            node = this.tvwSelection.Nodes.Add(fullPath, strTNode, 14, 14);
                        }
                        else if (strTNode == "Exchange Server")
                        {
                            node = this.tvwSelection.Nodes.Add(fullPath, strTNode, 6, 6);
                        }
                        else
                        {
                            node = this.tvwSelection.Nodes.Add(fullPath, strTNode);
                        }
                        // An Exchange root holds a colRestore so items can accumulate on it; other
                        // new roots get a placeholder cRestore(false).
                        if (strTNode == "Exchange Server")
                        {
                            node.Tag = tmpColRestore;
                        }
                        else
                        {
                            node.Tag = tmpRestore;
                        }
                    }
                    node.Expand();
                    // VMware and Hyper-V roots are collapsed right after Expand; other roots stay
                    // expanded.
                    if (strTNode.Contains("VMware"))
                    {
                        node.Collapse();
                    }
                    else if (strTNode.Contains("Hyper-V"))
                    {
                        node.Collapse();
                    }
                    int iPrevSlash = strTNode.Length;
                    int iSlash = sNodePath.IndexOf(@"\");
                    // The loop runs only when the first backslash is past position 0. A path with
                    // none, or one starting with a backslash, takes the single-child branch below.
                    if (iSlash > 0)
                    {
                        while (iSlash > 0)
                        {
                            iPrevSlash = iSlash;
                            sChild = GetChild(sNodePath, iSlash - 1);
                            if (sChild != null)
                            {
                                fullPath = fullPath + sChild + @"\";
                                TreeNode childNode = this.FindByText(sChild, fullPath, false, node);
                                if (childNode == null)
                                {
                                    iIcon = CustomIcon(strTNode, sChild, fullPath);
                                    if (iIcon == 1)
                                    {
                                        childNode = node.Nodes.Add(fullPath, sChild, 1, 2);
                                    }
                                    else if (iIcon == 12)
                                    {
                                        childNode = node.Nodes.Add(fullPath, sChild, "ini");
                                    }
                                    else
                                    {
                                        childNode = node.Nodes.Add(fullPath, sChild, iIcon, iIcon);
                                    }
                                    // For image indexes 7 to 11 both the parent and the new child
                                    // share this call's colRestore. Because tmpColRestore is
                                    // created fresh in each call, nodes created by different calls
                                    // hold different collections.
                                    if ((iIcon > 6) && (iIcon < 12))
                                    {
                                        node.Tag = tmpColRestore;
                                        childNode.Tag = tmpColRestore;
                                    }
                                    else
                                    {
                                        node.Tag = tmpRestore;
                                        childNode.Tag = tmpRestore;
                                    }
                                    node = childNode;
                                }
                                else if (childNode.FullPath == Manager.UnAppendBS(fullPath))
                                {
                                    node = childNode;
                                }
                                else
                                {
                                    iIcon = CustomIcon(strTNode, sChild, fullPath);
                                    if (iIcon == 1)
                                    {
                                        node = node.Nodes.Add(fullPath, sChild, 1, 2);
                                    }
                                    else if (iIcon == 12)
                                    {
                                        node = node.Nodes.Add(fullPath, sChild, "ini");
                                    }
                                    else
                                    {
                                        node = node.Nodes.Add(fullPath, sChild, iIcon, iIcon);
                                    }
                                    if ((iIcon > 6) && (iIcon < 12))
                                    {
                                        node.Tag = tmpColRestore;
                                    }
                                    else
                                    {
                                        node.Tag = tmpRestore;
                                    }
                                }
                            }
                            // Searching resumes after the previous backslash, so each separator is
                            // visited once and the loop ends when none remain.
                            iSlash = sNodePath.IndexOf(@"\", iPrevSlash + 1);
                        }
                    }
                    else
                    {
                        // This branch uses strNode rather than sNodePath, so a trailing backslash
                        // stays in the node text.
                        sChild = strNode;
                        fullPath = fullPath + sChild + @"\";
                        TreeNode childNode = this.FindByText(sChild, fullPath, false, node);
                        if (childNode == null)
                        {
                            iIcon = CustomIcon(strTNode, sChild, fullPath);
                            if (iIcon == 1)
                            {
                                childNode = node.Nodes.Add(fullPath, sChild, 1, 2);
                            }
                            else if (iIcon == 12)
                            {
                                childNode = node.Nodes.Add(fullPath, sChild, "ini");
                            }
                            else
                            {
                                childNode = node.Nodes.Add(fullPath, sChild, iIcon, iIcon);
                            }
                            if ((iIcon > 6) && (iIcon < 12))
                            {
                                childNode.Tag = tmpColRestore;
                            }
                            else
                            {
                                childNode.Tag = tmpRestore;
                            }
                            node = childNode;
                        }
                        else
                        {
                            iIcon = CustomIcon(strTNode, sChild, fullPath);
                            if (iIcon == 1)
                            {
                                node = node.Nodes.Add(fullPath, sChild, 1, 2);
                            }
                            else if (iIcon == 12)
                            {
                                node = node.Nodes.Add(fullPath, sChild, "ini");
                            }
                            else
                            {
                                node = node.Nodes.Add(fullPath, sChild, iIcon, iIcon);
                            }
                            if ((iIcon > 6) && (iIcon < 12))
                            {
                                node.Tag = tmpColRestore;
                            }
                            else
                            {
                                node.Tag = fullPath;
                            }
                        }
                    }
                    // The final node's tag is always replaced here, so the placeholder and
                    // path-string tags set above survive only on intermediate nodes.
                    if (node != null)
                    {
                        // The image is recomputed from the final node's text; an index of 1 is
                        // shown as image 12 instead.
                        iIcon = CustomIcon(strTNode, node.Text, fullPath);
                        if (iIcon == 1)
                        {
                            node.ImageIndex = 12;
                            node.SelectedImageIndex = 12;
                        }

                        // The cast needs a colRestore tag. A cRestore tag throws, and the entry is
                        // then only logged without being added to the node.
                        if ((iIcon >= 6) && (iIcon < 12))
                        {
                            try
                            {
                                tmpColRestore = (colRestore)node.Tag;
                                if (tmpColRestore == null)
                                {
                                    tmpColRestore = new colRestore();
                                }
                                tmpColRestore.Add(cRest);
                                node.Tag = tmpColRestore;
                            }
                            catch (Exception exception)
                            {
                                Manager.WriteLog("Exchange Entry couldn't be added to the TreeView List, Item: " + strNode + " Error: " + exception.Message, 0);
                            }
                        }
                        else
                        {
                            node.Tag = cRest;
                        }
                    }
                    // On a resumed restore every added node is checked and the selected-file count
                    // label is refreshed.
                    if (Manager.ResumeRestore)
                    {
                        Manager.CheckResMarkedFile = true;
                        node.Checked = true;
                        this.lblFilesSelected.Text = this.cRestoreList.FileCount.ToString();
                    }
                    // With bRestoreAll every shown item goes straight into cRestoreList without
                    // needing a checked node.
                    if (this.bRestoreAll)
                    {
                        this.cRestoreList.Add(cRest);
                    }
                    // The static SChecked flag checks each new node and refreshes the count label
                    // in the same way.
                    if (colRestore.SChecked)
                    {
                        node.Checked = true;
                    }
                    if (colRestore.SChecked)
                    {
                        this.lblFilesSelected.Text = this.cRestoreList.FileCount.ToString();
                    }
                }
                else if (this.chkRestorePermissionFile.Checked)
                {
                    if (tmpColRestore == null)
                    {
                        tmpColRestore = new colRestore();
                    }
                    tmpColRestore.Add(cRest);
                    // Hidden permission entries are kept in cTmpColRest without any tree node, and
                    // their running count is logged.
                    this.cTmpColRest.Add(cRest);
                    Manager.WriteLog(@"Search Query - " + cRest.FileName + ", cTmpColRest count - " + this.cTmpColRest.Count , 3);
                }
            }
            catch (Exception ex)
            {
                // Any failure while building the node shows a message box, which appears on the UI
                // thread because AddItem runs through Invoke.
                if (this.bLoadCustom)
                {
                    MessageBox.Show(ex.Message + this.getcultureText(this.langfile, "NGRestore", "sMsg31", " in loading items"));
                }
                else
                {
                    MessageBox.Show(ex.Message + " in loading items");
                }
            }
        }

        /// <summary>
        /// Invoke runs UpdateFileInformation for cRest on the UI thread, blocking the caller until
        /// it returns.
        /// </summary>
        public void UpdateFileDelegate(cRestore cRest)
        {
            this.Invoke(new UpdateFileInfo(this.UpdateFileInformation), new object[] { cRest });
        }
    }
}
