namespace Restore.UIControls {
    using System;
    using System.IO;
    using System.Windows.Forms;

    using Microsoft.Win32;

    public partial class RestoreUIControl : System.Windows.Forms.UserControl
    {
        #region Exchange Restore

        // We want to know if a user clicks on the Restore Button
        private void RestoreClick(System.EventArgs e)
        {
            #region Check Location
            try{
                Manager.WriteLog("CALLING RestoreClick()...");
                bool bResult = true;

                string sMsg;
                string sTitle;
                Manager.bSReConnect = true;
                if (cRestoreList.Count > 0)
                {
                    #region Check for Restore Override
                    // An empty RestoreLocation is replaced by the C: fallback only in the catch
                    // block. A present but empty ApplicationFolder value leaves it empty when it
                    // reaches GetOverrideVaues.
                    string RestoreLocation = "";
                    RegistryKey remoteKey;
                    RegistryKey key;
                    // open remote registry base key

                    try
                    {
                        // With an empty machine name this opens the local LocalMachine hive. If
                        // the subkey or the value is missing, an exception is thrown and the catch
                        // falls back to the C: folder.
                        remoteKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                        // open remote subkey

                        key = remoteKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");

                        RestoreLocation = key.GetValue("ApplicationFolder").ToString();
                        if (!string.IsNullOrEmpty(RestoreLocation))
                        {
                            // Keeps only the drive part of the application folder, such as "D:"
                            // from "D:\App", and joins the folder name directly onto it.
                            RestoreLocation = RestoreLocation.Substring(0, 2) + "" + @"RestoreControloverride";
                            if (!System.IO.Directory.Exists(RestoreLocation))
                            {
                                RestoreLocation = "C:\\" + @"RestoreControloverride";
                            }
                            
                        }

                    }
                    catch (Exception ex)
                    {
                        RestoreLocation = "C:\\" + @"RestoreControloverride";
                    }
                    #endregion
                    #region Verify Dir Location
                    // VMware sets cannot go back to their original location. The user has to pick
                    // a folder here, and cancelling either dialog stops the restore.
                    if (strRedirect == "" && cmbBackupset.Text == "VMware")
                    {
                        sMsg = "Redirect VM Restore";
                        sTitle = "VMware cannot be restored to original location. Please redirect the restore to another location";
                        if (bLoadCustom)
                        {
                            sTitle = GetIniFileString(langfile, "restore", "VMBackupMessage1", "VMware cannot be restored to original location. Please redirect the restore to another location");
                            sMsg = GetIniFileString(langfile, "restore", "Redirect", "Redirect") + " VM " + GetIniFileString(langfile, "restore", "Restore", "Restore");
                        }
                        else
                        {
                            sTitle = "VMware cannot be restored to original location. Please redirect the restore to another location";
                            sMsg = "Redirect VM Restore";
                        }
                        if (DialogResult.OK == (MessageBox.Show(sTitle, sMsg, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk)))
                        {
                            if (DialogResult.OK == fldrRestore.ShowDialog())
                            {
                                strRedirect = fldrRestore.SelectedPath;
                                Manager.strVMBackupPath = strRedirect;
                                Manager.sDPathNew = strRedirect;
                                // Saves the chosen folder as RestoreFolder. A failed write is
                                // ignored, and the folder already stored in strRedirect is still
                                // used.
                                RegistryKey remoteKey1;
                                RegistryKey key1;
                                // open remote registry base key
                                remoteKey1 = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                                // open remote subkey
                                key1 = remoteKey1.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                                try
                                {
                                    key1.SetValue("RestoreFolder", strRedirect);
                                }
                                catch (Exception ex)
                                {
                                }

                                if (strRedirect == "")
                                {
                                    if (bLoadCustom)
                                    {
                                        lblRedirect.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                                    }
                                    else
                                    {
                                        lblRedirect.Text = "Restore to: Original Location";
                                    }
                                }
                                else if (strRedirect.Length > 40)
                                {
                                    if (bLoadCustom)
                                    {
                                        lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19) + "...";
                                        lblRedirect.ToolTipText = strRedirect;
                                        txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                    }
                                    else
                                    {
                                        lblRedirect.Text = "Restore to: " + strRedirect.Substring(0, 19) + "...";
                                        lblRedirect.ToolTipText = strRedirect;
                                        txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                    }
                                }
                                else
                                {
                                    if (bLoadCustom)
                                    {
                                        lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect;
                                    }
                                    else
                                    {
                                        lblRedirect.Text = "Restore to: " + strRedirect;
                                    }

                                    txtRedirectLocation.Text = strRedirect;
                                }
                            }
                            else
                            {
                                return;
                            }
                        }
                        else
                        {
                            return;
                        }
                    }
                    #endregion

                    #region OVerride
                    // Override values are loaded after the location check, so they are read from
                    // the drive chosen above or from the C: fallback.
                    cRestoreList.GetOverrideVaues(RestoreLocation, "Override.ini");
                    #endregion

                    #region BMR Restore to VHD file
                    // Bare-metal image items offer a choice between restoring to a VHD file and
                    // restoring over a volume.
                    if (bBMRItemSelected)
                    {
                        #region VHD Restore check
                        if (bLoadCustom)
                        {
                            sTitle = GetIniFileString(langfile, "restore", "VHDMessage1", "Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume.") + "\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage2", "Select 'Yes' to restore the selected volume as a VHD file.") + "\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage3", "Select 'No' to restore as a Volume.") + "\n\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage4", "Warning :  Volume Restore will format the destination (target) volume before restoring the data.") + " " +
                            GetIniFileString(langfile, "restore", "VHDMessage5", "All existing data will be over-written with the data in the backup file.") + "\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage6", "Note : Minimum free space required for restore is ") + lblBytesSelected.Text.ToString();
                            sMsg = "Full Image Backup - " + GetIniFileString(langfile, "restore", "Restore", "Restore") + " " + GetIniFileString(langfile, "restore", "to", "to") + " VHD " + GetIniFileString(langfile, "restore", "file", "file") + "?";
                        }
                        else
                        {
                            sTitle = "Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume.\nSelect 'Yes' to restore the selected volume as a VHD file.\nSelect 'No' to restore as a Volume.\n\nWarning :  Volume Restore will format the destination (target) volume before restoring the data. All existing data will be over-written with the data in the backup file.\nNote : Minimum free space required for restore is " + lblBytesSelected.Text.ToString();
                            sMsg = "Full Image Backup - Restore to VHD file?";
                        }

                        if (DialogResult.Yes == MessageBox.Show(sTitle, sMsg, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            if (strRedirect == "" || strRedirect == null)
                            {
                                Manager.WriteLog("VHD Backup: strRedirect=Null", 0);
                                if (DialogResult.OK == fldrRestore.ShowDialog())
                                {
                                    Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                                    Manager.RestoreLocation = fldrRestore.SelectedPath;
                                    Manager.IsVhdRestore = true;

                                }
                                else
                                {

                                    return;
                                }
                            }
                            else
                            {
                                // When a redirect is already set, the location is still read from
                                // fldrRestore.SelectedPath, so it holds whatever the folder dialog
                                // last returned.
                                Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                                Manager.RestoreLocation = fldrRestore.SelectedPath;
                                Manager.IsVhdRestore = true;
                            }

                            if (Manager.BmrRestoreLocation != "" || Manager.BmrRestoreLocation != null)
                            {
                                Manager.IsVhdRestore = true;
                            }
                        }
                        else
                        {
                            // Only one volume can be restored at a time. The files-selected label
                            // is parsed as a count, and a label that is not numeric is treated as
                            // passing this check.
                            int x = 0;
                            try
                            {
                                if (string.IsNullOrEmpty(lblFilesSelected.Text.ToString()))
                                {
                                    x = 0;
                                }
                                else
                                {
                                    x = System.Convert.ToInt32(lblFilesSelected.Text.ToString());
                                }

                                if (x > 1)
                                {
                                    if (bLoadCustom)
                                    {
                                        MessageBox.Show(GetIniFileString(langfile, "restore", "VHDMessage7", "You cannot restore multiple volume at the same time."),
                                            "Full Image Backup - " + GetIniFileString(langfile, "restore", "Restore", "Restore"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                    }
                                    else
                                    {
                                        MessageBox.Show("You cannot restore multiple volume at the same time.", "Full Image Backup - Restore", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                    }

                                    return;
                                }
                            }
                            catch (Exception ex)
                            {
                            }
                            #region verify Folder location
                            if (strRedirect == "" || strRedirect == null)
                            {
                                if (bLoadCustom)
                                {
                                    sMsg = GetIniFileString(langfile, "restore", "VHDMessage8", "Warning, your program is set to restore files to their original location.") + "\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage9", "Do you wish to redirect the restore to another location?");
                                    sTitle = GetIniFileString(langfile, "restore", "Redirect", "Redirect") + " " + GetIniFileString(langfile, "restore", "Restore", "Restore");
                                }
                                else
                                {
                                    sMsg = "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?";
                                    sTitle = "Redirect Restore";
                                }

                                if (DialogResult.Yes == MessageBox.Show(sMsg, sTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                                {
                                    Manager.WriteLog("BMR Restore: Restore to Redirected Volume", 0);
                                    if (DialogResult.OK == fldrRestore.ShowDialog())
                                    {
                                        Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                                        Manager.RestoreLocation = fldrRestore.SelectedPath;
                                        Manager.IsVhdRestore = false;

                                    }
                                    else
                                    {

                                        return;
                                    }
                                }
                                else
                                {
                                    // Empty locations mean the original volume. The format prompt
                                    // below depends on this.
                                    Manager.BmrRestoreLocation = "";
                                    Manager.RestoreLocation = "";
                                    Manager.IsVhdRestore = false;
                                }
                            }
                            else
                            {
                                Manager.BmrRestoreLocation = strRedirect;
                                Manager.RestoreLocation = strRedirect;
                                Manager.IsVhdRestore = false;
                            }
                            #endregion
                            #region Verify Format
                            string vol;
                            if (string.IsNullOrEmpty(Manager.RestoreLocation))
                            {
                                vol = "";
                            }
                            else
                            {
                                // Path.GetPathRoot turns the chosen folder into its volume root,
                                // for example "E:\Restore" becomes "E:\", and that root is named
                                // in the format prompt.
                                vol = Path.GetPathRoot(Manager.RestoreLocation);
                            }
                            string sMsg1 = string.Empty;
                            if (vol == "")
                            {
                                if (bLoadCustom)
                                {
                                    sMsg1 = GetIniFileString(langfile, "restore", "VHDMessage10", "Would you like to format the Orginal volume?");
                                }
                                else
                                {
                                    sMsg1 = "Would you like to format the Orginal volume?";
                                }
                            }
                            else if (bLoadCustom)
                            {
                                sMsg1 = GetIniFileString(langfile, "restore", "VHDMessage11", "Would you like to format the target volume \"") + vol + "\"?";
                            }
                            else
                            {
                                sMsg1 = "Would you like to format the target volume \"" + vol + "\"?";
                            }
                            string sMsg2;
                            if (bLoadCustom)
                            {
                                sMsg2 = GetIniFileString(langfile, "restore", "FormatConfirmation", "Format Confirmation");
                            }
                            else
                            {
                                sMsg2 = "Format Confirmation";
                            }
                            // Restoring a volume formats the target, so answering No stops the
                            // restore before anything starts.
                            if (DialogResult.No == MessageBox.Show(sMsg1, sMsg2, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {
                                return;
                            }
                            Manager.IsVhdRestore = false;
                            #endregion
                        }
                        #endregion
                    }
                    #endregion

                    #region VHD Restore check
                    else if (strRedirect == "")
                    {
                        if (bLoadCustom)
                        {
                            sMsg = GetIniFileString(langfile, "restore", "sMsg", "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?");
                            sTitle = GetIniFileString(langfile, "restore", "sMsgTitle", "Redirect Restore");
                        }
                        else
                        {
                            sMsg = "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?";
                            sTitle = "Redirect Restore";
                        }

                        // When permission files are being restored, no prompt appears and the
                        // original location is kept. In the prompt, No keeps the original location
                        // and Cancel stops the restore.
                        if (!chkRestorePermissionFile.Checked)
                        {
                            DialogResult result = MessageBox.Show(sMsg, sTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);

                            if (DialogResult.Yes == result)
                            {
                                if (DialogResult.OK == fldrRestore.ShowDialog())
                                {
                                    strRedirect = fldrRestore.SelectedPath;
                                    Manager.strVMBackupPath = strRedirect;
                                    Manager.sDPathNew = strRedirect;
                                    RegistryKey remoteKey1;
                                    RegistryKey key1;
                                    // open remote registry base key
                                    remoteKey1 = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                                    // open remote subkey
                                    key1 = remoteKey1.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                                    try
                                    {
                                        key1.SetValue("RestoreFolder", strRedirect);
                                    }
                                    catch (Exception ex)
                                    {
                                    }
                                    if (strRedirect == "")
                                    {
                                        if (bLoadCustom)
                                        {
                                            lblRedirect.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                                        }
                                        else
                                        {
                                            lblRedirect.Text = "Restore to: Original Location";
                                        }

                                    }
                                    else if (strRedirect.Length > 40)
                                    {
                                        if (bLoadCustom)
                                        {
                                            lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19) + "...";
                                            lblRedirect.ToolTipText = strRedirect;
                                            txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                        }
                                        else
                                        {
                                            lblRedirect.Text = "Restore to: " + strRedirect.Substring(0, 19) + "...";
                                            lblRedirect.ToolTipText = strRedirect;
                                            txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                        }

                                    }
                                    else
                                    {
                                        if (bLoadCustom)
                                        {
                                            lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect;
                                        }
                                        else
                                        {
                                            lblRedirect.Text = "Restore to: " + strRedirect;
                                        }

                                        txtRedirectLocation.Text = strRedirect;
                                    }
                                }
                                else
                                {
                                    return;
                                }
                            }
                            else if (DialogResult.Cancel == result)
                            {

                                return;
                            }
                        }
                    }
                    #endregion

                    #region Plugin Files Check
                    // Plugin data always goes back to its original place. The warning appears only
                    // for a redirected file restore, not for VM, Hyper-V or image restores.
                    if (!(sVM == true || sHV == true))
                    {
                        if (strRedirect != "" && strRedirect != null)
                        {
                            if (intPluginFiles > 0 && bBMRItemSelected != true)
                            {
                                if (System.Windows.Forms.DialogResult.No == MessageBox.Show("Plugin Files(System State, Active Directory, SQL Server, Exchange Server, SharePoint) will always be restored to the Original Location. Do you wish to continue?."
                                   , "Plugin Restore", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                                {
                                    return;
                                }
                            }
                        }
                    }

                    #endregion

                    #region Exchange Restore Check
                    // Exchange 2010 and 2013 share one flag. Only these versions get the choice of
                    // restoring to PST.
                    bool bIsExchObject2010 = false;
                    string ver = "";
                    if (isExch2010() == true)
                    {
                        bIsExchObject2010 = true;
                        ver = "2010";
                    }
                    else if (isExch2013() == true)
                    {
                        bIsExchObject2010 = true;
                        ver = "2013";
                    }

                    if (bExchItemSelected)
                    {

                        if (bIsExchObject2010 == true)
                        {
                            sMsg = "Exchange Server " + ver + " data can be restored to PST file format, instead of restoring back to Exchange Server.\nSelect 'Yes' to restore selected mailboxes to PST format?\nSelect 'No' to restore to Exchange Server";
                            sTitle = "Restore to PST file?";
                            if (DialogResult.Yes == MessageBox.Show(sMsg, sTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {
                                // Without a redirect, the PST target has to be chosen here.
                                // Cancelling the dialog stops the restore.
                                if (strRedirect == "" || strRedirect == null)
                                {
                                    if (DialogResult.OK == fldrRestore.ShowDialog())
                                    {
                                        Exch2010RedirectLocation = fldrRestore.SelectedPath;
                                    }
                                    else
                                    {
                                        return;
                                    }
                                }
                                else
                                {
                                    Exch2010RedirectLocation = strRedirect;
                                }

                                if (Exch2010RedirectLocation != "" || Exch2010RedirectLocation != null)
                                {
                                    Manager.WriteLog("Exchange Redirect Location: " + Exch2010RedirectLocation, 0);
                                    bExch2010Redirect = true;
                                }
                                else
                                {
                                    bExch2010Redirect = false;
                                }
                            }
                            else
                            {
                                bExch2010Redirect = false;
                            }
                        }
                    }



                    #endregion

                    // Everything is prepared from here on: progress is reset, the buttons are
                    // locked, and tmrRestore runs the download, extract and retry loop.
                    OnRestoreStarted(e);

                    if (cRestoreList.Count > 0)
                    {
                        // The retry limit for downloads is passed to the list before the timer
                        // starts.
                        cRestoreList.DownloadRetryCount = intDownloadRetryCount;
                        bResult = true;
                        if (bResult)
                        {
                            InitializeProgress();
                            hasExchangeRestoreErrors = false;
                            btnRestore.Enabled = false;
                            btnList.Enabled = false;

                            tmrRestore.Enabled = true;
                        }
                    }
                }
            }
            catch (Exception ex) { }
            #endregion
        }
        #endregion

        #region FolderView events

        private void chkRestoreAll_CheckedChanged(object sender, System.EventArgs e)
        {
            try
            {
                Manager.RestoreAll = false;

                btnRestore.Visible = true;
                btnSearch.Text = "Search";

                // Restore All hides the Restore button and turns the Search button into the
                // control that starts the restore.
                if (chkRestoreAll.Checked)
                {
                    Manager.RestoreAll = true;
                    btnRestore.Visible = false;
                    btnSearch.Text = "Restore All";
                }

                this.Refresh();
            }
            catch (Exception ex)
            { }
        }
        #endregion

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

        #region retry restore
        private void tmrRetryRestore_Tick(object sender, System.EventArgs e)
        {

            //VARIABLES
            string sSchedulesRestoreMessage = "The Machine has to be restarted for the System State Restore to take effect.";
            string sSchedulesRestoreTitle = "System State Restore";

            // Uses the same bOperationinProgress guard as tmrRestore_Tick, so the two timers never
            // run their bodies at the same time.
            if (!bOperationinProgress)
            {
                // Tells later steps that this pass retries files that failed before.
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

                    // On a connection failure this turns off tmrRestore, not this timer, so ticks
                    // keep arriving and each one tries to log in again.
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
                                // getNextFile_Retry only feeds file details to listeners through
                                // OnFileInfoRequested. The item that is actually downloaded comes
                                // from getNextBaseDownload or getNextDownload_Retry below.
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

                                // All base pieces must be fetched before any plain retry item. The
                                // download sets DownloadinProgress, which holds back the next
                                // selection until it completes.
                                if (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
                                {

                                    cRestItem = cRestoreList.getNextBaseDownload();

                                    if (cRestItem != null)
                                    {
                                        cRestoreList.DownloadinProgress = true;

                                        cRestoreList.RestoreClass = cRestItem;

                                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);

                                        // Local and cloud stores download with no server login.
                                        // Otherwise the login is checked first, unless server
                                        // authentication is skipped.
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
                                                // The flag is cleared so that a later tick can pick
                                                // another item, and the session is rebuilt by
                                                // logging out and back in.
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
                                    cRestItem = cRestoreList.getNextDownload_Retry();

                                    if (cRestItem != null)
                                    {
                                        cRestoreList.DownloadinProgress = true;

                                        cRestoreList.RestoreClass = cRestItem;

                                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);

                                        if (cRestoreList.bLocal || cRestoreList.bCloud)
                                        {
                                            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(cRestoreList.RestoreFTP), state);
                                        }
                                        else if (!cRestoreList.bSkipServerAuth)
                                        {
                                            if (!bLoginStatus) { bLoginStatus = DoLogin(true); }

                                            if (cRestoreList.FTPConnected())
                                            {
                                                System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(cRestoreList.RestoreFTP), state);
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
                                        Manager.WriteLog("Retrying - " + cRestItem.FileName);
                                        // RetryDone marks this item as already retried, so
                                        // getNextDownload_Retry can skip it next time.
                                        cRestItem.RetryDone = true;
                                        UpdateProgressItem(cRestItem);
                                    }

                                }
                            }
                        }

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

                                // The retry pass is the last one. Failures here are written to the
                                // log and reported as a completed-with-errors status rather than
                                // being queued again.
                                if ((cRestoreList.RestoreErrorCount > 0) || (hasExchangeRestoreErrors == true))
                                {
                                    if (hasExchangeRestoreErrors == true)
                                    {
                                        Manager.WriteLog("ExchangeRestoreErrors - " + hasExchangeRestoreErrors.ToString(), 3);
                                    }
                                    Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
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


                                // This ends the whole run. Controls are enabled again on both the
                                // success and the error path.
                                tmrRetryRestore.Enabled = false;

                                EnableControls(true);

                                if (!bSilentInterface) { btnList.Enabled = true; btnRestore.Enabled = true; }


                                #region Restore System State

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
