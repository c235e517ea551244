/*
 * Runs the restore button's workflow and the related backup-set, batch and "restore all" handlers
 * of the restore control. RestoreClick works through a chain of dialogs: a VMware redirect, a
 * full-image choice between VHD and volume with a format confirmation, a warning about restoring
 * to the original location, a plugin notice and an Exchange PST choice. Along the way it stores
 * the chosen paths in the strRedirect field and in static Manager fields, and a cancel in most of
 * these dialogs returns early without starting the restore. When it gets through, it raises
 * OnRestoreStarted, hands the retry count to cRestoreList, disables btnRestore and enables
 * tmrRestore. BatchIndexChangedEvent reads batch and set sizes from the configuration INI and
 * passes them to AddBatch.
 */
using System;
using System.IO;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using RemoteExchClient;
using System.ServiceProcess;
using Microsoft.Experimental.IO;
using Microsoft.VisualBasic.CompilerServices;
using System.Data.OleDb;
namespace Restore.UIControls
{
    public partial class NGRestoreUI : UserControl
    {

        /// <summary>
        /// Queue of items selected for restore. RestoreClick does nothing beyond logging when it is
        /// empty, passes it the override folder, and sets its DownloadRetryCount just before the
        /// timer starts.
        /// </summary>
        public colRestore cRestoreList = new colRestore();
        /// <summary>
        /// Redirect target path, where empty or null means the original location. RestoreClick
        /// fills it from folder dialogs and copies it into Manager fields. The VMware and
        /// plain-file prompts only appear when it equals the empty string, while the full-image and
        /// Exchange branches also treat null as no redirect.
        /// </summary>
        private string strRedirect;

        private string sMsg2;

        /// <summary>
        /// Every prompt shares the strRedirect field and the Manager statics, so one click's
        /// answers feed the later prompts. An early return leaves btnRestore enabled and tmrRestore
        /// off. The outer catch discards any exception without logging, so a failure part way
        /// through ends the click silently with whatever Manager values were already written.
        /// </summary>
        private void RestoreClick(EventArgs e)
        {
            try
            {
                Manager.WriteLog("CALLING RestoreClick()...");

                string sQuestion, sCaption;
                bool bRes = true;

                // Set before the empty-list check, so it is true after every click, including one
                // that restores nothing or is cancelled.
                Manager.bSReConnect = true;
                // With no queued items the whole workflow is skipped and no dialog is shown.
                if (cRestoreList.Count > 0)
                {
                   
                    // The override folder comes from the ApplicationFolder value under the
                    // product's Settings key. If anything goes wrong while reading it, the
                    // hard-coded folder on C: is used instead.
                    string sOverrideFolder = "";
                    try
                    {
                        // An empty machine name makes OpenRemoteBaseKey open the local machine's
                        // hive.
                        RegistryKey regVal1 = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                        RegistryKey RegKey1 = regVal1.OpenSubKey(@"Software\Quantum Tech, Inc.\QuadaVio\Settings");
                        // A missing key or value throws here, through the null from OpenSubKey or
                        // GetValue, and control passes to the catch that picks the default folder.
                        sOverrideFolder = RegKey1.GetValue("ApplicationFolder").ToString();
                        // An empty ApplicationFolder value skips this block, so sOverrideFolder
                        // stays empty and that empty string is what GetOverrideVaues receives.
                        if (!string.IsNullOrEmpty(sOverrideFolder))
                        {
                            // Only the first two characters of the configured folder are kept and
                            // joined directly to the folder name. A value shorter than two
                            // characters throws and falls to the default.
                            sOverrideFolder = sOverrideFolder.Substring(0, 2) + @"RestoreControloverride";
                            // A derived folder that does not exist on disk is replaced by the
                            // default folder.
                            if (!Directory.Exists(sOverrideFolder))
                            {
                                sOverrideFolder = @"C:\RestoreControloverride";
                            }
                        }
                    }
                    catch (Exception)
                    {
                        sOverrideFolder = @"C:\RestoreControloverride";
                    }

                    // A VMware set cannot go back to its original location, so a redirect folder
                    // is required. Cancelling either the message box or the folder dialog abandons
                    // the click.
                    if (this.strRedirect == "" && string.Equals(this.cmbBackupset.Text, "VMware"))
                    {
                        // bLoadCustom chooses between text looked up through getcultureText in
                        // langfile and the built-in English strings. The same pattern repeats for
                        // every prompt in this method.
                        if (this.bLoadCustom)
                        {
                            sQuestion = this.getcultureText(this.langfile, "NGRestore", "sMsg2", "VMware cannot be restored to original location. Please redirect the restore to another location");
                            sCaption = this.getcultureText(this.langfile, "NGRestore", "sMsg3", "Redirect VM Restore");
                        }
                        else
                        {
                            sQuestion = "VMware cannot be restored to original location. Please redirect the restore to another location";
                            sCaption = "Redirect VM Restore";
                        }
                        if (DialogResult.OK == MessageBox.Show(sQuestion, sCaption, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk)) { 
                            if (DialogResult.OK == this.fldrRestore.ShowDialog())
                            {
                                // The chosen folder becomes the redirect for this and later
                                // clicks. It is also copied into Manager's VM backup path and
                                // sDPathNew.
                                this.strRedirect = this.fldrRestore.SelectedPath;
                                Manager.strVMBackupPath = this.strRedirect;
                                Manager.sDPathNew = this.strRedirect;
                                RegistryKey regVal = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                                RegistryKey RegKey = regVal.OpenSubKey(@"Software\Quantum Tech, Inc.\QuadaVio\Settings");

                                // The redirect label shows "Original Location" for an empty path.
                                // Otherwise it shows the path itself, shortened when the path is
                                // long.
                                if (string.Equals(this.strRedirect, ""))
                                {
                                    if (this.bLoadCustom)
                                    {
                                        this.txtRedirectLocation.Text = this.getcultureText(this.langfile, "NGRestore", "lblAssignRedirectLocation1", "Restore to:") + " " + this.getcultureText(this.langfile, "NGRestore", "lblAssignRedirectLocation", "Original Location");
                                    }
                                    else
                                    {
                                        this.txtRedirectLocation.Text = "Restore to: Original Location";
                                    }
                                }
                                else
                                {
                                    // For paths longer than 40 characters, the last assignment
                                    // wins, leaving the first 29 characters plus "...". For
                                    // example, a 45-character path is displayed as 32 characters.
                                    if (this.strRedirect.Length > 40)
                                    {
                                        if (this.bLoadCustom)
                                        {
                                            this.txtRedirectLocation.Text = this.GetIniFileString(this.langfile, "restore", "RestoreTo", "Restore to: ") + this.strRedirect.Substring(0, 19) + "...";
                                            this.txtRedirectLocation.Text = this.strRedirect.Substring(0, 29) + "...";
                                        }
                                        else
                                        {
                                            this.txtRedirectLocation.Text = "Restore to: " + this.strRedirect.Substring(0, 19) + "...";
                                            this.txtRedirectLocation.Text = this.strRedirect.Substring(0, 29) + "...";
                                        }
                                    }
                                    else
                                    {
                                        // For paths of 40 characters or fewer, the final
                                        // assignment after this if/else leaves the bare path in
                                        // the label in both language modes.
                                        if (this.bLoadCustom)
                                        {
                                            this.txtRedirectLocation.Text = this.GetIniFileString(this.langfile, "restore", "RestoreTo", "Restore to: ") + this.strRedirect;
                                        }
                                        else
                                        {
                                            this.txtRedirectLocation.Text = this.strRedirect;
                                        }
                                        this.txtRedirectLocation.Text = this.strRedirect;
                                    }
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

                    // Runs for every non-empty restore list, once any VMware redirect has been
                    // settled, and receives the folder resolved above together with the file name
                    // Override.ini.
                    cRestoreList.GetOverrideVaues(sOverrideFolder, "Override.ini");

                    // Full-image items ask whether to restore as a VHD file (Yes) or onto a volume
                    // (No). The answer decides which Manager locations and flags are set.
                    if (bBMRItemSelected == true)
                    {
                        DialogResult dlgrslt;
                        if (this.bLoadCustom)
                        {
                            // The message is assembled from six language-file entries. It ends
                            // with lblBytesSelected's text, which is shown as the minimum free
                            // space the restore needs.
                            string msg = this.GetIniFileString(this.langfile, "restore", "VHDMessage1", "Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume.") + "\n" + this.GetIniFileString(this.langfile, "restore", "VHDMessage2", "Select 'Yes' to restore the selected volume as a VHD file.") + "\n" + this.GetIniFileString(this.langfile, "restore", "VHDMessage3", "Select 'No' to restore as a Volume.") + "\n\n" + this.GetIniFileString(this.langfile, "restore", "VHDMessage4", "Warning :  Volume Restore will format the destination (target) volume before restoring the data.") + this.GetIniFileString(this.langfile, "restore", "VHDMessage5", "All existing data will be over-written with the data in the backup file.") + "\n" + this.GetIniFileString(this.langfile, "restore", "VHDMessage6", "Note : Minimum free space required for restore is ") + this.lblBytesSelected.Text;
                            sCaption = "Full Image Backup -" + this.GetIniFileString(this.langfile, "restore", "Restore", "Restore") + this.GetIniFileString(this.langfile, "restore", "to", "to") + " VHD " + this.GetIniFileString(this.langfile, "restore", "file", "file") + "?";
                            dlgrslt = MessageBox.Show(msg, sCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                        }
                        else
                        {
                            string msg = "Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume.\nSelect 'Yes' to restore the selected volume as a VHD file.\nSelect 'No' to restore as a Volume.\n\nWarning :  Volume Restore will format the destination (target) volume before restoring the data. All existing data will be over-written with the data in the backup file.\nNote : Minimum free space required for restore is " + this.lblBytesSelected.Text;
                            sCaption = "Full Image Backup - Restore to VHD file?";
                            dlgrslt = MessageBox.Show(msg, sCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                        }
                        // Yes selects the VHD path. No falls through to the single-volume checks
                        // and the format confirmation.
                        bool flagRestoreVHD = DialogResult.Yes == dlgrslt;
                        if (flagRestoreVHD == true)
                        {
                            // Without a redirect, the VHD target must be picked in the folder
                            // dialog, and cancelling it abandons the click. The same folder goes
                            // into both BmrRestoreLocation and RestoreLocation.
                            if (this.strRedirect == "" || this.strRedirect == null)
                            {
                                Manager.WriteLog("VHD Backup: strRedirect=Null", 0);
                                if (DialogResult.OK == this.fldrRestore.ShowDialog())
                                {
                             
                                    Manager.BmrRestoreLocation = this.fldrRestore.SelectedPath;
                                    Manager.RestoreLocation = this.fldrRestore.SelectedPath;
                                    Manager.IsVhdRestore = true;
                                }
                                else
                                {
                                    return;
                                }
                            }
                            else
                            {
                                // With a redirect already set, the location is taken from
                                // strRedirect.
                                Manager.BmrRestoreLocation = this.strRedirect;
                                Manager.RestoreLocation = this.strRedirect;
                                Manager.IsVhdRestore = true;
                            }
                            bool bLocationSet = Manager.BmrRestoreLocation != "" || Manager.BmrRestoreLocation != null;
                            {
                                if (bLocationSet == true)
                                {
                                    Manager.IsVhdRestore = true;
                                }
                                
                            }
                        }
                        else
                        {

                            // A volume restore handles one volume at a time. The selected count is
                            // parsed from lblFilesSelected, and any value above 1, e.g. "2", shows
                            // a message and returns. Non-numeric text throws in Convert.ToInt32,
                            // the empty catch swallows it, and the click continues as if fewer
                            // than two items were selected.
                            int selectedCheckBoxItems = 0;
                            try
                            {
                                if (string.IsNullOrEmpty(lblFilesSelected.Text))
                                {
                                    selectedCheckBoxItems = 0;
                                }
                                else
                                {
                                    selectedCheckBoxItems = Convert.ToInt32(lblFilesSelected.Text);
                                }
                                if (selectedCheckBoxItems > 1)
                                {
                                    string sMsg17 = getcultureText(langfile, "NGRestore", "sMsg6", "You cannot restore multiple volume at the same time.");
                                    if (bLoadCustom)
                                    {
                                        //check for multiple volumes checked
                                        MessageBox.Show(getcultureText(langfile, "NGRestore", "sMsg6", "You cannot restore multiple volume at the same time."), "Full Image Backup - " + getcultureText(langfile, "NGRestore", "sRestore", "Restore"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                    }
                                    else
                                    {
                                        MessageBox.Show("You cannot restore multiple volume at the same time.", "Full Image Backup - Restore", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                                    }
                                    return;
                                }
                            }
                            catch (Exception) { }

                            // Without a redirect, the user may pick a target volume folder (Yes,
                            // where cancelling the dialog returns). No clears both locations, so
                            // the original volume is used.
                            if (strRedirect == "" || strRedirect == null)
                            {
                                if (this.bLoadCustom)
                                {
                                    sQuestion = this.getcultureText(this.langfile, "NGRestore", "sMsg8", "Warning, your program is set to restore files to their original location.") + "\n" + this.getcultureText(this.langfile, "NGRestore", "sMsg9", "Do you wish to redirect the restore to another location?");
                                    sCaption = this.getcultureText(this.langfile, "NGRestore", "sRedirect", "Redirect") + " " + this.getcultureText(this.langfile, "NGRestore", "sRestore", "Restore");
                                }
                                else
                                {
                                    sQuestion = "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?";
                                    sCaption = "Redirect Restore";
                                }
                                if (DialogResult.Yes == MessageBox.Show(sQuestion, sCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                                {
                                    Manager.WriteLog("BMR Restore: Restore to Redirected Volume", 0);
                                    if (DialogResult.OK == this.fldrRestore.ShowDialog())
                                    {
                                        Manager.BmrRestoreLocation = this.fldrRestore.SelectedPath;
                                        Manager.RestoreLocation = this.fldrRestore.SelectedPath;
                                        Manager.IsVhdRestore = false;
                                    }
                                    else
                                    {
                                        return;
                                    }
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
                                // An existing redirect is used directly as the volume target, and
                                // no question is asked.
                                Manager.BmrRestoreLocation = strRedirect;
                                Manager.RestoreLocation = strRedirect;
                                Manager.IsVhdRestore = false;
                            }

                            // The root decides the wording of the format question. For example,
                            // "E:\Restore\Data" yields "E:\" and the question names that drive. An
                            // empty location yields "" and asks about the original volume instead.
                            string RootDrive;
                            if (string.IsNullOrEmpty(Manager.RestoreLocation))
                            {
                                RootDrive = "";
                            }
                            else
                            {
                                RootDrive = Path.GetPathRoot(Manager.RestoreLocation);
                            }

                            string sFormatQuestion = string.Empty;
                            if (RootDrive == "")                            
                            {
                                if (this.bLoadCustom)
                                {
                                    sFormatQuestion = this.GetIniFileString(this.langfile, "restore", "VHDMessage10", "Would you like to format the Orginal volume?");
                                }
                                else
                                {
                                    sFormatQuestion = "Would you like to format the Orginal volume?";
                                }
                            }
                            else if (this.bLoadCustom)
                            {
                                sFormatQuestion = this.getcultureText(this.langfile, "NGRestore", "sMsg20", "Would you like to format the target volume") + " \"" + RootDrive + "\"?";
                            }
                            else
                            {
                                sFormatQuestion = "Would you like to format the target volume \"" + RootDrive + "\"?";
                            }
                            if (this.bLoadCustom)
                            {
                                sCaption = this.getcultureText(this.langfile, "NGRestore", "sMsg10", "Format Confirmation");
                            }
                            else
                            {
                                sCaption = "Format Confirmation";
                            }

                            // Answering No to formatting aborts the whole restore. Yes continues
                            // as a volume restore with IsVhdRestore cleared.
                            bool flagBMRRecovery = DialogResult.No == MessageBox.Show(sFormatQuestion, sCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                            if (flagBMRRecovery == true)
                            {
                                return;
                            }
                            Manager.IsVhdRestore = false;
                        }

                    }
                    else if (strRedirect == "")
                    {
                        // Outside full-image restores, this warning appears only when strRedirect
                        // is exactly empty. It has three answers: Yes picks a folder, No keeps the
                        // original location, and Cancel returns.
                        if (this.bLoadCustom)
                        {
                            sQuestion = this.getcultureText(this.langfile, "NGRestore", "sMsg8", "Warning, your program is set to restore files to their original location.") + "\n" + this.getcultureText(this.langfile, "NGRestore", "sMsg9", "Do you wish to redirect the restore to another location?");
                            sCaption = this.getcultureText(this.langfile, "NGRestore", "sRedirect", "Redirect") + " " + this.getcultureText(this.langfile, "NGRestore", "sRestore", "Restore");
                        }
                        else
                        {
                            sQuestion = "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?";
                            sCaption = "Redirect Restore";
                        }
                        if (this.chkRestorePermissionFile.Checked == false)     //By pass the redirect to original location warning if Restore Permission chkbox is checked or enable.
                        {
                            // Only Yes and Cancel are handled explicitly. No continues with
                            // strRedirect still empty.
                            DialogResult drAnswer = MessageBox.Show(sQuestion, sCaption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);

                            if (DialogResult.Yes == drAnswer)
                            {
                                // Same path handling as the VMware prompt: the folder is copied to
                                // Manager's VM backup path and sDPathNew, and the label is updated
                                // with the same 40/29-character shortening.
                                if (DialogResult.OK == this.fldrRestore.ShowDialog())
                                {
                                    this.strRedirect = this.fldrRestore.SelectedPath;
                                    Manager.strVMBackupPath = this.strRedirect;
                                    Manager.sDPathNew = this.strRedirect;
                                    RegistryKey regVal = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                                    RegistryKey RegKey = regVal.OpenSubKey(@"Software\Quantum Tech, Inc.\QuadaVio\Settings");

                                    if (string.Equals(this.strRedirect, ""))
                                    {
                                        if (this.bLoadCustom)
                                        {
                                            this.txtRedirectLocation.Text = this.getcultureText(this.langfile, "NGRestore", "lblAssignRedirectLocation1", "Restore to:") + " " + this.getcultureText(this.langfile, "NGRestore", "lblAssignRedirectLocation", "Original Location");
                                        }
                                        else
                                        {
                                            this.txtRedirectLocation.Text = "Restore to: Original Location";
                                        }
                                    }
                                    else
                                    {
                                        if (this.strRedirect.Length > 40)
                                        {
                                            if (this.bLoadCustom)
                                            {
                                                this.txtRedirectLocation.Text = this.GetIniFileString(this.langfile, "restore", "RestoreTo", "Restore to: ") + this.strRedirect.Substring(0, 19) + "...";
                                                this.txtRedirectLocation.Text = this.strRedirect.Substring(0, 29) + "...";
                                            }
                                            else
                                            {
                                                this.txtRedirectLocation.Text = "Restore to: " + this.strRedirect.Substring(0, 19) + "...";
                                                this.txtRedirectLocation.Text = this.strRedirect.Substring(0, 29) + "...";
                                            }
                                        }
                                        else
                                        {
                                            if (this.bLoadCustom)
                                            {
                                                this.txtRedirectLocation.Text = this.GetIniFileString(this.langfile, "restore", "RestoreTo", "Restore to: ") + this.strRedirect;
                                            }
                                            else
                                            {
                                                this.txtRedirectLocation.Text = this.strRedirect;
                                            }
                                            this.txtRedirectLocation.Text = this.strRedirect;
                                        }
                                    }
                                }
                                else
                                {
                                    return;
                                }
                            }
                            else
                            {
                                if (DialogResult.Cancel == drAnswer)
                                {
                                    return;

                                }
                            }
                        }
                    }

                    // ShowPrompt_SQL_Plugins is called only when Manager.ENH_Current_Batch is
                    // zero.
                    if (Manager.ENH_Current_Batch == 0)
                    {
                        ShowPrompt_SQL_Plugins();
                    }

                    // The plugin notice appears only when neither bVM nor bHV is set, a non-empty
                    // redirect exists, intPluginFiles is positive and no full-image item is
                    // selected. Answering No abandons the click.
                    if (!bVM && !bHV && strRedirect != "" && strRedirect != null && intPluginFiles > 0 && !bBMRItemSelected)
                    {
                        if (DialogResult.No == MessageBox.Show("Plugin Files(System State, Active Directory, SQL Server, Exchange Server, SharePoint)" + this.getcultureText(this.langfile, "NGRestore", "sMsg23", "will always be restored to the original location. Would you like to continue?"), this.getcultureText(this.langfile, "NGRestore", "sMsg24", "Plugin Restore"), MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            return;
                        }

                    }

                    // isExch2010 is checked first and isExch2013 only if it fails. Either result
                    // sets bisExch2010 to true, and sEXType holds the version text, e.g. "2013",
                    // that is inserted into the PST prompt.
                    bool bisExch2010 = false;
                    string sEXType = "";
                    if (isExch2010() == true)
                    {
                        bisExch2010 = true;
                        sEXType = "2010";
                    }
                    else if (isExch2013() == true)
                    {
                        bisExch2010 = true;
                        sEXType = "2013";
                    }

                    // The PST choice is offered only when an Exchange item is selected and one of
                    // the two versions was detected.
                    if (bExchItemSelected == true)
                    {
                        if (bisExch2010 == true)
                        {
                            string msgPST = this.getcultureText(this.langfile, "NGRestore", "sMsg11", "Exchange Server") + " " + sEXType + " " + this.getcultureText(this.langfile, "NGRestore", "sMsg12", "data can be restored to PST file format, instead of restoring back to Exchange Server.") + "\n" + this.getcultureText(this.langfile, "NGRestore", "sMsg13", "Select 'Yes' to restore selected mailboxes to PST format?") + "\n" + this.getcultureText(this.langfile, "NGRestore", "sMsg14", "Select 'No' to restore to Exchange Server");
                            string captionPST = this.getcultureText(this.langfile, "NGRestore", "sMsg15", "Restore to PST file?");
                            bool dlgRslt = (System.Windows.Forms.DialogResult.Yes == System.Windows.Forms.MessageBox.Show(msgPST, captionPST, System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question));
                            // Yes takes the PST folder from strRedirect when one is set, and
                            // otherwise from the folder dialog, where cancelling returns. No sets
                            // bExch2010Redirect to false.
                            if (dlgRslt == true)
                            {
                                if (strRedirect == "" || strRedirect == null)
                                {
                                    DialogResult resExch2010PSTPath = this.fldrRestore.ShowDialog();
                                    if (resExch2010PSTPath == DialogResult.OK)
                                    {
                                        Exch2010RedirectLocation = this.fldrRestore.SelectedPath;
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

                    // OnRestoreStarted is raised only after every prompt has been answered without
                    // cancelling.
                    Manager.WriteLog("From - Restore_Click(UI)");
                    OnRestoreStarted(e);

                    // Before the timer is enabled, the retry count is copied into the list and
                    // hasExchangeRestoreErrors is cleared. btnRestore is disabled, so it cannot be
                    // clicked again while tmrRestore runs.
                    if (cRestoreList.Count > 0)
                    {
                        cRestoreList.DownloadRetryCount = intDownloadRetryCount;
                        bRes = true;

                        if (bRes)
                        {
                            hasExchangeRestoreErrors = false;
                            this.btnRestore.Enabled=false;
                            this.tmrRestore.Enabled = true;
                        }
                    }
                }
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Selects the backup set whose displayed text exactly matches sSetName, using a
        /// case-sensitive comparison of GetItemText results. Only the first match is selected. With
        /// no match the selection is unchanged. A null name throws at the log call, and the catch
        /// writes the exception message to the log.
        /// </summary>
        public void setBackupSet(string sSetName)
        {
            try
            {
                Manager.WriteLog("CALLING setBackupSet() - " + sSetName.ToString());

                for (int indx = 0; indx < cmbBackupset.Items.Count; indx++)
                {
                    if (cmbBackupset.GetItemText(cmbBackupset.Items[indx]) == sSetName)
                    {
                        cmbBackupset.SelectedIndex = indx;
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(setBackupSet) - " + ex.Message);
            }
        }

        private void UpdateAllItems()
        {
        }

        private void UpdateProgressItems(cRestore cRest)
        {
        }


        private void UpdateProgressItem(cRestore cRest, GlacialComponents.Controls.GLItem currentItem)
        {
        }



        /// <summary>
        /// Reads the batch size and the set's size from the INI file at Manager.iniConfigDBpath and
        /// passes both to AddBatch. chkLatest chooses the section: BackupSet when checked,
        /// BackupSetAll otherwise. An empty BatchSize becomes 200000 and an empty set size becomes
        /// 0. For example, an empty BatchSize and a set entry of "450000" call AddBatch(name,
        /// 200000, 450000).
        /// </summary>
        private void BatchIndexChangedEvent()
        {
            try
            {
                string BSetName = "";
                if (chkLatest.Checked == true)
                {
                    IniFile ini = new IniFile(Manager.iniConfigDBpath);

                    string sBatchSize = "0";
                    sBatchSize = ini.IniReadValue("Login", "BatchSize");
                    if (sBatchSize == "")
                    {
                        sBatchSize = "200000";
                    }
                    BSetName = cmbBackupset.Text;
                    string sSetSize = "0";
                    sSetSize = ini.IniReadValue("BackupSet", BSetName);
                    if (sSetSize == "")
                    {
                        sSetSize = "0";
                    }
                    AddBatch(BSetName, System.Convert.ToDouble(sBatchSize), System.Convert.ToDouble(sSetSize));
                }
                else
                {

                    IniFile ini = new IniFile(Manager.iniConfigDBpath);

                    string sBatchSize = "0";
                    sBatchSize = ini.IniReadValue("Login", "BatchSize");
                    if (sBatchSize == "")
                    {
                        sBatchSize = "200000";
                    }
                    BSetName = cmbBackupset.Text;
                    string sSetSize = "0";

                    // Same lookup as the checked branch, but the set size is keyed by set name
                    // under BackupSetAll.
                    sSetSize = ini.IniReadValue("BackupSetAll", BSetName);
                    if (sSetSize == "")
                    {
                        sSetSize = "0";
                    }
                    AddBatch(BSetName, System.Convert.ToDouble(sBatchSize), System.Convert.ToDouble(sSetSize));
                }
            }
            catch
            {
            }

        }




        /// <summary>
        /// Switches the control between normal search mode and Restore All mode. In Restore All
        /// mode, Manager.RestoreAll is set, btnRestore is hidden and btnSearch reads "Restore All".
        /// The five restored and not-restored counters are shown in that mode and hidden otherwise.
        /// </summary>
        private void chkRestoreAll_CheckedChanged(object sender, EventArgs e)
        {
            try
            {
                // The normal-mode values are applied first, so the unchecked case needs nothing
                // more for these three members. A sender that is not a CheckBox fails the cast
                // after this reset, and the empty catch leaves the control in normal mode.
                Manager.RestoreAll = false;
                btnRestore.Visible = true;
                btnSearch.Text = "Search";
                if (((CheckBox)sender).Checked)
                {
                    Manager.RestoreAll = true;
                    btnRestore.Visible = false;
                    btnSearch.Text = "Restore All";

                    lblFilesRestored.Visible = true;
                    lblRestored.Visible = true;
                    lblBytesRestored.Visible = true;
                    lblFilesnotRestored.Visible = true;
                    lblNotRestored.Visible = true;

                }
                else
                {
                    lblFilesRestored.Visible = false;
                    lblRestored.Visible = false;
                    lblBytesRestored.Visible = false;
                    lblFilesnotRestored.Visible = false;
                    lblNotRestored.Visible = false;

                }
            }
            catch (Exception)
            {
            }

        }

    }
}
