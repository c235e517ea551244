/*
 * Handles the restore screen's user events. The date filter and Restore All check box decide which
 * controls show, the tree view handlers set node images and the path separator, and helpers build
 * folder lists and SQL LIKE filters. The main path is btnRestore_Click: it loads the selection
 * through a query chosen by database type. When cRestoreList holds items, it then settles where
 * VMware, full image and ordinary restores go, offers PST output for Exchange 2010/2013, and
 * finally locks the controls and enables tmrRestore. Choices reach the rest of the class through
 * fields such as strRedirect and static Manager settings such as RestoreLocation,
 * BmrRestoreLocation and IsVhdRestore, and a chosen folder is also written to the registry value
 * RestoreFolder.
 */
using System;
using System.IO;
using System.ComponentModel;
using System.Data;
using System.Data.OleDb;
using System.Data.Odbc;
using System.Drawing;
using System.Runtime.Remoting;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Timers;
using Microsoft.Experimental.IO;
using Microsoft.Win32;
using Xceed.FileSystem;
using Restore;
using Restore.UIControls;
using System.Linq;

namespace Restore.UIControls
{
    public partial class RestoreUIControl : UserControl
    {
        #region "GuiSettings"

        /// <summary>
        /// Shows the date pickers that match the chosen filter: index 0 hides both, indexes 1 to 3
        /// show only the From picker, and index 4 shows both From and To for a range. Any other
        /// index, such as -1 when nothing is selected, leaves visibility as it was.
        /// </summary>
        private void cmbDate_SelectedIndexChanged_1(object sender, EventArgs e)
        {
            if (cmbDate.SelectedIndex == 0)
            {
                lblDtFrom.Visible = false;
                dtpFrom.Visible = false;
                lblDtTo.Visible = false;
                dtpTo.Visible = false;
            }
            else if (cmbDate.SelectedIndex == 1)
            {
                lblDtFrom.Visible = true;
                dtpFrom.Visible = true;
                lblDtTo.Visible = false;
                dtpTo.Visible = false;
            }
            else if (cmbDate.SelectedIndex == 2)
            { 
                lblDtFrom.Visible = true;
                dtpFrom.Visible = true;
                lblDtTo.Visible = false;
                dtpTo.Visible = false;
            }
            else if (cmbDate.SelectedIndex == 3)
            { 
                lblDtFrom.Visible = true;
                dtpFrom.Visible = true;
                lblDtTo.Visible = false;
                dtpTo.Visible = false;
            }
            else if (cmbDate.SelectedIndex == 4)
            { 
                lblDtFrom.Visible = true;
                dtpFrom.Visible = true;
                lblDtTo.Visible = true;
                dtpTo.Visible = true;
            }
        }

        private void txtHaveDiskLocation_TextChanged(object sender, EventArgs e)
        {
        }
        
        /// <summary>
        /// Switches between two modes: when checked, btnSearch becomes the Restore All action and
        /// btnRestore is hidden. When unchecked, btnRestore comes back disabled and btnSearch
        /// reverts to Search, so a new search has to happen before Restore can be used.
        /// </summary>
        private void chkRestoreAll_CheckedChanged_1(object sender, EventArgs e)
        {
            if (chkRestoreAll.Checked == true)
            {
                btnRestore.Visible = false;
                btnSearch.Text = "Restore All";
            }
            else
            {
                btnRestore.Visible = true;
                btnRestore.Enabled = false;
                btnSearch.Text = "Search";
            }
        }

        #endregion

        private void txtSearchFile_TextChanged(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Any exception is written to the log instead of reaching the WinForms event loop.
        /// </summary>
        private void tvwSelection_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            try
            {
                // The separator is set on every click so that FullPath for any node joins its
                // parts with backslashes, like a Windows path.
                tvwSelection.PathSeparator = "\\";
                if (e.Node.Parent == null)
                {
                    if (e.Node.IsExpanded)
                    {
                        e.Node.Expand();
                    }
                    else
                    {
                        e.Node.Collapse();
                    }
                }
                else
                {
                    if (e.Node.IsExpanded)
                    {
                        e.Node.Expand();
                    }
                    else
                    {
                        e.Node.Collapse();
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog(ex.Message);
            }
        }
        /// <summary>
        /// Returns the child of node whose key is key, and creates it with that key as both key and
        /// text if it is missing. Calling it repeatedly with the same key therefore never makes
        /// duplicate children, which lets a path tree be built one segment at a time.
        /// </summary>
        private TreeNode AddNode(TreeNode node, string key)
        {
            if (node.Nodes.ContainsKey(key))
                return node.Nodes[key];
            else
                return node.Nodes.Add(key, key);
        }

        /// <summary>
        /// Adds each distinct source folder from the LongPaths256 table to dtFolders. A set id
        /// above zero limits the query to that set, and zero or less reads every set. Results are
        /// appended, so dtFolders keeps whatever rows it already had.
        /// </summary>
        private void get_LongPathFolders(long lngSetNameID)
        {
            string sFolderName = string.Empty;
            string sLastChar = string.Empty;
            try
            {
                string sQuery = "";
                Manager.WriteLog("Calling get_LongPathFolders()..");
                if (lngSetNameID > 0)
                {
                    sQuery = "Select DISTINCT [SourceFolder] as [FolderName] From [LongPaths256] where [SetnameID]= " + lngSetNameID.ToString();
                }
                else
                {
                    sQuery = "Select DISTINCT [SourceFolder] as [FolderName] From [LongPaths256]";
                }
                Manager.WriteLog("sQuery - " + sQuery);
                // The query result is also kept in the dtLPFolder field, not only used inside this
                // loop.
                dtLPFolder = get_Data(sQuery);
                if (dtLPFolder != null && dtLPFolder.Rows.Count > 0)
                {
                    Manager.WriteLog("LPFolders count - " + dtLPFolder.Rows.Count.ToString());
                    for(int i=0; i<dtLPFolder.Rows.Count; i++)
                    {
                        // The direct cast to string means a row whose value is not a string
                        // throws, ends the loop in the catch below, and leaves only the rows
                        // before it in dtFolders.
                        sFolderName = (string)dtLPFolder.Rows[i]["FolderName"];
                        if (!string.IsNullOrEmpty(sFolderName))
                        {
                            // Only a single trailing backslash is stripped. For example "C:\Data\"
                            // is stored as "C:\Data", while "C:\Data" is stored unchanged. Empty
                            // names are skipped.
                            sLastChar = sFolderName.Substring(sFolderName.Length - 1);                            
                            if (!string.IsNullOrEmpty(sLastChar) && sLastChar.Contains(@"\"))
                            {
                                sFolderName = sFolderName.Substring(0, sFolderName.Length - 1);
                                dtFolders.Rows.Add(new Object[] { sFolderName });
                            }
                            else
                            {
                                dtFolders.Rows.Add(new Object[] { dtLPFolder.Rows[i]["FolderName"] });
                            }
                        }                        
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(get_LongPathFolders) - " + ex.Message);
            }
        }
        
        /// <summary>
        /// Turns a list of roots separated by '*' into one parenthesised SQL condition with a LIKE
        /// test per root. For example "C:*D:" gives "([Filename] Like 'C:\%'OR[Filename] Like
        /// 'D:\%')". If building fails, the error is logged and an empty string is returned.
        /// </summary>
        private string ConcatenateMultiDrives(string sPath)
        {
            Manager.WriteLog("Calling ConcatenateMultiDrives(return string)...", 3);
            StringBuilder sbFileLoc = new StringBuilder("");
            string sFileLoc = string.Empty;
            string sFile = string.Empty;
            // The split happens before the try, so an exception from it is not caught here and
            // passes to the caller.
            string[] sArrMultiFiles = sPath.Split('*');
            try
            {
                for (int i = 0; i < sArrMultiFiles.Length; i++)
                {
                    try
                    {
                        // Single quotes are doubled so that a root containing an apostrophe stays
                        // inside the SQL string literal.
                        sFile = sArrMultiFiles[i].Replace("'", "''");
                        sbFileLoc.Append("[Filename] Like");
                        // The "\%" suffix matches everything below the root folder. Each term ends
                        // with "OR", and the trailing one is cut off after the loop.
                        sbFileLoc.Append(" '" + sFile + "\\%'OR");
                    }
                    catch (Exception ex)
                    {
                    }
                }
                sFileLoc = sbFileLoc.ToString();
                // The last "OR" is always the one appended by the final term, because every term
                // ends with it. An empty sPath still yields one term, "([Filename] Like '\%')".
                int iLastIndexOf = sFileLoc.LastIndexOf("OR");
                sFileLoc = "(" + sFileLoc.Substring(0, iLastIndexOf) + ")";
            }
            catch (Exception Ex)
            {
                Manager.WriteLog("Error in  ConcatenateMultiDrives(return string)" + Ex.Message, 3);
            }
            return sFileLoc;
        }

        /// <summary>
        /// Sets the check state of every node in the collection and of all its descendants, depth
        /// first. Each node is collapsed after its children are processed. Any exception is
        /// swallowed, and nodes not yet reached when it is thrown keep their old state.
        /// </summary>
        private void CheckUncheckTreeNode(TreeNodeCollection trNodeCollection, bool isCheck)
        {
            try
            {
                foreach (TreeNode trNode in trNodeCollection)
                {
                    trNode.Checked = isCheck;
                    if (trNode != null && trNode.Nodes.Count > 0)
                    {
                        CheckUncheckTreeNode(trNode.Nodes, isCheck);
                    }
                    trNode.Collapse();
                }
            }
            catch { }
        }
        
        /// <summary>
        /// Runs when the user starts a restore. It loads the selection, then walks through
        /// redirect, full image, plugin and Exchange prompts, and only afterwards starts
        /// tmrRestore. Cancelling any required dialog returns early with nothing started. The
        /// handler does not run the restore itself, and enabling the timer is its last step.
        /// </summary>
        private void btnRestore_Click(object sender, EventArgs e)
        {

            Manager.WriteLog("CALLING btnRestore_Click(UI)...");
            lblStatus.Text = "File(s) selected for restore - ";
            string sMsg = "";
            string sMsgTitle = "";
            bool sRetStatus = true;
            // Manager.bSReConnect is set before the selection is loaded.
            Manager.bSReConnect = true;
            try
            {
                Manager.WriteLog("start");
                // The SQL Server query builder is used for MSSQL. Every other database type uses
                // RestoreQuery with the same arguments, including the date range, the all-sets and
                // all-dates flags and the backup location.
                if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    get_Million_Data(RestoreQuery_SQL(lngSetID, chkLatest.Checked, "", dtFrom, dtTo, bAllSets, bAllDate, cmbDate.Text, sBackupLoc));
                }
                else
                {
                    get_Million_Data(RestoreQuery(lngSetID, chkLatest.Checked, "", dtFrom, dtTo, bAllSets, bAllDate, cmbDate.Text, sBackupLoc));
                }
                // Logs lngFilesSelected and the formatted dblBytesSelected right after the load.
                Manager.WriteLog("end - (" + lngFilesSelected + ", " + Manager.FileSize(dblBytesSelected) + ")");                
                
                lblFilesSelected.Visible = true;
                lblBytesSelected.Visible = true;
                lblDFilesSelected.Visible = true;
                lblDBytesSelected.Visible = true;
                // label1 gets its default text but is hidden here. It is shown again only when a
                // redirect prompt is answered or a redirect already exists.
                label1.Visible = false;
                label1.Text = "Restore to - Original location.";
            }
            catch (Exception ex)
            {
                Manager.WriteLog("error");
                Manager.WriteLog(ex.Message);
            }
            #region "Restore Count"            
            // Thread pool limits apply to the whole process. The minimum is set first so that it
            // never exceeds the maximum of two requested next.
            ThreadPool.SetMinThreads(2, 2);
            ThreadPool.SetMaxThreads(2, 2);

            // Every prompt and the restore start sit inside this check, so with an empty
            // cRestoreList the click does nothing more.
            if (cRestoreList.Count > 0)
            {
                string strPath = "";                
                try
                {
                    // The override folder is built on the same drive as the application folder,
                    // e.g. "D:\App\..." gives "D:\RestoreControloverride". If that folder does not
                    // exist, or the registry read fails, C:\RestoreControloverride is used
                    // instead.
                    RegistryKey OurBaseKey = Registry.LocalMachine;
                    RegistryKey OurKey = OurBaseKey.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Settings");
                    strPath = OurKey.GetValue("ApplicationFolder").ToString();
                    if (!string.IsNullOrEmpty(strPath))
                    {
                        // Only the first two characters of ApplicationFolder, the drive letter and
                        // colon, are kept. A value shorter than two characters throws and takes
                        // the fallback in the catch.
                        strPath = strPath.Substring(0, 2) + "\\RestoreControloverride";
                        if (!Directory.Exists(strPath))
                        {
                            strPath = "C:\\RestoreControloverride";
                        }
                    }
                }
                catch (Exception oe)
                {
                    strPath = "C:\\RestoreControloverride";
                }

                // A VMware backup set cannot go to the original location. With no redirect, the
                // user must accept the message and then pick a folder, otherwise the click
                // returns.
                if (strRedirect == "" && cmbBackupset.Text == "VMware")
                {
                    sMsg = "Redirect VM Restore";
                    sMsgTitle = "VMware cannot be restored to original location. Please redirect the restore to another location";
                    if (bLoadCustom == true)
                    {                        
                        sMsgTitle = GetIniFileString(langfile, "restore", "VMBackupMessage1", "VMware cannot be restored to original location. Please redirect the restore to another location");
                        sMsg = GetIniFileString(langfile, "restore", "Redirect\u00A0", "Redirect") + " VM " + GetIniFileString(langfile, "restore", "Restore", "Restore");
                    }
                    else
                    {
                        sMsgTitle = "VMware cannot be restored to original location. Please redirect the restore to another location";
                        sMsg = "Redirect VM Restore";
                    }
                    // sMsgTitle holds the body text and sMsg is shown as the window caption.
                    if (DialogResult.OK == MessageBox.Show(sMsgTitle, sMsg, MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk) && DialogResult.OK == fldrRestore.ShowDialog())
                    {
                        strRedirect = fldrRestore.SelectedPath;
                        Manager.strVMBackupPath = strRedirect;
                        Manager.sDPathNew = strRedirect;
                        // The chosen folder is saved in the registry value RestoreFolder. A
                        // failure to write it is ignored, and the restore goes on with the
                        // in-memory strRedirect.
                        RegistryKey OurBaseKey = Registry.LocalMachine;
                        RegistryKey OurKey = OurBaseKey.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Settings", true);
                        try
                        {
                            OurKey.SetValue("RestoreFolder", strRedirect, RegistryValueKind.String);
                        }
                        catch (Exception ex)
                        {
                        }
                        if (strRedirect == "")
                        {
                            if (bLoadCustom == true)
                            {
                                label1.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                                lblRedirect.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                            }
                            else
                            {
                                lblRedirect.Text = "Restore to: Original Location";
                                label1.Text = "Restore to: Original Location";
                            }                            
                        }
                        else
                        {
                            // Long paths are shortened for display. For a 45-character path the
                            // label shows "Restore to: " plus its first 19 characters and "...",
                            // the tooltip keeps the full path, and the text box shows the first 29
                            // characters plus "...". Paths of 40 characters or fewer are shown
                            // whole.
                            if (strRedirect.Length > 40)
                            {
                                if (bLoadCustom == true)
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
                                if (bLoadCustom == true)
                                {
                                    lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect;
                                }
                                else
                                {
                                    lblRedirect.Text = "Restore to: " + strRedirect;
                                }
                                txtRedirectLocation.Text = strRedirect;
                            }
                            // label1 copies the label text, so it shows the shortened form when
                            // the path is long.
                            label1.Text = "Restore to - " + lblRedirect.Text;
                            this.Refresh();
                        }
                    }
                    else
                    {
                        return;
                    }
                }
                // Passes the override folder resolved above and the file name Override.ini to the
                // restore list before any restore mode is chosen.
                cRestoreList.GetOverrideVaues(strPath, "Override.ini");

                #region "Non-Deprecated Code for BMR"

                //BMR - Start
                if (bBMRItemSelected == true)
                {
                    string sChoice, sMessage;
                    if (bLoadCustom == true)
                    {
                        sMessage = GetIniFileString(langfile, "restore", "VHDMessage1", "Full Image Backups can be restored to a VHD file instead of restoring " +
                                          @" back to the original or a different volume.") + "\n" +
                                          GetIniFileString(langfile, "restore", "VHDMessage2", @"Select 'Yes' to restore the selected volume as a VHD file.") + "\n" +
                                          GetIniFileString(langfile, "restore", "VHDMessage3", @"Select 'No' to restore as a Volume.") + "\n\n" +
                                          GetIniFileString(langfile, "restore", "VHDMessage4", @"Warning :  Volume Restore will format the destination (target) volume before restoring the data.") +
                                          GetIniFileString(langfile, "restore", "VHDMessage5", @"All existing data will be over-written with the data in the backup file.") + "\n" +
                                          GetIniFileString(langfile, "restore", "VHDMessage6", @"Note : Minimum free space required for restore is ") + lblBytesSelected.Text;
                        sChoice = "Full Image Backup -" + GetIniFileString(langfile, "restore", "Restore", "Restore") + GetIniFileString(langfile, "restore", "to", "to") + " VHD " + GetIniFileString(langfile, "restore", "file", "file") + "?";
                    }
                    else
                    {
                        sMessage = "Full Image Backups can be restored to a VHD file instead of restoring " +
                                          " back to the original or a different volume.\nSelect 'Yes' to restore the selected volume as a VHD file.\n" +
                                          "Select 'No' to restore as a Volume.\n\n" +
                                          "Warning :  Volume Restore will format the destination (target) volume before restoring the data. All existing data will be over-written with the data in the backup file.\n" +
                                          "Note : Minimum free space required for restore is " + lblBytesSelected.Text;
                        sChoice = "Full Image Backup - Restore to VHD file?";
                    }

                    // VHD path: the target folder is strRedirect when one is set, otherwise the
                    // folder dialog, where cancelling ends the click. Both the BMR and general
                    // restore locations get the same folder.
                    if (DialogResult.Yes == MessageBox.Show(sMessage, sChoice, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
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
                            else { return; }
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
                        // Volume path: the count is read back from the label text. More than one
                        // selected item stops the restore, because only one volume can be restored
                        // at a time. A label that cannot be parsed is ignored and treated as a
                        // count of zero.
                        int intCount = 0;
                        try
                        {
                            if (string.IsNullOrEmpty(lblFilesSelected.Text))
                            {
                                intCount = 0;
                            }
                            else
                            {
                                intCount = Convert.ToInt32(lblFilesSelected.Text);
                            }

                            if (intCount > 1)
                            {
                                if (bLoadCustom == true)
                                {
                                    MessageBox.Show(GetIniFileString(langfile, "restore", "VHDMessage7", "You cannot restore multiple volume at the same time."), "Full Image Backup - " + GetIniFileString(langfile, "restore", "Restore", "Restore"), MessageBoxButtons.OK, MessageBoxIcon.Information);
                                }
                                else
                                {
                                    MessageBox.Show("You cannot restore multiple volume at the same time.", "Full Image Backup - Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                                }
                                return;
                            }
                        }
                        catch (Exception oe)
                        {
                        }
                        // With no redirect, answering No leaves both locations empty, which means
                        // the original volume. Answering Yes requires a folder from the dialog.
                        if (strRedirect == "" || strRedirect == null)
                        {
                            if (bLoadCustom == true)
                            {
                                sMsg = GetIniFileString(langfile, "restore", "VHDMessage8", "Warning, your program is set to restore files to their original location.") + "\n" +
                                                             GetIniFileString(langfile, "restore", "VHDMessage9", "Do you wish to redirect the restore to another location?");
                                sMsgTitle = GetIniFileString(langfile, "restore", "Redirect", "Redirect") + " " + GetIniFileString(langfile, "restore", "Restore", "Restore");
                            }
                            else
                            {
                                sMsg = "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?";
                                sMsgTitle = "Redirect Restore";
                            }

                            if (DialogResult.Yes == MessageBox.Show(sMsg, sMsgTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                            {
                                Manager.WriteLog("BMR Restore: Restore to Redirected Volume", 0);
                                if (DialogResult.OK == fldrRestore.ShowDialog())
                                {
                                    Manager.BmrRestoreLocation = fldrRestore.SelectedPath;
                                    Manager.RestoreLocation = fldrRestore.SelectedPath;
                                    Manager.IsVhdRestore = false;
                                }
                                else { return; }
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
                            Manager.BmrRestoreLocation = strRedirect;
                            Manager.RestoreLocation = strRedirect;
                            Manager.IsVhdRestore = false;
                        }
                        string sRPathRoot;
                        // The root drives the confirmation text. For example "D:\Restore" gives
                        // "D:\", which is named in the question, while an empty location asks
                        // about the original volume.
                        if(string.IsNullOrEmpty(Manager.RestoreLocation))
                            sRPathRoot = "";
                        else
                            sRPathRoot = Path.GetPathRoot(Manager.RestoreLocation);

                        string sConfirmMsg = string.Empty;
                        if (sRPathRoot == "")
                        {
                            if (bLoadCustom == true)
                                sConfirmMsg = GetIniFileString(langfile, "restore", "VHDMessage10", "Would you like to format the Orginal volume?");
                            else
                                sConfirmMsg = "Would you like to format the Orginal volume?";
                        }
                        else
                        {
                            if (bLoadCustom == true)
                                sConfirmMsg = GetIniFileString(langfile, "restore", "VHDMessage11", "Would you like to format the target volume \"") + sRPathRoot + "\"?";
                            else
                                sConfirmMsg = "Would you like to format the target volume \"" + sRPathRoot + "\"?";
                        }
                        string sTitle;
                        if (bLoadCustom == true)
                            sTitle = GetIniFileString(langfile, "restore", "FormatConfirmation", "Format Confirmation");
                        else
                            sTitle = "Format Confirmation";

                        // Answering No to the format question cancels the whole restore. Answering
                        // Yes keeps it a volume restore rather than a VHD restore.
                        if (DialogResult.No == MessageBox.Show(sConfirmMsg, sTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            return;
                        }
                        else
                        {
                            Manager.IsVhdRestore = false;
                        }
                    }
                }
                //BMR - End

                #endregion
                else
                {
                    // Ordinary files: with no redirect set and the permission-file check box
                    // clear, the user chooses Yes to pick a folder, No to restore to the original
                    // location, or Cancel to stop. When the check box is set, no prompt appears
                    // and the original location is used.
                    if (strRedirect == "")
                    {
                        if (bLoadCustom == true)
                        {
                            sMsg = GetIniFileString(langfile, "restore", "sMsg", @"Warning, your program is set to restore files to their original location." + "\n" +
                                                                                  @"Do you wish to redirect the restore to another location?");
                            sMsgTitle = GetIniFileString(langfile, "restore", "sMsgTitle", "Redirect Restore");
                        }
                        else
                        {
                            sMsg = "Warning, your program is set to restore files to their original location.\nDo you wish to redirect the restore to another location?";
                            sMsgTitle = "Redirect Restore";
                        }
                        if (!chkRestorePermissionFile.Checked)
                        {
                            DialogResult dlgResult = MessageBox.Show(sMsg, sMsgTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
                            Manager.WriteLog("resultmsg - " + dlgResult.ToString());
                            if (DialogResult.Yes == dlgResult)
                            {
                                label1.Visible = true;
                                if (DialogResult.OK == fldrRestore.ShowDialog())
                                {
                                    strRedirect = fldrRestore.SelectedPath;
                                    Manager.strVMBackupPath = strRedirect;
                                    Manager.sDPathNew = strRedirect;
                                    // As in the VMware branch, the folder is saved to
                                    // RestoreFolder and a failed write is ignored.
                                    RegistryKey OurBaseKey = Registry.LocalMachine;
                                    RegistryKey OurKey = OurBaseKey.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Settings", true);
                                    try
                                    {
                                        OurKey.SetValue("RestoreFolder", strRedirect);
                                    }
                                    catch (Exception ex) { }
                                    if (strRedirect == "")
                                    {
                                        if (bLoadCustom == true)
                                        {
                                            label1.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                                            lblRedirect.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                                        }
                                        else
                                        {
                                            label1.Text = "Restore to: Original Location";
                                            lblRedirect.Text = "Restore to: Original Location";
                                        }                                        
                                    }
                                    else
                                    {
                                        // label1 and lblRedirect follow the same shortening rule
                                        // as above: first 19 characters for the labels and first
                                        // 29 for the text box when the path is longer than 40
                                        // characters.
                                        if (strRedirect.Length > 40)
                                        {
                                            if (bLoadCustom == true)
                                            {
                                                label1.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19) + "...";
                                                lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19) + "...";
                                                lblRedirect.ToolTipText = strRedirect;
                                                txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                            }
                                            else
                                            {
                                                label1.Text = "Restore to: " + strRedirect.Substring(0, 19) + "...";
                                                lblRedirect.Text = "Restore to: " + strRedirect.Substring(0, 19) + "...";
                                                lblRedirect.ToolTipText = strRedirect;
                                                txtRedirectLocation.Text = strRedirect.Substring(0, 29) + "...";
                                            }
                                        }
                                        else
                                        {
                                            if (bLoadCustom == true)
                                            {
                                                label1.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect;
                                                lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect;
                                            }
                                            else
                                            {
                                                label1.Text = "Restore to: " + strRedirect;
                                                lblRedirect.Text = "Restore to: " + strRedirect;
                                            }
                                            txtRedirectLocation.Text = strRedirect;
                                        }                                       
                                    }
                                }
                                else
                                {
                                    return;
                                }
                            }
                            else if (DialogResult.Cancel == dlgResult)
                            {
                                Manager.WriteLog("Cancel called..");
                                return;
                            }
                        }
                    }
                    else
                    {
                        label1.Visible = true;
                    }
                    // This runs on every path that reaches it and replaces the label1 text set
                    // above with "Restore to: " plus the full, unshortened strRedirect.
                    label1.Text = "Restore to: " + strRedirect;
                }
                // Plugin data is always restored to its original location. When a redirect is set
                // for a restore that is not VMware, Hyper-V or BMR and plugin files are selected,
                // the user must confirm going on anyway.
                if (bVM == false && bHV == false && strRedirect != "" && strRedirect != null)
                {
                    if (intPluginFiles > 0 && bBMRItemSelected == false)
                    {
                        if (DialogResult.No == MessageBox.Show("Plugin Files(System State, Active Directory, SQL Server, Exchange Server, SharePoint) will always be restored to the Original Location. Do you wish to continue?.", "Plugin Restore", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            return;
                        }
                    }
                }
                bool Exch2010orlater = false;
                string sExVer = "";
                // Exchange 2010 is tested first, so 2013 is reported only when the 2010 check is
                // false. sExVer is used only in the PST prompt text.
                if (isExch2010())
                {
                    Exch2010orlater = true;
                    sExVer = "2010";
                }
                else if (isExch2013())
                {
                    Exch2010orlater = true;
                    sExVer = "2013";
                }

                // For Exchange 2010 or later, Yes sends the selected mailboxes to PST files in
                // strRedirect or in a folder picked now, with cancel ending the click. No sends
                // them back to the Exchange server.
                if (bExchItemSelected == true)
                {
                    if (Exch2010orlater == true)
                    {
                        string msgs = "Exchange Server " + sExVer + " data can be restored to PST file format, instead of restoring back to Exchange Server.\nSelect 'Yes' to restore selected mailboxes to PST format?\nSelect 'No' to restore to Exchange Server";
                        string choice = "Restore to PST file?";
                        if (DialogResult.Yes == MessageBox.Show(msgs, choice, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            if (strRedirect == "" || strRedirect == null)
                            {
                                if (DialogResult.OK == fldrRestore.ShowDialog())
                                {
                                    Exch2010RedirectLocation = fldrRestore.SelectedPath;
                                }
                                else { return; }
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

                this.Refresh();

                // Listeners of the restore-started event are notified once every prompt has been
                // answered, just before the controls are locked.
                OnRestoreStarted(e);

                // The restore list is checked again before starting. The retry count is copied to
                // it, progress is reset, the Exchange error flag is cleared, and the buttons and
                // other controls are disabled before tmrRestore is enabled.
                if (cRestoreList.Count > 0)
                {
                    btnAdd.Enabled = false;
                    this.Refresh();
                    cRestoreList.DownloadRetryCount = intDownloadRetryCount;
                    sRetStatus = true;
                    if (sRetStatus)
                    {
                        InitializeProgress();
                        hasExchangeRestoreErrors = false;
                        btnRestore.Enabled = false;
                        btnList.Enabled = false;
                        EnableControls(false);
                        tmrRestore.Enabled = true;
                    }
                }
            }
            #endregion
        }       
        
        /// <summary>
        /// Runs on a BackgroundWorker thread. The argument must be the query string, and the result
        /// is stored only in the dtFiles field, since the completion handler does nothing.
        /// </summary>
        private void UICrashHandler_DoWork(object sender, DoWorkEventArgs e)
        {
            string strQuery = (string)e.Argument;
            dtFiles = get_Data(strQuery);
        }

        private void UICrashHandler_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            
        }

        /// <summary>
        /// Folder nodes get image 2 when expanded. Nodes whose text contains ':' (drive roots) or
        /// the top node text keep their image.
        /// </summary>
        private void tvwSelection_AfterExpand(object sender, TreeViewEventArgs e)
        {
            try
            {
                if (!e.Node.Text.Contains(":") && !e.Node.Text.Contains(strTopNode))
                {
                    e.Node.ImageIndex = 2;
                }
            }
            catch { }
        }

        /// <summary>
        /// On collapse, folder nodes go back to image 1, while drive roots and nodes containing the
        /// top node text get image 0.
        /// </summary>
        private void tvwSelection_AfterCollapse(object sender, TreeViewEventArgs e)
        {
            try
            {
                if (!e.Node.Text.Contains(":") && !e.Node.Text.Contains(strTopNode))
                {
                    e.Node.ImageIndex = 1;
                }
                else
                {
                    e.Node.ImageIndex = 0;   
                }
            }
            catch { }
        }

        /// <summary>
        /// The control is sized to the primary screen, 50 pixels shorter than it, and the file grid
        /// is made 30 pixels wider than the control. Latest versions is the default selection.
        /// </summary>
        private void RestoreUIControl_Load(object sender, EventArgs e)
        {
            this.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width;
            this.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - 50;            
            sgFiles.Width = this.Width + 30;
            chkLatest.Checked = true;
        }

        /// <summary>
        /// Uses the cell's own value as its tooltip. A null value or an out-of-range index, such as
        /// a header cell's -1, throws, and the catch leaves the tooltip empty.
        /// </summary>
        private void sgFiles_CellToolTipTextNeeded(object sender, DataGridViewCellToolTipTextNeededEventArgs e)
        {
            try
            {
                e.ToolTipText = sgFiles.Rows[e.RowIndex].Cells[e.ColumnIndex].Value.ToString();
            }
            catch (Exception ex) { }
        }
    }
}
