namespace Restore.UIControls {
    using System;
    using System.IO;
    using System.Windows.Forms;

    using Microsoft.Win32;

    public partial class RestoreUIControl : System.Windows.Forms.UserControl
    {

        public void setBackupSet(string sSetName)
        {
            try
            {
                Manager.WriteLog("CALLING setBackupSet() - " + sSetName.ToString());
                // Selects the first entry whose displayed text matches exactly. If nothing
                // matches, the current selection stays as it is.
                for (int i = 0; i < cmbBackupset.Items.Count; i++)
                {
                    string s = cmbBackupset.GetItemText(cmbBackupset.Items[i]);

                    if (s == sSetName)
                    {
                        cmbBackupset.SelectedIndex = i;
                        break;
                    }
                }
            }
            catch (Exception ex) { Manager.WriteLog("Excp(setBackupSet) - " + ex.Message.ToString()); }
        }

        #region Timer Events

        private void tmrRestore_Tick(object sender, System.EventArgs e)
        {

            // Old permission files are removed before the first pass runs.
            if (bFirstRun) { DeleteOldPermissionFiles(); }

            //VARIABLES
            string sSchedulesRestoreMessage = "The Machine has to be restarted for the System State Restore to take effect.";
            string sSchedulesRestoreTitle = "System State Restore";

            // This flag stops a tick from running while an earlier tick is still working, for
            // example while a modal message box is pumping messages. Every path out of the block
            // must clear it again, or the timer does nothing from then on.
            if (!bOperationinProgress)
            {
                bOperationinProgress = true;

                if (!bLoginStatus) { bLoginStatus = DoLogin(true); }

                cRestoreList.FTPConnected();

                // bSReConnect is set to true in RestoreClick, so this path is taken only when a
                // reconnect has set it to false since then. On that path the timer stops and the
                // FTP component is released.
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
                    // Cancelling logs out and releases the connection before OnCancelled, and
                    // CanClose lets the host close the form.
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
                            if (!cRestoreList.DownloadinProgress) { RestoreLoop(cRestoreList); }
                        }

                        // Downloads and extraction overlap: while any finished download (done or
                        // failed) has not yet been extracted, one extraction is started per tick.
                        // Example: 10 downloaded, 2 failed, 7 extracted, 1 extract error gives 8 <
                        // 12, so another StartRestore runs.
                        if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount) //if all downloaded files are not complete
                        {
                            try
                            {
                                // While decryption is blocking, extraction waits; the same
                                // condition is checked again on the next tick.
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

                                if ((cRestoreList.RestoreErrorCount > 0) || (hasExchangeRestoreErrors == true))
                                {

                                    #region RETRY IF THERE ARE FAILED FILES
                                    Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
                                    Manager.WriteLog("Retrying failed files(" + cRestoreList.RestoreErrorCount.ToString() + ")...", 0);
                                    Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);

                                    // Sets up the retry pass. The download done count is reset to
                                    // the extracted count, so DownloadDone + DownloadError falls
                                    // below Count again and the retry timer picks up the failed
                                    // items. Base counters go back to zero so the base pieces are
                                    // fetched again.
                                    cRestoreList.DownloadinProgress = false;
                                    cRestoreList.RestoreErrorCount = 0;
                                    // Example: Count 10, RestoreDone 8, RestoreError 2 becomes
                                    // DownloadDone 8, DownloadError 0, which leaves 2 items to
                                    // download again.
                                    cRestoreList.DownloadDoneCount = cRestoreList.RestoreDoneCount;
                                    cRestoreList.DownloadErrorCount = 0;
                                    cRestoreList.BaseDownloadDoneCount = 0;
                                    cRestoreList.BaseDownloadErrorCount = 0;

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

                                    if (chkRestorePermissionFile.Checked)
                                    {
                                        RestorePermissionFiles();
                                    }

                                    if (cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress) { cRestoreList.Logout(); }

                                    EnableControls(true);
                                }

                                tmrRestore.Enabled = false;

                                if (!bSilentInterface) { btnList.Enabled = true; btnRestore.Enabled = true; }


                                #region Restore System State

                                if (Manager.bSysStateRestoreCompleted)
                                {


                                    if (bSilentInterface) { Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0); }
                                    else { MessageBox.Show(sSchedulesRestoreMessage, sSchedulesRestoreTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk); }

                                    Manager.bSysStateRestoreCompleted = false;
                                }
                                #endregion

                                // Passes control to the retry timer. tmrRestore was switched off
                                // above, and tmrRetryRestore only acts on ticks where
                                // bOperationinProgress is false.
                                tmrRetryRestore.Enabled = true;

                            } // Zero Exchange Items To Restore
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
