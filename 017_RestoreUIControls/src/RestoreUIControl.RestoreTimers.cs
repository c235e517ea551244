/*
 * Drives a restore job from two WinForms timers that poll shared progress counters on cRestoreList
 * and move the job forward one step per tick. tmrRestore_Tick starts downloads through RestoreLoop
 * and hands finished downloads to StartRestore. It then runs an Exchange restore pass and reports
 * completion, resetting the failure counters and enabling tmrRetryRestore. tmrRetryRestore_Tick
 * repeats the flow for items offered by the retry getters, queues each download on the thread pool
 * itself, and ends the job without another retry. Both ticks share bOperationinProgress,
 * bLoginStatus and the counters, and setBackupSet separately selects a backup set in the combo box
 * by its display text.
 */
namespace Restore.UIControls {
    using System;
    using System.IO;
    using System.Windows.Forms;

    using Microsoft.Win32;

    public partial class RestoreUIControl : System.Windows.Forms.UserControl
    {

        /// <summary>
        /// Selects the first combo box entry whose displayed text equals sSetName exactly
        /// (case-sensitive). If no entry matches, the current selection is left as it was. A null
        /// sSetName throws on ToString before the search, and the catch below only logs it, so the
        /// selection again stays unchanged.
        /// </summary>
        public void setBackupSet(string sSetName)
        {
            try
            {
                Manager.WriteLog("CALLING setBackupSet() - " + sSetName.ToString());
                for (int i = 0; i < cmbBackupset.Items.Count; i++)
                {
                    // GetItemText compares by the text the combo box displays, so items bound as
                    // objects match on their display member rather than on the item value itself.
                    string sItemText = cmbBackupset.GetItemText(cmbBackupset.Items[i]);

                    if (sItemText == sSetName)
                    {
                        cmbBackupset.SelectedIndex = i;
                        break;
                    }
                }
            }
            catch (Exception ex) { Manager.WriteLog("Excp(setBackupSet) - " + ex.Message); }
        }

        #region Timer Events

        /// <summary>
        /// Each tick runs at most one step of the restore pipeline: download, then extract and
        /// restore, then the Exchange pass, then completion. The step is chosen only by comparing
        /// the counters on cRestoreList, so the method keeps no position of its own between ticks.
        /// </summary>
        private void tmrRestore_Tick(object sender, System.EventArgs e)
        {

            // bFirstRun is not cleared here, so this deletion repeats on every tick for as long as
            // the flag stays set.
            if (bFirstRun) { DeleteOldPermissionFiles(); }

            //VARIABLES
            string sSchedulesRestoreMessage = "The Machine has to be restarted for the System State Restore to take effect.";
            string sSchedulesRestoreTitle = "System State Restore";

            // Guard against overlapping work: a tick that arrives while an earlier tick is still
            // busy returns without doing anything. For example, that can happen during the modal
            // MessageBox below, which keeps pumping messages. Every path that entered the guard
            // clears the flag again, including the early return and the path after the catch.
            if (!bOperationinProgress)
            {
                bOperationinProgress = true;

                // Login is tried once per tick until it succeeds, and the outcome is cached in
                // bLoginStatus, which tmrRetryRestore_Tick also reads.
                if (!bLoginStatus) { bLoginStatus = DoLogin(true); }

                // The return value of FTPConnected is ignored here, and the decision to abort
                // rests on Manager.bSReConnect.
                cRestoreList.FTPConnected();

                // On a failed connection the job stops for good: the timer is disabled and the FTP
                // component released, and nothing here re-enables the timer.
                if (!Manager.bSReConnect)
                {
                    AddStatus("Failed to connect to server");

                    cRestoreList.Logout();
                    cRestoreList.ReleaseFTPComponent();

                    UpdateAllItems();

                    tmrRestore.Enabled = false;
                    bOperationinProgress = false;
                    return;
                }
                try
                {
                    // Cancellation is checked before any progress work, so a cancel takes effect
                    // on the next tick even while items are still pending.
                    if (Manager.ProcessCancelled)
                    {
                        cRestoreList.Logout();

                        Manager.CanClose = true;

                        cRestoreList.ReleaseFTPComponent();

                        OnCancelled(e);
                    }
                    else if (cRestoreList.Count > 0)
                    {
                        //Chk if all files not completed downloading
                        if ((cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count)
                                    || (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount))
                        {
                            // Only one download is started at a time, and RestoreLoop is not
                            // called while DownloadinProgress is set. The retry tick below sets
                            // that flag when it queues a download.
                            if (!cRestoreList.DownloadinProgress) { RestoreLoop(cRestoreList); }
                        }

                        // Restoring trails downloading. With downloads at 5 done plus 1 failed,
                        // which makes 6, and restores at 3 done plus 1 failed, which makes 4, 4 is
                        // less than 6, so one more item is restored on this tick. The target
                        // counts failed downloads as well, so the completion test below needs the
                        // restore totals to reach the same sum.
                        if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount) //if all downloaded files are not complete
                        {
                            try
                            {
                                // While another decryption blocks, this tick skips the restore
                                // step and a later tick tries again. The extract count is raised
                                // just before StartRestore, so the two stay paired.
                                if (!Manager.bBlockingDecryption)
                                {
                                    cRestoreList.IncrementExtractCount();
                                    StartRestore();
                                }
                            }
                            catch (Exception ex1) { }
                        }
                        else if ((cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0) && (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount) && (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count))
                        {
                            Manager.WriteLog("Step 2");

                            // All done loading and comparing files
                            if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
                            {

                                // The flag is set before ExchangeRestore is called, so later ticks
                                // do not start a second Exchange pass. The completion branch below
                                // runs only once bExchRestoreinProgress is false again.
                                bExchRestoreinProgress = true;
                                ExchangeRestore();
                            }
                            else if ((cRestoreList.ExchRestoreCount() == 0) && (!bExchRestoreinProgress) && (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count))
                            {

                                UpdateAllItems();

                                if (!bSilentInterface) { tabRestoreProgress.Show(); }

                                OnRestoreFinished();

                                // Failures from either the file restore or the Exchange pass lead
                                // to the retry set-up instead of a completion message.
                                if ((cRestoreList.RestoreErrorCount > 0) || (hasExchangeRestoreErrors == true))
                                {

                                    #region RETRY IF THERE ARE FAILED FILES
                                    Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
                                    Manager.WriteLog("Retrying failed files(" + cRestoreList.RestoreErrorCount.ToString() + ")...", 0);
                                    Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);

                                    cRestoreList.DownloadinProgress = false;
                                    cRestoreList.RestoreErrorCount = 0;
                                    // The counters are rewound so that only successful restores
                                    // count as downloaded. For example, with Count 10, 7 restored
                                    // and 3 failed, the downloads become 7 plus 0 and the restore
                                    // errors 0. The download test then reads 7 < 10 again, and the
                                    // retry tick fetches the remaining three items.
                                    cRestoreList.DownloadDoneCount = cRestoreList.RestoreDoneCount;
                                    cRestoreList.DownloadErrorCount = 0;
                                    cRestoreList.BaseDownloadDoneCount = 0;
                                    cRestoreList.BaseDownloadErrorCount = 0;

                                    // The size-mismatch and not-restored totals are cleared, so
                                    // the retry summary reports only what happens during the retry
                                    // pass.
                                    cRestoreList.SizeMismatchCount = 0;
                                    cRestoreList.NotRestoredSize = 0.0;
                                    #endregion
                                }
                                else
                                {
                                    if (bLoadCustom)
                                    {
                                        AddStatus(GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Complete."));
                                    }
                                    else
                                    {
                                        AddStatus("Restore Complete.");
                                    }

                                    // Permission files are restored only on the success path of
                                    // this tick, after all files are in place.
                                    if (chkRestorePermissionFile.Checked)
                                    {
                                        RestorePermissionFiles();
                                    }

                                    // Logout happens only when no background download is still
                                    // using the connection.
                                    if (cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress) { cRestoreList.Logout(); }

                                    EnableControls(true);
                                }

                                // This timer stops here whatever the outcome, and from now on the
                                // retry timer carries the job.
                                tmrRestore.Enabled = false;

                                if (!bSilentInterface) { btnList.Enabled = true; btnRestore.Enabled = true; }


                                #region Restore System State

                                // The system-state flag is cleared after the notice, so the
                                // restart message is shown or logged only once.
                                if (Manager.bSysStateRestoreCompleted)
                                {


                                    if (bSilentInterface) { Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0); }
                                    else { MessageBox.Show(sSchedulesRestoreMessage, sSchedulesRestoreTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk); }

                                    Manager.bSysStateRestoreCompleted = false;
                                }
                                #endregion

                                // The retry timer is enabled after both outcomes. When nothing
                                // failed, its counters already meet the completion test that it
                                // checks.
                                tmrRetryRestore.Enabled = true;

                            } // Zero Exchange Items To Restore
                        }

                        UpdateAllItems();
                    }

                    // This refresh runs on every tick that passes the connection check, including
                    // after cancellation or an empty list.
                    UpdateAllItems();

                }
                catch (Exception ex)
                {
                    Manager.WriteLog("Error in Timer_Event, Error: " + ex.Message, 0);
                }
                bOperationinProgress = false;
            }
        }
        #endregion

        #region retry restore
        /// <summary>
        /// Mirrors tmrRestore_Tick, but picks items itself through getNextBaseDownload and
        /// getNextDownload_Retry and queues their download on the thread pool. It finishes the job
        /// on its own without setting up another retry, and disables itself at the end.
        /// </summary>
        private void tmrRetryRestore_Tick(object sender, System.EventArgs e)
        {

            //VARIABLES
            string sSchedulesRestoreMessage = "The Machine has to be restarted for the System State Restore to take effect.";
            string sSchedulesRestoreTitle = "System State Restore";

            if (!bOperationinProgress)
            {
                // Set on every tick, so Manager and the list see that this is the retry pass.
                Manager.RetryFailedFiles = true;
                bOperationinProgress = true;

                if (!bLoginStatus) { bLoginStatus = DoLogin(true); }

                cRestoreList.FTPConnected();

                if (!Manager.bSReConnect)
                {
                    AddStatus("Failed to connect to server");

                    cRestoreList.Logout();
                    cRestoreList.ReleaseFTPComponent();

                    UpdateAllItems();

                    // On a failed connection this path disables tmrRestore rather than this timer.
                    tmrRestore.Enabled = false;
                    bOperationinProgress = false;
                    return;
                }
                try
                {
                    if (Manager.ProcessCancelled)
                    {
                        cRestoreList.Logout();

                        Manager.CanClose = true;

                        cRestoreList.ReleaseFTPComponent();

                        OnCancelled(e);
                    }
                    else if (cRestoreList.Count > 0)
                    {
                        //Chk if all files not completed downloading
                        if ((cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count)
                                                       || (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount))
                        {
                            if (!cRestoreList.DownloadinProgress)
                            {
                                // The item returned by getNextFile_Retry is only announced through
                                // OnFileInfoRequested. cRestItem is then overwritten by one of the
                                // getters below before any download.
                                cRestItem = cRestoreList.getNextFile_Retry();
                                if (cRestItem != null)
                                {
                                    fArgs = new FileEventArgs(cRestItem);
                                    OnFileInfoRequested(fArgs);
                                }

                                if (bLoadCustom)
                                {
                                    AddStatus(GetIniFileString(langfile, "restore", "Msg2", "Restore in Progress..."));
                                }
                                else
                                {
                                    AddStatus("Restore in Progress...");
                                }

                                // Base files are retried before regular files, and a regular item
                                // is picked only once every base file is done or failed.
                                if (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
                                {

                                    cRestItem = cRestoreList.getNextBaseDownload();

                                    if (cRestItem != null)
                                    {
                                        // DownloadinProgress is set before queueing, so later
                                        // ticks do not start a second download while the worker
                                        // runs.
                                        cRestoreList.DownloadinProgress = true;

                                        // The worker receives only the state field, so the item
                                        // and its locations are handed over through RestoreClass
                                        // and UpdateLocations. Both must be set before the work
                                        // item is queued.
                                        cRestoreList.RestoreClass = cRestItem;

                                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);

                                        // Local and cloud stores are fetched without a server
                                        // login. Other stores need a login and a live connection,
                                        // unless bSkipServerAuth is set.
                                        if (cRestoreList.bLocal || cRestoreList.bCloud)
                                        {
                                            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                        }
                                        else if (!cRestoreList.bSkipServerAuth)
                                        {
                                            if (!bLoginStatus) { bLoginStatus = DoLogin(true); }

                                            if (cRestoreList.FTPConnected())
                                            {
                                                System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                            }
                                            else
                                            {
                                                // DownloadinProgress is cleared so that a later tick
                                                // can pick an item again after the reconnect attempt
                                                // made by the DoLogin and FTPConnected calls below.
                                                AddStatus("Unable to connect to server..");
                                                cRestoreList.DownloadinProgress = false;
                                                DoLogin(false);
                                                DoLogin(true);
                                                cRestoreList.FTPConnected();
                                            }
                                        }
                                        Manager.WriteLog("Retrying - " + cRestItem.FileName);
                                        UpdateProgressItem(cRestItem);
                                    }
                                }
                                else
                                {
                                    // Regular items come from getNextDownload_Retry, which picks
                                    // the items whose RetryDone is still unset.
                                    cRestItem = cRestoreList.getNextDownload_Retry();

                                    if (cRestItem != null)
                                    {
                                        cRestoreList.DownloadinProgress = true;

                                        cRestoreList.RestoreClass = cRestItem;

                                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);

                                        if (cRestoreList.bLocal || cRestoreList.bCloud)
                                        {
                                            cRestItem.RetryDone = true;
                                            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(cRestoreList.RestoreFTP), state);
                                        }
                                        else if (!cRestoreList.bSkipServerAuth)
                                        {
                                            if (!bLoginStatus) { bLoginStatus = DoLogin(true); }

                                            if (cRestoreList.FTPConnected())
                                            {
                                                cRestItem.RetryDone = true;
                                                System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(cRestoreList.RestoreFTP), state);
                                            }
                                            else
                                            {
                                                AddStatus("Unable to connect to server..");
                                                cRestoreList.DownloadinProgress = false;
                                                // Unlike the base-file path, the item is also marked
                                                // as a failed download when the connection cannot be
                                                // made.
                                                cRestItem.Status = (int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED;
                                                DoLogin(false);
                                                DoLogin(true);
                                                cRestoreList.FTPConnected();
                                            }
                                        }
                                        // RetryDone is set above only when the download is queued, so an item whose
                                        // connection failed is picked again by getNextDownload_Retry.
                                        Manager.WriteLog("Retrying - " + cRestItem.FileName);
                                        UpdateProgressItem(cRestItem);
                                    }

                                }
                            }
                        }

                        // Same restore step as in tmrRestore_Tick: one downloaded item is
                        // extracted per tick until the restore totals reach the download totals.
                        if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount) //if all downloaded files are not complete
                        {
                            try
                            {
                                if (!Manager.bBlockingDecryption)
                                {
                                    cRestoreList.IncrementExtractCount();
                                    StartRestore();
                                }
                            }
                            catch (Exception ex1) { }
                        }
                        else if ((cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0) && (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount) && (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count))
                        {
                            Manager.WriteLog("Step 2");

                            // All done loading and comparing files
                            if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
                            {

                                bExchRestoreinProgress = true;
                                ExchangeRestore();
                            }
                            else if ((cRestoreList.ExchRestoreCount() == 0) && (!bExchRestoreinProgress) && (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count))
                            {

                                UpdateAllItems();

                                if (!bSilentInterface) { tabRestoreProgress.Show(); }

                                OnRestoreFinished();

                                // Failures left after the retry are only logged and reported, and
                                // no further retry is scheduled from this method.
                                if ((cRestoreList.RestoreErrorCount > 0) || (hasExchangeRestoreErrors == true))
                                {
                                    if (hasExchangeRestoreErrors == true)
                                    {
                                        Manager.WriteLog("ExchangeRestoreErrors - " + hasExchangeRestoreErrors.ToString(), 3);
                                    }
                                    Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
                                    // This summary compares the selected count with what was
                                    // restored after the retry. For example, Files Selected 10
                                    // with Files Restored 9 means 1 failed.
                                    Manager.WriteLog("Files Selected      : " + cRestoreList.Count.ToString() + " file(s)", 0);
                                    Manager.WriteLog("Files Restored      : " + cRestoreList.RestoreDoneCount.ToString() + " file(s)", 0);

                                    if (cRestoreList.RestoreErrorCount > 0)
                                    {
                                        Manager.WriteLog("Files Failed        : " + cRestoreList.RestoreErrorCount.ToString() + " file(s)", 0);
                                    }
                                    if (cRestoreList.SizeMismatchCount > 0) { Manager.WriteLog("Files Size Mismatch : " + cRestoreList.SizeMismatchCount.ToString() + " file(s)", 0); }

                                    Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);


                                    if (bLoadCustom)
                                    {
                                        AddStatus(GetIniFileString(langfile, "restore", "Msg3", "Restore Completed With Errors."));
                                    }
                                    else
                                    {
                                        AddStatus("Restore Completed With Errors.");
                                    }

                                    // Logout is skipped while a queued download may still be using
                                    // the connection.
                                    if (cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress) { cRestoreList.Logout(); }
                                }
                                else
                                {
                                    if (bLoadCustom)
                                    {
                                        AddStatus(GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Complete."));
                                    }
                                    else
                                    {
                                        AddStatus("Restore Complete.");
                                    }

                                    if (chkRestorePermissionFile.Checked)
                                    {
                                        RestorePermissionFiles();
                                    }

                                    if (cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress) { cRestoreList.Logout(); }
                                }


                                // The retry timer turns itself off, so this completion branch runs
                                // once. Controls are then re-enabled on both outcomes, unlike in
                                // tmrRestore_Tick, which re-enables them only on success.
                                tmrRetryRestore.Enabled = false;

                                EnableControls(true);

                                if (!bSilentInterface) { btnList.Enabled = true; btnRestore.Enabled = true; }


                                #region Restore System State

                                // The restart notice is handled as in tmrRestore_Tick and cleared
                                // afterwards, so it appears once per job.
                                if (Manager.bSysStateRestoreCompleted)
                                {


                                    if (bSilentInterface) { Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0); }
                                    else { MessageBox.Show(sSchedulesRestoreMessage, sSchedulesRestoreTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk); }

                                    Manager.bSysStateRestoreCompleted = false;
                                }
                                #endregion
                            }

                        }

                        UpdateAllItems();
                    }

                    UpdateAllItems();

                }
                catch (Exception ex)
                {
                    Manager.WriteLog("Error in Timer_Event, Error: " + ex.Message, 0);
                }
                bOperationinProgress = false;
            }
        }
        #endregion
    }
}
