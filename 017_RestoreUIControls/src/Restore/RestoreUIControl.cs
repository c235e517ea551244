/*
 * Runs a file restore from a timer and mirrors its progress into two list views. Each tick of the
 * restore timer logs in if needed and hands the next base or regular download to the thread pool.
 * It starts an extraction whenever downloads are ahead of restores, and once restores have caught
 * up with all Count downloads it runs any Exchange restore and then finishes the job.
 * UpdateAllItems_wrkn refreshes the per-file rows, drops rows whose status reached 4 or higher,
 * and rewrites the Files/Bytes summary rows, while UpdateProgressItem_wrkn finds or creates the
 * row for one cRestore and sets its phase label and clamped percentage. The counters and flags on
 * cRestoreList and Manager are shared between the tick, the queued download work items and these
 * UI updates.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

using GlacialComponents.Controls;
using Dart.PowerTCP.Ftp;

namespace Restore
{
    namespace UIControls
    {
        public partial class RestoreUIControl : System.Windows.Forms.UserControl
        {
            /// <summary>
            /// Timer handler that moves the restore forward one step per tick: a connection check,
            /// then at most one new download, at most one new extraction, and finally completion
            /// handling once every counter has caught up.
            /// </summary>
            private void tmrRestore_Tick_wrkn(object sender, System.EventArgs e)
            {
                // bFirstRun is not cleared in this method, so old permission files are deleted on
                // every tick while it stays true.
                if (bFirstRun)
                {
                    DeleteOldPermissionFiles();
                }

                // Reentrancy guard: a tick that arrives while a previous one is still running does
                // nothing at all.
                if (!bOperationinProgress)
                {
                    bOperationinProgress = true;
                    // Login happens only while bLoginStatus is false, and the result is kept so
                    // later ticks skip it.
                    if (!bLoginStatus)
                        bLoginStatus = DoLogin(true); //  Login to either Cloud/Server/Local
                    cRestoreList.FTPConnected();
                    
                    // With no server connection the whole session is torn down and the timer
                    // stopped. The guard is cleared before returning so that a restarted timer can
                    // run again.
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

                        // Cancellation takes precedence over all remaining work: the connection is
                        // dropped and Manager.CanClose is set before OnCancelled is raised.
                        if (Manager.ProcessCancelled)
                        {
                            cRestoreList.Logout();
                            Manager.CanClose = true;
                            cRestoreList.ReleaseFTPComponent();
                            OnCancelled(e);
                        }
                        else if (cRestoreList.Count > 0)
                        {
                            // Downloads are still pending when either the regular or the base list
                            // has fewer finished-or-failed items than its count. For example, with
                            // Count 10, 7 done and 2 failed, 9 < 10 means one regular download is
                            // still pending.
                            if ((cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count) || (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount))
                            {
                                // Only one download runs at a time; DownloadinProgress blocks new
                                // picks until it is cleared again.
                                if (!cRestoreList.DownloadinProgress)
                                {
                                    // This item is used only to raise the file-info request; the
                                    // item actually downloaded is fetched separately below.
                                    cRestItem = cRestoreList.getNextFile();
                                    if (cRestItem != null)
                                    {
                                        fArgs = new FileEventArgs(cRestItem);
                                        OnFileInfoRequested(fArgs);
                                    }

                                    if (bLoadCustom)
                                        AddStatus(GetIniFileString(langfile, "restore", "Msg2", "Restore in Progress..."));
                                    else
                                        AddStatus("Restore in Progress...");

                                    // Base downloads take priority: regular downloads are picked
                                    // only after every base item is done or failed.
                                    if (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
                                    {
                                        cRestItem = cRestoreList.getNextBaseDownload();
                                        if (cRestItem != null)
                                        {
                                            // The flag and the current RestoreClass are set before
                                            // the work item is queued, so later ticks see a
                                            // download already in progress.
                                            cRestoreList.DownloadinProgress = true;
                                            cRestoreList.RestoreClass = cRestItem;

                                            // update default local paths
                                            cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);

                                            // Local and cloud sources are read directly, with no
                                            // server login needed.
                                            if (cRestoreList.bLocal || cRestoreList.bCloud)
                                            {
                                                ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                            }
                                            else
                                            {
                                                // do not have access to the files, need to connect to the server
                                                if (!cRestoreList.bSkipServerAuth)
                                                {
                                                    // Server sources need a live login before the
                                                    // download is queued, unless bSkipServerAuth is set.
                                                    // In that case nothing is queued, but
                                                    // DownloadinProgress stays true.
                                                    if (!bLoginStatus)
                                                        bLoginStatus = DoLogin(true);

                                                    if (cRestoreList.FTPConnected())
                                                    {
                                                        ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                                                    }
                                                    else
                                                    {
                                                        // On a failed connection the in-progress flag is
                                                        // reset so a later tick can pick again. The session
                                                        // is cycled by logging out and then back in.
                                                        AddStatus("Unable to connect to server..");
                                                        cRestoreList.DownloadinProgress = false;
                                                        DoLogin(false);
                                                        DoLogin(true);
                                                        cRestoreList.FTPConnected();
                                                    }
                                                }
                                            }
                                            // Shows the picked item in the progress list straight
                                            // away, even before the background download has
                                            // reported anything.
                                            UpdateProgressItem(cRestItem);
                                        }
                                    }
                                    else
                                    {
                                        // This is reached only when no base download is pending;
                                        // it mirrors the base path but queues RestoreFTP.
                                        cRestItem = cRestoreList.getNextDownload();
                                        if (cRestItem != null)
                                        {
                                            cRestoreList.DownloadinProgress = true;
                                            cRestoreList.RestoreClass = cRestItem;

                                            // update default local paths
                                            cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);

                                            if (cRestoreList.bLocal || cRestoreList.bCloud)
                                            {
                                                ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreFTP), state);
                                            }
                                            else
                                            {
                                                // do not have access to the files, need to connect to the server
                                                if (!cRestoreList.bSkipServerAuth)
                                                {
                                                    if (!bLoginStatus)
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
                                            }
                                            
                                            UpdateProgressItem(cRestItem);
                                        }
                                    }

                                }
                            }

                            // One extraction is started per tick while fewer items are restored
                            // than downloaded. For example, 5 downloaded plus 1 failed against 3
                            // restored gives 3 < 6, so StartRestore runs.
                            if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
                            {
                                try
                                {
                                        // While Manager.bBlockingDecryption is set, no extraction
                                        // starts; the same comparison is checked again on the next
                                        // tick.
                                        if (!Manager.bBlockingDecryption)
                                        {
                                            // The extract count is raised before StartRestore. Any
                                            // exception from either call is caught and dropped
                                            // here, so the tick still goes on to refresh the UI.
                                            cRestoreList.IncrementExtractCount();
                                            StartRestore();
                                        }
                                    
                                }
                                catch (Exception ex) {
                                }
                            }
                            else if (((cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount) > 0) && (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount) == (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount) && (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount) >= cRestoreList.Count)
                            {
                                // This branch is reached when at least one item has been
                                // processed, the restore totals equal the download totals, and the
                                // download totals cover all Count items.
                                Manager.WriteLog("Step 2");

                                // An Exchange restore runs once. Because bExchRestoreinProgress
                                // stays set after it starts, the finishing branch below waits
                                // until that flag is cleared.
                                if ((cRestoreList.ExchRestoreCount() > 0) && !bExchRestoreinProgress)
                                {
                                    bExchRestoreinProgress = true;
                                    ExchangeRestore();
                                }
                                else if ((cRestoreList.ExchRestoreCount() == 0) && !bExchRestoreinProgress && (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count))
                                {
                                    // Finishing step: refresh the rows, show the progress tab,
                                    // raise OnRestoreFinished, and then report the outcome.
                                    UpdateAllItems();
                                    if (!bSilentInterface)
                                        tabRestoreProgress.Show();
                                    OnRestoreFinished();
                                    // The single | evaluates both sides. Any failed file restore
                                    // or any Exchange error selects the "with errors" path.
                                    if (cRestoreList.RestoreErrorCount > 0 | hasExchangeRestoreErrors)
                                    {
                                        Manager.WriteLog("Count - " + cRestoreList.Count.ToString());
                                        Manager.WriteLog("FileCount - " + cRestoreList.FileCount.ToString());
                                        Manager.WriteLog("RestoredSize - " + cRestoreList.RestoredSize.ToString());
                                        Manager.WriteLog("RestoreSize - " + cRestoreList.RestoreSize.ToString());
                                        Manager.WriteLog("Restore completed - " + cRestoreList.RestoreDoneCount.ToString());
                                        Manager.WriteLog("Restore failed - " + cRestoreList.RestoreErrorCount.ToString());
                                        Manager.WriteLog("hasExchangeRestoreErrors - " + hasExchangeRestoreErrors.ToString());

                                        if (bLoadCustom)
                                            AddStatus(GetIniFileString(langfile, "restore", "Msg3", "Restore Completed With Errors."));
                                        else
                                            AddStatus("Restore Completed With Errors.");

                                        // Logout is skipped while a background download still
                                        // reports itself in progress.
                                        if (cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress)
                                        {                                        
                                            cRestoreList.Logout();
                                        }

                                    }
                                    else
                                    {
                                        if (bLoadCustom)
                                            AddStatus(GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Complete."));
                                        else
                                            AddStatus("Restore Complete.");

                                        //restore permission file first 
                                        if (chkRestorePermissionFile.Checked)
                                            RestorePermissionFiles();

                                        // Permission files are restored only on the error-free
                                        // path and only when the checkbox is ticked, and this
                                        // happens before the logout.
                                        if (cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress)
                                        {
                                            cRestoreList.Logout();
                                        }
                                    }

                                    // Disabling the timer ends the tick loop; the List and Restore
                                    // buttons come back only in the interactive UI.
                                    tmrRestore.Enabled = false;
                                    if (!bSilentInterface)
                                    {
                                        btnList.Enabled = true;
                                        btnRestore.Enabled = true;
                                    }

                                    // After a system state restore the user is told a restart is
                                    // needed. In silent mode the message goes to the log instead.
                                    if (Manager.bSysStateRestoreCompleted) //ASR MOD
                                    {
                                        // Show Prompt that the Computer needs to be restarted
                                        if (bSilentInterface)
                                        {
                                            Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.");
                                        }
                                        else
                                        {
                                            MessageBox.Show("The Machine has to be restarted for the System State Restore to take effect.", "System State Restore", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk);
                                        }
                                        // The flag is cleared so the restart notice appears only
                                        // once.
                                        Manager.bSysStateRestoreCompleted = false;
                                    }
                                }
                            }

                            // The rows are refreshed here, and again just below for every
                            // non-cancelled and cancelled path alike.
                            UpdateAllItems();
                        }

                        UpdateAllItems();

                    }
                    catch (Exception ex)
                    {
                        // Any other error in the tick is logged and not rethrown, so the guard
                        // below is still cleared.
                        Manager.WriteLog("Error in Timer_Event, Error: " + ex.Message);
                    }
                    // Clearing the guard lets the next tick do work.
                    bOperationinProgress = false;
                }
            }

            /// <summary>
            /// Refreshes the per-file progress list and the summary list. In silent mode it does
            /// nothing.
            /// </summary>
            private void UpdateAllItems_wrkn()
            {
                /*
                0=Added
                1=Sent
                1 or 2 = Download StepBar
                2=Downloaded
                1 or 2 = Extract Step Bar
                2 or 3=Encrypted or Extracted
                4=Restored
                5 or greater =Error
                */
                if (!bSilentInterface)
                {
                    GLItem GItem = null;
                    cRestore cRest;
                    ArrayList deleteItems = new ArrayList();

                    // A separate guard skips the refresh if one is already running.
                    if (!bUpdateAllItemRunning)
                    {
                        bUpdateAllItemRunning = true;

                        GLItemCollection items = ProgressGLList.Items;

                        System.Collections.IEnumerator iEnum = items.GetEnumerator();

                        // MoveNext followed by Reset only tests whether the list has any rows
                        // before walking it from the start.
                        if (iEnum.MoveNext())
                        {
                            // reset position 
                            iEnum.Reset();

                            while (iEnum.MoveNext())
                            {
                                GItem = (GLItem)iEnum.Current;
                                cRest = (cRestore)GItem.Tag;
                                //UpdateProgressItem method contains the SubItems(2) being updated that we want to transfer over to listview2 for duration
                                UpdateProgressItem(cRest, GItem); //This makes the file list update

                                // Status 4 (restored) and every error status leave the list. Only
                                // status 4 is also marked restored by RcdID.
                                if (cRest.Status >= 4)
                                {
                                    if (cRest.Status == 4)
                                        MarkFileRestored(cRest.RcdID);

                                    deleteItems.Add(GItem);
                                }
                            }

                        }

                        // Rows are removed after the walk so that the collection is not changed
                        // while it is being enumerated.
                        if (deleteItems.Count > 0)
                        {
                            foreach (GLItem dItem in deleteItems)
                            {
                                ProgressGLList.Items.Remove(dItem);
                            }
                        }

                        // The summary list holds one "Files" row and one "Bytes" row, matched by
                        // their text.
                        items = RProgressGLList.Items;
                        System.Collections.IEnumerator iiEnum = items.GetEnumerator();

                        if (iiEnum.MoveNext())
                        {
                            // reset position 
                            iiEnum.Reset();

                            while (iiEnum.MoveNext())
                            {
                                GItem = (GLItem)iiEnum.Current;

                                // Columns 1 to 3 hold the total, done and failed counts; the Bytes
                                // row shows sizes formatted by Manager.FileSize.
                                if (GItem.Text == "Files")
                                {
                                    GItem.SubItems[1].Text = cRestoreList.FileCount.ToString();
                                    GItem.SubItems[2].Text = cRestoreList.RestoreDoneCount.ToString();
                                    GItem.SubItems[3].Text = cRestoreList.RestoreErrorCount.ToString();
                                }
                                else if (GItem.Text == "Bytes")
                                {
                                    GItem.SubItems[1].Text = Manager.FileSize(cRestoreList.RestoreSize);
                                    GItem.SubItems[2].Text = Manager.FileSize(cRestoreList.RestoredSize);
                                    GItem.SubItems[3].Text = Manager.FileSize(cRestoreList.NotRestoredSize);

                                }

                            }
                        }
                        else
                        {
                            // The first call creates both rows with columns 1 and 2 only. Column
                            // 3, failed or not restored, is filled on the next call, when the rows
                            // already exist.
                            GItem = RProgressGLList.Items.Add("Files");

                            GItem.SubItems[1].Text = cRestoreList.FileCount.ToString();
                            GItem.SubItems[2].Text = cRestoreList.RestoreDoneCount.ToString();


                            //arguments: header column name, # of files, Restore # completed
                            GItem = RProgressGLList.Items.Add("Bytes");

                            GItem.SubItems[1].Text = Manager.FileSize(cRestoreList.RestoreSize);
                            GItem.SubItems[2].Text = Manager.FileSize(cRestoreList.RestoredSize);


                            //arguments: header column name, total bytes, # restored bytes
                        }


                        bUpdateAllItemRunning = false;
                    }
                }
            

            }

            /// <summary>
            /// Finds or creates the progress row for one cRestore and sets its size, phase label
            /// (column 3) and percentage or status text (column 4).
            /// </summary>
            private void UpdateProgressItem_wrkn(cRestore cRest)
            {
                if (!bSilentInterface)
                {

                    /*
                    0=Added
                    1=Sent
                    1 or 2 = Download StepBar
                    2=Downloaded
                    1 or 2 = Extract Step Bar
                    2 or 3=Encrypted or Extracted
                    4=Restored
                    5 or greater =Error
                    */

                    bool bFound = false;
                    int Step = 0;
                    int intStep = 0;

                    GLItem GItem = null;
                    cRestore cRest1;
                    GLItemCollection items = ProgressGLList.Items;

                    System.Collections.IEnumerator iEnum = items.GetEnumerator();

                    // The row is matched by comparing each row's Tag to cRest with ==, and the
                    // walk stops at the first match.
                    if (iEnum.MoveNext())
                    {
                        //we break out of the loop if the cRest object matches cRest passed into method
                        // reset position 
                        iEnum.Reset();

                        while (iEnum.MoveNext())
                        {
                            GItem = (GLItem)iEnum.Current;
                            cRest1 = (cRestore)GItem.Tag;

                            if (cRest1 == cRest)
                            {
                                bFound = true;
                                break;
                            }

                        }
                    }

                    // With no matching row, a new one is added showing the file name and path, and
                    // cRest is stored in Tag for later lookups.
                    if (!bFound)
                    {
                        GItem = ProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
                        GItem.SubItems[1].Text = FilePath(cRest.FileName);
                        GItem.Tag = cRest;
                    }

                    // Column 2 always shows the original size, even while the item is still
                    // downloading.
                    GItem.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);

                    // Statuses 3 and 4 both show "Extract". Status 6, or any value above 7, leaves
                    // column 3 unchanged.
                    switch (cRest.Status)
                    {
                        case 0: // Added
                            if (bLoadCustom)
                                GItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
                            else
                                GItem.SubItems[3].Text = "Initializing";
                            break;
                        case 1: // Sent
                        case 2: // Downloading
                            if (bLoadCustom)
                                GItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
                            else
                                GItem.SubItems[3].Text = "Download";
                            break;
                        case 3:// Completed Download
                        case 4:// Completed
                            if (bLoadCustom)
                                GItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
                            else
                                GItem.SubItems[3].Text = "Extract";
                            break;
                        // Error statuses 5 and 7 are also passed on to UpdateErrorProgressItem.
                        case 5:
                        case 7:
                            GItem.SubItems[3].Text = "Error in process";
                            UpdateErrorProgressItem(cRest);
                            break;

                    }

                    // Step is the raw percentage. Statuses without a case here, such as 7, keep
                    // the initial 0.
                    switch (cRest.Status)
                    {
                        //Status 1 = Download StepBar Percentage calculation
                        case 0:
                            Step = 0;
                            break;
                        case 1:
                            // Download progress divides TotalDownload by the combined prep sizes.
                            // For example, TotalDownload 400 against 150 + 50 gives 2 * 100 = 200,
                            // which is clamped to 100 below.
                            if (((cRest.PrepSize + cRest.bPrepSize) > 0))
                            {
                                Step = System.Convert.ToInt32((cRest.TotalDownload / (cRest.PrepSize + cRest.bPrepSize)) * 100);
                            }
                            else
                            {
                                // With zero prep size, an item that has not downloaded anything
                                // shows 100; otherwise Step stays 0.
                                if (cRest.TotalDownload <= 0)
                                {
                                    Step = 100;
                                }
                            }
                            break;
                        //Status 2 = Download Complete
                        case 2:
                            Step = 100;
                            break;
                        //Status 3 = Extract File StepBar Calculation
                        case 3:
                            // The guard checks only the original sizes, but the divisor also
                            // includes the prep sizes. For example, TotalExtract 300 with prep 100
                            // and original 200 gives 300 / 300 = 1, so Step is 100.
                            if (((cRest.OrigSize + cRest.bOrigSize) > 0))
                            {
                                Step = System.Convert.ToInt32((cRest.TotalExtract / (cRest.PrepSize + cRest.bPrepSize + cRest.OrigSize + cRest.bOrigSize)) * 100);
                                //cRest.TotalExtract is extract obj.Position
                            }
                            else
                            {
                                if (cRest.TotalExtract <= 0)
                                {
                                    Step = 100;
                                }
                            }
                            break;
                        //Status 4 = Restore Complete
                        case 4:
                        // Status 5 is shown as complete (100), while status 7 stays at 0.
                        case 5:
                            Step = 100;
                            break;
                    }
                    // Step is clamped to the range 0 to 100 before it is displayed.
                    if (Step > 100)
                    {
                        intStep = 100;
                    }
                    else if (Step < 0)
                    {
                        intStep = 0;
                    }
                    else
                    {
                        intStep = Step;
                    }

                    // Active phases (1 download, 3 extract) show "(NN%) " followed by SubStatus.
                    if (cRest.Status == 1 || cRest.Status == 3)
                    {
                        GItem.SubItems[4].Text = "(" + intStep + "%) " + cRest.SubStatus;
                    }
                    else if (cRest.Status == 2 || cRest.Status == 4)
                    {
                        //DL complete
                        if (cRest.Status == 2)
                        {
                            // The built-in English texts end with a period; the language-file
                            // fallbacks do not.
                            if (bLoadCustom)
                                GItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
                            else
                                GItem.SubItems[4].Text = "Download Completed.";
                        }
                        else
                        {
                            if (bLoadCustom)
                                GItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
                            else
                                GItem.SubItems[4].Text = "Restore Completed.";
                        }
                    }
                    else
                    {
                        //format column 5/Error
                        GItem.SubItems[4].Text = cRest.SubStatus;
                    }
                }
            }
        }
    }
}
