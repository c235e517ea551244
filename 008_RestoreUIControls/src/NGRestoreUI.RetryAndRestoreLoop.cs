/*
 * Runs the retry stage of a file restore, along with helpers that both restore timers share. The
 * helpers queue downloads and extracts on the thread pool, show status and progress, shrink the
 * SQL Server database, and rebuild the download and restore counters from item statuses. Like
 * tmrRestore_Tick, each tick of tmrRetryRestore reads the counters on cRestoreList to pick its
 * next step. It starts one download when none is running, base items before regular ones, then one
 * extract while restores trail downloads, then any mail-store restore, and finally a summary. Work
 * queued on the thread pool runs against the same cRestoreList that the ticks read, and
 * bOperationinProgress keeps ticks from overlapping while Application.DoEvents pumps messages.
 */
namespace Restore.UIControls
{
	using System;
	using System.Collections;
	using System.Data.SqlClient;
	using System.Threading;
	using System.Windows.Forms;

    public partial class NGRestoreUI : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Handles each tick of the retry timer, which tmrRestore_Tick turns on once failed files
        /// remain. It uses the same stages as that handler, but regular items come from the retry
        /// getters. When the pass ends, the whole restore is closed with a summary instead of being
        /// rewound for another try.
        /// </summary>
        private void tmrRetryRestore_Tick(object sender, EventArgs e)
        {
            // Logged on every tick at level 4, including ticks that the guard below turns away, so
            // the log shows how often the timer fires.
            Manager.WriteLog("CALLING tmrRetryRestore_Tick()..", 4);
            // The INI status is shown only when it is non-empty. Unlike tmrRestore_Tick, no
            // in-progress text is put up here when it is empty.
            if (!string.IsNullOrEmpty(Manager.BMRINIStatus))
            {
                this.AddStatus(Manager.BMRINIStatus);
            }
            // The progress figures are refreshed before DoEvents, so the pumped paint messages
            // draw the new values.
            this.Update_Progress();
            Application.DoEvents();
            // Logs the guard's value first, so a tick that does no work shows True here and
            // nothing after it.
            Manager.WriteLog("tRRT-Step 0 - " + this.bOperationinProgress);
            // This guards against overlap. Application.DoEvents above, and inside AddStatus, can
            // fire this timer again before the handler returns. Every path that leaves the
            // connected branch clears the flag again, and it is cleared after the catch too.
            if (!this.bOperationinProgress)
            {
                // This tells other code that the current pass is retrying failed files. It is only
                // set back to false when a batch restore ends with errors, further down.
                Manager.RetryFailedFiles = true;
                this.bOperationinProgress = true;
                // Cleared only in the two finish branches below, after the summary has been shown.
                // The not-connected and cancel paths leave it set.
                this.bRestoreinProgress = true;
                // bLoginStatus caches a good login, so later ticks skip DoLogin until it is false
                // again.
                if (!this.bLoginStatus)
                {
                    // The result is kept, so a failed login here is tried again on the next tick.
                    this.bLoginStatus = this.DoLogin(true);
                }
                this.cRestoreList.FTPConnected();
                // FTPConnected is called just above and sets Manager.bSReConnect. If the
                // connection cannot be restored, the restore stops. The retry timer is left
                // running, so the next tick tries to connect again.
                if (!Manager.bSReConnect)
                {
                    this.AddStatus(CultureText.s_NotConnected);
                    this.cRestoreList.Logout();
                    this.cRestoreList.ReleaseFTPComponent();
                    this.UpdateAllItems();
                    this.tmrRestore.Enabled = false;
                    this.bOperationinProgress = false;
                }
                else
                {
                    try
                    {
                        // Cancellation is tested before any counter is read, so a cancel requested
                        // during a previous tick's DoEvents stops the pass before new work is
                        // queued.
                        if (Manager.ProcessCancelled)
                        {
                            // The session is logged out before the FTP component is released.
                            this.cRestoreList.Logout();
                            // CanClose is set before OnCancelled is raised, so a handler of that
                            // event already sees it as true.
                            Manager.CanClose = true;
                            this.cRestoreList.ReleaseFTPComponent();
                            this.OnCancelled(e);
                        }
                        else
                        {
                            // Marks the start of the counted part of a connected, non-cancelled
                            // pass.
                            Manager.WriteLog("tRRT-Step 1");
                            // In batch mode the list holds only part of the selection. Adding the
                            // items already removed gives the total seen so far. It is capped at
                            // ENH_Total_Files_Count, so with 40 in the list, 70 removed and a
                            // total of 100, the value is 100, not 110.
                            this.Updated_ListCount = this.cRestoreList.Count + Manager.Counter_colRemoved;
                            if (this.Updated_ListCount > Manager.ENH_Total_Files_Count)
                            {
                                this.Updated_ListCount = Manager.ENH_Total_Files_Count;
                            }
                            // Restores finished in earlier batches, whether done or failed. The
                            // batch summary below adds these to this list's own counts.
                            this.iFR_RestoredCount = Manager.RES_Restore_Done_Count + Manager.RES_Restore_Error_Count;
                            // With an empty list neither mode runs. Only the outer UpdateAllItems
                            // call and the flag reset follow.
                            if (this.cRestoreList.Count > 0L)
                            {
                                // In unlimited mode the list holds every selected file, so the end
                                // point of each stage is cRestoreList.Count, not
                                // Updated_ListCount.
                                if (!Manager.ENH_Batch)
                                {
                                    // More downloads are due while regular or base items are
                                    // neither done nor failed. The next one starts only when no
                                    // download is in progress, so one download runs at a time.
                                    if ((this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount < this.cRestoreList.Count) || (this.cRestoreList.BaseDownloadDoneCount + this.cRestoreList.BaseDownloadErrorCount < this.cRestoreList.BaseCount))
                                    {
                                        // The work queued below clears DownloadinProgress when it
                                        // ends, or the connect-failure branches clear it. Until
                                        // then this test keeps a tick from queuing a second
                                        // download.
                                        if (!this.cRestoreList.DownloadinProgress)
                                        {
                                            // This item is used only to raise FileInfoRequested.
                                            // cRestItem is replaced a few lines further on by the
                                            // base or regular getter.
                                            this.cRestItem = this.cRestoreList.getNextFile_Retry();
                                            if (this.cRestItem != null)
                                            {
                                                this.fArgs = new FileEventArgs(this.cRestItem);
                                                this.OnFileInfoRequested(this.fArgs);
                                            }
                                            // Set on every tick that reaches this point, even when
                                            // both getters below return null and nothing is
                                            // queued.
                                            this.AddStatus(CultureText.s_Restoreinprogress);
                                            // Base items are always downloaded before regular
                                            // items. A regular retry starts only once every base
                                            // item is done or has failed.
                                            if (this.cRestoreList.BaseDownloadDoneCount + this.cRestoreList.BaseDownloadErrorCount < this.cRestoreList.BaseCount)
                                            {
                                                // When this returns null, nothing is queued and
                                                // DownloadinProgress stays false, so the next tick
                                                // asks again.
                                                this.cRestItem = this.cRestoreList.getNextBaseDownload();
                                                if (this.cRestItem != null)
                                                {
                                                    // DownloadinProgress is set before the work item is
                                                    // queued, so the next tick does not start a second
                                                    // download. It is cleared again when the connection
                                                    // fails and nothing is queued.
                                                    this.cRestoreList.DownloadinProgress = true;
                                                    // The callback is given this.state rather than the
                                                    // item, so RestoreClass and the locations are set
                                                    // before the work item is queued.
                                                    this.cRestoreList.RestoreClass = this.cRestItem;
                                                    this.cRestoreList.UpdateLocations(this.cRestItem.SubFolder, this.cRestItem.StoreName, this.cRestItem.BackupLoc);
                                                    if (this.cRestoreList.bLocal || this.cRestoreList.bCloud)
                                                    {
                                                        // Local and cloud locations need no login, so the
                                                        // download goes straight to the thread pool. For
                                                        // server storage with bSkipServerAuth set, nothing
                                                        // is queued, but the item is still marked and
                                                        // logged.
                                                        ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreBaseFTP), this.state);
                                                    }
                                                    else if (!this.cRestoreList.bSkipServerAuth)
                                                    {
                                                        // A login is made here only if the tick's earlier
                                                        // attempt did not succeed.
                                                        if (!this.bLoginStatus)
                                                        {
                                                            this.bLoginStatus = this.DoLogin(true);
                                                        }
                                                        // The download is queued only when the connection
                                                        // check passes at this moment, not on the strength
                                                        // of the tick's earlier check.
                                                        if (this.cRestoreList.FTPConnected())
                                                        {
                                                            ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreBaseFTP), this.state);
                                                        }
                                                        else
                                                        {
                                                            this.AddStatus(CultureText.s_Unabletoconnect);
                                                            this.cRestoreList.DownloadinProgress = false;
                                                            // Logs out and back in so the next tick starts with
                                                            // a new session. The item is not marked as retried,
                                                            // so it is picked up again on a later tick.
                                                            this.DoLogin(false);
                                                            this.DoLogin(true);
                                                            this.cRestoreList.FTPConnected();
                                                        }
                                                    }
                                                    // Logged even when nothing was queued, either
                                                    // because the connection failed or because
                                                    // bSkipServerAuth is set.
                                                    Manager.WriteLog("Retrying - " + this.cRestItem.FileName);
                                                    // The item's row is refreshed on every path through
                                                    // this block, including a failed connect.
                                                    this.UpdateProgressItem(this.cRestItem);
                                                }
                                            }
                                            else
                                            {
                                                // Regular items come from the retry getter here.
                                                // When it returns null, DownloadinProgress stays
                                                // false and the counters alone decide whether a
                                                // later tick comes back.
                                                this.cRestItem = this.cRestoreList.getNextDownload_Retry();
                                                if (this.cRestItem != null)
                                                {
                                                    // Set before the location and login checks, so on a
                                                    // failed connect it has to be cleared again, as the
                                                    // else branch does.
                                                    this.cRestoreList.DownloadinProgress = true;
                                                    this.cRestoreList.RestoreClass = this.cRestItem;
                                                    this.cRestoreList.UpdateLocations(this.cRestItem.SubFolder, this.cRestItem.StoreName, this.cRestItem.BackupLoc);
                                                    if (this.cRestoreList.bLocal || this.cRestoreList.bCloud)
                                                    {
                                                        this.cRestItem.RetryDone = true;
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
                                                            this.cRestItem.RetryDone = true;
                                                            ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreFTP), this.state);
                                                        }
                                                        else
                                                        {
                                                            // The user sees the connection failure at once. The
                                                            // item is put back for a later tick instead of
                                                            // waiting here.
                                                            this.AddStatus(CultureText.s_Unabletoconnect);
                                                            this.cRestoreList.DownloadinProgress = false;
                                                            // Unlike the base branch, a regular item whose
                                                            // connection cannot be made is given the
                                                            // failed-download status, and RetryDone stays false.
                                                            this.cRestItem.Status = (int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED;
                                                            // The return values of these two DoLogin calls are
                                                            // not kept, so bLoginStatus keeps its earlier value.
                                                            this.DoLogin(false);
                                                            this.DoLogin(true);
                                                            // This call refreshes Manager.bSReConnect, which the
                                                            // next tick tests before doing any work.
                                                            this.cRestoreList.FTPConnected();
                                                        }
                                                    }
                                                    Manager.WriteLog("Retrying - " + this.cRestItem.FileName);
                                                    // The item is marked above only when its download
                                                    // is queued, so the retry pass does not pick it
                                                    // again. Base items in the branch above are not
                                                    // marked.
                                                    this.UpdateProgressItem(this.cRestItem);
                                                }
                                            }
                                        }
                                    }
                                    // Extraction trails downloading. An extract is started on each
                                    // tick while downloads have finished more items than restores
                                    // have, so at most one extract starts per tick.
                                    if (this.cRestoreList.RestoreDoneCount + this.cRestoreList.RestoreErrorCount < (this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount))
                                    {
                                        try
                                        {
                                            // While bBlockingDecryption is set, no extract is
                                            // started. The counters stay uneven, so a later tick
                                            // tries again.
                                            if (!Manager.bBlockingDecryption)
                                            {
                                                // Runs before StartRestore and whether or not
                                                // StartRestore finds an item ready, so the extract
                                                // count grows once per attempt.
                                                this.cRestoreList.IncrementExtractCount();
                                                // Starts at most one extract per tick. If
                                                // getNextExtract has nothing ready, the counters
                                                // stay uneven and a later tick tries again.
                                                this.StartRestore();
                                            }
                                        }
                                        catch (Exception)
                                        {
                                        }
                                    }
                                    else if (((this.cRestoreList.RestoreDoneCount + this.cRestoreList.RestoreErrorCount) > 0L) && ((this.cRestoreList.RestoreDoneCount + this.cRestoreList.RestoreErrorCount) == (this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount)))
                                    {
                                        // Also waits for the whole list to be downloaded. With 10
                                        // items and 7 downloaded and restored, nothing happens
                                        // until the other 3 are done or have failed.
                                        if ((this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount) >= this.cRestoreList.Count)
                                        {
                                            Manager.WriteLog("Step 2");
                                            // Mail-store restores run once, after every file is
                                            // extracted. bExchRestoreinProgress stops them from
                                            // starting again, and it also holds off the finish
                                            // step until it is cleared.
                                            if ((this.cRestoreList.ExchRestoreCount() > 0L) && !this.bExchRestoreinProgress)
                                            {
                                                this.bExchRestoreinProgress = true;
                                                this.ExchangeRestore();
                                            }
                                            else if (((this.cRestoreList.ExchRestoreCount() == 0L) && !this.bExchRestoreinProgress) && ((this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount) >= this.cRestoreList.Count))
                                            {
                                                this.UpdateAllItems();
                                                // Raised before the summary and the final status, so
                                                // its handlers still see the label as it was during
                                                // the restore.
                                                this.OnRestoreFinished();
                                                // In the retry stage, failures end the restore with
                                                // an error summary. Nothing is rewound, and the
                                                // retry timer is stopped below whatever the result.
                                                if ((this.cRestoreList.RestoreErrorCount > 0L) || this.hasExchangeRestoreErrors)
                                                {
                                                    if (this.hasExchangeRestoreErrors)
                                                    {
                                                        Manager.WriteLog("ExchangeRestoreErrors - " + this.hasExchangeRestoreErrors, 3);
                                                    }
                                                    Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
                                                    // The unlimited-mode summary uses only this list's
                                                    // counts. The batch summary further down adds
                                                    // earlier batches to them.
                                                    Manager.WriteLog("Files Selected      : " + this.cRestoreList.Count + " file(s)", 0);
                                                    Manager.WriteLog("Files Restored      : " + this.cRestoreList.RestoreDoneCount + " file(s)", 0);
                                                    if (this.cRestoreList.RestoreErrorCount > 0L)
                                                    {
                                                        Manager.WriteLog("Files Failed        : " + this.cRestoreList.RestoreErrorCount + " file(s)", 0);
                                                    }
                                                    // Written only when at least one downloaded file's
                                                    // size did not match. The line is left out
                                                    // otherwise.
                                                    if (this.cRestoreList.SizeMismatchCount > 0L)
                                                    {
                                                        Manager.WriteLog("Files Size Mismatch : " + this.cRestoreList.SizeMismatchCount + " file(s)", 0);
                                                    }
                                                    Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
                                                    // When custom language text is loaded, the message
                                                    // is read from langfile through GetIniFileString.
                                                    // Otherwise the English text is used.
                                                    if (this.bLoadCustom)
                                                    {
                                                        this.AddStatus(this.GetIniFileString(this.langfile, "restore", "Msg3", "Restore Completed With Errors."));
                                                    }
                                                    else
                                                    {
                                                        this.AddStatus("Restore Completed With Errors.");
                                                    }
                                                    // Logs out only when still connected and no download
                                                    // is running, so a download still in flight keeps
                                                    // its session.
                                                    if (this.cRestoreList.FTPConnected() && !this.cRestoreList.DownloadinProgress)
                                                    {
                                                        this.cRestoreList.Logout();
                                                    }
                                                }
                                                else
                                                {
                                                    Manager.WriteLog("==> tmrRetryRestore_Tick()");
                                                    this.AddStatus(CultureText.sCompleteStatus);
                                                    // Permission files are restored only after a result
                                                    // with no errors, and only when the user ticked the
                                                    // option.
                                                    if (this.chkRestorePermissionFile.Checked)
                                                    {
                                                        this.RestorePermissionFiles();
                                                    }
                                                    if (this.cRestoreList.FTPConnected() && !this.cRestoreList.DownloadinProgress)
                                                    {
                                                        this.cRestoreList.Logout();
                                                    }
                                                }
                                                // Only this timer is stopped. Elsewhere in this
                                                // method, tmrRestore is disabled too.
                                                this.tmrRetryRestore.Enabled = false;
                                                // Only this unlimited-mode finish turns the add
                                                // button back on. The batch finish below leaves it
                                                // as it was.
                                                this.btnAdd.Enabled = true;
                                                if (!this.bSilentInterface)
                                                {
                                                    this.btnRestore.Enabled = true;
                                                }
                                                if (this.lblStatus.Text.Trim() == CultureText.sCompleteStatus)
                                                {
                                                    this.btnRestore.Enabled = false;
                                                    this.lblFileProgress.ForeColor = Colors.FORE_COLOR_WHITE;
                                                }
                                                else
                                                {
                                                    this.lblFileProgress.ForeColor = Colors.FORE_COLOR_WHITE;
                                                }
                                                // The restore button is disabled here on every path,
                                                // whatever the result above.
                                                this.btnRestore.Enabled = false;
                                                // Copies the final status text into the file
                                                // progress label, so both labels show the result.
                                                this.lblFileProgress.Text = this.lblStatus.Text;
                                                this.bRestoreinProgress = false;
                                                // The restart notice is shown once per completed
                                                // system-state restore, because the flag is cleared
                                                // after it is shown. A silent interface only writes
                                                // it to the log.
                                                if (Manager.bSysStateRestoreCompleted)
                                                {
                                                    if (this.bSilentInterface)
                                                    {
                                                        Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
                                                    }
                                                    else if (this.bLoadCustom)
                                                    {
                                                        // MessageBoxIcon.Asterisk has the same value as the
                                                        // Information icon used in tmrRestore_Tick. The box
                                                        // is modal and holds the UI thread until it is
                                                        // closed.
                                                        MessageBox.Show(CultureText.s_SysstateRestore, CultureText.s_SysstateRestoreTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                                    }
                                                    else
                                                    {
                                                        MessageBox.Show("The Machine has to be restarted for the System State Restore to take effect.", "System State Restore", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                                    }
                                                    Manager.bSysStateRestoreCompleted = false;
                                                }
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Batch mode. The list holds only the current batch, and items
                                    // that have finished may already have been removed from it.
                                    Manager.WriteLog("tRRT-Step 3");
                                    // Adjust_Counters is called on the UI thread and sleeps two
                                    // seconds. During that time the form does not respond.
                                    if (Manager.Adjust_Counters)
                                    {
                                        Manager.WriteLog("tRT-Step A-C");
                                        // Adjust_Counters reads Manager.CollRestore, so the
                                        // current list is given to it first.
                                        Manager.CollRestore = this.cRestoreList.GetList;
                                        // Both null counters are reset before the counters are
                                        // rebuilt.
                                        Manager.NullCounter_Extract = 0;
                                        Manager.NullCounter_Download = 0;
                                        this.Adjust_Counters(this.cRestoreList.Count);
                                    }
                                    // Restores done and failed in this list plus those from
                                    // earlier batches, capped at the total selected. For example,
                                    // 30 + 80 with a total of 100 gives 100.
                                    long iRestoreCounter = this.cRestoreList.RestoreDoneCount + this.cRestoreList.RestoreErrorCount + this.iFR_RestoredCount;
                                    if (iRestoreCounter > Manager.ENH_Total_Files_Count)
                                    {
                                        iRestoreCounter = Manager.ENH_Total_Files_Count;
                                    }
                                    if ((this.cRestoreList.RestoreDoneCount + this.cRestoreList.RestoreErrorCount) > 0L)
                                    {
                                        long restartRemainder = iRestoreCounter % Manager.ForceRestart_Limit;
                                    }
                                    // In batch mode, the end point is the running total in
                                    // Updated_ListCount, not the count of this list.
                                    if ((this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount < this.Updated_ListCount) || (this.cRestoreList.BaseDownloadDoneCount + this.cRestoreList.BaseDownloadErrorCount < this.cRestoreList.BaseCount))
                                    {
                                        if (!this.cRestoreList.DownloadinProgress)
                                        {
                                            // As in unlimited mode, this item is used only for
                                            // FileInfoRequested and is replaced by the getter
                                            // further down.
                                            this.cRestItem = this.cRestoreList.getNextFile_Retry();
                                            if (this.cRestItem != null)
                                            {
                                                this.fArgs = new FileEventArgs(this.cRestItem);
                                                this.OnFileInfoRequested(this.fArgs);
                                            }
                                            // Set whenever a download may start, even if no item
                                            // turns out to be ready.
                                            this.AddStatus(CultureText.s_Restoreinprogress);
                                            Manager.WriteLog("tRRT-Step 4");
                                            // Base items are still served first in batch mode,
                                            // with their own done and failed counts.
                                            if (this.cRestoreList.BaseDownloadDoneCount + this.cRestoreList.BaseDownloadErrorCount < this.cRestoreList.BaseCount)
                                            {
                                                // Base items come from the same getter RestoreLoop
                                                // uses, not from a retry getter.
                                                this.cRestItem = this.cRestoreList.getNextBaseDownload();
                                                if (this.cRestItem != null)
                                                {
                                                    // Set before queuing, so a tick that arrives while
                                                    // this download runs does not start another one.
                                                    this.cRestoreList.DownloadinProgress = true;
                                                    this.cRestoreList.RestoreClass = this.cRestItem;
                                                    this.cRestoreList.UpdateLocations(this.cRestItem.SubFolder, this.cRestItem.StoreName, this.cRestItem.BackupLoc);
                                                    if (this.cRestoreList.bLocal || this.cRestoreList.bCloud)
                                                    {
                                                        // Local and cloud storage are queued straight away,
                                                        // without the login step.
                                                        ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreBaseFTP), this.state);
                                                    }
                                                    else if (!this.cRestoreList.bSkipServerAuth)
                                                    {
                                                        if (!this.bLoginStatus)
                                                        {
                                                            this.bLoginStatus = this.DoLogin(true);
                                                        }
                                                        // A new connection check is made right before
                                                        // queuing, so a session lost since the tick's first
                                                        // check sends control to the else branch.
                                                        if (this.cRestoreList.FTPConnected())
                                                        {
                                                            ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreBaseFTP), this.state);
                                                        }
                                                        else
                                                        {
                                                            this.AddStatus(CultureText.s_Unabletoconnect);
                                                            // Cleared here because nothing was queued, which
                                                            // lets the next tick try this item again.
                                                            this.cRestoreList.DownloadinProgress = false;
                                                            this.DoLogin(false);
                                                            this.DoLogin(true);
                                                            // Refreshes Manager.bSReConnect for the next tick's
                                                            // connection test.
                                                            this.cRestoreList.FTPConnected();
                                                        }
                                                    }
                                                    Manager.WriteLog("Retrying - " + this.cRestItem.FileName);
                                                    // Refreshes this item's row whether its download was
                                                    // queued or not.
                                                    this.UpdateProgressItem(this.cRestItem);
                                                }
                                            }
                                            else
                                            {
                                                Manager.WriteLog("tRRT-Step 5");
                                                // When this returns null, no download starts on this
                                                // tick and DownloadinProgress stays false.
                                                this.cRestItem = this.cRestoreList.getNextDownload_Retry();
                                                if (this.cRestItem != null)
                                                {
                                                    this.cRestoreList.DownloadinProgress = true;
                                                    this.cRestoreList.RestoreClass = this.cRestItem;
                                                    this.cRestoreList.UpdateLocations(this.cRestItem.SubFolder, this.cRestItem.StoreName, this.cRestItem.BackupLoc);
                                                    if (this.cRestoreList.bLocal || this.cRestoreList.bCloud)
                                                    {
                                                        // Marked only when the download is actually queued,
                                                        // as in the unlimited branch.
                                                        this.cRestItem.RetryDone = true;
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
                                                            this.cRestItem.RetryDone = true;
                                                            ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreFTP), this.state);
                                                        }
                                                        else
                                                        {
                                                            this.AddStatus(CultureText.s_Unabletoconnect);
                                                            this.cRestoreList.DownloadinProgress = false;
                                                            // A failed connect marks the regular item as a
                                                            // failed download. RetryDone is not set.
                                                            this.cRestItem.Status = (int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED;
                                                            this.DoLogin(false);
                                                            this.DoLogin(true);
                                                            // The last call leaves Manager.bSReConnect current
                                                            // for the test at the top of the next tick.
                                                            this.cRestoreList.FTPConnected();
                                                        }
                                                    }
                                                    Manager.WriteLog("Retrying - " + this.cRestItem.FileName);
                                                    // The item's row shows the status set above, such as
                                                    // the failed-download status after a failed connect.
                                                    this.UpdateProgressItem(this.cRestItem);
                                                }
                                            }
                                        }
                                    }
                                    Manager.WriteLog("tRRT-Step 6");
                                    // In batch mode the extract stage compares this list's
                                    // counters only, since restores and downloads are counted
                                    // against the same items.
                                    if (this.cRestoreList.RestoreDoneCount + this.cRestoreList.RestoreErrorCount < (this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount))
                                    {
                                        try
                                        {
                                            Manager.WriteLog("tRRT-Step 6.1");
                                            if (!Manager.bBlockingDecryption)
                                            {
                                                this.cRestoreList.IncrementExtractCount();
                                                // At most one extract is started per tick. If none
                                                // is ready, StartRestore does nothing and the
                                                // counters stay as they were.
                                                this.StartRestore();
                                            }
                                        }
                                        catch (Exception)
                                        {
                                        }
                                    }
                                    else if (((this.cRestoreList.RestoreDoneCount + this.cRestoreList.RestoreErrorCount) > 0L) && (((this.cRestoreList.RestoreDoneCount + this.cRestoreList.RestoreErrorCount) == (this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount)) && ((this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount) >= this.Updated_ListCount)))
                                    {
                                        Manager.WriteLog("tRRT-Step 7");
                                        // Mail-store restores start once per batch, after all
                                        // files have been extracted. The flag stops a second start
                                        // while one is running.
                                        if ((this.cRestoreList.ExchRestoreCount() > 0L) && !this.bExchRestoreinProgress)
                                        {
                                            this.bExchRestoreinProgress = true;
                                            this.ExchangeRestore();
                                        }
                                        else if (((this.cRestoreList.ExchRestoreCount() == 0L) && !this.bExchRestoreinProgress) && ((this.cRestoreList.DownloadDoneCount + this.cRestoreList.DownloadErrorCount) >= this.Updated_ListCount))
                                        {
                                            Manager.WriteLog("tRRT-Step 7.1");
                                            this.UpdateAllItems();
                                            // Raised before the summary, while the labels still
                                            // show the in-progress text.
                                            this.OnRestoreFinished();
                                            // Any restore failure or mail-store error ends the
                                            // retry stage with errors. No further retry pass is
                                            // armed.
                                            if ((this.cRestoreList.RestoreErrorCount > 0L) || this.hasExchangeRestoreErrors)
                                            {
                                                Manager.WriteLog("tRRT-Step 7.2");
                                                Manager.RetryFailedFiles = false;
                                                // Both timers are stopped, so no pass of either kind
                                                // runs after a batch restore that ends with errors.
                                                this.tmrRetryRestore.Enabled = false;
                                                this.tmrRestore.Enabled = false;
                                                if (this.hasExchangeRestoreErrors)
                                                {
                                                    Manager.WriteLog("ExchangeRestoreErrors - " + this.hasExchangeRestoreErrors, 3);
                                                }
                                                Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
                                                // The batch summary reports the whole selection's
                                                // size, not this batch's list count.
                                                Manager.WriteLog("Files Selected      : " + Manager.ENH_Total_Files_Count + " file(s)", 0);
                                                // The summary adds the counts from earlier batches
                                                // to this list's counts. Lines with zero restored or
                                                // zero failed files are left out.
                                                long iRestoreCounter_Done = this.cRestoreList.RestoreDoneCount + Manager.RES_Restore_Done_Count;
                                                if (iRestoreCounter_Done > 0L)
                                                {
                                                    Manager.WriteLog("Files Restored     : " + iRestoreCounter_Done + " file(s)", 0);
                                                }
                                                // The same variable is reused for the failed count.
                                                // For example, 3 failures in this list and 2 from
                                                // earlier batches give 5.
                                                iRestoreCounter_Done = this.cRestoreList.RestoreErrorCount + Manager.RES_Restore_Error_Count;
                                                if (iRestoreCounter_Done > 0L)
                                                {
                                                    Manager.WriteLog("Files Failed        : " + iRestoreCounter_Done + " file(s)", 0);
                                                }
                                                if (this.cRestoreList.SizeMismatchCount > 0L)
                                                {
                                                    Manager.WriteLog("Files Size Mismatch : " + this.cRestoreList.SizeMismatchCount + " file(s)", 0);
                                                }
                                                Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
                                                if (this.bLoadCustom)
                                                {
                                                    this.AddStatus(this.GetIniFileString(this.langfile, "restore", "Msg3", "Restore Completed With Errors."));
                                                    // The same text goes into
                                                    // Manager.Restore_Complete_Status, so the result can
                                                    // be read after the control finishes.
                                                    Manager.Restore_Complete_Status = this.GetIniFileString(this.langfile, "restore", "Msg3", "Restore Completed With Errors.");
                                                }
                                                else
                                                {
                                                    this.AddStatus("Restore Completed With Errors.");
                                                    Manager.Restore_Complete_Status = "Restore Completed With Errors.";
                                                }
                                                // Records the result on Manager, so other code can
                                                // read it after this control finishes.
                                                Manager.RESTORE_COMPLETED_WITH_ERRORS = true;
                                                if (this.cRestoreList.FTPConnected() && !this.cRestoreList.DownloadinProgress)
                                                {
                                                    this.cRestoreList.Logout();
                                                }
                                            }
                                            else
                                            {
                                                Manager.WriteLog("tRRT-Step 7.3");
                                                // Success puts up the complete text, which the label
                                                // check further down compares against.
                                                this.AddStatus(CultureText.sCompleteStatus);
                                                // Recorded on Manager with the same text as the
                                                // label.
                                                Manager.Restore_Complete_Status = CultureText.sCompleteStatus;
                                                // Permission files are restored only on a result
                                                // with no errors, and only when the option is
                                                // ticked.
                                                if (this.chkRestorePermissionFile.Checked)
                                                {
                                                    this.RestorePermissionFiles();
                                                }
                                                if (this.cRestoreList.FTPConnected() && !this.cRestoreList.DownloadinProgress)
                                                {
                                                    this.cRestoreList.Logout();
                                                }
                                            }
                                            // On this path only the retry timer is stopped here.
                                            // The error path above has already stopped both.
                                            this.tmrRetryRestore.Enabled = false;
                                            if (this.lblStatus.Text.Trim() == CultureText.sCompleteStatus)
                                            {
                                                this.btnRestore.Enabled = false;
                                                this.lblFileProgress.ForeColor = Colors.FORE_COLOR_WHITE;
                                            }
                                            else
                                            {
                                                this.lblFileProgress.ForeColor = Colors.FORE_COLOR_WHITE;
                                            }
                                            // The restore button stays off after a batch finish,
                                            // whatever the result.
                                            this.btnRestore.Enabled = false;
                                            this.lblFileProgress.Text = this.lblStatus.Text;
                                            // The final label text is logged, so the log shows
                                            // which result the pass ended on.
                                            Manager.WriteLog("lblStatus - " + this.lblStatus.Text);
                                            this.bRestoreinProgress = false;
                                            if (Manager.bSysStateRestoreCompleted)
                                            {
                                                if (this.bSilentInterface)
                                                {
                                                    Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
                                                }
                                                else if (this.bLoadCustom)
                                                {
                                                    // Asterisk is the same icon as Information. The
                                                    // modal box holds the UI thread until it is closed.
                                                    MessageBox.Show(CultureText.s_SysstateRestore, CultureText.s_SysstateRestoreTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                                }
                                                else
                                                {
                                                    MessageBox.Show("The Machine has to be restarted for the System State Restore to take effect.", "System State Restore", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                                }
                                                Manager.bSysStateRestoreCompleted = false;
                                            }
                                        }
                                    }
                                }
                                // Runs only when the list has items. The call below runs again on
                                // every connected, non-cancelled pass.
                                this.UpdateAllItems();
                            }
                        }
                        // Runs after the cancel branch as well as after a normal pass, so the item
                        // rows are refreshed in both cases.
                        this.UpdateAllItems();
                    }
                    catch (Exception exception)
                    {
                        // Errors are logged at level 0 and swallowed, so the guard below is still
                        // cleared and the next tick can run.
                        Manager.WriteLog("Error in Timer_Event, Error: " + exception.Message, 0);
                    }
                    this.bOperationinProgress = false;
                }
            }
        }

        /// <summary>
        /// Takes the next item to extract and runs it on the thread pool with a new Manager. If no
        /// item is ready, nothing happens.
        /// </summary>
        private void StartRestore()
        {
            try
            {
                // The order of extracts is whatever getNextExtract returns. This method only hands
                // the chosen item to a worker.
                cRestore cRestore = this.cRestoreList.getNextExtract();
                if (cRestore != null)
                {
                    // Each extract gets its own Manager instance that carries the list, the item
                    // and the destination. WriteLog and the other static members stay shared.
                    Manager manager = new Manager();
                    manager.cRestoreList = this.cRestoreList;
                    manager.CRestoreClass = cRestore;
                    // The file progress label shows the item's name until a later status or the
                    // final result replaces it.
                    this.lblFileProgress.Text = cRestore.FileName;
                    // Every extract is pointed at the same redirect path taken from strRedirect.
                    manager.DestPath = this.strRedirect;
                    // Logged before the status is overwritten, so the log shows which status the
                    // item was picked from.
                    Manager.WriteLog("SR : Status - " + cRestore.Status, 4);
                    // Status 3 marks the item as extracting. Adjust_Counters will not rebuild the
                    // counters while any item holds this status, and RestoreLoop skips such items.
                    cRestore.Status = (int)Manager.RestoreStatus.RS_EXTRACTING;
                    // Show_CurrentFile_Progress reads this item to show the extract percentage.
                    this.cRestCurrentItem = cRestore;
                    // Set together with the extracting status, before the worker is queued, so the
                    // worker never sees the item without these marks.
                    cRestore.ExtractinProgress = true;
                    // The queue state is null. ProcessRestore gets its item from the Manager
                    // instance set up above.
                    ThreadPool.QueueUserWorkItem(new WaitCallback(manager.ProcessRestore), null);
                    // Called after queuing, so the row shows the extracting status set above.
                    this.UpdateProgressItem(cRestore);
                }
            }
            catch (Exception exception)
            {
                // A failure before queuing leaves the item with whatever status it had reached,
                // and the caller's counters stay uneven.
                Manager.WriteLog("Excp(StartRestore) - " + exception.Message);
            }
        }

        /// <summary>
        /// Shrinks the log file and the tempdb data file, then clears the buffer pool and the plan
        /// cache. It needs enough server rights to run these DBCC commands. Any failure is only
        /// logged.
        /// </summary>
        public void Shrink_DB()
        {
            try
            {
                Manager.WriteLog("CALLING Shrink_DB()...");
                // Runs synchronously on the caller's thread, which from tmrRestore_Tick is the UI
                // thread. The status is pumped first so it is painted before the form stops
                // responding.
                this.AddStatus("Shrink Database files...");
                Application.DoEvents();
                // One batch runs four DBCC commands. SHRINKFILE's second argument is a target size
                // in megabytes. USE TEMPDB switches the database for the rest of the batch, so the
                // last shrink works on tempdb's file while the first works on the connection's own
                // database.
                string cmdText = " DBCC SHRINKFILE (RBBACKUP_log, 1)  DBCC DROPCLEANBUFFERS  DBCC FREEPROCCACHE  USE TEMPDB DBCC SHRINKFILE (TEMPDEV, 1) ";
                // The using block disposes the connection even when ExecuteNonQuery throws.
                using (SqlConnection connection = new SqlConnection(this._ConnString))
                {
                    // A CommandTimeout of 0 means no timeout, because shrinking a large file can
                    // take a long time.
                    SqlCommand cmd = new SqlCommand(cmdText, connection) { CommandTimeout = 0 };
                    connection.Open();
                    cmd.ExecuteNonQuery();
                    connection.Close();
                }
                // Pumps messages again after the long call, so queued paints and input are handled
                // before the caller continues.
                Application.DoEvents();
            }
            catch (Exception exception)
            {
                Manager.WriteLog("Excp(Shrink_DB) - " + exception.Message);
            }
            // Written after the try and catch, so it is logged whether the shrink succeeded or
            // not.
            Manager.WriteLog("Shrink_DB() Completed");
        }

		/// <summary>
		/// Puts a status message on the label and writes it to the log. Any exception is swallowed;
		/// a null message, for example, throws at Length and is dropped before the label changes.
		/// </summary>
		public void AddStatus(string strStatus)
		{
			try
			{
				// A status is logged only when it differs from the label, so repeated ticks do not
				// fill the log. With a silent interface the label is never changed, so every
				// status is logged.
				if (this.lblStatus.Text != strStatus)
				{
					Manager.WriteLog("STATUS : " + strStatus, 4);
				}
				if (!this.bSilentInterface)
				{
					// Holds the text to display, which is either the message itself or its first
					// 60 characters.
					string text;
					// The status label holds at most 60 characters. Longer text is cut off on
					// screen, but the full text is still logged.
					if (strStatus.Length > 60)
					{
						text = strStatus.Substring(0, 60);
					}
					else
					{
						text = strStatus;
					}
					this.lblStatus.Text = text.ToString();
					// The label is repainted at once. Because this runs inside the timer handlers,
					// each status change can also deliver a queued tick, which
					// bOperationinProgress turns away.
					Application.DoEvents();
				}
			}
			catch (Exception)
			{
			}
		}

        /// <summary>
        /// Returns the status label text with two leading spaces. With a silent interface AddStatus
        /// never writes the label, so this returns whatever text the label last held.
        /// </summary>
        public string Show_Status()
        {
            return ("  " + this.lblStatus.Text);
        }

        /// <summary>
        /// Copies the selection totals from Manager onto two labels and makes the labels visible.
        /// The file count is converted to text, while the byte total is assigned as it is.
        /// </summary>
        public void Show_TotalFiles()
        {
            Manager.WriteLog("Calling Show_TotalFiles()...");
            Manager.WriteLog("ENH_Total_Files_Count - " + Manager.ENH_Total_Files_Count);
            Manager.WriteLog("ENH_Total_Bytes_Count - " + Manager.ENH_Total_Bytes_Count);
            this.lblFilesSelected.Text = Manager.ENH_Total_Files_Count.ToString();
            this.lblBytesSelected.Text = Manager.ENH_Total_Bytes_Count;
            this.lblFilesSelected.Visible = true;
            this.lblBytesSelected.Visible = true;
        }

        public string Show_DBType()
        {
            // A value of 0 means Access. Any other value is reported as SQL.
            if (this.intDBType.ToString() == "0")
            {
                return "Database : Access";
            }
            return "Database : SQL";
        }

        /// <summary>
        /// Shows the extract percentage of the item StartRestore last started, through AddStatus.
        /// Any error is swallowed.
        /// </summary>
        private void Show_CurrentFile_Progress()
        {
            try
            {
                // Both values start at 0, so a zero size sum with data already extracted shows 0
                // percent.
                int percent = 0;
                int displayPercent = 0;
                // Nothing is shown unless the current item is still marked as extracting. Once its
                // status changes, this method writes no status.
                if ((this.cRestCurrentItem != null) && (this.cRestCurrentItem.Status == (int)Manager.RestoreStatus.RS_EXTRACTING))
                {
                    if ((this.cRestCurrentItem.OrigSize + this.cRest.bOrigSize) > 0.0)
                    {
                        // Extracted bytes are divided by the sum of the prepared and original
                        // sizes, regular and base, then scaled to a percent. For example, 50 out
                        // of 200 gives 25.
                        percent = Convert.ToInt32((this.cRestCurrentItem.TotalExtract / (((this.cRestCurrentItem.PrepSize + this.cRestCurrentItem.bPrepSize) + this.cRestCurrentItem.OrigSize) + this.cRestCurrentItem.bOrigSize)) * 100.0);
                    }
                    else if (this.cRestCurrentItem.TotalExtract <= 0.0)
                    {
                        // A zero size sum with nothing extracted is shown as 100 percent.
                        percent = 100;
                    }
                    // The value is clamped to 0 to 100, because extracted bytes can be more than
                    // the sizes above.
                    if (percent > 100)
                    {
                        displayPercent = 100;
                    }
                    else if (percent < 0)
                    {
                        displayPercent = 0;
                    }
                    else
                    {
                        displayPercent = percent;
                    }
                    // The text is built as "(25%) " followed by cRest.SubStatus. AddStatus cuts it
                    // to 60 characters on screen.
                    this.AddStatus("(" + displayPercent + "%) " + this.cRest.SubStatus);
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Starts the first regular download pass. It uses getNextFile and getNextDownload, not the
        /// retry versions used by the timer.
        /// </summary>
        private void RestoreLoop(colRestore cRestoreColl)
        {
            try
            {
                Manager.WriteLog("CALLING RestoreLoop()...", 4);
                // This item is used only for FileInfoRequested. cRestItem is replaced by the base
                // or regular getter below.
                this.cRestItem = this.cRestoreList.getNextFile();
                if (this.cRestItem != null)
                {
                    Manager.WriteLog("RL 1.1", 4);
                    this.fArgs = new FileEventArgs(this.cRestItem);
                    this.OnFileInfoRequested(this.fArgs);
                }
                try
                {
                    // The handle is created here, so that later UI updates on this control work
                    // even if it has not been shown yet.
                    if (!base.IsHandleCreated)
                    {
                        base.CreateControl();
                    }
                }
                catch (Exception)
                {
                }
                // Set on every call, even when no item is found below and nothing is queued.
                this.AddStatus(CultureText.s_Restoreinprogress);
                Manager.WriteLog("RL 1.2", 4);
                // Base items are downloaded first. Regular items are taken only after every base
                // item is done or has failed.
                if (this.cRestoreList.BaseDownloadDoneCount + this.cRestoreList.BaseDownloadErrorCount < this.cRestoreList.BaseCount)
                {
                    Manager.WriteLog("RL 1", 4);
                    // When this returns null, nothing is queued and DownloadinProgress stays
                    // false, so the next tick calls this method again.
                    this.cRestItem = this.cRestoreList.getNextBaseDownload();
                    if (this.cRestItem != null)
                    {
                        Manager.WriteLog("RL 2", 4);
                        // Set before queuing, so the tick handler does not call this method again
                        // while the download runs.
                        this.cRestoreList.DownloadinProgress = true;
                        this.cRestoreList.RestoreClass = this.cRestItem;
                        this.cRestoreList.UpdateLocations(this.cRestItem.SubFolder, this.cRestItem.StoreName, this.cRestItem.BackupLoc);
                        if (this.cRestoreList.bLocal || this.cRestoreList.bCloud)
                        {
                            Manager.WriteLog("RL 3 => Local/Cloud", 4);
                            // Local and cloud storage skip the login step. The callback is given
                            // this.state, and the item is handed over through RestoreClass.
                            ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreBaseFTP), this.state);
                        }
                        else if (!this.cRestoreList.bSkipServerAuth)
                        {
                            // Reached only when bSkipServerAuth is false, so server storage goes
                            // through a login and a connection check here.
                            Manager.WriteLog("RL 4 => bSkipServerAuth", 4);
                            if (!this.bLoginStatus)
                            {
                                this.bLoginStatus = this.DoLogin(true);
                            }
                            if (this.cRestoreList.FTPConnected())
                            {
                                // Queued only when the connection check passes right before
                                // queuing.
                                ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreBaseFTP), this.state);
                            }
                            else
                            {
                                Manager.WriteLog("RL 5", 4);
                                this.AddStatus(CultureText.s_Unabletoconnect);
                                // Cleared because nothing was queued, so the next tick can try the
                                // same stage again.
                                this.cRestoreList.DownloadinProgress = false;
                                // Unlike the retry timer, this does not log out first. It only
                                // tries to log in again.
                                this.DoLogin(true);
                                // Refreshes Manager.bSReConnect, which the next tick tests before
                                // doing any work.
                                this.cRestoreList.FTPConnected();
                            }
                        }
                        // The row is refreshed whether the download was queued or not.
                        this.UpdateProgressItem(this.cRestItem);
                    }
                }
                else
                {
                    Manager.WriteLog("RL 6", 4);
                    // Regular items use the first-pass getter. The retry timer uses
                    // getNextDownload_Retry instead.
                    this.cRestItem = this.cRestoreList.getNextDownload();
                    if (this.cRestItem != null)
                    {
                        Manager.WriteLog("RL 7", 4);
                        // Set before the extracting check below, so it stays set even when this
                        // item is skipped.
                        this.cRestoreList.DownloadinProgress = true;
                        this.cRestoreList.RestoreClass = this.cRestItem;
                        // Items with status 3 are already being extracted, so they are not
                        // downloaded again. The item is still set as RestoreClass, and
                        // DownloadinProgress stays set.
                        if (this.cRestItem.Status != (int)Manager.RestoreStatus.RS_EXTRACTING)
                        {
                            this.cRestoreList.UpdateLocations(this.cRestItem.SubFolder, this.cRestItem.StoreName, this.cRestItem.BackupLoc);
                            if (this.cRestoreList.bLocal || this.cRestoreList.bCloud)
                            {
                                Manager.WriteLog("RL 8 => Local/Cloud", 4);
                                // Local and cloud storage go straight to the thread pool, without
                                // the login step.
                                ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreFTP), this.state);
                            }
                            else if (!this.cRestoreList.bSkipServerAuth)
                            {
                                Manager.WriteLog("RL 9 => bSkipServerAuth", 4);
                                if (!this.bLoginStatus)
                                {
                                    this.bLoginStatus = this.DoLogin(true);
                                }
                                if (this.cRestoreList.FTPConnected())
                                {
                                    // The regular download is queued only after a connection check
                                    // that passes right before it.
                                    ThreadPool.QueueUserWorkItem(new WaitCallback(this.cRestoreList.RestoreFTP), this.state);
                                }
                                else
                                {
                                    Manager.WriteLog("RL 10", 4);
                                    this.AddStatus(CultureText.s_Unabletoconnect);
                                    // Cleared because nothing was queued, which lets a later tick
                                    // call this method again.
                                    this.cRestoreList.DownloadinProgress = false;
                                    this.DoLogin(true);
                                    // Leaves Manager.bSReConnect current for the next tick's
                                    // connection test.
                                    this.cRestoreList.FTPConnected();
                                }
                            }
                            // Refreshed only for items that were not skipped as already
                            // extracting.
                            this.UpdateProgressItem(this.cRestItem);
                        }
                        else
                        {
                            Manager.WriteLog("File already in progress(RL) " + this.cRestItem.FileName, 4);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                // Errors are logged and swallowed. DownloadinProgress keeps whatever value it had
                // when the error happened.
                Manager.WriteLog("Excp(RestoreLoop) - " + exception.Message);
            }
        }

        /// <summary>
        /// Rebuilds the four download and restore counters of cRestoreList from the item statuses
        /// in Manager.CollRestore, which callers set to the current list first. The rebuild happens
        /// only while no item is extracting.
        /// </summary>
        public void Adjust_Counters(int iTotalCount)
        {
            try
            {
                // Waits two seconds before counting, so status changes made by worker threads
                // already running have time to land first.
                Thread.Sleep(2000);
                // Logged after the two-second wait, so the time in the log marks the start of the
                // count.
                Manager.WriteLog("CALLING Adjust_Counters()...", 4);
                // The flag is cleared before the count starts, so a later tick does not run this
                // again, even if the count below throws.
                Manager.Adjust_Counters = false;
                // One tally per status value from 1 to 5. Items with any other status go only into
                // loopCount.
                int iStatus_1_Count = 0;
                int iStatus_2_Count = 0;
                int iStatus_3_Count = 0;
                int iStatus_4_Count = 0;
                int iStatus_5_Count = 0;
                int loopCount = 0;
                cRestore current = null;
                Manager.WriteLog("Manager.CollRestore - " + Manager.CollRestore, 4);
                // The collection is walked without a lock while pool threads may be changing item
                // status. If the collection is changed during the walk, the catch below logs the
                // error and no counter is touched.
                IEnumerator enumerator = Manager.CollRestore.GetEnumerator();
                // The enumerator is walked by hand, and each element is cast to cRestore. An
                // element of another type throws and is caught below, leaving every counter as it
                // was.
                while (enumerator.MoveNext())
                {
                    current = (cRestore)enumerator.Current;
                    // Counts every item, so loopCount minus the five tallies gives the items with
                    // other statuses. For example, 12 items with tallies summing to 10 leaves 2.
                    loopCount++;
                    // Status 1 is counted and logged, but no counter below uses it.
                    if (current.Status == 1)
                    {
                        iStatus_1_Count++;
                    }
                    else if (current.Status == 2)
                    {
                        iStatus_2_Count++;
                    }
                    else if (current.Status == 3)
                    {
                        iStatus_3_Count++;
                    }
                    else if (current.Status == 4)
                    {
                        iStatus_4_Count++;
                    }
                    else if (current.Status == 5)
                    {
                        iStatus_5_Count++;
                    }
                }
                Manager.WriteLog("-------------------------------", 4);
                // The tallies are logged before the test below, so the log shows them even when
                // the counters are left alone.
                Manager.WriteLog("loop_Count - " + loopCount, 4);
                Manager.WriteLog("iStatus_1_Count - " + iStatus_1_Count, 4);
                Manager.WriteLog("iStatus_2_Count - " + iStatus_2_Count, 4);
                Manager.WriteLog("iStatus_3_Count - " + iStatus_3_Count, 4);
                Manager.WriteLog("iStatus_4_Count - " + iStatus_4_Count, 4);
                Manager.WriteLog("iStatus_5_Count - " + iStatus_5_Count, 4);
                // Counters are rebuilt only when no item has status 3. An item takes status 3 in
                // StartRestore just before its extract is queued, so this waits until no extract
                // is running. Otherwise the counts are left as they are and a line is logged.
                if (iStatus_3_Count == 0)
                {
                    // Items counted in Manager.Counter_colRemoved are no longer in the list, so
                    // they are added back and counted as restored. For example, 10 items with
                    // status 4 and 5 removed items give a RestoreDoneCount of 15.
                    this.cRestoreList.RestoreDoneCount = iStatus_4_Count + Manager.Counter_colRemoved;
                    // Status 5 items are the failed restores. Removed items are not added here, so
                    // only failures still in the list are counted.
                    this.cRestoreList.RestoreErrorCount = iStatus_5_Count;
                    // Downloaded is rebuilt from status 2 and 4 items plus the removed items, and
                    // failed downloads equal failed restores. Status 3 adds nothing here, because
                    // this branch runs only when no item has status 3.
                    this.cRestoreList.DownloadDoneCount = ((iStatus_4_Count + iStatus_2_Count) + iStatus_3_Count) + Manager.Counter_colRemoved;
                    // Failed downloads are set equal to failed restores. For example, 2 items with
                    // status 5 give 2 in each error counter.
                    this.cRestoreList.DownloadErrorCount = iStatus_5_Count;
                }
                else
                {
                    // The counters keep their old values. Adjust_Counters is already false, so the
                    // rebuild is tried again only when a caller runs it, for example when restores
                    // trail Counter_colRemoved.
                    Manager.WriteLog("Restore in progress(AC)", 4);
                }
                Manager.WriteLog("-------------------------------", 4);
                // Logs the counters after the step, whether they were rebuilt or left as they
                // were.
                this.log_Counters_Info(4);
            }
            catch (Exception exception)
            {
                // Errors, such as a collection changed during the walk, are logged and swallowed.
                // The counters keep whatever values they had already been given.
                Manager.WriteLog("Excp(Adjust_Counters) - " + exception.Message);
            }
        }
    }
}
