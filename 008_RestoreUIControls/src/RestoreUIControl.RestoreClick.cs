/*
 * Drives a restore from this control. RestoreClick collects the target location and restore mode
 * through a chain of dialogs, records the choices on the static Manager and in the registry, and
 * enables tmrRestore when the list holds items. Restore_Tick loops until every download and
 * extraction has finished or failed, queuing at most one download worker at a time on the thread
 * pool and calling StartRestore and ExchangeRestore from the loop. The methods share
 * cRestoreList's counters and flags, the strRedirect string and Manager's static fields, while
 * InitiateConnection, RegisterXceed and UpdateErrorProgressItem handle the database connection,
 * the zip DLL registration and the error progress rows.
 */
using System;
using System.Collections;
using System.Linq;
using System.Collections.Generic;
using System.Drawing;
using System.Data;
using System.IO;
using System.Security.Principal;
using System.Windows.Forms;

using System.Net.NetworkInformation;
using GlacialComponents.Controls;
using System.ServiceProcess;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Threading;
using Microsoft.Win32;

namespace Restore.UIControls
{
    public partial class RestoreUIControl : System.Windows.Forms.UserControl
    {

        /// <summary>
        /// Runs the pre-restore dialogs in order: VMware redirect, override settings, the
        /// full-image VHD-or-volume choice or the ordinary redirect prompt, the plugin warning and
        /// the Exchange PST choice. It then starts the timer. Cancelling any folder dialog or
        /// confirmation returns before OnRestoreStarted, so nothing is queued.
        /// </summary>
        void RestoreClick(EventArgs e)
        {
            // The empty catch at the end swallows any exception in the body. A failure before
            // OnRestoreStarted leaves whatever Manager fields, registry value and labels were
            // already set, and no restore is queued.
            try
            {
                Manager.WriteLog("CALLING btnRestore_Click()...");
                // Both prompt strings are filled only in the branch that shows them. They are
                // reused by the full-image redirect prompt and by the ordinary redirect prompt.
                string sMsg;
                string sMsgTitle;
                bool bPermFile = true;
                // This flag is set on every click, even when the list is empty and nothing else
                // happens.
                Manager.bSReConnect = true;
                // With nothing selected the method does nothing at all, not even the override
                // lookup.
                if (cRestoreList.Count > 0)
                {

                    // If the registry value exists but is empty, sOVPath stays empty here and is
                    // passed as is to GetOverrideVaues. Neither fallback below applies in that
                    // case.
                    string sOVPath = "";
                    try
                    {
                        // An empty machine name opens the local HKLM hive. If the key or value is
                        // missing, the exception falls through to the C: default below.
                        RegistryKey key = Registry.LocalMachine;
                        // The key is opened read-only here. Write access is requested only where
                        // the chosen restore folder is stored.
                        RegistryKey registryKey = key.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                        // GetValue returns an object, and ToString turns it into the folder text.
                        // A missing value gives null, and calling ToString on it throws into the
                        // catch below.
                        sOVPath = registryKey.GetValue("ApplicationFolder").ToString();
                        if (!string.IsNullOrEmpty(sOVPath))
                        {
                            // Keeps only the drive part of the application folder. For example,
                            // "D:\Apps\RB" becomes "D:\RestoreControloverride". If that folder does
                            // not exist, the fixed C: path is used.
                            sOVPath = sOVPath.Substring(0, 2) + "\\RestoreControloverride";
                            if (!Directory.Exists(sOVPath))
                            {
                                sOVPath = @"C:\RestoreControloverride";
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // This fallback does not check that the C: folder exists, unlike the
                        // drive-based path above.
                        sOVPath = @"C:\RestoreControloverride";
                    }
                    // A VMware backup set with no redirect cannot go ahead. The user must either
                    // pick a folder or the whole restore is abandoned.
                    if (strRedirect == "" && cmbBackupset.Text == ("VMware"))
                    {
                        // These defaults are overwritten in both branches below. The else branch
                        // assigns the same English text again.
                        string title = "Redirect VM Restore";
                        string log = "VMware cannot be restored to original location. Please redirect the restore to another location";

                        // bLoadCustom switches every user-visible string to a lookup in langfile.
                        // The literal passed last to GetIniFileString is the text used when the
                        // key is absent.
                        if (bLoadCustom)
                        {
                            log = GetIniFileString(langfile, "restore", "VMBackupMessage1", "VMware cannot be restored to original location. Please redirect the restore to another location");
                            // The first key ends in a no-break space, so it is a different key
                            // from the plain Redirect key used by the full-image prompt. With
                            // every default, the title reads "Redirect VM Restore".
                            title = (GetIniFileString(langfile, "restore", "Redirect\u00A0", "Redirect") + ((" VM " + GetIniFileString(langfile, "restore", "Restore", "Restore"))));
                        }
                        else
                        {
                            log = "VMware cannot be restored to original location. Please redirect the restore to another location";
                            title = "Redirect VM Restore";
                        }
                        // OK goes on to the folder dialog. Cancel reaches the return below, with
                        // strRedirect still empty.
                        DialogResult Ans = MessageBox.Show(log, title, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk);
                        if (Ans == DialogResult.OK)
                        {
                            // The fldrRestore folder browser is shared by every location prompt in
                            // this method.
                            DialogResult result = this.fldrRestore.ShowDialog();
                            if (result == DialogResult.OK)
                            {
                                // The chosen folder becomes the control's redirect and is also
                                // copied into two Manager fields, so later steps and other
                                // components see the same path.
                                this.strRedirect = fldrRestore.SelectedPath;
                                Manager.strVMBackupPath = this.strRedirect;
                                Manager.sDPathNew = this.strRedirect;

                                // Stores the chosen folder as RestoreFolder. A failed write is
                                // ignored, so the redirect still applies to this session.
                                RegistryKey reRestore = Registry.LocalMachine;
                                // If the key does not exist, OpenSubKey returns null. SetValue
                                // then throws inside the try, and the same empty handler absorbs
                                // it.
                                RegistryKey redistregRestore = reRestore.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings", true);
                                try
                                {
                                    redistregRestore.SetValue("RestoreFolder", strRedirect);
                                }
                                catch (Exception ex)
                                {
                                }
                                // The label and text box are refreshed in one of three forms:
                                // original location for an empty path, truncated for a path over
                                // 40 characters, or the whole path otherwise.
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
                                        // For a 50-character path, the label shows its first 19
                                        // characters plus "...". The text box shows the first 29
                                        // plus "...", and the tooltip carries the full path.
                                        lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19) + "...";
                                        lblRedirect.ToolTipText = strRedirect;
                                        // Both Substring calls stay within the string, because
                                        // this branch is reached only when the path is longer than
                                        // 40 characters.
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
                                    // A path of 40 characters or fewer is shown whole. The tooltip
                                    // is not updated here, so it keeps any earlier text.
                                    txtRedirectLocation.Text = strRedirect;
                                }
                            }
                            else
                            {
                                // A cancelled folder dialog ends the click before the override
                                // file is read.
                                return;
                            }
                        }
                        else
                        {
                            // Choosing Cancel on the VMware message ends the click with no
                            // redirect set.
                            return;
                        }
                    }
                    // Runs after any VMware redirect, so the override values are read from
                    // whichever folder was resolved above.
                    cRestoreList.GetOverrideVaues(sOVPath, "Override.ini");
                    // A selected full-image item takes the VHD-or-volume path. The plain redirect
                    // prompt below is then never shown, even when strRedirect is empty.
                    if (bBMRItemSelected)
                    {
                        string sVHDMessageBox;
                        string sVHDMessageTitle;
                        if (bLoadCustom)
                        {
                            // The message is built from six language keys. The size shown is the
                            // current text of lblBytesSelected, appended as the minimum free
                            // space.
                            sVHDMessageBox = GetIniFileString(langfile, "restore", "VHDMessage1", "Full Image Backups can be restored to a VHD file instead of restoring " +
                            " back to the original or a different volume.") + "\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage2", "Select 'Yes' to restore the selected volume as a VHD file.") + "\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage3", "Select 'No' to restore as a Volume.") + "\n\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage4", "Warning :  Volume Restore will format the destination (target) volume before restoring the data.") +
                            GetIniFileString(langfile, "restore", "VHDMessage5", "All existing data will be over-written with the data in the backup file.") + "\n" +
                            GetIniFileString(langfile, "restore", "VHDMessage6", "Note : Minimum free space required for restore is ") + lblBytesSelected.Text;
                            sVHDMessageTitle = "Full Image Backup -" + GetIniFileString(langfile, "restore", "Restore", "Restore") + GetIniFileString(langfile, "restore", "to", "to") + " VHD " + GetIniFileString(langfile, "restore", "file", "file") + "?";
                        }
                        else
                        {
                            sVHDMessageBox = "Full Image Backups can be restored to a VHD file instead of restoring " +
                            " back to the original or a different volume." + "\n" +
                            "Select 'Yes' to restore the selected volume as a VHD file." + "\n" +
                            "Select 'No' to restore as a Volume." + "\n\n" +
                            "Warning :  Volume Restore will format the destination (target) volume before restoring the data." +
                            " All existing data will be over-written with the data in the backup file." + "\n" +
                            "Note : Minimum free space required for restore is " + lblBytesSelected.Text;
                            sVHDMessageTitle = "Full Image Backup - Restore to VHD file?";
                        }
                        // Choosing Yes restores the full image to a VHD file in a chosen folder.
                        // Choosing No restores onto a volume, which is formatted first.
                        if (DialogResult.Yes == MessageBox.Show(sVHDMessageBox, sVHDMessageTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {

                            // The VHD path needs a folder. With no redirect, the user must pick
                            // one or the click ends.
                            if (strRedirect == "" || strRedirect == null)
                            {
                                Manager.WriteLog("VHD Backup: strRedirect=Null", 0);
                                DialogResult result = this.fldrRestore.ShowDialog();
                                if (result == DialogResult.OK)
                                {
                                    // Both Manager location fields get the same folder.
                                    // IsVhdRestore marks that the image is written to a VHD file
                                    // rather than onto a volume.
                                    Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                                    Manager.RestoreLocation = fldrRestore.SelectedPath;
                                    Manager.IsVhdRestore = true;
                                }
                                else
                                {
                                    // A cancelled folder dialog ends the click, leaving the
                                    // Manager location fields as they were.
                                    return;
                                }
                            }
                            else
                            {
                                // Here the redirect is already set, and the location is taken from
                                // strRedirect.
                                Manager.BmrRestoreLocation = strRedirect;
                                // An existing redirect is used for the VHD folder without asking.
                                Manager.RestoreLocation = strRedirect;
                                Manager.IsVhdRestore = true;
                            }
                            if (Manager.BmrRestoreLocation != "" || Manager.BmrRestoreLocation != null)
                            {
                                Manager.IsVhdRestore = true;
                            }

                        }
                        else
                        {
                            // A volume restore allows only one item. A label that does not parse
                            // as a number throws, the exception is swallowed, and the check is
                            // skipped.
                            int iTotalFilesSelected = 0;
                            // Only the parse and the multiple-volume check are inside this try. A
                            // failure here lets the volume restore carry on.
                            try
                            {
                                if (String.IsNullOrEmpty(lblFilesSelected.Text))
                                {
                                    iTotalFilesSelected = 0;
                                }
                                else
                                {
                                    // For example, "1" gives 1 and passes the check. "3" gives 3,
                                    // and the check below shows the message and returns.
                                    iTotalFilesSelected = Convert.ToInt32(lblFilesSelected.Text);
                                }

                                if (iTotalFilesSelected > 1)
                                {
                                    if (bLoadCustom)
                                    {
                                        MessageBox.Show(GetIniFileString(langfile, "restore", "VHDMessage7", "You cannot restore multiple volume at the same time."), "Full Image Backup - " + GetIniFileString(langfile, "restore", "Restore", "Restore"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    }
                                    else
                                    {
                                        MessageBox.Show("You cannot restore multiple volume at the same time.", "Full Image Backup - Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    }
                                    // Leaves the method with no location set and nothing queued.
                                    return;
                                }
                            }
                            catch (Exception err)
                            {
                            }


                            //Restore an individual volume
                            if (strRedirect == "" || strRedirect == null)
                            {
                                // This prompt offers only Yes and No. There is no Cancel, so No
                                // means restore to the original volume.
                                if (bLoadCustom)
                                {
                                    sMsg = GetIniFileString(langfile, "restore", "VHDMessage8", "Warning, your program is set to restore files to their original location.") + "\n" +
                                    GetIniFileString(langfile, "restore", "VHDMessage9", "Do you wish to redirect the restore to another location?");
                                    sMsgTitle = GetIniFileString(langfile, "restore", "Redirect", "Redirect") + " " + GetIniFileString(langfile, "restore", "Restore", "Restore");
                                }
                                else
                                {
                                    sMsg = "Warning, your program is set to restore files to their original location." +
                                        "\n" + "Do you wish to redirect the restore to another location?";
                                    sMsgTitle = "Redirect Restore";
                                }
                                if (DialogResult.Yes == MessageBox.Show(sMsg, sMsgTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                                {
                                    Manager.WriteLog("BMR Restore: Restore to Redirected Volume", 0);
                                    DialogResult result = this.fldrRestore.ShowDialog();
                                    if (result == DialogResult.OK)
                                    {
                                        Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                                        Manager.RestoreLocation = fldrRestore.SelectedPath;
                                        // In volume mode IsVhdRestore is false on every branch, so
                                        // the image goes back onto a volume.
                                        Manager.IsVhdRestore = false;
                                    }
                                    else
                                    {
                                        return;
                                    }
                                }
                                else
                                {
                                    // Declining the redirect clears both location fields, and the
                                    // format prompt below then refers to the original volume.
                                    Manager.BmrRestoreLocation = "";
                                    Manager.RestoreLocation = "";
                                    Manager.IsVhdRestore = false;
                                }
                            }
                            else
                            {
                                // A redirect that is already set becomes the target volume
                                // location without a prompt.
                                Manager.BmrRestoreLocation = strRedirect;
                                Manager.RestoreLocation = strRedirect;
                                Manager.IsVhdRestore = false;
                            }

                            string sVolumePath;
                            // With no location, the message refers to the original volume.
                            // Otherwise only the root of the path is named. For example, "E:\Data"
                            // gives "E:\".
                            if (string.IsNullOrEmpty(Manager.RestoreLocation))
                            {
                                sVolumePath = "";
                            }
                            else
                            {
                                // Path.GetPathRoot also returns an empty string for a relative
                                // path such as "Data". Such a location gets the original-volume
                                // wording too.
                                sVolumePath = Path.GetPathRoot(Manager.RestoreLocation);
                            }
                            string sFormatVolume = string.Empty;
                            // The empty case names the original volume. Otherwise the root is
                            // quoted in the question.
                            if (sVolumePath == "")
                            {
                                if (bLoadCustom)
                                {
                                    sFormatVolume = GetIniFileString(langfile, "restore", "VHDMessage10", "Would you like to format the Orginal volume?");
                                }
                                else
                                {
                                    sFormatVolume = "Would you like to format the Orginal volume?";
                                }
                            }
                            else
                            {
                                if (bLoadCustom)
                                {
                                    // With location "E:\Data" and no custom language, the question
                                    // reads: Would you like to format the target volume "E:\"?
                                    sFormatVolume = GetIniFileString(langfile, "restore", "VHDMessage11", "Would you like to format the target volume \"") + sVolumePath + "\"?";
                                }
                                else
                                {
                                    sFormatVolume = "Would you like to format the target volume \"" + sVolumePath + "\"?";
                                }
                            }
                            string sFormatCaption;
                            if (bLoadCustom)
                            {
                                // The caption comes from its own language key, with an English
                                // default.
                                sFormatCaption = GetIniFileString(langfile, "restore", "FormatConfirmation", "Format Confirmation");
                            }
                            else
                            {
                                sFormatCaption = "Format Confirmation";
                            }

                            // Answering No here leaves the earlier Manager location settings in
                            // place, but the restore is not started.
                            if (DialogResult.No == MessageBox.Show(sFormatVolume, sFormatCaption,
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {
                                // Only this answer stops a volume restore once a location is
                                // chosen.
                                return;
                            }
                            else
                            {
                                // IsVhdRestore is already false on every path that reaches here.
                                // This line sets it again just before the restore continues.
                                Manager.IsVhdRestore = false;
                            }


                        }
                    }
                    else if (strRedirect == "")
                    {
                        // Only an empty string enters this prompt. A null strRedirect skips it and
                        // keeps the original location.
                        if (bLoadCustom)
                        {
                            // The whole message comes from one key. Its English default already
                            // holds the line break between the two sentences.
                            sMsg = GetIniFileString(langfile, "restore", "sMsg", "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?");
                            sMsgTitle = GetIniFileString(langfile, "restore", "sMsgTitle", "Redirect Restore");
                        }
                        else
                        {
                            sMsg = "Warning, your program is set to restore files to their original location." + "\n" + "Do you wish to redirect the restore to another location?";
                            sMsgTitle = "Redirect Restore";
                        }
                        // With the permission-file box checked, the redirect prompt is skipped and
                        // the restore goes to the original location.
                        if (!chkRestorePermissionFile.Checked)
                        {
                            // Yes opens the folder dialog. No keeps the original location and the
                            // click continues. Cancel ends the click.
                            DialogResult Ans = MessageBox.Show(sMsg, sMsgTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
                            if (DialogResult.Yes == Ans)
                            {
                                DialogResult result = this.fldrRestore.ShowDialog();
                                if (result == DialogResult.OK)
                                {
                                    // Same handling as the VMware redirect: the folder is copied
                                    // to the two Manager fields and written to RestoreFolder.
                                    this.strRedirect = fldrRestore.SelectedPath;
                                    Manager.strVMBackupPath = this.strRedirect;
                                    Manager.sDPathNew = this.strRedirect;

                                    RegistryKey reRestore = Registry.LocalMachine;
                                    // A missing key gives null here. The write then throws and is
                                    // ignored, as in the VMware branch.
                                    RegistryKey redistregRestore = reRestore.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings", true);
                                    try
                                    {
                                        redistregRestore.SetValue("RestoreFolder", strRedirect);
                                    }
                                    catch (Exception ex)
                                    {
                                    }
                                    // The label and text box use the same three display forms and
                                    // the same 40, 19 and 29 character limits as the VMware
                                    // branch.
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
                                    // A cancelled folder dialog after choosing Yes ends the click,
                                    // unlike choosing No on the prompt.
                                    return;
                                }

                            }
                            else if (DialogResult.Cancel == Ans)
                            {
                                // Cancel on the redirect prompt ends the click with strRedirect
                                // still empty.
                                return;
                            }
                        }
                    }


                    // Warns only for plain file restores that are redirected. VM and Hyper-V
                    // restores, and full-image restores, skip this warning.
                    if (!bVM && !bHV && strRedirect != "" && strRedirect != null)
                    {
                        // intPluginFiles must be above zero for the warning to show. This message
                        // and its title are English only, with no language-file lookup.
                        if (intPluginFiles > 0 && !bBMRItemSelected)
                        {
                            if (DialogResult.No == MessageBox.Show("Plugin Files(System State, Active Directory, SQL Server, Exchange Server, SharePoint) will always be restored to the Original Location. Do you wish to continue?.",
                                   "Plugin Restore", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {
                                // Answering No stops the click, although the redirect chosen above
                                // stays stored on the control, in Manager and in the registry.
                                return;
                            }
                        }
                    }

                    // blnExch records whether any supported Exchange version was detected.
                    // strExchVersion holds its year for the message text.
                    bool blnExch = false;
                    string strExchVersion = "";
                    // 2010 is checked first, so if both checks are true, the version is reported
                    // as 2010.
                    if (isExch2010())
                    {
                        blnExch = true;
                        strExchVersion = "2010";
                    }
                    else if (isExch2013())
                    {
                        blnExch = true;
                        strExchVersion = "2013";
                    }

                    // When no Exchange item is selected, or no version is detected,
                    // bExch2010Redirect is not touched and keeps its earlier value.
                    if (bExchItemSelected)
                    {
                        if (blnExch)
                        {
                            // The detected year is placed in the message. For example, a 2013
                            // server gives "Exchange Server 2013 data can be restored to PST file
                            // format...". The text is English only.
                            string sExchMessageBox = "Exchange Server " + strExchVersion + " data can be restored to PST file format, instead of restoring " +
                            "back to Exchange Server." + "\n" +
                            "Select 'Yes' to restore selected mailboxes to PST format?" + "\n" +
                            "Select 'No' to restore to Exchange Server";
                            string sExchMessageTitle = "Restore to PST file?";
                            if (DialogResult.Yes == MessageBox.Show(sExchMessageBox, sExchMessageTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {

                                // A PST restore needs a folder. With no redirect the user must
                                // pick one, or the click ends.
                                if (strRedirect == "" || strRedirect == null)
                                {
                                    DialogResult result = this.fldrRestore.ShowDialog();
                                    if (result == DialogResult.OK)
                                    {
                                        // Exch2010RedirectLocation holds the PST folder for
                                        // whichever version was detected, 2013 included.
                                        Exch2010RedirectLocation = fldrRestore.SelectedPath;
                                    }
                                    else
                                    {
                                        return;
                                    }
                                }
                                else
                                {
                                    // An existing redirect is reused as the PST folder without
                                    // asking again.
                                    Exch2010RedirectLocation = strRedirect;
                                }
                                if (Exch2010RedirectLocation != "" || Exch2010RedirectLocation != null)
                                {
                                    // The chosen PST folder is logged, and bExch2010Redirect marks
                                    // that mailboxes go to PST files.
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
                                // Answering No restores the mailboxes back to the Exchange server
                                // instead of to PST files.
                                bExch2010Redirect = false;
                            }
                        }
                    }

                    // Listeners are told the restore has started before the progress state is
                    // reset and the timer is enabled.
                    OnRestoreStarted(e);
                    // The count is checked again after OnRestoreStarted, whose handlers run before
                    // this line.
                    if (cRestoreList.Count > 0)
                    {
                        // The list receives the retry limit for downloads in this run.
                        cRestoreList.DownloadRetryCount = intDownloadRetryCount;

                        // bPermFile is forced to true, so this block always runs once the list is
                        // non-empty.
                        bPermFile = true;
                        if (bPermFile)
                        {
                            // hasExchangeRestoreErrors is cleared here, so the completion log in
                            // Restore_Tick reflects only this run.
                            InitializeProgress();
                            hasExchangeRestoreErrors = false;
                            // Both buttons are disabled so the user cannot start a second restore
                            // or change the list while this one runs.
                            btnRestore.Enabled = false;
                            btnList.Enabled = false;
                            tmrRestore.Enabled = true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Restore All hides the Restore button and turns the Search button into the trigger for
        /// the restore.
        /// </summary>
        private void chkRestoreAll_CheckedChanged(System.Object sender, System.EventArgs e)
        {
            // Defaults are applied first and overridden only when the box is checked, so both
            // states are handled by one path.
            Manager.RestoreAll = false;
            btnRestore.Visible = true;
            btnSearch.Text = "Search";
            if (chkRestoreAll.Checked)
            {
                Manager.RestoreAll = true;
                btnRestore.Visible = false;
                // The Search button label is hard-coded English in both states. It does not come
                // from langfile.
                btnSearch.Text = "Restore All";
            }
            // Repaints the control so the button visibility and text change appear at once.
            this.Refresh();
        }


        /// <summary>
        /// Builds a connection string from the Manager settings and opens the shared connection.
        /// DBType 1 is SQL Server and 0 is Access through Jet. Any failure is logged, or shown to
        /// the user unless the interface is silent.
        /// </summary>
        private void InitiateConnection()
        {
            // The outer try covers opening the connection. The inner try only covers building the
            // connection string.
            try
            {
                Manager.WriteLog("CALLING InitiateConnection(UI)...");
                try
                {
                    // The settings are copied into fields so the fallback below and later code can
                    // read them after this method ends.
                    intDBType = Manager.DBType;
                    sDBServer = Manager.DBServer;
                    sDBDatabase = Manager.DBName;
                    sDBUser = Manager.DBUser;
                    sDBPass = Manager.DBPass;
                    _DBPath = Manager.DBPath;

                    if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                    {
                        Manager.WriteLog("STEP 1");
                        // Connection Timeout=0 makes SqlClient wait with no limit when opening.
                        // MultipleActiveResultSets allows several open readers on the one
                        // connection.
                        _ConnString = @"Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;MultipleActiveResultSets=true;Connection Timeout=0;";
                        // A user name switches the string from Windows integrated security to SQL
                        // Server login.
                        if (!string.IsNullOrEmpty(sDBUser))
                        {
                            // A non-empty user name replaces integrated security. The user name
                            // and password are placed in the string, and the password is masked
                            // later before logging.
                            _ConnString = @"Data Source=" + sDBServer + ";user id=" + sDBUser + ";password=" + sDBPass + ";Initial Catalog=" + sDBDatabase + ";MultipleActiveResultSets=true;Connection Timeout=0;";
                        }
                    }
                    else
                    {
                        Manager.WriteLog("STEP 2");
                        // Only null is replaced with the default .mdb path. An empty DBPath is
                        // kept as it is.
                        if (_DBPath == null)
                        {
                            _DBPath = @"C:\Program Files\QuadaVio\backup.mdb";
                        }
                        // A Jet string is built only for the MDB type. Any other non-SQL type
                        // leaves _ConnString as it was.
                        if (intDBType == Manager.eDataBaseType.MDB)
                        {
                            _ConnString = @"Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                        }
                    }
                }
                catch (Exception er)
                {
                    // The error is logged and execution continues to the fallback and open steps
                    // below.
                    Manager.WriteLog("STEP 3");
                    Manager.WriteLog("Error - " + er.Message);
                }

                // _ConnString is a field, so on a repeated call it still holds the previous
                // string, and the fallback below does not run.
                Manager.WriteLog("STEP 4 - DBType - " + Manager.DBType.ToString());
                // A second fallback, for when building the string above threw. For Access it falls
                // back to the default .mdb path.
                if (_ConnString == null)
                {
                    if (_DBPath == null)
                    {
                        _DBPath = @"C:\Program Files\QuadaVio\backup.mdb";
                    }
                    if (intDBType == Manager.eDataBaseType.MDB)
                    {
                        _ConnString = @"Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    }
                }
                // The password is masked before logging. An empty password would make Replace
                // throw, so the string is logged as is in that case.
                Manager.WriteLog("STEP 4 - ConnString - " + (string.IsNullOrEmpty(sDBPass) ? _ConnString.ToString() : _ConnString.Replace(sDBPass, "****")));
                // Only the MDB and MSSQL types open anything. Any other type logs the string and
                // returns with no connection.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    // Each call assigns a new connection object to oleDB, replacing the field's
                    // previous reference.
                    this.oleDB = new OleDbConnection(_ConnString);

                    this.oleDB.Open();
                    Manager.WriteLog("STEP 5 OLEDB Opened.");
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    // Opening uses the string built above. With Connection Timeout=0, a server
                    // that never answers is not cut off by the open itself.
                    this.sqlConn = new SqlConnection(_ConnString);
                    this.sqlConn.Open();
                    Manager.WriteLog("STEP 5 SQLDB Opened.");
                }
            }
            catch (Exception er)
            {
                Manager.WriteLog("Error --- " + er.Message);
                // In silent mode the error goes only to the log. Otherwise a message box names it.
                if (bSilentInterface)
                {
                    Manager.WriteLog("Error in establishing connection to the database " + er.Message, 0);
                }
                else
                {
                    MessageBox.Show("Error in establishing connection to the database " + er.Message);
                }
            }
        }
        /// <summary>
        /// Registers XceedZip.dll with the regsvr32 that matches the bitness. On 64-bit systems
        /// that is the SysWOW64 copy with the x86 Common Files folder.
        /// </summary>
        private void RegisterXceed()
        {
            try
            {
                // regPath is the folder that holds the DLL. strRegSvr32Path is the regsvr32
                // executable matching Manager.Is64Bit.
                string regPath = "";
                bool exists = false;
                string strRegSvr32Path = "";
                if (Manager.Is64Bit)
                {
                    regPath = @"C:\Program Files (x86)\Common Files\RBS\";
                    // windir is read from the environment. On 64-bit systems the SysWOW64 regsvr32
                    // is used for the x86 Common Files copy.
                    strRegSvr32Path = Environment.GetEnvironmentVariable("windir") + @"\SysWOW64\regsvr32.exe";
                }
                else
                {
                    regPath = @"C:\Program Files\Common Files\RBS\";
                    strRegSvr32Path = Environment.GetEnvironmentVariable("windir") + @"\System32\regsvr32.exe";
                }
                // Only the regsvr32 executable is checked. Whether the DLL exists in regPath is
                // left to RunRegSvr32.
                if (File.Exists(strRegSvr32Path))
                {
                    exists = true;
                }
                if (exists)
                {

                    // RunRegSvr32 receives the DLL name, its folder and the regsvr32 path. Its
                    // boolean result only picks the log message.
                    if (RunRegSvr32("XceedZip.dll", regPath, strRegSvr32Path))
                    {
                        Manager.WriteLog("XceedZip dll registered successfully.", 0);
                    }
                    else
                    {
                        Manager.WriteLog("XceedZip dll registeration failed.", 0);
                    }

                }
                else
                {
                    Manager.WriteLog("File not exists - " + strRegSvr32Path, 0);
                }
            }
            catch (Exception ex)
            {
                // Any exception is logged with the method name, and registration is not retried.
                Manager.WriteLog("Excp(RegisterXceed) - " + ex.Message, 0);
            }
        }
        /// <summary>
        /// The restore driver loop. It polls every 100 ms and starts at most one download at a
        /// time, base downloads first. It runs extraction whenever the downloads are ahead of the
        /// restores, then Exchange restores, and exits once every item is accounted for.
        /// </summary>
        void Restore_Tick()
        {
            // The entry is logged at level 3. The loop below then holds the calling thread,
            // sleeping 100 ms between passes, until bFinished is set or an exception escapes.
            Manager.WriteLog("Restore_Tick()", 3);
            bool bFinished = false;
            // One EventArgs instance is created and passed to OnCancelled.
            EventArgs e = new EventArgs();
            // An exception anywhere in the loop ends it. The error is logged, but
            // OnRestoreFinished and OnCancelled are not raised.
            try
            {
                

                while (!bFinished)
                {

                    // Cancellation logs out, releases the FTP component and sets bFinished, so the
                    // loop ends after OnCancelled.
                    if (Manager.ProcessCancelled)
                    {
                        cRestoreList.Logout();
                        Manager.CanClose = true;
                        cRestoreList.ReleaseFTPComponent();
                        OnCancelled(e);
                        bFinished = true;
                    }
                    else if (cRestoreList.Count > 0)
                    {
                        // More work remains while either the normal list or the base list still
                        // has items that have neither finished nor failed.
                        if (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count ||
                            cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
                        {
                            // DownloadinProgress gates the downloads, so a new item is picked only
                            // after the running worker has cleared the flag.
                            if (!cRestoreList.DownloadinProgress)
                            {
                                // Fetches the next file only to raise the info-request event for
                                // it. The item actually downloaded is chosen below.
                                cRestItem = cRestoreList.getNextFile();
                                // getNextFile may return null. In that case no info event is
                                // raised, but the download step still runs.
                                if (cRestItem != null)
                                {
                                    fArgs = new FileEventArgs(cRestItem);
                                    OnFileInfoRequested(fArgs);
                                }
                                // Base downloads are drained before any normal download begins.
                                if (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
                                {
                                    // A null result means no base item is ready. Nothing is queued
                                    // on this pass, and the loop polls again.
                                    cRestItem = cRestoreList.getNextBaseDownload();
                                    if (cRestItem != null)
                                    {
                                        // Set before the worker is queued, so the next pass will
                                        // not start a second download. It is cleared again if the
                                        // server cannot be reached.
                                        cRestoreList.DownloadinProgress = true;
                                        // RestoreClass is set to the current item, and the bLocal,
                                        // bCloud and bSkipServerAuth flags are read after
                                        // UpdateLocations runs for this item's subfolder and
                                        // store.
                                        cRestoreList.RestoreClass = cRestItem;
                                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                                        Manager.WriteLog("UpdateLocations(3) - " + cRestoreList.bLocal);
                                        // Local and cloud stores need no server login.
                                        if (cRestoreList.bLocal || cRestoreList.bCloud)
                                        {
                                            // The worker runs on the thread pool with the shared
                                            // state object, so this loop keeps polling while it
                                            // downloads.
                                            ThreadPool.QueueUserWorkItem(cRestoreList.RestoreBaseFTP, state);
                                        }
                                        else
                                        {
                                            // When bSkipServerAuth is set on a store that is
                                            // neither local nor cloud, no worker is queued on this
                                            // pass.
                                            if (!cRestoreList.bSkipServerAuth)
                                            {
                                                // Login is tried only while bLoginStatus is false. A
                                                // successful login is remembered for later passes.
                                                if (!bLoginStatus)
                                                {
                                                    bLoginStatus = DoLogin(true);
                                                }
                                                // The connection is checked on every attempt, even
                                                // right after a successful login.
                                                if (cRestoreList.FTPConnected())
                                                {
                                                    ThreadPool.QueueUserWorkItem(cRestoreList.RestoreBaseFTP, state);
                                                }
                                                else
                                                {
                                                    AddStatus("Unable to connect to server..");
                                                    cRestoreList.DownloadinProgress = false;
                                                    // Forces a fresh login by logging out and back in,
                                                    // then probes the connection again. The item will be
                                                    // retried on a later pass.
                                                    DoLogin(false);
                                                    DoLogin(true);
                                                    cRestoreList.FTPConnected();
                                                }
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Normal downloads start only once every base download has
                                    // finished or failed.
                                    cRestItem = cRestoreList.getNextDownload();
                                    if (cRestItem != null)
                                    {
                                        cRestoreList.DownloadinProgress = true;
                                        cRestoreList.RestoreClass = cRestItem;
                                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                                        Manager.WriteLog("UpdateLocations(4) - " + cRestoreList.bLocal);
                                        if (cRestoreList.bLocal || cRestoreList.bCloud)
                                        {
                                            // Normal items go to RestoreFTP. Base items go to
                                            // RestoreBaseFTP with the same state object.
                                            ThreadPool.QueueUserWorkItem(cRestoreList.RestoreFTP, state);
                                        }
                                        else
                                        {
                                            // Same server login and connection check as for base
                                            // downloads, with the same logout, login and probe
                                            // when the server cannot be reached.
                                            if (!cRestoreList.bSkipServerAuth)
                                            {
                                                if (!bLoginStatus)
                                                {
                                                    bLoginStatus = DoLogin(true);
                                                }
                                                if (cRestoreList.FTPConnected())
                                                {
                                                    ThreadPool.QueueUserWorkItem(cRestoreList.RestoreFTP, state);
                                                }
                                                else
                                                {
                                                    AddStatus("Unable to connect to server..");
                                                    // The flag is cleared so a later pass can pick a
                                                    // download again after the fresh login below.
                                                    cRestoreList.DownloadinProgress = false;
                                                    DoLogin(false);
                                                    DoLogin(true);
                                                    cRestoreList.FTPConnected();

                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }

                        // One extraction per pass, and only while finished downloads outnumber
                        // handled restores (a failed download counts on both sides). Extraction
                        // waits while decryption is blocking.
                        if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
                        {
                            // An exception from StartRestore is absorbed here, so the loop
                            // continues rather than falling to the outer handler.
                            try
                            {
                                // While decryption is blocking, nothing is extracted, and the same
                                // comparison is tried on the next pass.
                                if (!Manager.bBlockingDecryption)
                                {
                                    // The extract count is increased before StartRestore runs.
                                    // With 3 downloads done, 1 failed and 2 restored, 2 is less
                                    // than 4, so one more extraction starts.
                                    cRestoreList.IncrementExtractCount();
                                    StartRestore();
                                }
                            }
                            catch (Exception ex)
                            {
                            }
                        }
                        else if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0)
                        {
                            // Completion requires every download to be handled and every item to
                            // have downloaded or failed. Exchange restores run once, after all of
                            // that.
                            if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)
                            {
                                // ExchangeRestore is started once. Its flag stays set, so later
                                // passes with Exchange work left do nothing until it is cleared.
                                if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
                                {
                                    bExchRestoreinProgress = true;
                                    ExchangeRestore();
                                }
                                else if (cRestoreList.ExchRestoreCount() == 0 && !bExchRestoreinProgress)
                                {
                                    // With Count 5, 4 downloads done, 1 failed, 4 restored and 1
                                    // restore error, 5 equals 5 and 5 is at least 5, so the run
                                    // finishes.
                                    if (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)
                                    {
                                        // Listeners are told of the finish before the summary line
                                        // is logged.
                                        OnRestoreFinished();
                                        // Restore errors and Exchange errors both give the
                                        // with-errors message.
                                        if (cRestoreList.RestoreErrorCount > 0 || hasExchangeRestoreErrors)
                                        {
                                            Manager.WriteLog("Restore Completed With Errors.", 0);
                                        }
                                        else
                                        {
                                            Manager.WriteLog("Restore Complete.", 0);
                                        }
                                        bFinished = true;
                                        // The system-state flag is cleared after its message, so
                                        // the restart notice is logged once.
                                        if (Manager.bSysStateRestoreCompleted)
                                        {
                                            Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
                                            Manager.bSysStateRestoreCompleted = false;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    // Until the run finishes or is cancelled, every pass sleeps. An empty list is
                    // only polled until Manager.ProcessCancelled is set.
                    if (!bFinished)
                    {
                        System.Threading.Thread.Sleep(100);
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the message is logged. bFinished is not set, but the loop has already been
                // left.
                Manager.WriteLog("Error in Restore_Tick, Error: " + ex.Message, 0);
            }
        }
        /// <summary>
        /// Finds the progress row whose Tag is this restore object, adding a row if there is none.
        /// It then writes the size, the stage (status 0 initialising, 1–2 download, 3–4 extract, 7
        /// error) and the detail text. It does nothing when the interface is silent.
        /// </summary>
        private void UpdateErrorProgressItem(cRestore cRest)
        {
            // In silent mode no rows are added or updated.
            if (!bSilentInterface)
            {
                bool bFound = false;
                GLItem glItem1 = null;
                cRestore cRestTemp;
                // EProgressGLList holds one row per restore object, and each row carries that
                // object in its Tag.
                GLItemCollection glItems = EProgressGLList.Items;
                IEnumerator ieEnum = glItems.GetEnumerator();

                // Reset is needed because MoveNext was already called to test whether the list is
                // empty.
                if (ieEnum.MoveNext())
                {
                    ieEnum.Reset();
                    while (ieEnum.MoveNext())
                    {
                        glItem1 = (GLItem)ieEnum.Current;
                        // Each row's Tag is cast to cRestore and compared with the given object
                        // using ==.
                        cRestTemp = (cRestore)glItem1.Tag;

                        if (cRestTemp == cRest)
                            {
                                bFound = true;
                            // Breaking here leaves glItem1 on the matching row.
                            break;
                        }
                    }
                }

                // When no row matches, glItem1, which may still hold the last row scanned, is
                // replaced by a new row.
                if (!bFound)
                {
                    // The file name and its folder come from cRest.FileName and fill the first two
                    // columns.
                    glItem1 = EProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
                    glItem1.SubItems[1].Text = FilePath(cRest.FileName);
                    // Tagging the new row with the object lets the next call find it instead of
                    // adding a duplicate.
                    glItem1.Tag = cRest;
                }

                // Column 2 is refreshed with OrigSize on every call, whatever the status.
                glItem1.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);

                // Column 3 shows the stage. A status outside the listed ones leaves the column
                // unchanged.
                if (cRest.Status == RestoreStatus.Pending)
                {
                    if (bLoadCustom)
                    {
                        glItem1.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
                    }
                    else
                    {
                        glItem1.SubItems[3].Text = "Initializing";
                    }
                }
                else if (cRest.Status == RestoreStatus.Download || cRest.Status == RestoreStatus.DownloadComp)
                {
                    if (bLoadCustom)
                    {
                        glItem1.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
                    }
                    else
                    {
                        glItem1.SubItems[3].Text = "Download";
                    }
                }
                else if (cRest.Status == RestoreStatus.Extract || cRest.Status == RestoreStatus.ExtractComp)
                {
                    if (bLoadCustom)
                    {
                        glItem1.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
                    }
                    else
                    {
                        glItem1.SubItems[3].Text = "Extract";
                    }
                }
                else if (cRest.Status == RestoreStatus.ErrorsInSize)
                {
                    // This text is English only and is not looked up in the language file.
                    glItem1.SubItems[3].Text = "Error in process";
                }
                // Statuses 1 and 3 show live detail text. Statuses 2 and 4 show a completion
                // message.
                if (cRest.Status == RestoreStatus.Download || cRest.Status == RestoreStatus.Extract)
                {
                    // Active download and extract statuses show the live detail text from
                    // SubStatus.
                    glItem1.SubItems[4].Text = cRest.SubStatus;
                }
                else if (cRest.Status == RestoreStatus.DownloadComp || cRest.Status == RestoreStatus.ExtractComp)
                {
                    if (cRest.Status == RestoreStatus.DownloadComp)
                    {
                        if (bLoadCustom)
                        {
                            // With a language file the completion text comes from its key.
                            // Otherwise an English sentence is used.
                            glItem1.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
                        }
                        else
                        {
                            glItem1.SubItems[4].Text = "Download Completed.";
                        }
                    }
                    else
                    {
                        if (bLoadCustom)
                        {
                            glItem1.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
                        }
                        else
                        {
                            glItem1.SubItems[4].Text = "Restore Completed.";
                        }
                    }
                }
                else
                {
                    // Every other status, Pending and the error status included, shows SubStatus
                    // in column 4.
                    glItem1.SubItems[4].Text = cRest.SubStatus;
                }
            }
        }
    }
}
