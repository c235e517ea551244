/*
 * Handles the restore panel's UI events and drives the start of a restore, one batch or many. The
 * selection handlers show or hide the NTFS permission options and the "Have a Disk" path based on
 * the chosen backup set and location. For the backup-set check, GetScalar runs a count query
 * against either an Access (OleDb) or SQL Server database. InitiateRestore walks the user through
 * modal prompts (VMware redirect, full image VHD or volume, redirect, plugin and Exchange PST)
 * that write their answers into strRedirect and static Manager settings, then switches on
 * tmrRestore. RestoreAll repeats SearchFiles and InitiateRestore for each batch, polls until
 * bRestoreinProgress drops, and adds each batch's totals from cRestoreList into Manager.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Security.Principal;
using System.Security;
using System.Data;
using System.Data.Odbc;
using System.ServiceProcess;
using System.Resources;

namespace Restore.UIControls
{
    public partial class NGRestoreUI : UserControl
    {
        #region Restore Window Events

        /// <summary>
        /// Runs BatchIndexChangedEvent first, then decides whether chkRestorePermissionFile and
        /// chkShowPermission are shown, based on how many BackupSet rows have Temp_Status 5 for the
        /// chosen set. An empty set name leaves both checkboxes as they were.
        /// </summary>
        private void cmbBackupset_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            string sSetName = cmbBackupset.Text;
            string query = "";
            BatchIndexChangedEvent();

            // The text is lower-cased first, so "Full Image Backup" or "VMBackup" in any casing
            // hides both options and returns before any database query runs.
            if (cmbBackupset.Text.ToLower() == "full image backup" || cmbBackupset.Text.ToLower() == "vmbackup")
            {
                chkRestorePermissionFile.Visible = false;
                chkShowPermission.Visible = false;
                return;
            }

            if (!string.IsNullOrEmpty(sSetName))
            {
                // "All" counts the matching rows across every backup set; any other name limits
                // the count to the SetNames row whose Name equals the combo text.
                if (sSetName == "All")
                {
                    query = "Select Count(*) From [BackupSet] Where [Temp_Status]= 5";
                }
                else
                {
                    // Each single quote in the set name is doubled before it is placed in the SQL
                    // literal, so a name such as Q1's files becomes 'Q1''s files'.
                    query = "Select Count(*) From [BackupSet] Where [Temp_Status]= 5 AND [SetnameID] = (SELECT [ID] from [SetNames] Where [Name]= '" + sSetName.Replace("'", "''") + "')";
                }


                // GetScalar returns 0 when the query fails, so a database error hides both
                // checkboxes in the same way as a true count of zero.
                int _count = GetScalar(query);
                if (Int32.TryParse(_count.ToString(), out _count))
                {
                    // Any positive count, for example 3 permission rows, shows both checkboxes; 0
                    // hides them.
                    if (_count > 0)
                    {
                        chkRestorePermissionFile.Visible = true;
                        chkShowPermission.Visible = true;
                    }
                    else
                    {
                        chkRestorePermissionFile.Visible = false;
                        chkShowPermission.Visible = false;
                    }
                }
                else
                {
                    chkRestorePermissionFile.Visible = false;
                    chkShowPermission.Visible = false;
                }
            }
        }

        /// <summary>
        /// Opens a new connection from _ConnString for each call, runs the query and converts the
        /// first column of the first row to an int. The provider is chosen by Manager.DBType: MDB
        /// uses OleDb and MSSQL uses SqlClient; for any other type no query runs and 0 is returned.
        /// InitiateConnection runs before _ConnString is read. Any exception is logged and the
        /// method returns 0.
        /// </summary>
        private int GetScalar(string query)
        {
            int _count = 0;
            try
            {
                InitiateConnection();
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    System.Data.OleDb.OleDbConnection myConnOleDb;
                    System.Data.OleDb.OleDbCommand myCommandOleDb;

                    myConnOleDb = new System.Data.OleDb.OleDbConnection(_ConnString);
                    myCommandOleDb = new System.Data.OleDb.OleDbCommand(query, myConnOleDb);
                    // A CommandTimeout of 0 tells ADO.NET to wait without a time limit, so a slow
                    // count blocks the UI thread until it finishes.
                    myCommandOleDb.CommandTimeout = 0;
                    // The using blocks dispose the command and close the connection even when Open
                    // or ExecuteScalar throws.
                    using (myConnOleDb)
                    using (myCommandOleDb)
                    {
                        myConnOleDb.Open();

                        // If the scalar cannot be converted to an int, Convert.ToInt32 throws; the
                        // catch below logs it and _count stays 0.
                        _count = Convert.ToInt32(myCommandOleDb.ExecuteScalar());
                    }

                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    System.Data.SqlClient.SqlConnection myConnSql;
                    System.Data.SqlClient.SqlCommand myCommandSQL;

                    myConnSql = new System.Data.SqlClient.SqlConnection(_ConnString);

                    myCommandSQL = new System.Data.SqlClient.SqlCommand(query, myConnSql);
                    myCommandSQL.CommandTimeout = 0;
                    using (myConnSql)
                    using (myCommandSQL)
                    {
                        myConnSql.Open();
                        _count = Convert.ToInt32(myCommandSQL.ExecuteScalar());
                    }

                }
            }
            catch (Exception ex)
            {
                // Log level 0 is passed together with the exception message; the caller only sees
                // the 0 result.
                Manager.WriteLog("Error in (GetScalar()) => : " + ex.Message, 0);
            }
            return _count;
        }

        /// <summary>
        /// Choosing "Have a Disk" asks for a folder and stores it in Manager.strHaveDiskPath, and
        /// also shows it in txtHaveDiskLocation. Cancelling the dialog, or choosing any other
        /// location, clears the path and hides the label and text box. When Manager.ENH_RestoreAll
        /// is true, choosing "Have a Disk" changes nothing, so an earlier path and its visibility
        /// are kept.
        /// </summary>
        private void cmbBackupLocation_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            if (cmbBackupLocation.Text == "Have a Disk")
            {
                if (Manager.ENH_RestoreAll == false)
                {
                    if (DialogResult.OK == fldrRestore.ShowDialog())
                    {
                        Manager.strHaveDiskPath = fldrRestore.SelectedPath;
                        lblHaveDiskLocation.Visible = true;
                        txtHaveDiskLocation.Visible = true;
                        txtHaveDiskLocation.Text = Manager.strHaveDiskPath;
                    }
                    else
                    {
                        Manager.strHaveDiskPath = "";
                        lblHaveDiskLocation.Visible = false;
                        txtHaveDiskLocation.Visible = false;
                        txtHaveDiskLocation.Text = "";
                    }
                }
            }
            else
            {
                Manager.strHaveDiskPath = "";
                lblHaveDiskLocation.Visible = false;
                txtHaveDiskLocation.Visible = false;
                txtHaveDiskLocation.Text = "";
            }
        }

        /// <summary>
        /// Asks for confirmation only when a user changes this box outside of loading and chkLatest
        /// is unchecked. Yes leaves chkLatest unchecked and No checks it again, which can raise
        /// chkLatest's own change event. BatchIndexChangedEvent runs in every case, including
        /// during loading.
        /// </summary>
        private void chkOMRV_CheckedChanged(object sender, System.EventArgs e)
        {
            if (!bLoading && !chkLatest.Checked)
            {
                string sMessage = "This will restore more than one version of the file.";
                string sQuestion = "Would you like to continue?";
                if (bLoadCustom == true)
                {
                    // With bLoadCustom set, the text comes from the language file through
                    // getcultureText, and the English string is passed as the fallback.
                    sMessage = getcultureText(langfile, "NGRestore", "sMsg60", sMessage);
                    sQuestion = getcultureText(langfile, "NGRestore", "sMsg61", sQuestion);

                }
                DialogResult dialogResult = MessageBox.Show(sMessage + Environment.NewLine + sQuestion, productname, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                if (dialogResult == DialogResult.Yes)
                {
                    chkLatest.Checked = false;
                }
                else if (dialogResult == DialogResult.No)
                {
                    chkLatest.Checked = true;
                }
            }
            BatchIndexChangedEvent();
        }

        /// <summary>
        /// When permission restore is checked, a notice says permissions apply only to the original
        /// backup location, btnChange is disabled and chkShowPermission is shown. An existing
        /// redirect makes the handler call UpdateRestoreLocation. Unchecking hides
        /// chkShowPermission and enables btnChange again.
        /// </summary>
        private void chkRestoreNTFS_CheckedChanged(object sender, System.EventArgs e)
        {
            if (chkRestorePermissionFile.Checked)
            {
                if (bLoadCustom == true)
                {

                    if (DialogResult.Yes == MessageBox.Show(getcultureText(langfile, "NGRestore", "sMsg16", "NTFS permissions can only be restored and applied to the original backup location"), getcultureText(langfile, "NGRestore", "sMsg17", "Restore NTFS Permissions"), MessageBoxButtons.OK, MessageBoxIcon.Question))
                    {
                        if (DialogResult.OK == fldrRestore.ShowDialog())
                        {
                        }
                    }
                }
                else
                {
                    if (DialogResult.Yes == MessageBox.Show("NTFS permissions can only be restored and applied to the original backup location", "Restore NTFS Permissions", MessageBoxButtons.OK, MessageBoxIcon.Question))
                    {
                        fldrRestore.ShowDialog();
                    }
                }
                // btnChange stays disabled while permission restore is on, which matches the
                // notice that permissions go only to the original backup location.
                btnChange.Enabled = false;
                chkShowPermission.Visible = true;
                // UpdateRestoreLocation is called only when strRedirect is non-empty; with no
                // redirect nothing more is done.
                if (strRedirect != "")
                {
                    UpdateRestoreLocation();
                }
            }
            else
            {
                chkShowPermission.Visible = false;
                btnChange.Enabled = true;
            }
        }

        /// <summary>
        /// Resets the search: it unlocks the controls, empties the tree, cRestoreList and the
        /// selection labels, puts every combo back on its first entry and restores the default
        /// flags. It then re-adds the "All" batch using sizes from the config INI file.
        /// </summary>
        private void btnClearSearch_Click(object sender, System.EventArgs e)
        {
            EnableControls(true);
            tvwSelection.Nodes.Clear();
            cRestoreList.Clear();
            lblFilesSelected.Text = "";
            lblBytesSelected.Text = "";
            txtSearchString.Text = "*.*";
            // Setting SelectedIndex raises the SelectedIndexChanged handlers whenever the index
            // actually changes, so cmbBackupset_SelectedIndexChanged and
            // cmbBackupLocation_SelectedIndexChanged can run during this reset.
            cmbBackupset.SelectedIndex = 0;
            cmbBackupLocation.SelectedIndex = 0;
            this.cmbDate.SelectedIndex = 0;
            chkLatest.Checked = true;
            Manager.RestoreAll = false;
            chkRestorePermissionFile.Checked = false;
            chkShowPermission.Checked = false;
            // ClearMarkedFiles runs after the checkboxes are reset and before the resume flag is
            // cleared.
            ClearMarkedFiles();
            Manager.ResumeRestore = false;
            IniFile ini = new IniFile(Manager.iniConfigDBpath);
            string strValBatch = "0";
            // The "0" defaults above are replaced by whatever IniReadValue returns from the Login
            // and BackupSet sections.
            strValBatch = ini.IniReadValue("Login", "BatchSize");
            string strVal;
            strVal = "0";
            strVal = ini.IniReadValue("BackupSet", "All");
            AddBatch("All", Convert.ToDouble(strValBatch), Convert.ToDouble(strVal));
        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            // Only sets Manager.ProcessCancelled; no timer or loop is stopped here directly.
            Manager.ProcessCancelled = true;
        }

        private void lblRedirect_Click(object sender, System.EventArgs e)
        {
        }

        private void lblRedirectAction_Click(object sender, System.EventArgs e)
        {
        }

        private void ProgressGLList_Click(object sender, System.EventArgs e)
        {
        }

        private void btnChangeLocation_Click(object sender, System.EventArgs e)
        {
            // Does the same as the permission handler when it calls UpdateRestoreLocation, but
            // without any condition.
            UpdateRestoreLocation();
        }

        private void tableLayoutRight_Paint(object sender, PaintEventArgs e)
        {
        }

        private void tableLayoutLeftBottom_Paint(object sender, PaintEventArgs e)
        {
        }

        /// <summary>
        /// Starts a restore of the items in cRestoreList after a chain of modal prompts. Each
        /// prompt's answer is written to strRedirect, to Manager's BMR, VHD and restore-location
        /// settings, or to the Exchange redirect fields. Cancelling any folder dialog, or answering
        /// No or Cancel to a blocking prompt, returns before tmrRestore is switched on.
        /// OnRestoreStarted has been raised at that point anyway. RestoreAll depends on this: it
        /// treats a non-empty list with both timers off as a cancelled start.
        /// </summary>
        private void InitiateRestore(EventArgs e)
        {
            Manager.WriteLog("InitiateRestore()...");
            try
            {
                string strValue; string strValue2;
                bool bSuccess = true;
                // Manager.bSReConnect is set before anything else, so it is set even when the list
                // is empty or a prompt is cancelled.
                Manager.bSReConnect = true;
                Manager.WriteLog("From - InitiateRestore(UI)");
                // OnRestoreStarted is raised here for every call and a second time below once the
                // prompts are done.
                OnRestoreStarted(e);
                // With an empty cRestoreList, none of the prompts run and no timer is started.
                if ((cRestoreList.Count > 0))
                {
                    // Find Restore Control override Folder based on application installer
                    string raPath = "";

                    // Looks for the override folder on the drive named in the ApplicationFolder
                    // registry value. Any failure, such as a missing key making key null, falls
                    // back to C:\RestoreControloverride.
                    try
                    {
                        Microsoft.Win32.RegistryKey localMachine;
                        Microsoft.Win32.RegistryKey key;
                        // An empty machine name makes OpenRemoteBaseKey open the local machine's
                        // HKEY_LOCAL_MACHINE.
                        localMachine = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, "");
                        key = localMachine.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");

                        raPath = key.GetValue("ApplicationFolder").ToString();
                        // When ApplicationFolder is an empty string, raPath stays empty and the C:
                        // fallback is not used, so GetOverrideVaues below receives "".
                        if (!string.IsNullOrEmpty(raPath))
                        {
                            // Only the first two characters of the registry folder are kept, which
                            // is the drive. For example, "D:\App" gives
                            // "D:\RestoreControloverride".
                            raPath = raPath.Substring(0, 2) + @"\RestoreControloverride";
                            // When the drive has no such folder, for example
                            // "D:\RestoreControloverride" is missing, the C: drive path is used
                            // without checking whether it exists.
                            if (!System.IO.Directory.Exists(raPath))
                            {
                                raPath = @"C:\RestoreControloverride";
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        raPath = @"C:\RestoreControloverride";
                    }

                    // A VMware backup set cannot be restored without a redirect, so the user must
                    // pick a folder here. Cancelling the message or the folder dialog returns at
                    // once. The chosen path also goes to Manager.strVMBackupPath and
                    // Manager.sDPathNew.
                    if (strRedirect == "" && cmbBackupset.Text == "VMware")
                    {

                        string caption = "Redirect VM Restore";
                        string message = "VMware cannot be restored to original location. Please redirect the restore to another location";
                        if (bLoadCustom == true)
                        {

                            message = getcultureText(langfile, "NGRestore", "sMsg2", message);
                            caption = getcultureText(langfile, "NGRestore", "sMsg3", caption);
                        }
                        else
                        {
                            message = "VMware cannot be restored to original location. Please redirect the restore to another location";
                            caption = "Redirect VM Restore";
                        }

                        if (DialogResult.OK == MessageBox.Show(message, caption, MessageBoxButtons.OKCancel, MessageBoxIcon.Information))
                        {
                            if (DialogResult.OK == fldrRestore.ShowDialog())
                            {
                                strRedirect = fldrRestore.SelectedPath;
                                Manager.strVMBackupPath = strRedirect;
                                Manager.sDPathNew = strRedirect;

                                Microsoft.Win32.RegistryKey localMachine;
                                Microsoft.Win32.RegistryKey key;
                                localMachine = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, "");
                                key = localMachine.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");

                                // The display rule: an empty path shows "Original Location". A
                                // path longer than 40 characters shows its first 29 characters
                                // plus "...", so a 45-character path shows 29 characters and the
                                // dots. A shorter path is shown in full.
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
                                        txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                    }
                                    else
                                    {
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
                                    // This assignment runs after both branches above, so the box
                                    // ends up holding only the bare path, with or without custom
                                    // language.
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

                    // Override values are read from Override.ini in the folder found above, before
                    // any of the restore-type prompts below.
                    cRestoreList.GetOverrideVaues(raPath, "Override.ini");


                    // Full image (BMR) branch. Yes restores the selection as a VHD file into a
                    // folder. No restores it to a volume; that path checks the volume count, asks
                    // about a redirect and then asks for format confirmation before continuing.
                    if (bBMRItemSelected)
                    {
                        string raRedirectPath;

                        if (bLoadCustom == true)
                        {
                            // The warning text ends with lblBytesSelected, so the selection size
                            // shown on screen is reported as the minimum free space.
                            raRedirectPath = GetIniFileString(langfile, "restore", "VHDMessage1", "Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume.") + "\n" + GetIniFileString(langfile, "restore", "VHDMessage2", "Select 'Yes' to restore the selected volume as a VHD file.") + "\n" + GetIniFileString(langfile, "restore", "VHDMessage3", "Select 'No' to restore as a Volume.") + "\n\n" + GetIniFileString(langfile, "restore", "VHDMessage4", "Warning :  Volume Restore will format the destination (target) volume before restoring the data.") + GetIniFileString(langfile, "restore", "VHDMessage5", "All existing data will be over-written with the data in the backup file.") + "\n" + GetIniFileString(langfile, "restore", "VHDMessage6", "Note : Minimum free space required for restore is ") + lblBytesSelected.Text;
                            strValue = "Full Image Backup -" + GetIniFileString(langfile, "restore", "Restore", "Restore") + GetIniFileString(langfile, "restore", "to", "to") + " VHD " + GetIniFileString(langfile, "restore", "file", "file") + "?";


                        }
                        else
                        {
                            raRedirectPath = "Full Image Backups can be restored to a VHD file instead of restoring  back to the original or a different volume.\nSelect 'Yes' to restore the selected volume as a VHD file.\nSelect 'No' to restore as a Volume.\n\nWarning :  Volume Restore will format the destination (target) volume before restoring the data. All existing data will be over-written with the data in the backup file.\nNote : Minimum free space required for restore is " + lblBytesSelected.Text;
                            strValue = "Full Image Backup - Restore to VHD file?";
                        }

                        if (DialogResult.Yes == MessageBox.Show(raRedirectPath, strValue, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            // For a VHD restore with no redirect, a folder must be chosen;
                            // cancelling returns without starting. With a redirect, the redirect
                            // folder is used instead.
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
                                // With a redirect already set, the location is taken from
                                // strRedirect.
                                Manager.BmrRestoreLocation = strRedirect;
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
                            // The volume restore handles one volume at a time. The count comes
                            // from the lblFilesSelected text, and more than one item aborts with a
                            // message.
                            int iFilesSelected = 0;
                            try
                            {
                                if (string.IsNullOrEmpty(lblFilesSelected.Text))
                                {
                                    iFilesSelected = 0;
                                }
                                else
                                {
                                    // If the label text cannot be parsed, for example "1,234" with
                                    // a thousands separator, Convert.ToInt32 throws. The empty
                                    // catch then leaves iFilesSelected at 0, so the restore
                                    // continues.
                                    iFilesSelected = Convert.ToInt32(lblFilesSelected.Text);
                                }
                                if (iFilesSelected > 1)
                                {
                                    string sMessage = getcultureText(langfile, "NGRestore", "sMsg6", "You cannot restore multiple volume at the same time.");
                                    if (bLoadCustom == true)
                                    {
                                        MessageBox.Show(getcultureText(langfile, "NGRestore", "sMsg6", "You cannot restore multiple volume at the same time."), "Full Image Backup - " + getcultureText(langfile, "NGRestore", "sRestore", "Restore"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    }
                                    else
                                    {
                                        MessageBox.Show("You cannot restore multiple volume at the same time.", "Full Image Backup - Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                    }
                                    return;
                                }

                            }
                            catch (Exception ex) { }

                            // With no redirect the user chooses between a redirect folder (Yes)
                            // and the original volume (No). No empties BmrRestoreLocation and
                            // RestoreLocation, which leads to the "original volume" wording in the
                            // format prompt below.
                            if (strRedirect == "" || strRedirect == null)
                            {
                                if (bLoadCustom == true)
                                {
                                    strValue = getcultureText(langfile, "NGRestore", "sMsg8", "Warning, your program is set to restore files to their original location.") + "\n" + getcultureText(langfile, "NGRestore", "sMsg9", "Do you wish to redirect the restore to another location?");
                                    strValue2 = getcultureText(langfile, "NGRestore", "sRedirect", "Redirect") + " " + getcultureText(langfile, "NGRestore", "sRestore", "Restore");
                                }
                                else
                                {
                                    strValue = "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?";
                                    strValue2 = "Redirect Restore";
                                }
                                if (DialogResult.Yes == MessageBox.Show(strValue, strValue2, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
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
                                    Manager.BmrRestoreLocation = "";
                                    Manager.RestoreLocation = "";
                                    Manager.IsVhdRestore = false;
                                }
                            }
                            else
                            {
                                // In this branch RestoreLocation takes the redirect, so the drive
                                // letter below comes from it.
                                Manager.BmrRestoreLocation = strRedirect;
                                Manager.RestoreLocation = strRedirect;
                                Manager.IsVhdRestore = false;
                            }

                            //Show format prompt
                            string driveLetter;
                            // GetPathRoot keeps only the root, so a RestoreLocation of
                            // "E:\Restore\Vol" gives "E:\" as the volume named in the prompt.
                            if (string.IsNullOrEmpty(Manager.RestoreLocation))
                            {
                                driveLetter = "";
                            }
                            else
                            {
                                driveLetter = System.IO.Path.GetPathRoot(Manager.RestoreLocation);
                            }

                            string strMessage = string.Empty;
                            // An empty root means the restore goes back to the original volume,
                            // and the message does not name a drive.
                            if (driveLetter == "")
                            {
                                if (bLoadCustom == true)
                                {
                                    strMessage = getcultureText(langfile, "NGRestore", "sMsg20", "Would you like to format the target volume") + "?";
                                }
                                else
                                {
                                    strMessage = "Would you like to format the Orginal volume?";
                                }
                            }
                            else
                            {
                                if (bLoadCustom == true)
                                {
                                    strMessage = getcultureText(langfile, "NGRestore", "sMsg20", "Would you like to format the target volume") + " \"" + driveLetter + "\"?";
                                }
                                else
                                {
                                    strMessage = "Would you like to format the target volume \"" + driveLetter + "\"?";
                                }
                            }

                            string strcaption;
                            if (bLoadCustom == true)
                            {
                                strcaption = getcultureText(langfile, "NGRestore", "sMsg10", "Format Confirmation");
                            }
                            else
                            {
                                strcaption = "Format Confirmation";
                            }

                            //if Yes then proceed
                            if (DialogResult.No == MessageBox.Show(strMessage, strcaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {
                                return;
                            }

                            // A volume restore always leaves IsVhdRestore false, whichever branch
                            // set the location above.
                            Manager.IsVhdRestore = false;

                        }
                    }
                    else
                    {
                        // Non-image branch. The redirect question appears only when no redirect is
                        // set, Manager.ENH_RestoreAll is true and this is batch 0, so later
                        // batches reuse the first answer.
                        Manager.WriteLog("InitiateRestore - Prompts", 4);
                        if (strRedirect == "" && Manager.ENH_RestoreAll == true && Manager.ENH_Current_Batch == 0)
                        {
                            if (bLoadCustom == true)
                            {
                                strValue = getcultureText(langfile, "NGRestore", "sMsg8", "Warning, your program is set to restore files to their original location.") + "\n" + getcultureText(langfile, "NGRestore", "sMsg9", "Do you wish to redirect the restore to another location?");
                                strValue2 = getcultureText(langfile, "NGRestore", "sRedirect", "Redirect") + " " + getcultureText(langfile, "NGRestore", "sRestore", "Restore");
                            }
                            else
                            {
                                strValue = "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?";
                                strValue2 = "Redirect Restore";

                            }
                            // The question is skipped while permission restore is checked, which
                            // keeps the restore at the original location where the permissions
                            // apply.
                            if (!chkRestorePermissionFile.Checked)
                            {
                                // Yes asks for a folder and cancelling that folder dialog aborts.
                                // No keeps the original location and goes on. Cancel aborts the
                                // restore.
                                DialogResult result = MessageBox.Show(strValue, strValue2, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);

                                if (DialogResult.Yes == result)
                                {

                                    if (DialogResult.OK == fldrRestore.ShowDialog())
                                    {
                                        strRedirect = fldrRestore.SelectedPath;
                                        Manager.strVMBackupPath = strRedirect;
                                        Manager.sDPathNew = strRedirect;

                                        Microsoft.Win32.RegistryKey localMachine;
                                        Microsoft.Win32.RegistryKey key;
                                        localMachine = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, "");
                                        key = localMachine.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");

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
                                            // Each branch sets the text twice and the second
                                            // assignment wins, so a long path shows as its first
                                            // 29 characters followed by "...".
                                            if (bLoadCustom == true)
                                            {
                                                txtRedirectLocation.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19) + "...";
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
                                            // As in the VMware branch, this final assignment
                                            // leaves just the bare path in the box.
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
                    }
                    // ShowPrompt_SQL_Plugins runs only while Manager.ENH_Current_Batch is 0.
                    if (Manager.ENH_Current_Batch == 0)
                    {
                        ShowPrompt_SQL_Plugins();
                    }

                    // The plugin warning appears only when a redirect is set, at least one plugin
                    // file is selected, neither bVM nor bHV is set and the restore is not a full
                    // image. No cancels the restore.
                    if ((!bVM && !bHV) && strRedirect != "" && strRedirect != null && intPluginFiles > 0)
                    {
                        if (!bBMRItemSelected)
                        {
                            if (DialogResult.No == MessageBox.Show("Plugin Files(System State, Active Directory, SQL Server, Exchange Server, SharePoint)" + getcultureText(langfile, "NGRestore", "sMsg23", "will always be restored to the original location. Would you like to continue?"), getcultureText(langfile, "NGRestore", "sMsg24", "Plugin Restore"), MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {
                                return;
                            }
                        }
                    }

                    // The Exchange version checks run in the order 2010, 2013, 2016, and the first
                    // match wins. strExch is used only in the prompt text and the log.
                    bool bExch = false;
                    string strExch = "";
                    if (isExch2010())
                    {
                        bExch = true;
                        strExch = "2010";
                    }
                    else if (isExch2013())
                    {
                        bExch = true;
                        strExch = "2013";
                    }
                    //Exchange 2016
                    else if (isExch2016())
                    {
                        bExch = true;
                        strExch = "2016";
                    }
                    Manager.WriteLog("bExchItemSelected - " + bExchItemSelected);
                    Manager.WriteLog("bExch - " + bExch);
                    Manager.WriteLog("strExch - " + strExch);

                    // The PST question is asked only when an Exchange item is selected and a
                    // supported version was detected. Yes takes the folder from strRedirect or
                    // from a folder dialog, and cancelling the dialog aborts. No sets
                    // bExch2010Redirect to false. The 2010 field names are used for 2013 and 2016
                    // as well.
                    if (bExchItemSelected)
                    {
                        if (bExch)
                        {
                            string sQuestion = getcultureText(langfile, "NGRestore", "sMsg11", "Exchange Server") + " " + strExch + " " + getcultureText(langfile, "NGRestore", "sMsg12", "data can be restored to PST file format, instead of restoring back to Exchange Server.") + "\n" + getcultureText(langfile, "NGRestore", "sMsg13", "Select 'Yes' to restore selected mailboxes to PST format?") + "\n" + getcultureText(langfile, "NGRestore", "sMsg14", "Select 'No' to restore to Exchange Server");
                            string sCaption = getcultureText(langfile, "NGRestore", "sMsg15", "Restore to PST file?");
                            if (DialogResult.Yes == MessageBox.Show(sQuestion, sCaption, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {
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
                    Manager.WriteLog("From - InitiateRestore(UI-2)");
                    // Raised a second time after the prompts, on the path that goes on to start
                    // the timer.
                    OnRestoreStarted(e);

                    // The list count is checked again before the restore state is changed.
                    if ((cRestoreList.Count > 0))
                    {
                        // The retry count for downloads is copied into the list before the timer
                        // starts.
                        cRestoreList.DownloadRetryCount = intDownloadRetryCount;
                        bSuccess = true;

                        if (bSuccess)
                        {
                            // Clears the Exchange error flag, disables the Restore button and
                            // locks the controls before the timer starts.
                            hasExchangeRestoreErrors = false;
                            btnRestore.Enabled = false;
                            EnableControls(false);
                            // tmrRestore is switched on only when tmrRetryRestore is not already
                            // running, so this method never turns on both timers.
                            if ((tmrRetryRestore.Enabled == false))
                            {
                                tmrRestore.Enabled = true;
                            }
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                // An exception anywhere in the prompts is logged at level 3. Any controls not yet
                // locked stay enabled, and no timer is started by this call.
                Manager.WriteLog("Error in InitiateRestore() - " + ex.Message, 3);
            }
        }

        /// <summary>
        /// This restores in batches. For each batch it rebuilds the selection with SearchFiles,
        /// runs InitiateRestore, reconnects if needed, and in Restore All mode polls until
        /// bRestoreinProgress becomes false, then adds the batch totals into Manager. Everything
        /// runs on the UI thread: the sleeps are paired with DoEvents so the form still paints and
        /// handles clicks. Any exception ends every remaining batch without a message, but the
        /// error is logged.
        /// </summary>
        private void RestoreAll(string strVal, Int32 intBatSize, EventArgs e)
        {
            // Every exception in the batch loop reaches the outer catch at the end, which logs it
            // and leaves the remaining batches unrun.
            try
            {
                // The status captions use the language file when bLoadCustom is set. If that
                // lookup throws, the empty catch leaves both captions as empty strings.
                string capLabel = "";
                string capFileSelected = "";

                try
                {
                    if (bLoadCustom == true)
                    {
                        capLabel = getcultureText(langfile, "NGRestore", "toolStripStatusLabel17", "File(s) selected for restore");
                        capFileSelected = getcultureText(langfile, "NGRestore", "msgfileselection2", "Files(s)") + ".";
                    }
                    else
                    {
                        capLabel = "File(s) selected for restore";
                        capFileSelected = "Files(s).";
                    }
                }
                catch (Exception e1)
                {
                }

                Manager.WriteLog("Calling RestoreAll()...");
                Manager.WriteLog("RestoreAll() => intBatSize - " + intBatSize);

                // The bound is checked again on each pass, and intBatSize can change inside the
                // loop. For example, a call with intBatSize 1 in Restore All mode where
                // Manager.BSize comes back as 3 runs three passes.
                for (int i = 0; i < intBatSize; i++)
                {
                    Manager.WriteLog("RestoreAll() => z - " + i);

                    Application.DoEvents();
                    Manager.WriteLog("Delay 2");
                    // Each pass starts with a two-second pause between DoEvents calls, so the UI
                    // can repaint during the wait.
                    System.Threading.Thread.Sleep(2000);
                    Application.DoEvents();

                    // The per-batch restored and not-restored counters are reset at the start of
                    // every pass.
                    Manager.raAllFilesBatchRestored = 0;
                    Manager.raAllFilesNotBatchRestored = 0;

                    // A Retry run sets the resume and retry flags on every pass, before the batch
                    // is rebuilt.
                    if (strVal == "Retry")
                    {
                        Manager.IsResumeRestoreAll = true;
                        Manager.IsRetryRestoreAll = true;
                    }

                    // While files are still selected, the batch count is recomputed from
                    // Manager.raFilesSelected. A result of 0 is changed to a single final batch,
                    // so the loop still runs once.
                    if (Manager.raFilesSelected > 0)
                    {
                        Manager.BSize = GetBatchforSearch(Manager.raFilesSelected.ToString());
                        Application.DoEvents();
                        Manager.WriteLog("Delay 2");
                        System.Threading.Thread.Sleep(2000);
                        Application.DoEvents();

                        if (Manager.IsRestoreAll)
                        {
                            intBatSize = Manager.BSize;
                        }

                        if (intBatSize == 0)
                        {
                            intBatSize = 1;
                            Manager.IsFinalBatch = true;
                        }
                    }

                    // The pass whose number equals the current bound is marked as the final batch.
                    // For example, with a bound of 3 this happens at i = 2. IsFinalBatch is not
                    // reset to false here on earlier passes.
                    if (intBatSize == (i + 1))
                    {
                        Manager.IsFinalBatch = true;
                    }

                    // The tree and cRestoreList are emptied so that SearchFiles rebuilds them with
                    // only this batch's files.
                    tvwSelection.Nodes.Clear();
                    cRestoreList.Clear();

                    if (Manager.IsRestoreAll == true)
                    {
                        // Batch labels count from 1, so the first pass (i = 0) selects "Batch 1"
                        // in cmbBatch before the search.
                        Manager.SelectedBatch = "Batch " + (i + 1);
                        cmbBatch.Text = Manager.SelectedBatch;
                    }

                    SearchFiles(txtSearchString.Text, 0);

                    // In Restore All mode InitiateRestore runs below after the reconnect
                    // check instead, so each batch goes through the prompts once. Most prompts only
                    // appear on batch 0.
                    if (!Manager.IsRestoreAll)
                    {
                        InitiateRestore(e);
                    }

                    if (strVal == "Retry")
                    {
                        Manager.WriteLog("Delay 2");
                        System.Threading.Thread.Sleep(2000);
                        // In a Retry run, the done count is the total minus the files still
                        // selected. For example, raRestoreCount 500 with 120 still selected gives
                        // raRestoreDoneCount 380. The restored size is worked out the same way
                        // from the byte totals.
                        Manager.raRestoreDoneCount = Manager.raRestoreCount - Manager.raFilesSelected;
                        Manager.raRestoredSize = Manager.raRestoreSize - Manager.raBytesSelected;
                    }
                    //#1. Double check to see if connection is done 
                    bool _blnEreturn = false;
                    // If the connection has dropped, DoLogin is retried once a second with no
                    // attempt limit until it returns true. The UI stays responsive only through
                    // DoEvents.
                    if (!cRestoreList.FTPConnected())
                    {
                        do
                        {
                            Manager.WriteLog("Delay 1");
                            System.Threading.Thread.Sleep(1000);
                            Application.DoEvents();
                            _blnEreturn = DoLogin(false);
                        }
                        while (!_blnEreturn);
                    }

                    if (Manager.IsRestoreAll)
                    {
                        Manager.WriteLog("cRestoreList Count - " + Manager.raRestoreCount);

                        // In Restore All mode the prompts run here, after the connection check. If
                        // the list has items but neither timer was started, a prompt was
                        // cancelled, and the return ends the whole RestoreAll.
                        InitiateRestore(e);
                        if (cRestoreList.Count > 0 && !tmrRestore.Enabled && !tmrRetryRestore.Enabled)
                        {
                            return;
                        }
                        // The timer is switched on here even when InitiateRestore found an empty
                        // list and did not start it.
                        tmrRestore.Enabled = true;
                        Manager.WriteLog("From - RestoreAll");
                        OnRestoreStarted(e);
                        // bRestoreinProgress is set to true before polling starts; the loop below
                        // ends only when it becomes false again.
                        bRestoreinProgress = true;

                        // Polls every 150 ms. It refreshes the selection labels (per batch
                        // normally, overall totals when retrying) and reconnects if the connection
                        // drops.
                        do
                        {
                            if (strVal != "Retry")
                            {
                                lblFilesSelected.Text = Manager.raFilesSelected.ToString();
                                lblBytesSelected.Text = Manager.FileSize(Manager.raBytesSelected);
                                lblStatus.Text = capLabel + " : " + Manager.raFilesSelected + " " + capFileSelected;
                            }
                            else
                            {
                                lblFilesSelected.Text = Manager.raAllFilesSelected.ToString();
                                lblBytesSelected.Text = Manager.FileSize(Manager.raAllBytesSelected);
                                lblStatus.Text = capLabel + " : " + Manager.raAllFilesSelected + " " + capFileSelected;
                            }
                            if (strVal == "Retry")
                            {
                                // In a Retry run the counts grow by the list size on every poll
                                // and are capped at the overall totals. For example, 1000 files in
                                // all and 300 added on each of four polls gives 1200, which is
                                // held at 1000.
                                Manager.raRestoreCount += cRestoreList.Count;
                                if (Manager.raRestoreCount > Manager.raAllFilesSelected)
                                {
                                    Manager.raRestoreCount = Manager.raAllFilesSelected;
                                }
                                Manager.raRestoredSize += cRestoreList.RestoredSize;
                                if (Manager.raRestoredSize > Manager.raAllBytesSelected)
                                {
                                    Manager.raRestoredSize = Manager.raAllBytesSelected;
                                }
                            }
                            //#1. Double check to see if connection is done 
                            bool _bReturn = false;
                            if (!cRestoreList.FTPConnected())
                            {
                                do
                                {
                                    Manager.WriteLog("Delay 1");
                                    System.Threading.Thread.Sleep(1000);
                                    Application.DoEvents();
                                    _bReturn = DoLogin(false);
                                }
                                while (!_bReturn);
                            }

                            Manager.WriteLog("Delay 0.15");
                            System.Threading.Thread.Sleep(150);
                            Application.DoEvents();
                        }
                        while (bRestoreinProgress);

                        // After the batch finishes, its counts and sizes from cRestoreList are
                        // added to Manager's running totals. In a Retry run they are capped at the
                        // overall selection totals.
                        Manager.raRestoreCount += cRestoreList.Count;
                        if (strVal == "Retry" && Manager.raRestoreCount > Manager.raAllFilesSelected)
                        {
                            Manager.raRestoreCount = Manager.raAllFilesSelected;
                        }
                        Manager.raRestoreDoneCount += cRestoreList.RestoreDoneCount;
                        Manager.raRestoredSize += cRestoreList.RestoredSize;
                        if (strVal == "Retry" && Manager.raRestoredSize > Manager.raAllBytesSelected)
                        {
                            Manager.raRestoredSize = Manager.raAllBytesSelected;
                        }
                        Manager.raRestoreErrorCount += cRestoreList.RestoreErrorCount;
                        Manager.raSizeMismatchCount += cRestoreList.SizeMismatchCount;
                        Manager.raRestoreSize += cRestoreList.RestoreSize;
                        Manager.raNotRestoredSize += cRestoreList.NotRestoredSize;
                        // The labels now show the running totals across batches rather than this
                        // batch's selection.
                        lblFilesSelected.Text = Manager.raRestoreCount.ToString();
                        lblBytesSelected.Text = Manager.FileSize(Manager.raRestoredSize);
                        lblStatus.Text = capLabel + " : " + Manager.raRestoreCount + " " + capFileSelected;
                        // The download retry counter is reset for the next batch.
                        Manager.RetrydwdCount = 0;
                    }
                    Manager.WriteLog("Delay 1");
                    // One more second's pause before the next batch; unlike the other waits, no
                    // DoEvents call follows it.
                    System.Threading.Thread.Sleep(1000);
                }
            }
            catch (Exception ex)
            {
                // Logged at level 3; the batches not yet run are skipped and nothing is shown to
                // the user.
                Manager.WriteLog("Error in RestoreAll() - " + ex.Message, 3);
            }
        }

        #endregion
    }
}
