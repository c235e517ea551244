/*
 * Drives the restore control's user-facing side: it keeps one progress-list row per restore job in
 * step with that job's status, lets the user switch restores between the original location and a
 * chosen folder, and connects to the configured server list with failover. UpdateProgressItem_wrkn
 * maps a job's status and sizes onto the row's columns, using the language file for text when
 * custom strings are loaded. DoLogin and CurrentServer share the failover index, the split address
 * array and its count. DoLogin resets that index before its first CurrentServer call, and
 * CurrentServer then advances it on each failure. CustomIcon and GetChild are pure helpers that
 * pick an icon number for a tree node and pull one backslash-separated path segment out of a
 * string.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.Threading;
using System.IO;
using System.Diagnostics;
using Microsoft.Win32;
using GlacialComponents.Controls;
using System.Globalization;

using System.Security;
using System.Security.Principal;

using System.Collections.Concurrent;
namespace Restore.UIControls
{
    public partial class RestoreUIControl : UserControl
    {
        #region "Custom Functions"

        /// <summary>
        /// Refreshes or creates the progress row for one restore job. When currentItem is null, the
        /// row is found by matching its Tag against cRest, and a new row is added if none matches.
        /// Columns are filled as 1 = folder, 2 = original size, 3 = stage name, 4 = percent plus
        /// sub-status or a completion message.
        /// </summary>
        void UpdateProgressItem_wrkn(cRestore cRest, GlacialComponents.Controls.GLItem currentItem)
        {
            // In silent mode no list row is touched at all.
            if (!bSilentInterface)
            {
                bool bItemFound = false;
                int intProgress = 0;
                int intRestoreProgress = 0;
                int currentItemIndex = 0;
                GlacialComponents.Controls.GLItem gitem = null;

                if (currentItem == null)
                {
                    GlacialComponents.Controls.GLItemCollection itms = this.ProgressGLList.Items;

                    // The scan stops at the first row whose Tag is this job, so the first of any
                    // duplicate rows is the one updated.
                    foreach (GlacialComponents.Controls.GLItem itm in itms)
                    {
                        gitem = itm;
                        // The cast assumes every row's Tag holds a cRestore. A row with a
                        // different Tag type would throw here.
                        cRestore cTag = (cRestore)gitem.Tag;
                        if (cTag == cRest)
                        {
                            bItemFound = true;
                            break;
                        }
                    }

                    if (!bItemFound)
                    {
                        // The Tag set below is what lets later calls find this same row again
                        // without a supplied item.
                        gitem = this.ProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
                        gitem.SubItems[1].Text = FilePath(cRest.FileName);

                        gitem.Tag = cRest;
                    }
                }
                else
                {
                    // A caller-supplied item is resolved back to its position in the list, and the
                    // row at that index is what gets updated.
                    currentItemIndex = this.ProgressGLList.Items.FindItemIndex(currentItem);
                    gitem = ProgressGLList.Items[currentItemIndex];
                }

                gitem.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);

                // Stage text for column 3. Completed stages share the wording of their running
                // stage, and only the two error states fall into the last branch. Other statuses
                // leave the column as it was.
                if (cRest.Status == RestoreStatus.Pending)
                {
                    if (bLoadCustom)
                    {
                        gitem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
                    }
                    else
                    {
                        gitem.SubItems[3].Text = "Initializing";
                    }
                }
                else if (cRest.Status == RestoreStatus.Download || cRest.Status == RestoreStatus.DownloadComp)
                {
                    if (bLoadCustom)
                    {
                        gitem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
                    }
                    else
                    {
                        gitem.SubItems[3].Text = "Download";
                    }
                }
                else if (cRest.Status == RestoreStatus.Extract || cRest.Status == RestoreStatus.ExtractComp)
                {
                    if (bLoadCustom)
                    {
                        gitem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
                    }
                    else
                    {
                        gitem.SubItems[3].Text = "Extract";
                    }
                }
                else if ((cRest.Status == RestoreStatus.ErrorsInCRC || cRest.Status == RestoreStatus.ErrorsInSize))
                {
                    // This error text is not looked up in the language file, and the error details
                    // go to UpdateErrorProgressItem.
                    gitem.SubItems[3].Text = "Error in process";
                    UpdateErrorProgressItem(cRest);
                }

                // Download progress is measured against the combined prepared sizes. Extract
                // progress is measured against prepared plus original sizes. Completed stages and
                // ErrorsInCRC count as 100, while Pending counts as 0. Statuses not listed here,
                // ErrorsInSize among them, keep the starting value of 0.
                if (cRest.Status == RestoreStatus.Pending)
                {
                    intProgress = 0;
                }
                else if (cRest.Status == RestoreStatus.Download)
                {

                    // The size check guards the division. When there is nothing to measure and
                    // nothing was transferred, the stage counts as finished.
                    if ((cRest.PrepSize + cRest.bPrepSize) > 0)
                    {
                        intProgress = Convert.ToInt32((cRest.TotalDownload / (cRest.PrepSize + cRest.bPrepSize) * 100));
                    }
                    else if (cRest.TotalDownload <= 0)
                    {
                        intProgress = 100;
                    }
                }
                else if (cRest.Status == RestoreStatus.Extract)
                {
                    if (cRest.OrigSize + cRest.bOrigSize > 0)
                    {
                        intProgress = Convert.ToInt32((cRest.TotalExtract / (cRest.PrepSize + cRest.bPrepSize + cRest.OrigSize + cRest.bOrigSize)) * 100);
                    }
                    else if (cRest.TotalExtract <= 0)
                    {
                        intProgress = 100;
                    }
                }
                else if (cRest.Status == RestoreStatus.DownloadComp || cRest.Status == RestoreStatus.ExtractComp || cRest.Status == RestoreStatus.ErrorsInCRC)
                {
                    intProgress = 100;
                }


                // Clamps the shown percentage to 0..100. A computed 130 displays as 100, and a
                // computed -5 displays as 0.
                if (intProgress > 100)
                {
                    intRestoreProgress = 100;
                }
                else if (intProgress < 0)
                {
                    intRestoreProgress = 0;
                }
                else
                {
                    intRestoreProgress = intProgress;
                }

                // Running stages show the clamped percent in front of the job's own sub-status,
                // for example "(40%) " followed by that text. Other states that are not complete
                // show only the sub-status.
                if (cRest.Status == RestoreStatus.Download || cRest.Status == RestoreStatus.Extract)
                {
                    gitem.SubItems[4].Text = "(" + intRestoreProgress + "%) " + cRest.SubStatus;
                }
                else if (cRest.Status == RestoreStatus.DownloadComp || cRest.Status == RestoreStatus.ExtractComp)
                {
                    if (cRest.Status == RestoreStatus.DownloadComp)
                    {
                        if (bLoadCustom)
                        {
                            gitem.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
                        }
                        else
                        {
                            gitem.SubItems[4].Text = "Download Completed.";
                        }
                    }
                    else
                    {
                        if (bLoadCustom)
                        {
                            gitem.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
                        }
                        else
                        {
                            gitem.SubItems[4].Text = "Restore Completed.";
                        }
                    }
                }
                else
                {
                    gitem.SubItems[4].Text = cRest.SubStatus;
                }
            }
        }

        /// <summary>
        /// Called when a search ends to give back the buttons that were disabled during it and to
        /// dismiss the loading form. fLoading must still be open and not null when this runs.
        /// </summary>
        public void SearchFinished()
        {
            btnAdd.Enabled = true;
            btnList.Enabled = true;
            btnSearch.Enabled = true;
            btnRestore.Enabled = true;
            EnableControls(true);
            fLoading.Close();
        }

        /// <summary>
        /// Toggles the restore target. With no redirect set, it asks for a folder and stores the
        /// choice in the manager and the registry. With a redirect set, it clears it back to the
        /// original location. The labels are then rewritten to match the new state.
        /// </summary>
        void UpdateRestoreLocation()
        {
            if (strRedirect == "")
            {
                // Cancelling the folder dialog returns at once, so the labels and the registry
                // stay as they were.
                if (fldrRestore.ShowDialog() == DialogResult.OK)
                {
                    strRedirect = fldrRestore.SelectedPath;
                    Manager.strVMBackupPath = strRedirect;
                    Manager.RestoreLocation = fldrRestore.SelectedPath;

                    // Store default restore folder in registry
                    try
                    {
                        // Writing under HKEY_LOCAL_MACHINE needs write access to that key. If the
                        // key is missing, OpenSubKey returns null and SetValue throws. Any such
                        // exception is swallowed, so the choice still applies for this session
                        // only.
                        RegistryKey objRegMainConfig = Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings", true);
                        objRegMainConfig.SetValue("RestoreFolder", strRedirect);
                    }
                    catch (Exception)
                    {
                    }
                }
                else
                {
                    return;
                }
            }
            else
            {
                // Clearing the redirect stores an empty value, so the saved default also falls
                // back to the original location.
                strRedirect = "";

                // Store default restore folder in registry
                try
                {
                    RegistryKey objRegMainConfig = Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings", true);
                    objRegMainConfig.SetValue("RestoreFolder", strRedirect);
                }
                catch (Exception)
                {
                }
            }

            if (strRedirect == "")
            {
                if (bLoadCustom)
                {
                    lblRedirect.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                    txtRedirectLocation.Text = GetIniFileString(langfile, "restore", "txtRedirectLocation", "Original Location");
                }
                else
                {
                    lblRedirect.Text = "Restore to: Original Location";
                    txtRedirectLocation.Text = "Original Location";
                }
            }
            else
            {
                // Manager.sDPathNew is updated only when a folder is set. Clearing the redirect
                // leaves it unchanged.
                Manager.sDPathNew = strRedirect;
                // Long paths are cut for the label. A 60-character path shows its first 19
                // characters after the prefix, and the full path goes into the tooltip and the
                // text box.
                if (strRedirect.Length > 40)
                {
                    if (bLoadCustom)
                    {
                        lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19);
                        lblRedirect.ToolTipText = strRedirect;
                        txtRedirectLocation.Text = strRedirect;
                    }
                    else
                    {
                        lblRedirect.Text = "Restore to: " + strRedirect.Substring(0, 19);
                        lblRedirect.ToolTipText = strRedirect;
                        txtRedirectLocation.Text = strRedirect;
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
        }

        /// <summary>
        /// Returns the server address to try. With bFailsafe false and the index at 0, it splits
        /// the semicolon list, records the count and returns the first entry. With bFailsafe true,
        /// it advances to the next entry. At the end of the list it returns null and sets the index
        /// back to 1, not 0. For example, with "a;b;c": the first call gives a, then failures give
        /// b, c, null, and the next failure gives c again. Any other call returns the entry at the
        /// current index.
        /// </summary>
        string CurrentServer(bool bFailsafe)
        {
            string sURL = null;

            // An empty or null address list yields null, and the shared index and array are left
            // untouched.
            if (strFTPURL == null || strFTPURL == "")
            {
                sURL = null;
            }
            else if (miFailsafeIX == 0 &&
            bFailsafe == false)
            {
                mIPArray = strFTPURL.Split(';');
                miFailsafeCount = mIPArray.Length;

                // The first entry is returned whether or not the list contains a semicolon. The
                // IndexOf test only picks between the split entry and the raw string. It also
                // treats a list that starts with ';' as a single address.
                if (strFTPURL.IndexOf(";") > 0)
                {
                    sURL = mIPArray.GetValue(miFailsafeIX).ToString();
                }
                else
                {
                    sURL = strFTPURL;
                }
            }
            // If last in list, reset and return null
            else if (bFailsafe == true)
            {
                miFailsafeIX++;
                if (miFailsafeIX >= miFailsafeCount)
                {
                    miFailsafeIX = 1;
                    sURL = null;
                }
                else
                {
                    sURL = mIPArray.GetValue(miFailsafeIX).ToString();
                }
            }
            else
            {
                sURL = mIPArray.GetValue(miFailsafeIX).ToString();
            }
            return sURL;
        }

        /// <summary>
        /// Connects to the configured servers, cycling through failover entries until a connection
        /// succeeds or the user stops. bPrompt chooses between message boxes and status-line
        /// messages. The result is true only when ConnectToServer reported success.
        /// </summary>
        public bool DoLogin(bool bPrompt)
        {
            string sIP = null;
            string sPort = null;
            string sPrompt = null;
            string sURL = null;
            string sNewURL = null;
            string[] mNewIP = null;
            bool bConnected = false;
            // Resetting the shared index makes the next CurrentServer(false) call re-split the
            // address list and start from its first entry.
            miFailsafeIX = 0;

            // FTP settings are applied to the restore list before any connection attempt.
            cRestoreList.SetFtpProperties();

            AddStatus("Connecting to server...");

            sURL = CurrentServer(false);

            while (!bConnected)
            {
                if (sURL != null && sURL != "")
                {
                    if (sURL.IndexOf(":") > 0)
                    {
                        mNewIP = sURL.Split(':');
                        if (mNewIP.Length > 0)
                        {
                            sIP = mNewIP.GetValue(0).ToString();
                            sPort = mNewIP.GetValue(1).ToString();
                        }
                    }
                    else
                    {
                        sIP = sURL;
                        sPort = strFTPPort;
                    }
                }
                else
                {
                    sIP = sURL;
                    sPort = strFTPPort;
                }

                AddStatus("Connecting to server..." + sIP);
                Manager.WriteLog("Connecting to Server, Address: " + sIP + " ,Port: " + sPort, 0);
                // Convert.ToInt32 throws if the port text is not a number. That exception is not
                // caught here.
                bConnected = cRestoreList.ConnectToServer(sIP, Convert.ToInt32(sPort));

                Manager.WriteLog("Connected to server, Result: " + bConnected, 0);
                if (!bConnected)
                {
                    // The next failover address is fetched before the error is examined, so the
                    // shared index moves on even when the user later chooses to retry the current
                    // server.
                    sNewURL = CurrentServer(true);
                    // FTP reply 530 means the login was refused. Trying other servers would not
                    // help, so the loop ends after the error is shown or logged.
                    if (cRestoreList.FtpError.Substring(0, 3) == "530")
                    {
                        if (bPrompt)
                        {
                            MessageBox.Show(cRestoreList.FtpError, "Connection Failed");
                            break;
                        }
                        else
                        {
                            AddStatus(cRestoreList.FtpError);
                            break;
                        }

                    }
                    else
                    {
                        // A non-null next address means the list still has entries left. Yes
                        // switches to that entry and No retries the current one. Cancel also sets
                        // Manager.bSReConnect to false, which stops reconnection. Without
                        // prompting, it moves straight to the next entry.
                        if (sNewURL != null)
                        {
                            sPrompt = "Failed to establish connection to the server, Error: " + cRestoreList.FtpError + "\n";
                            sPrompt = sPrompt + "Would you like to connect to the next configured server? \n\n";
                            sPrompt = sPrompt + "Select Yes to connect to the next configured server, \n";
                            sPrompt = sPrompt + "Select No to try the connection again to the current server\n";
                            sPrompt = sPrompt + "Select Cancel to stop connecting to the server";
                            if (bPrompt)
                            {
                                DialogResult dlgResult = MessageBox.Show(sPrompt, "Connection Failed", MessageBoxButtons.YesNoCancel);
                                if (dlgResult == DialogResult.Yes)
                                {
                                    sURL = sNewURL;
                                }
                                else
                                {
                                    if (dlgResult == DialogResult.Cancel)
                                    {
                                        Manager.bSReConnect = false;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                AddStatus(cRestoreList.FtpError);
                                sURL = sNewURL;
                            }
                        }
                        else
                        {
                            // The end of the list has been reached, and the loop retries the same
                            // address.
                            if (bLoadCustom)
                            {
                                sPrompt = GetIniFileString(langfile, "restore", "Msg0", "Failed to establish connection to the server, Error: ") + cRestoreList.FtpError + "\n";
                                sPrompt = sPrompt + GetIniFileString(langfile, "restore", "Msg1", "Would you like to try the connection again? \n");
                            }
                            else
                            {
                                sPrompt = "Failed to establish connection to the server, Error: " + cRestoreList.FtpError + "\n";
                                sPrompt = sPrompt + "Would you like to try the connection again? \n";

                            }

                            // With prompting, No ends the loop and turns off reconnection. Without
                            // prompting, the error is logged and the loop tries again with no
                            // limit on attempts.
                            if (bPrompt)
                            {
                                if (MessageBox.Show(sPrompt, "Connection Failed", MessageBoxButtons.YesNo) == DialogResult.No)
                                {
                                    Manager.bSReConnect = false;
                                    break;
                                }
                            }
                            else
                            {
                                AddStatus(cRestoreList.FtpError);
                            }
                        }
                    }
                }

            }

            if (bConnected == true)
            {
                AddStatus("Connected to server");
            }
            else
            {
                AddStatus("Failed to connect to server");
            }


            return bConnected;
        }

        /// <summary>
        /// Returns an icon number for a tree node, chosen by its root node name and, under Exchange
        /// Server, by its own text or its full path. Unknown roots get 1, and Exchange nodes that
        /// match nothing else get 2.
        /// </summary>
        int CustomIcon(string strRootNode, string strNodeText, string strFullText)
        {
            int iReturn = 0;

            try
            {
                if (strRootNode == "System State")
                {
                    iReturn = 3;
                }
                else if (strRootNode == "Active Directory")
                {
                    iReturn = 4;
                }
                else if (strRootNode == "SQL Server")
                {
                    iReturn = 5;
                }
                else if (strRootNode == "SharePoint")
                {
                    iReturn = 14;
                }
                else if (strRootNode == "Exchange Server")
                {
                    // Exact node-text matches are checked before the full-path searches. So the
                    // "Address Lists" node itself gets 9, and a node whose full path contains
                    // "MailBoxes" gets 11 rather than the 10 used for the "MailBoxes" node itself.
                    if (strNodeText == "Exchange Server")
                    {
                        iReturn = 6;
                    }
                    else if (strNodeText == "Public Folders")
                    {
                        iReturn = 7;
                    }
                    else if (strNodeText == "Address Lists")
                    {
                        iReturn = 9;
                    }
                    else if (strNodeText == "MailBoxes")
                    {
                        iReturn = 10;
                    }
                    else if (strFullText.IndexOf("Public Folders") > 0)
                    {
                        iReturn = 8;
                    }
                    else if (strFullText.IndexOf("Address Lists") > 0)
                    {
                        iReturn = 9;
                    }
                    else if (strFullText.IndexOf("MailBoxes") > 0)
                    {
                        iReturn = 11;
                    }
                    else
                    {
                        iReturn = 2;
                    }
                }
                else
                {
                    iReturn = 1;
                }
            }
            catch (Exception)
            {
            }
            // If anything in the chain throws, the value assigned so far is returned, and 0 if
            // none was assigned.
            return iReturn;
        }

        /// <summary>
        /// Returns the path segment that follows the first backslash found at or after
        /// intStartIndex, up to the next backslash or the end of the string. For "C:\Data\Sub" from
        /// index 0, it finds the backslash at 2 and the next at 7, so it returns "Data".
        /// </summary>
        string GetChild(string sText, int intStartIndex)
        {
            int i = 0;
            int j = 0;
            string strReturn = null;
            i = sText.IndexOf(@"\", intStartIndex);

            // A backslash at position 0 is not counted as found, so a string starting with one
            // returns null rather than its first segment.
            if (i > 0)
            {
                j = sText.IndexOf(@"\", i + 1);
            }

            // When there is no later backslash, the segment runs to the end of the string.
            // "C:\Data" from index 0 returns "Data".
            if (j <= 0)
            {
                j = sText.Length;
            }

            if (i > 0)
            {
                strReturn = sText.Substring(i + 1, j - i - 1);
            }

            // An empty segment is turned into null. A trailing backslash, as in "C:\", gives an
            // empty segment, so callers only need to check for null.
            if (strReturn == "")
            {
                strReturn = null;
            }

            return strReturn;
        }
        #endregion
    }
}
