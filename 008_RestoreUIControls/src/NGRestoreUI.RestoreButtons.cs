/*
 * Drives the restore screen's search reset and its three restore buttons, as part of a Windows
 * Forms user control. The search methods clear the selection tree, the restore list, the labels
 * and the RestoreAll flag in the INI file before new results arrive; the fuller search also
 * reconnects, resets marked files and rebinds the folder tree from the filter controls. The
 * single-restore handler walks the user through a chain of dialogs: VMware redirect, full image
 * VHD or volume, redirect, plugin warnings and Exchange PST. It returns at once on any cancel,
 * then loads the selected rows and enables the restore timer. The restore-all handler saves the
 * search settings to the INI file, runs batched passes with retries when bytes remain unrestored,
 * and works out totals and final status from the shared Manager counters.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using Microsoft.Win32;
using System.Data;
using System.Drawing;
using System.Threading;
using ADODB;



namespace Restore.UIControls	
{
    public partial class NGRestoreUI : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Resets restore state ahead of a new search but loads nothing itself. It leaves the
        /// search button disabled, hides the paging controls and stores the filter text from
        /// checkFilters in sQuery_Filters for the query step that follows. Any exception is only
        /// written to the log, so the screen can be left partly reset.
        /// </summary>
        public void Start_Search()
        {
            try
            {
                Manager.ENH_SubStatus = "Start Search - Started";
                // Application.DoEvents lets the new status text and pending UI messages be
                // processed before the work continues on the UI thread.
                Application.DoEvents();

                // Clears restore-all and resume state both in memory and in the Login section of
                // the INI file, so the two agree that no restore-all is in progress.
                Manager.IsRestoreAll = false;
                Manager.ENH_ResumeRestore = false;

                IniFile oIni = new IniFile(Manager.iniConfigDBpath);
                oIni.IniWriteValue("Login", "RestoreAll", "False");

                bRestoreAll = false;
                Manager.strLPBSID = "";

                // The previous selection tree and restore list are emptied, so items picked in an
                // earlier search cannot be restored along with the new one.
                tvwSelection.Nodes.Clear();
                cRestoreList.Clear();

                lblFilesSelected.Text = "";
                lblBytesSelected.Text = "";

                Manager.RestoreAll = false;
                btnSearch.Enabled = false;
                lblGridPage.Visible = false;
                btnNextBatch.Visible = false;
                btnPrevBatch.Visible = false;

                lngMaxCatID = 0;
                // checkFilters builds the filter text from the current controls; it is only stored
                // here, not run.
                sQuery_Filters = checkFilters();
                Manager.BackupLocation = cmbBackupLocation.Text;
                Manager.ENH_SubStatus = "BuildQuery Start";
                Application.DoEvents();
            }
            catch (Exception exc)
            {
                Manager.WriteLog("Excp(Start_Search) - " + exc.Message);
            }
        }

        /// <summary>
        /// Runs a full search: the same reset as Start_Search, then it opens the connection, resets
        /// marked files, normalises the date range, resolves the backup set and rebinds the folder
        /// tree from the filter controls. On an exception it logs the message and returns, and the
        /// closing EnableControls call is skipped.
        /// </summary>
        public void Start_Search_Old()
        {
            try
            {
                Manager.IsRestoreAll = false; //CLEARS RESTORE ALL FLAG
                Manager.ENH_ResumeRestore = false;

                IniFile oIni = new IniFile(Manager.iniConfigDBpath);
                oIni.IniWriteValue("Login", "RestoreAll", "False");

                bRestoreAll = false;
                Manager.strLPBSID = "";

                tvwSelection.Nodes.Clear();
                cRestoreList.Clear();

                lblFilesSelected.Text = "";
                lblBytesSelected.Text = "";

                string sSearchFile = txtSearchString.Text;

                Manager.RestoreAll = false;
                btnSearch.Enabled = false;

                InitiateConnection();

                AddStatus("Reset Marked Files...");
                Application.DoEvents();
                Reset_Marked_Files();

                AddStatus("Updating Views...");
                Application.DoEvents();

                tvwSelection.Enabled = true;
                Manager.isVHDVolumeCompleted = false; //inistalize

                bBMRItemSelected = false;
                intPluginFiles = 0;
                // Each picker value is cut to its date, formatted with the English culture and
                // parsed back with that same culture, so dtFrom and dtTo hold midnight of the
                // chosen days; a picker set to 14:30 on some day yields 00:00 of that day.
                string sFromDate = dtpFrom.Value.Date.ToString(cEnglishCulture);
                string sToDate = dtpTo.Value.Date.ToString(cEnglishCulture);

                dtFrom = Convert.ToDateTime(sFromDate, cEnglishCulture.DateTimeFormat);
                dtTo = Convert.ToDateTime(sToDate, cEnglishCulture.DateTimeFormat);

                bAllDate = false;
                bAllSets = false;

                // lngSetID changes only when a specific backup set is chosen; with "All" it keeps
                // whatever value it held before, and bAllSets is set instead.
                if (cmbBackupset.Text.Trim() != "All")
                    lngSetID = getBackupSetID(cmbBackupset.Text.Trim());
                Manager.WriteLog("lngSetID - " + lngSetID.ToString());

                sBackupLoc = cmbBackupLocation.Text;
                Manager.BackupLocation = sBackupLoc;

                if (cmbDate.Text == "All")
                    bAllDate = true;

                if (cmbBackupset.Text == "All")
                    bAllSets = true;

                // The clause fields are emptied so no text from the previous search's query
                // remains in them.
                sWhereClause = "";
                sOrderByClause = "";
                sGroupByClause = "";

                // The grid is unbound, emptied and disabled only when it still holds rows from an
                // earlier search.
                if (sgFiles.Rows.Count > 0)
                {
                    sgFiles.DataSource = null;
                    sgFiles.Rows.Clear();
                    sgFiles.Clear_BindingList();
                    sgFiles.Refresh();
                    sgFiles.Enabled = false;
                }

                AddStatus("Loading folders, please wait...");
                Application.DoEvents();

                // The search text fills both the file-name argument and the last argument of
                // Bind_Treeview.
                Bind_Treeview(lngSetID, chkLatest.Checked, sSearchFile, dtFrom, dtTo, bAllSets, bAllDate, cmbDate.Text, sBackupLoc, sSearchFile);
                EnableControls(true);
            }
            catch (Exception exc)
            {
                Manager.WriteLog("Excp() - " + exc.Message);
            }
        }

        /// <summary>
        /// Sets one enabled state on every search filter, option, action button, the tree and the
        /// binding navigator together. False locks the screen while a restore runs; true unlocks
        /// it. Labels are toggled along with their inputs, so disabled fields also look disabled.
        /// </summary>
        private void RestoreAll_Disable_Controls(bool bStatus)
        {
            lblSearch.Enabled = bStatus;
            txtSearchString.Enabled = bStatus;

            lblbackupset.Enabled = bStatus;
            cmbBackupset.Enabled = bStatus;

            lblBackupLocation.Enabled = bStatus;
            cmbBackupLocation.Enabled = bStatus;

            lblHaveDiskLocation.Enabled = bStatus;
            txtHaveDiskLocation.Enabled = bStatus;

            lblDate.Enabled = bStatus;
            cmbDate.Enabled = bStatus;

            lblDtFrom.Enabled = bStatus;
            dtpFrom.Enabled = bStatus;

            lblDtTo.Enabled = bStatus;
            dtpTo.Enabled = bStatus;

            chkLatest.Enabled = bStatus;
            chkRestorePermissionFile.Enabled = bStatus;
            chkOnlyPlugin.Enabled = bStatus;

            btnChange.Enabled = bStatus;
            btnRestoreAll.Enabled = bStatus;
            btnAdd.Enabled = bStatus;

            btnSearch.Enabled = bStatus;
            btnRestore.Enabled = bStatus;

            lblSearchFile.Enabled = bStatus;
            txtSearchFile.Enabled = bStatus;
            btnFileSearch.Enabled = bStatus;

            tvwSelection.Enabled = bStatus;

            bindingNavigator1.Enabled = bStatus;
        }

        /// <summary>
        /// Runs a restore of the selected items. After each prompt the user can cancel, which
        /// returns at once with nothing loaded and no timer started. When every prompt passes, the
        /// selected rows are loaded and tmrRestore is enabled. When lngFilesSelected is zero, only
        /// the status text and reconnect flag are set.
        /// </summary>
        private void btnRestore_Click(object sender, System.EventArgs e)
        {
            Manager.WriteLog("CALLING btnRestore_Click(UI)...");

            // A total file count of zero means nothing is selected, so the handler leaves before
            // touching any state.
            if (Manager.ENH_Total_Files_Count == 0)
            {
                return;
            }

            lblStatus.Text = getcultureText(langfile, "NGRestore", "toolStripStatusLabel12", "File(s) selected for restore") + " - ";

            string sQuestion;
            string sCaption;

            // IsOkay turns false when a prompt is cancelled or a batch run is active, and it
            // decides whether the selected rows are loaded further down.
            bool bOkay = true;
            bool IsOkay = true;


            // bSReConnect is set before any prompt, so it stays set even if the user cancels
            // later.
            Manager.bSReConnect = true;

            Manager.WriteLog("start");

            if ((lngFilesSelected > 0))
            {
                // spath starts empty and stays empty if the registry value exists but is an empty
                // string, because then neither branch below runs.
                string spath = "";
                string redirectConfigFile = "Override.ini";
                try
                {
                    // The override folder sits on the same drive as the application folder.
                    // Substring(0, 2) keeps only the drive letter and colon, so "D:\Apps\Backup"
                    // gives "D:\RestoreControloverride".
                    RegistryKey baseKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                    // A missing key makes OpenSubKey return null and a missing value makes
                    // GetValue return null; either case throws on the next call, and the catch
                    // falls back to the folder on the C: drive.
                    RegistryKey regKey = baseKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");

                    var sOverrideFolder = regKey.GetValue("ApplicationFolder").ToString();
                    if (!string.IsNullOrEmpty(sOverrideFolder))
                    {
                        sOverrideFolder = sOverrideFolder.Substring(0, 2);
                        sOverrideFolder = sOverrideFolder + "\\RestoreControloverride";
                        // When the folder is absent on the application drive, the C: drive folder
                        // is used without checking whether it exists.
                        if (Directory.Exists(sOverrideFolder))
                            spath = sOverrideFolder;
                        else
                            spath = "C:\\RestoreControloverride";
                    }

                }
                catch (Exception exc)
                {
                    spath = "C:\\RestoreControloverride";
                }

                // VMware backups cannot be restored to their original location, so with no
                // redirect set the user must pick a folder. Cancelling either the notice or the
                // folder dialog ends the handler.
                if (strRedirect == "" && cmbBackupset.Text == "VMware")
                {
                    string sVMCaption = "Redirect VM Restore";
                    string sVMMessage = "VMware cannot be restored to original location. Please redirect the restore to another location";
                    // With bLoadCustom set, the message and caption come from the language file
                    // with the English text as default; otherwise the built-in English text is
                    // used. The same pattern recurs for every prompt below.
                    if (bLoadCustom == true)
                    {
                        sVMMessage = getcultureText(langfile, "NGRestore", "sMsg2", @"VMware cannot be restored to original location. Please redirect the restore to another location");
                        sVMCaption = getcultureText(langfile, "NGRestore", "sMsg3", "Redirect VM Restore");
                    }
                    else
                    {
                        sVMMessage = @"VMware cannot be restored to original location. Please redirect the restore to another location";
                        sVMCaption = "Redirect VM Restore";
                    }

                    if (DialogResult.OK == MessageBox.Show(sVMMessage, sVMCaption, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk))
                    {
                        if (DialogResult.OK == fldrRestore.ShowDialog())
                        {
                            // The chosen folder becomes the redirect for this restore and is also
                            // stored on Manager as the VM backup path and as the new destination
                            // path.
                            strRedirect = fldrRestore.SelectedPath;
                            Manager.strVMBackupPath = strRedirect;
                            Manager.sDPathNew = strRedirect;

                            RegistryKey baseKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                            RegistryKey regKey = baseKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings", true);

                            // The label ends up depending on path length. An empty path shows the
                            // original-location text. A path over 40 characters shows its first 29
                            // characters plus "...", so a 52-character path displays 29 characters
                            // and an ellipsis. A shorter path is shown in full.
                            if (strRedirect == "")
                            {
                                if (bLoadCustom == true)
                                {
                                    txtRedirectLocation.Text = getcultureText(langfile, "NGRestore", "lblAssignRedirectLocation1", "Restore to:") + " " + getcultureText(langfile, "NGRestore", "lblAssignRedirectLocation", "Original Location");
                                }
                                else
                                {
                                    txtRedirectLocation.Text = "Restore to: Original Location";
                                }
                            }
                            else if (strRedirect.Length > 40)
                            {
                                if (bLoadCustom == true)
                                {
                                    txtRedirectLocation.Text = getcultureText(langfile, "NGRestore", "lblAssignRedirectLocation1", "Restore to:") + " " + strRedirect.Substring(0, 19) + "...";
                                    txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                }
                                else
                                {
                                    txtRedirectLocation.Text = "Restore to: " + strRedirect.Substring(0, 19) + "...";
                                    txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                }
                            }
                            else
                            {
                                if (bLoadCustom == true)
                                {
                                    txtRedirectLocation.Text = getcultureText(langfile, "NGRestore", "lblAssignRedirectLocation1", "Restore to:") + " " + strRedirect;
                                }
                                else
                                {
                                    txtRedirectLocation.Text = strRedirect;
                                }

                                txtRedirectLocation.Text = strRedirect;
                            }

                        }
                        else
                        {
                            IsOkay = false;
                            return;
                        }
                    }
                    else
                    {
                        IsOkay = false;
                        return;
                    }
                }
                // The override folder and the Override.ini file name are handed to the restore
                // list before any restore-type prompt, so the list gets them even when spath is
                // empty.
                cRestoreList.GetOverrideVaues(spath, redirectConfigFile);
                
                // Full image backups branch into a VHD or a volume restore; every other backup set
                // goes through the plugin and redirect prompts in the else branch.
                if (cmbBackupset.Text == "Full Image Backup")
                {
                    string sQuestion1 = "";
                    string sCaption1 = "";

                    if (bLoadCustom == true)
                    {
                        sQuestion1 = getcultureText(langfile, "NGRestore", "sMsg4", @"Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume.") + "\n" + getcultureText(langfile, "NGRestore", "sMsg4.1", "Select 'Yes' to restore the selected volume as a VHD file.") + "\n" + getcultureText(langfile, "NGRestore", "sMsg4.2", @"Select 'No' to restore as a Volume.") + "\n\n" + getcultureText(langfile, "NGRestore", "sMsg4.3", "Warning : Volume Restore will format the destination (target) volume before restoring the data.") + getcultureText(langfile, "NGRestore", "sMsg4.5", "All existing data will be over-written with the data in the backup file.") + "\n" + getcultureText(langfile, "NGRestore", "sMsg4.4", "Note : Minimum free space required for restore is") + lblBytesSelected.Text;
                        sCaption1 = getcultureText(langfile, "NGRestore", "sMsg5", "Full Image Backup - Restore to VHD file?");
                    }
                    else
                    {
                        sQuestion1 = @"Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume." + "\n" + "Select 'Yes' to restore the selected volume as a VHD file." + "\n" + @"Select 'No' to restore as a Volume." + "\n\n" + "Warning :  Volume Restore will format the destination (target) volume before restoring the data." + " All existing data will be over-written with the data in the backup file." + "\n" + @"Note : Minimum free space required for restore is " + lblBytesSelected.Text;
                        sCaption1 = "Full Image Backup - Restore to VHD file?";
                    }
                    // Yes restores the volume as a VHD file into a folder. That folder is the
                    // redirect if one is set, otherwise one chosen now; cancelling that folder
                    // dialog ends the handler.
                    if (DialogResult.Yes == MessageBox.Show(sQuestion1, sCaption1, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                    {
                        if (strRedirect == "" || strRedirect == null)
                        {
                            Manager.WriteLog("VHD Backup: strRedirect=Null", 0);
                            //Specify location to save file
                            if (DialogResult.OK == fldrRestore.ShowDialog())
                            {
                                // The BMR location and the general restore location get the same
                                // folder, and IsVhdRestore marks the restore as a VHD restore.
                                Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                                Manager.RestoreLocation = fldrRestore.SelectedPath;
                                Manager.IsVhdRestore = true;
                            }
                            else
                                return;
                        }
                        else
                        {
                            Manager.BmrRestoreLocation = strRedirect;
                            Manager.RestoreLocation = strRedirect;
                            Manager.IsVhdRestore = true;
                        }

                        if (Manager.BmrRestoreLocation != "" || Manager.BmrRestoreLocation != null)
                            Manager.IsVhdRestore = true;
                    }
                    else
                    {
                        // A volume restore allows one volume at a time: a count over 1 in
                        // lblFilesSelected shows a notice and ends the handler. If the label text
                        // is not a number, the conversion throws, the empty catch absorbs it, and
                        // the check is skipped.
                        int intLen = 0;
                        try
                        {
                            if (string.IsNullOrEmpty(lblFilesSelected.Text))
                                intLen = 0;
                            else
                                intLen = Convert.ToInt32(lblFilesSelected.Text);
                            if (intLen > 1)
                            {
                                sQuestion1 = getcultureText(langfile, "NGRestore", "sMsg6", "You cannot restore multiple volume at the same time.");
                                if (bLoadCustom == true)
                                {
                                    MessageBox.Show(getcultureText(langfile, "NGRestore", "sMsg6", "You cannot restore multiple volume at the same time."), "Full Image Backup - " + getcultureText(langfile, "NGRestore", "sRestore", "Restore"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                }
                                else
                                {
                                    MessageBox.Show(@"You cannot restore multiple volume at the same time.", "Full Image Backup - Restore", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                }
                                return;
                            }
                        }
                        catch (Exception excep)
                        {
                        }

                        // With no redirect the user decides. Yes picks a target folder, and
                        // cancelling it ends the handler. No leaves both locations empty, so the
                        // volume goes back to its original place.
                        if (strRedirect == "" || strRedirect == null)
                        {
                            if (bLoadCustom == true)
                            {
                                sQuestion1 = getcultureText(langfile, "NGRestore", "sMsg8", @"Warning, your program is set to restore files to their original location.") + "\n" + getcultureText(langfile, "NGRestore", "sMsg9", "Do you wish to redirect the restore to another location?");
                                sCaption1 = getcultureText(langfile, "NGRestore", "sRedirect", "Redirect") + " " + getcultureText(langfile, "NGRestore", "sRestore", "Restore");
                            }
                            else
                            {
                                sQuestion1 = @"Warning, your program is set to restore files to their original location." + "\n" + "Do you wish to redirect the restore to another location?";
                                sCaption1 = "Redirect Restore";
                            }
                            if (DialogResult.Yes == MessageBox.Show(sQuestion1, sCaption1, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {
                                Manager.WriteLog("BMR Restore: Restore to Redirected Volume", 0);
                                if (DialogResult.OK == fldrRestore.ShowDialog())
                                {
                                    Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                                    Manager.RestoreLocation = fldrRestore.SelectedPath;
                                    Manager.IsVhdRestore = false;
                                }
                                else
                                    return;
                            }
                            else
                            {
                                Manager.BmrRestoreLocation = "";
                                Manager.RestoreLocation = "";
                                Manager.IsVhdRestore = false;
                            }
                        }
                        else
                        {
                            // An existing redirect is used as the volume target without asking
                            // again.
                            Manager.BmrRestoreLocation = strRedirect; //20160111_2
                            Manager.RestoreLocation = strRedirect;
                            Manager.IsVhdRestore = false; //20160112_8
                        }

                        // The format prompt names the root of the target, so "E:\Data" gives
                        // "E:\"; an empty location makes the prompt name the original volume
                        // instead.
                        string pathRoot;
                        if (string.IsNullOrEmpty(Manager.RestoreLocation))
                            pathRoot = "";
                        else
                            pathRoot = Path.GetPathRoot(Manager.RestoreLocation);
                        if (pathRoot == "")
                        {
                            if (bLoadCustom == true)
                            {
                                sQuestion = getcultureText(langfile, "NGRestore", "sMsg20", @"Would you like to format the target volume") + @"?";
                            }
                            else
                            {
                                sQuestion = @"Would you like to format the Orginal volume?";
                            }
                        }
                        else
                        {
                            if (bLoadCustom == true)
                            {
                                sQuestion = getcultureText(langfile, "NGRestore", "sMsg20", @"Would you like to format the target volume") + @" \" + pathRoot + @"""?";
                            }
                            else
                            {
                                sQuestion = @"Would you like to format the target volume """ + pathRoot + @"""?";
                            }
                        }
                        if (bLoadCustom == true)
                        {
                            sCaption = getcultureText(langfile, "NGRestore", "sMsg10", "Format Confirmation");
                        }
                        else
                        {
                            sCaption = "Format Confirmation";
                        }

                        // Answering No to the format question ends the handler, since the earlier
                        // warning states that a volume restore formats its target first.
                        if (DialogResult.No == MessageBox.Show(sQuestion, sCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            IsOkay = false;
                            return;
                        }
                        else
                        {
                            Manager.IsVhdRestore = false; //20160112_8
                        }
                    }//if DialogResult.Yes
                }
                else
                {
                    // For other backup sets, the redirect question appears only when some selected
                    // files are not plugin files and no redirect is set; checking
                    // chkRestorePermissionFile skips the question entirely.
                    ShowPrompt_SQL_Plugins();
                    if ((lngFilesSelected != intPluginFiles) && strRedirect == "")
                    {
                        if (bLoadCustom == true)
                        {
                            sQuestion = getcultureText(langfile, "NGRestore", "sMsg8", @"Warning, your program is set to restore files to their original location.") + "\n" + getcultureText(langfile, "NGRestore", "sMsg9", "Do you wish to redirect the restore to another location?");
                            sCaption = getcultureText(langfile, "NGRestore", "sRedirect", "Redirect") + " " + getcultureText(langfile, "NGRestore", "sRestore", "Restore");
                        }
                        else
                        {
                            sQuestion = @"Warning, your program is set to restore files to their original location." + "\n" + "Do you wish to redirect the restore to another location?";
                            sCaption = "Redirect Restore";
                        }
                        if (chkRestorePermissionFile.Checked != true)
                        {
                            // Yes asks for a folder, and cancelling that dialog ends the handler.
                            // No keeps the original location. Cancel ends the handler.
                            var resultmsg = MessageBox.Show(sQuestion, sCaption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
                            Manager.WriteLog("resultmsg - " + resultmsg);
                            if (DialogResult.Yes == resultmsg)
                            {
                                if (DialogResult.OK == fldrRestore.ShowDialog())
                                {
                                    // As in the VMware branch, the picked folder is stored as the
                                    // redirect, the VM backup path and the new destination path,
                                    // and the label follows the same length rules.
                                    strRedirect = fldrRestore.SelectedPath;
                                    Manager.strVMBackupPath = strRedirect;
                                    Manager.sDPathNew = strRedirect;
                                    RegistryKey baseKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                                    RegistryKey regKey = baseKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings", true);

                                    if (strRedirect == "")
                                    {
                                        if (bLoadCustom == true)
                                        {
                                            txtRedirectLocation.Text = getcultureText(langfile, "NGRestore", "lblAssignRedirectLocation1", "Restore to:") + " " + getcultureText(langfile, "NGRestore", "lblAssignRedirectLocation", "Original Location");
                                        }
                                        else
                                        {
                                            txtRedirectLocation.Text = "Restore to: Original Location";
                                        }
                                    }
                                    else if (strRedirect.Length > 40)
                                    {
                                        if (bLoadCustom == true)
                                        {
                                            txtRedirectLocation.Text = getcultureText(langfile, "NGRestore", "lblAssignRedirectLocation1", "Restore to:") + " " + strRedirect.Substring(0, 19) + "...";
                                            txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                        }
                                        else
                                        {
                                            txtRedirectLocation.Text = "Restore to: " + strRedirect.Substring(0, 19) + "...";
                                            txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                        }
                                    }
                                    else
                                    {
                                        if (bLoadCustom == true)
                                        {
                                            txtRedirectLocation.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect;
                                        }
                                        else
                                        {
                                            txtRedirectLocation.Text = strRedirect;
                                        }

                                        txtRedirectLocation.Text = strRedirect;
                                    }
                                }
                                else
                                {
                                    return;
                                }
                            }
                            else if (DialogResult.Cancel == resultmsg)
                            {
                                IsOkay = false;
                                Manager.WriteLog("Cancel called..");
                                return;
                            }
                        }
                    }
                }

                if (!bVM && !bHV) // only if we dont have tvwSelection to vmware backup
                {
                    // Both branches set SQLRedirectLoc to false before warning that plugin data
                    // goes back to its original location.
                    if ((strRedirect != "") && strRedirect != null)
                    {
                        Manager.WriteLog("PlugIn files count : " + intPluginFiles.ToString());
                        Manager.WriteLog("strRedirect : " + strRedirect.ToString());
                        // With a redirect set, the warning appears only when plugin files are
                        // selected and no BMR item is. Only Cancel aborts; OK lets the restore
                        // continue.
                        if (((intPluginFiles > 0)) && !bBMRItemSelected)
                        {
                            Manager.SQLRedirectLoc = false;
                            var msg = MessageBox.Show("Plugin Files(System State, Active Directory, SQL Server, Exchange Server(Database), SharePoint)" + getcultureText(langfile, "NGRestore", "sMsg23", "will always be restored to the original location. Would you like to continue?"), getcultureText(langfile, "NGRestore", "sMsg24", "Plugin Restore")
                                           , MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation);
                            if (DialogResult.OK != msg && DialogResult.Cancel == msg)
                            {
                                IsOkay = false;
                                return;
                            }
                        }
                    }
                    else // If no RestoreLocation provided and restore not from VM then display warning if plugin files are selected
                    {
                        if (intPluginFiles > 0)
                        {
                            Manager.SQLRedirectLoc = false;

                            var msg = MessageBox.Show("Plugin Files(System State, Active Directory, SQL Server, Exchange Server(Database), SharePoint)" + getcultureText(langfile, "NGRestore", "sMsg23", "will always be restored to the original location. Would you like to continue?"), getcultureText(langfile, "NGRestore", "sMsg24", "Plugin Restore")
                                           , MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation);

                            // Only Cancel ends the handler here; OK lets the restore carry on.
                            if (DialogResult.Cancel == msg)
                            {
                                IsOkay = false;
                                return;
                            }
                        }
                    }
                }

                bool bExchVer2010_2013 = false;

                string sExchVer = "";

                // Exchange 2010 is checked before 2013, so if both checks report true the version
                // text is "2010".
                if (isExch2010() == true)
                {
                    bExchVer2010_2013 = true;
                    sExchVer = "2010";
                }
                else if (isExch2013() == true)
                {
                    bExchVer2010_2013 = true;
                    sExchVer = "2013";
                }

                // show_ExchangePSTPrompt runs first. The PST question is asked only when
                // bExchItemSelected is true afterwards and the server is 2010 or 2013.
                show_ExchangePSTPrompt();
                if (bExchItemSelected == true)
                {
                    if (bExchVer2010_2013 == true)
                    {
                        string sExchVerMsg = getcultureText(langfile, "NGRestore", "sMsg11", "Exchange Server") + " " + sExchVer + " " + getcultureText(langfile, "NGRestore", "sMsg12", "data can be restored to PST file format, instead of restoring back to Exchange Server.") + "\n" + getcultureText(langfile, "NGRestore", "sMsg13", "Select 'Yes' to restore selected mailboxes to PST format?") + "\n" + getcultureText(langfile, "NGRestore", "sMsg14", "Select 'No' to restore to Exchange Server");
                        string sExchVerMsgCaption = getcultureText(langfile, "NGRestore", "sMsg15", "Restore to PST file?");
                        var ExchResult = MessageBox.Show(sExchVerMsg, sExchVerMsgCaption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
                        // Yes sends the mailboxes to PST files and sets bExch2010Redirect. The PST
                        // folder comes from the redirect or is chosen now, and cancelling that
                        // dialog ends the handler. No restores to the server, and Cancel ends the
                        // handler.
                        if (DialogResult.Yes == ExchResult)
                        {
                            if (strRedirect == "" || strRedirect == null)
                            {
                                //Specify location to save file
                                if (DialogResult.OK == fldrRestore.ShowDialog())
                                {
                                    Exch2010RedirectLocation = fldrRestore.SelectedPath;
                                }
                                else
                                    return;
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
                                bExch2010Redirect = false;
                        }
                        else if (DialogResult.No == ExchResult)
                        {
                            bExch2010Redirect = false;
                        }
                        else if (DialogResult.Cancel == ExchResult)
                        {
                            IsOkay = false;
                            return;
                        }
                    }
                }

                Manager.ENH_Status = "Restore";

                try
                {
                    // During a batch run IsOkay is forced to false, so the selected rows are not
                    // loaded here. OnRestoreStarted still fires, and the timer still starts if
                    // cRestoreList already holds items.
                    if (Manager.ENH_Batch == true)
                    {
                        Manager.ENH_Status = "Restore";
                        IsOkay = false;
                    }

                    sFunction = "Restore";

                    if (IsOkay == true)
                    {
                        // The grid and all input controls are locked and the elapsed stopwatch
                        // started before loading, so the selection cannot change while rows are
                        // read.
                        sgFiles.Enabled = false;
                        ACTION = "Restore";
                        swElapsed.Start();
                        RestoreAll_Disable_Controls(false);
                        Visible_Progress();

                        // ENH_LoadingFiles brackets the load. The query text comes from
                        // get_Data_SQL for SQL Server and from get_Data_MDB for the other database
                        // type, and get_Million_Data takes that text.
                        if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                        {
                            Manager.ENH_LoadingFiles = true;
                            Manager.WriteLog(@"Restore_Click..");
                            get_Million_Data(get_Data_SQL());
                            Manager.ENH_LoadingFiles = false;
                        }
                        else
                        {
                            Manager.ENH_LoadingFiles = true;
                            Manager.WriteLog(@"Restore_Click..");
                            get_Million_Data(get_Data_MDB());
                            Manager.ENH_LoadingFiles = false;
                        }

                        // The closing log line records the selected file count and the byte total
                        // as formatted by Manager.FileSize.
                        Manager.WriteLog("end - (" + lngFilesSelected + ", " + Manager.FileSize(dblBytesSelected) + ")");
                        lblFilesSelected.Visible = true;
                        lblBytesSelected.Visible = true;
                    }
                }
                catch (Exception excep)
                {
                    Manager.WriteLog("error");
                    Manager.WriteLog(excep.Message);
                }

                Manager.WriteLog("From - btnRestore_Click");
                OnRestoreStarted(e);
                // The restore itself is left to tmrRestore, which is enabled only when
                // cRestoreList holds items; the download retry count is copied onto the list
                // first, and the add and restore buttons are disabled.
                if (cRestoreList.Count > 0)
                {
                    btnAdd.Enabled = false;
                    cRestoreList.DownloadRetryCount = intDownloadRetryCount;
                    bOkay = true;
                    if (bOkay)
                    {
                        //Enable Timer
                        hasExchangeRestoreErrors = false;
                        btnRestore.Enabled = false;
                        EnableControls(false);
                        tmrRestore.Enabled = true;
                    }
                }
            }
        }

        /// <summary>
        /// Restores everything that matches the saved search, without using the tree selection. It
        /// runs on the UI thread in order: one RestoreAll pass, retries when bytes remain
        /// unrestored, then totals, a log summary and the status text. Any exception ends the
        /// handler without a message.
        /// </summary>
        private void btnRestoreAll_Click(object sender, System.EventArgs e)
        {
            // result starts as the errors text and is replaced as the run moves on.
            string result = "";
            try
            {
                if (bLoadCustom == true)
                {
                    result = getcultureText(langfile, "NGRestore", "toolStripStatusLabel14", "Restore Completed With Errors.");
                }
                else
                {
                    result = @"Restore Completed With Errors.";
                }

                Manager.WriteLog("btnRestoreAll_Click()...");

                ACTION = "Restore All";

                // The stopwatch starts and all inputs are locked before any work begins, as in the
                // single restore.
                swElapsed.Start();
                EnableControls(false);
                RestoreAll_Disable_Controls(false);

                int resumeCount = 2;
                // IsRestoreAll is set before the batch size is chosen; the batch-size check below
                // depends on it being true.
                Manager.IsRestoreAll = true;
                Manager.IsRetryRestoreAll = false;

                Manager.IsRestoreAllFinalBatch = false;
                Manager.strLPBSID = "";

                tvwSelection.Nodes.Clear();
                cRestoreList.Clear();

                // The current redirect text and search filters are saved to the INI file together
                // with RestoreAll=True; the flag is set back to False only at the very end of the
                // run.
                IniFile oIni = new IniFile(Manager.iniConfigDBpath);
                oIni.IniWriteValue("Login", "ChangeLocation", txtRedirectLocation.Text);
                oIni.IniWriteValue("Login", "RestoreAll", "True");
                oIni.IniWriteValue("Search", "FileName", txtSearchString.Text);
                oIni.IniWriteValue("Search", "Backupset", cmbBackupset.Text);
                oIni.IniWriteValue("Search", "DateSearch", cmbDate.Text);
                oIni.IniWriteValue("Search", "DateFrom", dtpFrom.Text);
                oIni.IniWriteValue("Search", "DateTo", dtpTo.Text);

                Manager.RestoreAll = false;
                btnSearch.Enabled = false;
                Manager.RestoreAll = true;

                tvwSelection.Enabled = false;

                Manager.IsFinalBatch = false;
                // The value from GetBatch becomes the item count per RestoreAll pass, and zero
                // becomes a batch of 1 marked as the final batch. GetBatch returning 500 gives
                // batches of 500; returning 0 gives 1 with IsFinalBatch true.
                Manager.BSize = GetBatch();

                Manager.WriteLog("Manager.BSize - " + Manager.BSize);

                int ifullimagebackup = 1;

                if (Manager.IsRestoreAll == true)
                {
                    ifullimagebackup = Manager.BSize;

                }
                if (ifullimagebackup == 0)
                {

                    ifullimagebackup = 1;
                    Manager.IsFinalBatch = true;
                }

                // The first pass runs with an empty mode string. Its selected file and byte counts
                // are copied into the all-totals before any retry pass runs.
                RestoreAll("", ifullimagebackup, e);
                Manager.raAllFilesSelected = Manager.raFilesSelected;
                Manager.raAllBytesSelected = Manager.raBytesSelected;

                Manager.WriteLog("Manager.raRestoreErrorCount - " + Manager.raRestoreErrorCount);
                Manager.WriteLog("Manager.raNotRestoredSize - " + Manager.raNotRestoredSize);
                // Retries run only when some bytes were not restored, and then always twice. The
                // error count and the not-restored size are zeroed before each pass, so after the
                // loop they describe the last pass only.
                if ((Manager.raNotRestoredSize > 0))
                {
                    if (resumeCount > 0)
                    {
                        Manager.WriteLog("Retrying failed File(s) - " + resumeCount);
                    }

                    if (bLoadCustom == true)
                    {
                        result = getcultureText(langfile, "NGRestore", "toolStripStatusLabel13", "Retrying failed File(s)") + "...";
                    }
                    else
                    {
                        result = @"Retrying failed File(s)";
                    }
                    for (int iRetry = 0; iRetry < resumeCount; iRetry++)
                    {
                        lblStatus.Text = result;
                        Manager.raRestoreErrorCount = 0;
                        Manager.raNotRestoredSize = 0;
                        RestoreAll("Retry", ifullimagebackup, e);
                    }

                }
                Manager.IsRestoreAllFinalBatch = true;

                // Final figures subtract the last pass's failures from the first pass's totals.
                // With 1,000 files and 10 MB selected, and 3 files and 2 MB still failing, the
                // result is 997 files and 8 MB restored. The size clamp keeps the restored size
                // from going above the total.
                Manager.raRestoreCount = Manager.raAllFilesSelected;

                if (Manager.raRestoreCount > Manager.raAllFilesSelected)
                {
                    Manager.raRestoreCount = Manager.raAllFilesSelected;
                }

                Manager.raRestoreDoneCount = Manager.raRestoreCount - Manager.raRestoreErrorCount;

                Manager.raRestoredSize = Manager.raAllBytesSelected - Manager.raNotRestoredSize;

                if (Manager.raRestoredSize > Manager.raAllBytesSelected)
                {
                    Manager.raRestoredSize = Manager.raAllBytesSelected;
                }

                Manager.raRestoreSize = Manager.raAllBytesSelected;
                // The restore list is emptied before UpdateAllItems and before the summary lines
                // below.
                cRestoreList.Clear();

                UpdateAllItems();

                Manager.WriteLog("Phase 1");

                // Both restore timers are switched off once the passes have finished.
                tmrRestore.Enabled = false;
                tmrRetryRestore.Enabled = false;

                if (Manager.IsRestoreAll == true)
                {
                    Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
                    // The summary writes the restored, failed and size-mismatch lines only when
                    // that count is above zero.
                    Manager.WriteLog("Files Selected      : " + Manager.raRestoreCount.ToString() + " file(s)", 0);
                    if (cRestoreList.RestoreDoneCount > 0)
                        Manager.WriteLog("Files Restored      : " + cRestoreList.RestoreDoneCount.ToString() + " file(s)", 0);
                    if (cRestoreList.RestoreErrorCount > 0)
                        Manager.WriteLog("Files Failed        : " + cRestoreList.RestoreErrorCount.ToString() + " file(s)", 0);
                    if (cRestoreList.SizeMismatchCount > 0)
                        Manager.WriteLog("Files Size Mismatch : " + cRestoreList.SizeMismatchCount.ToString() + " file(s)", 0);
                    // The run counts as failed when the last pass left errors or any Exchange
                    // restore failed; otherwise the completed status is shown.
                    if (Manager.raRestoreErrorCount > 0 || hasExchangeRestoreErrors)
                    {
                        if (bLoadCustom == true)
                        {
                            result = getcultureText(langfile, "NGRestore", "toolStripStatusLabel14", "Restore Completed With Errors.");
                        }
                        else
                        {
                            result = @"Restore Completed With Errors.";
                        }

                        AddStatus(result);
                        if (hasExchangeRestoreErrors)
                            Manager.WriteLog("ExchangeRestoreErrors - " + hasExchangeRestoreErrors.ToString(), 3);
                        Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
                    }
                    else
                    {
                        Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
                        Manager.WriteLog("==> btnRestoreAll_Click()");
                        AddStatus(CultureText.sCompleteStatus);
                    }
                }

                if (Manager.raRestoreErrorCount > 0 || hasExchangeRestoreErrors)
                {
                    if (bLoadCustom == true)
                    {
                        result = getcultureText(langfile, "NGRestore", "toolStripStatusLabel14", "Restore Completed With Errors.");
                    }
                    else
                    {
                        result = @"Restore Completed With Errors.";
                    }
                    lblStatus.Text = result;
                }
                else
                {
                    CultureText.s_CompletedStatus = "Restore Complete.";
                    lblStatus.Text = getcultureText(langfile, "NGRestore", "toolStripStatusLabel15", "Restore Complete.");
                }

                // An open FTP connection is logged out before RestoreAll is set back to False in
                // the INI file.
                if (cRestoreList.FTPConnected())
                {
                    cRestoreList.Logout();
                }
                oIni.IniWriteValue("Login", "RestoreAll", "False");
            }
            catch (Exception exc)
            {
            }
        }

        /// <summary>
        /// Passes the click's event arguments straight to InitiateRestore, which does the work.
        /// </summary>
        private void btnStartRestore_Click(object sender, System.EventArgs e)
        {
            Manager.WriteLog("btnStartRestore_Click()...");

            InitiateRestore(e);
        }
    }
}
