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
        /// Shows one restore item in ProgressGLList. Rows are matched by reference equality of
        /// their Tag with cRest, so each cRestore gets one row, created on its first update. When
        /// currentItem is given, its row is found by index instead of by scanning.
        /// </summary>
        void UpdateProgressItem_wrkn(cRestore cRest, GlacialComponents.Controls.GLItem currentItem)
        {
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

                    foreach (GlacialComponents.Controls.GLItem itm in itms)
                    {
                        gitem = itm;
                        cRestore cTag = (cRestore)gitem.Tag;
                        if (cTag == cRest)
                        {
                            bItemFound = true;
                            break;
                        }
                    }

                    if (!bItemFound)
                    {
                        gitem = this.ProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
                        gitem.SubItems[1].Text = FilePath(cRest.FileName);

                        gitem.Tag = cRest;
                    }
                }
                else
                {
                    currentItemIndex = this.ProgressGLList.Items.FindItemIndex(currentItem);
                    gitem = ProgressGLList.Items[currentItemIndex];
                }

                gitem.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);

                if (cRest.Status == RestoreStatus.Pending)
                {
                    // With bLoadCustom the text comes from the "restore" section of langfile, with
                    // the English text as fallback.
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
                    gitem.SubItems[3].Text = "Error in process";
                    UpdateErrorProgressItem(cRest);
                }

                if (cRest.Status == RestoreStatus.Pending)
                {
                    intProgress = 0;
                }
                else if (cRest.Status == RestoreStatus.Download)
                {

                    // Download progress is TotalDownload against the prepared size plus its
                    // b-prefixed counterpart. When both sizes are zero, nothing downloaded shows
                    // 100 and any downloaded amount leaves 0.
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
                    // Extract progress is TotalExtract against the prepared and original sizes of
                    // both sets added together. This branch is taken only when the original sizes
                    // add up to more than zero.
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


                // Totals can run past the sizes they are measured against, so the figure is
                // clamped to 0..100 before it is shown.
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

                // A percentage is shown only during an active Download or Extract. Finished stages
                // show a completion text, and any other status shows SubStatus alone.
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
        /// Mirrors an item into EProgressGLList, the list of failed files, using the same Tag
        /// matching as the progress list. This list shows SubStatus or a completion text but no
        /// percentage.
        /// </summary>
        void UpdateErrorProgressItem(cRestore cRest)
        {
            if (!bSilentInterface)
            {
                bool bItemFound = false;
                GlacialComponents.Controls.GLItem gitem = null;

                {
                    GlacialComponents.Controls.GLItemCollection itms = this.EProgressGLList.Items;

                    foreach (GlacialComponents.Controls.GLItem itm in itms)
                    {
                        gitem = itm;
                        cRestore cTag = (cRestore)gitem.Tag;
                        if (cTag == cRest)
                        {
                            bItemFound = true;
                            break;
                        }
                    }
                }

                if (!bItemFound)
                {
                    gitem = this.EProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
                    gitem.SubItems[1].Text = FilePath(cRest.FileName);

                    gitem.Tag = cRest;
                }

                gitem.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);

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
                else if (cRest.Status == RestoreStatus.ErrorsInSize)
                {
                    // Only ErrorsInSize sets the stage text in this list. Statuses not named above
                    // leave column 3 as it was.
                    gitem.SubItems[3].Text = "Error in process";
                }

                if (cRest.Status == RestoreStatus.Download || cRest.Status == RestoreStatus.Extract)
                {
                    gitem.SubItems[4].Text = cRest.SubStatus;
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
        /// Stores connection settings in cRestoreList, Manager and this control's fields. It has to
        /// run before DoLogin, which reads strFTPURL and strFTPPort.
        /// </summary>
        public void FTPParameters(string sUser, string sPass, string sURL, string sPort, string sAccount, string sRefpath, string sPatchRefPath, bool bLocalTransfer, string sLocalTransferPath)
        {
            cRestoreList.FTPUser = sUser;
            cRestoreList.FTPPass = sPass;
            cRestoreList.FTPAccount = sAccount;
            strFTPURL = sURL;
            strFTPPort = sPort;
            strRefpath = sRefpath;
            strPatchRefPath = sPatchRefPath;
            cRestoreList.RefPath = sRefpath;
            cRestoreList.PatchRefPath = sPatchRefPath;

            bool bCs = false;

            string sCsPath = "";

            // The bLocalTransfer argument is replaced by the result of GetLocalBackupPath, which
            // may also rewrite sLocalTransferPath through ref.
            bLocalTransfer = GetLocalBackupPath(ref sLocalTransferPath, "LocalTransfer");
            bCs = GetLocalBackupPath(ref sCsPath, "CS");

            cRestoreList.LocalBackup = bLocalTransfer;
            cRestoreList.LocalBackupDir = sLocalTransferPath;


            Manager.RefPath = sRefpath;
            Manager.PatchRefPath = sPatchRefPath;

            Manager.CSBackup = bCs;
            Manager.CSBackupDir = sCsPath;

        }

        /// <summary>
        /// Returns the server to try from strFTPURL, a list separated by ';'. A call with bFailsafe
        /// false while miFailsafeIX is 0 splits the list and returns its first entry. bFailsafe
        /// true moves to the next entry. Any other call returns the entry at the current index from
        /// the array split earlier.
        /// </summary>
        string CurrentServer(bool bFailsafe)
        {
            string sURL = null;

            if (strFTPURL == null || strFTPURL == "")
            {
                sURL = null;
            }
            else if (miFailsafeIX == 0 &&
            bFailsafe == false)
            {
                mIPArray = strFTPURL.Split(';');
                miFailsafeCount = mIPArray.Length;

                // IndexOf > 0 means a list that starts with ';' is returned whole, not split into
                // its entries.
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
                // Past the last entry the index wraps to 1, not 0, and null is returned. With
                // "a;b;c" the calls give a, then b, c, then null. After that a plain call returns
                // b, and the list only starts from a again once DoLogin sets miFailsafeIX back to
                // 0.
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

        public bool DoLogin(bool bPrompt)
        {
            string sIP = null;
            string sPort = null;
            string sPrompt = null;
            string sURL = null;
            string sNewURL = null;
            string[] mNewIP = null;
            bool bConnected = false;
            // Resetting the index makes CurrentServer(false) split strFTPURL again and start from
            // its first server on every login.
            miFailsafeIX = 0;

            cRestoreList.SetFtpProperties();

            AddStatus("Connecting to server...");

            sURL = CurrentServer(false);

            while (!bConnected)
            {
                if (sURL != null && sURL != "")
                {
                    // An entry of the form "host:2121" overrides strFTPPort with 2121. Entries
                    // without ':' use strFTPPort.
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
                // Convert.ToInt32 throws on a port that is not numeric. Nothing in this method
                // catches it, so the exception reaches the caller.
                bConnected = cRestoreList.ConnectToServer(sIP, Convert.ToInt32(sPort));

                Manager.WriteLog("Connected to server, Result: " + bConnected, 0);
                if (!bConnected)
                {
                    // The next server is fetched before the error is checked, so the failsafe
                    // index moves on even when the loop then stops.
                    sNewURL = CurrentServer(true);
                    // A reply starting with 530 (FTP "not logged in") means the login was refused.
                    // No other server is tried, and the loop ends with bConnected false.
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
                        // While another server remains: with a prompt, Yes moves to it, No retries
                        // the current sURL, and Cancel stops and clears Manager.bSReConnect.
                        // Without a prompt the next server is taken at once.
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
                            // Every configured server has been tried by this point. sURL is left
                            // as it is, so a retry goes to the same server. Without a prompt the
                            // loop ends only on a successful connection or a 530 reply.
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
        /// These stay disabled until SearchFinished enables them again.
        /// </summary>
        public void SearchStart()
        {
            btnAdd.Enabled = false;
            btnList.Enabled = false;
            btnSearch.Enabled = false;
            btnRestore.Enabled = false;
        }

        /// <summary>
        /// Runs the restore only when items are queued. OnRestoreStarted fires before
        /// DownloadRetryCount is applied. Exceptions are logged and not rethrown.
        /// </summary>
        public void Restore_Start()
        {
            Manager.WriteLog("Restore_Start()", 0);
            bool boolOK = true;
            EventArgs e = new EventArgs();
            try
            {
                if (cRestoreList.Count > 0)
                {
                    OnRestoreStarted(e);
                    cRestoreList.DownloadRetryCount = intDownloadRetryCount;

                    if (boolOK)
                    {
                        // Reset before each run so errors from an earlier restore do not carry
                        // over.
                        hasExchangeRestoreErrors = false;
                        Restore_Tick();
                    }
                }
                else
                {
                    Manager.WriteLog("No files marked for restore, Please mark the files in the database and try the restore again", 0);
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in Restore_Start, Error:" + ex.Message, 0);
            }
        }

        public delegate void DelSearchFinished();
        /// <summary>
        /// Invoke blocks the calling worker thread until SearchFinished has run on the UI thread.
        /// </summary>
        public void SearchFinishedDelegate()
        {
            this.Invoke(new DelSearchFinished(this.SearchFinished));
        }


        /// <summary>
        /// Undoes SearchStart and the disabling done by SearchFiles: re-enables the buttons and
        /// controls and closes fLoading. It must run on the UI thread.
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
        /// Walks the whole subtree depth first and adds each checked item whose Tag is a cRestore
        /// with RealRestore set and a FileName. Children of unchecked nodes are visited too, so a
        /// checked file under an unchecked folder is still collected.
        /// </summary>
        void SelectedNodes(TreeNode tNode)
        {
            cRestore thisRes;
            foreach (TreeNode childItem in tNode.Nodes)
            {
                if (childItem.Checked == true)
                {
                    thisRes = (cRestore)childItem.Tag;
                    if (thisRes.RealRestore && (thisRes.FileName != null))
                    {
                        cRestoreList.Add(thisRes);
                    }
                }
                SelectedNodes(childItem);
            }
        }

        /// <summary>
        /// Builds the search criteria from the form and raises the search. intFast 0 runs
        /// StartSearch on a thread-pool thread and disables the form until SearchFinished. Any
        /// other value runs it synchronously on the caller's thread.
        /// </summary>
        public void SearchFiles(string strMask, int intFast)
        {
            CultureInfo culture = new CultureInfo("en-US");
            string sFrom;
            string sTo;
            DateTime dFrom;
            DateTime dTo;
            dFrom = dtpFrom.Value.Date;
            // Formatting and parsing with the same en-US culture keeps day and month in order. The
            // result is the picked date at midnight.
            sFrom = dFrom.ToString(culture);

            sTo = dtpTo.Value.Date.ToString(culture);

            dFrom = System.Convert.ToDateTime(sFrom, culture.DateTimeFormat);
            dTo = System.Convert.ToDateTime(sTo, culture.DateTimeFormat);

            SelectInfoEventArgs selInfo = new SelectInfoEventArgs(strMask, cmbBackupset.Text, cmbDate.Text, dFrom, dTo, chkLatest.Checked, cmbBackupLocation.Text, chkRestorePermissionFile.Checked, chkShowPermission.Checked);

            if (intFast == 0)
            {
                IdleDelegate DBG = new IdleDelegate(StartSearch);
                object[] args = null;
                SearchStart();
                // cSelect is set before StartSearch runs, because StartSearch reads it instead of
                // taking an argument.
                cSelect = selInfo;
                DBG.BeginInvoke(new AsyncCallback(DoNothingCallBack), args);
                EnableControls(false);
            }
            else
            {
                SearchStart();
                cSelect = selInfo;
                StartSearch();
            }
        }


        void StartSearch()
        {
            onSearchStarted(this.cSelect);
        }

        /// <summary>
        /// Starts extraction of one item on the thread pool. Each item gets its own Manager that
        /// shares cRestoreList and the current strRedirect. Nothing happens when getNextExtract
        /// returns null.
        /// </summary>
        void StartRestore()
        {
            try
            {
                object state = null;
                cRestore n = cRestoreList.getNextExtract();
                if (n != null)
                {
                    Manager nManager = new Manager();
                    nManager.cRestoreList = cRestoreList;
                    nManager.CRestoreClass = n;
                    nManager.DestPath = strRedirect;
                    // Status and ExtractinProgress are set before the work item is queued, so the
                    // row update below shows Extract and the worker starts from that state.
                    n.Status = RestoreStatus.Extract;
                    n.ExtractinProgress = true;
                    System.Threading.ThreadPool.QueueUserWorkItem(new WaitCallback(nManager.ProcessRestore), state);
                    UpdateProgressItem(n);

                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in StartRestore() - " + ex.Message.ToString());
            }
        }

        /// <summary>
        /// Toggles the restore target. With none set, it asks for a folder; with one set, it clears
        /// back to the original location. A cancelled dialog returns before any label changes.
        /// </summary>
        void UpdateRestoreLocation()
        {
            if (strRedirect == "")
            {
                if (fldrRestore.ShowDialog() == DialogResult.OK)
                {
                    strRedirect = fldrRestore.SelectedPath;
                    Manager.strVMBackupPath = strRedirect;
                    Manager.RestoreLocation = fldrRestore.SelectedPath;

                    // Store default restore folder in registry
                    try
                    {
                        // OpenSubKey returns null when the key is missing, and writing under
                        // LocalMachine needs write access. Either failure is swallowed, so the
                        // chosen folder is still used for this session.
                        RegistryKey objRegMainConfig = Registry.LocalMachine.OpenSubKey(@"Software\Quantum Tech, Inc.\QuadaVio\Settings", true);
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
                // An empty RestoreFolder is stored, which stands for the original location.
                strRedirect = "";

                // Store default restore folder in registry
                try
                {
                    RegistryKey objRegMainConfig = Registry.LocalMachine.OpenSubKey(@"Software\Quantum Tech, Inc.\QuadaVio\Settings", true);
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
                    string sLbl = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                    lblRedirect.Text = sLbl;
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
                Manager.sDPathNew = strRedirect;
                // Paths over 40 characters show only their first 19 in the label; the full path
                // goes to the tooltip and the text box. A 50-character path shows "Restore to: "
                // plus 19 characters.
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
        /// cmbDate.Text goes into the search criteria as shown, so changing these texts changes the
        /// search that is sent.
        /// </summary>
        private void BindDateSearch()
        {
            cmbDate.Items.Clear();
            cmbDate.Items.Add("All");
            cmbDate.Items.Add("On Date");
            cmbDate.Items.Add("Before Date");
            cmbDate.Items.Add("After Date");
            cmbDate.Items.Add("Between Dates");
        }

        /// <summary>
        /// cmbBackupLocation.Text is passed on the same way, so these texts are part of the search
        /// criteria.
        /// </summary>
        private void BindBackupLocation()
        {
            cmbBackupLocation.Items.Clear();
            cmbBackupLocation.Items.Add("All");
            cmbBackupLocation.Items.Add("Cloud");
            cmbBackupLocation.Items.Add("Have a Disk");
            cmbBackupLocation.Items.Add("Local");
            cmbBackupLocation.Items.Add("Server");
        }

        /// <summary>
        /// Texts are cleared before being set to "All". Any failure here is swallowed.
        /// </summary>
        void CleanUp()
        {
            try
            {
                cmbBackupset.Text = string.Empty;
                cmbDate.Text = string.Empty;
                cmbBackupset.Text = "All";
                cmbDate.Text = "All";
                cmbBackupLocation.Text = "All";
                tvwSelection.Nodes.Clear();
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region "Search Control Functions"
        public void AddBackupset(string strBackupset)
        {
            cmbBackupset.Items.Add(strBackupset);
        }

        /// <summary>
        /// bLeast true sets the lower bound, false the upper. DateTimePicker throws
        /// ArgumentOutOfRangeException when MinDate would pass MaxDate, and it moves Value into the
        /// new range.
        /// </summary>
        public void FromDate(DateTime dtFrom, bool bLeast)
        {
            if (bLeast)
            {
                dtpFrom.MinDate = dtFrom;
            }
            else
            {
                dtpFrom.MaxDate = dtFrom;
            }
        }

        public void ToDate(DateTime dtTo, bool bLeast)
        {
            if (bLeast)
            {
                dtpTo.MinDate = dtTo;
            }
            else
            {
                dtpTo.MaxDate = dtTo;
            }
        }

        /// <summary>
        /// Texts over 60 characters are cut to 60 and kept whole in the tooltip; shorter texts
        /// leave the tooltip unchanged. Nothing is shown in silent mode.
        /// </summary>
        public void AddStatus(string strStatus)
        {
            if (!bSilentInterface)
            {
                string sLblStatus;

                if (strStatus.Length > 60)
                {
                    sLblStatus = strStatus.Substring(0, 60);
                    lblStatus.ToolTipText = strStatus;
                }
                else
                {
                    sLblStatus = strStatus;
                }

                lblStatus.Text = sLblStatus;
            }
        }

        public void AddThreadStatus(string strStatus)
        {
            AddStatus(strStatus);
        }
        #endregion

        #region "Search Delegate Functions"
        /// <summary>
        /// Invoke blocks the caller until AddItem has run on the UI thread. Exceptions inside
        /// AddItem are caught and shown there, not passed back.
        /// </summary>
        public void DelegateAddItem(string strRootNode, string strNode, cRestore cRest)
        {
            AddItemDelegate dAddItem = new AddItemDelegate(this.AddItem);
            object[] args = new object[3];
            args[0] = strRootNode;
            args[1] = strNode;
            args[2] = cRest;
            this.Invoke(dAddItem, args);
        }
        #endregion

        #region "Search Functions"

        /// <summary>
        /// Adds one search result to tvwSelection and creates the root and every level on its path
        /// as needed. Node keys are the path with a trailing backslash. Permission-file entries are
        /// hidden unless chkShowPermission is checked. When hidden, they are collected in
        /// cTmpColRest if chkRestorePermissionFile is checked.
        /// </summary>
        public void AddItem(string strRootNode, string strNode, cRestore cRest)
        {
            string strRootText = "";
            string strNodeText = "";
            string strChildItem;
            string strChildFullText;
            string text = "";
            TreeNode rootItem;
            TreeNode childItem = null;
            int intIx;
            int previousIndex;
            int icRest = 0;

            // These are fresh for each call. Intermediate nodes carry cTemp and Exchange nodes a
            // colRestore; only the last node on the path gets cRest itself.
            cRestore cTemp = new cRestore(false);

            colRestore cRColl = new colRestore();


            try
            {
                if (!(strNode.Contains(@"Permission Files:\p@")) || chkShowPermission.Checked)
                {
                    if (strRootNode.EndsWith("\\"))
                    {
                        strRootText = strRootNode.Substring(0, strRootNode.Length - 1);
                    }
                    else
                    {
                        strRootText = strRootNode;
                    }


                    if (strNode.EndsWith("\\"))
                    {
                        strNodeText = strNode.Substring(0, strNode.Length - 1);
                    }
                    else
                    {
                        strNodeText = strNode;
                    }

                    rootItem = FindByText(strRootText, strRootNode, true, null);

                    text = strRootText + "\\";

                    // Root icon indices here must match what CustomIcon returns for the same root
                    // names.
                    if (rootItem == null)
                    {
                        if (strRootText == "System State")
                        {
                            //Create the node in the tree view
                            rootItem = tvwSelection.Nodes.Add(text, strRootText, 3, 3);
                        }

                        else if (strRootText == "Active Directory")
                        {
                            rootItem = tvwSelection.Nodes.Add(text, strRootText, 4, 4);

                        }

                        else if (strRootText == "SQL Server")
                        {
                            rootItem = tvwSelection.Nodes.Add(text, strRootText, 5, 5);

                        }
                        else if (strRootText == "SharePoint")
                        {
                            rootItem = tvwSelection.Nodes.Add(text, strRootText, 14, 14);
                        }
                        else if (strRootText == "Exchange Server")
                        {
                            rootItem = tvwSelection.Nodes.Add(text, strRootText, 6, 6);
                        }

                        else
                        {
                            rootItem = tvwSelection.Nodes.Add(text, strRootText);
                        }

                        if (strRootText == "Exchange Server")
                        {
                            rootItem.Tag = cRColl;

                        }
                        else
                        {
                            rootItem.Tag = cTemp;
                        }
                    }

                    rootItem.Expand();
                    //If we are looping through the list of ESX or VC restore item,
                    //by default we want to disable the expansion of node,so that
                    //user dosen't get confused and ends up with tree in an unexpected state!
                    if (strRootText.Contains("VMware"))
                    {
                        rootItem.Collapse();
                    }
                    else if (strRootText.Contains("Hyper-V"))
                    {
                        rootItem.Collapse();
                    }

                    previousIndex = strRootText.Length;

                    strChildFullText = strNodeText;

                    // The part of strNode before its first backslash is not added; each later
                    // segment becomes one level. Example: strRootNode "C:\" and strNode
                    // "C:\Data\a.txt" give C: > Data > a.txt, with keys "C:\", "C:\Data\" and
                    // "C:\Data\a.txt\".
                    intIx = strChildFullText.IndexOf(@"\");

                    if (intIx > 0)
                    {
                        while (intIx > 0)
                        {

                            previousIndex = intIx;

                            // Passing intIx - 1 makes GetChild find the backslash at intIx itself
                            // and return the segment after it.
                            strChildItem = GetChild(strChildFullText, intIx - 1);

                            if (strChildItem != null)
                            {

                                text = text + strChildItem + "\\";

                                childItem = FindByText(strChildItem, text, false, rootItem);

                                if (childItem == null)
                                {
                                    icRest = CustomIcon(strRootText, strChildItem, text);

                                    if (icRest == 1)
                                    {
                                        childItem = rootItem.Nodes.Add(text, strChildItem, 1, 2);
                                    }
                                    else if (icRest == 12)
                                    {
                                        childItem = rootItem.Nodes.Add(text, strChildItem, "ini");
                                    }
                                    else
                                    {
                                        childItem = rootItem.Nodes.Add(text, strChildItem, icRest, icRest);
                                    }

                                    // For sub contents of Exchange Server
                                    if (icRest > 6 && icRest < 12)
                                    {
                                        rootItem.Tag = cRColl;
                                        childItem.Tag = cRColl;
                                    }
                                    else
                                    {
                                        rootItem.Tag = cTemp;
                                        childItem.Tag = cTemp;
                                    }

                                    rootItem = childItem;
                                }
                                else if (childItem.FullPath == Manager.UnAppendBS(text))
                                {
                                    rootItem = childItem;
                                }
                                else
                                {
                                    icRest = CustomIcon(strRootText, strChildItem, text);
                                    if (icRest == 1)
                                    {
                                        rootItem = rootItem.Nodes.Add(text, strChildItem, 1, 2);
                                    }
                                    else if (icRest == 12)
                                    {
                                        rootItem = rootItem.Nodes.Add(text, strChildItem, "ini");
                                    }
                                    else
                                    {
                                        rootItem = rootItem.Nodes.Add(text, strChildItem, icRest, icRest);
                                    }

                                    if (icRest > 6 && icRest < 12)
                                    {
                                        rootItem.Tag = cRColl;
                                    }
                                    else
                                    {
                                        rootItem.Tag = cTemp;
                                    }

                                }
                            }

                            intIx = strChildFullText.IndexOf(@"\", previousIndex + 1);
                        }
                    }
                    else
                    {
                        // With no backslash after position 0, the whole strNode becomes one child
                        // of the root.
                        strChildItem = strNode;
                        text = text + strChildItem + "\\";
                        childItem = FindByText(strChildItem, text, false, rootItem);

                        if (childItem == null)
                        {
                            icRest = CustomIcon(strRootText, strChildItem, text);
                            if (icRest == 1)
                            {
                                childItem = rootItem.Nodes.Add(text, strChildItem, 1, 2);
                            }
                            else if (icRest == 12)
                            {
                                childItem = rootItem.Nodes.Add(text, strChildItem, "ini");
                            }
                            else
                            {
                                childItem = rootItem.Nodes.Add(text, strChildItem, icRest, icRest);
                            }

                            if (icRest > 6 && icRest < 12)
                            {
                                childItem.Tag = cRColl;
                            }

                            else
                            {
                                childItem.Tag = cTemp;
                            }

                            rootItem = childItem;
                        }
                        else
                        {
                            icRest = CustomIcon(strRootText, strChildItem, text);
                            if (icRest == 1)
                            {
                                rootItem = rootItem.Nodes.Add(text, strChildItem, 1, 2);
                            }
                            else if (icRest == 12)
                            {
                                rootItem = rootItem.Nodes.Add(text, strChildItem, "ini");
                            }
                            else
                            {
                                rootItem = rootItem.Nodes.Add(text, strChildItem, icRest, icRest);
                            }

                            if (icRest > 6 && icRest < 12)
                            {
                                rootItem.Tag = cRColl;
                            }
                            else
                            {
                                rootItem.Tag = text;
                            }
                        }
                    }

                    // The last node on the path holds the result. Plain trees give it icon 12,
                    // Exchange items from 6 to 11 are appended to its colRestore, and anything
                    // else gets cRest as its Tag.
                    if (rootItem != null)
                    {
                        icRest = CustomIcon(strRootText, rootItem.Text, text);

                        if (icRest == 1)
                        {
                            rootItem.ImageIndex = 12;
                            rootItem.SelectedImageIndex = 12;
                        }

                        if (icRest >= 6 && icRest < 12)
                        {
                            try
                            {
                                // A Tag that is not a colRestore makes this cast throw. That is
                                // logged and the item is left out of the tree's collection.
                                cRColl = (colRestore)rootItem.Tag;

                                if (cRColl == null)
                                {
                                    cRColl = new colRestore();
                                }

                                cRColl.Add(cRest);

                                rootItem.Tag = cRColl;
                            }
                            catch (Exception cRerr)
                            {
                                Manager.WriteLog("Exchange Entry couldn't be added to the TreeView List, Item: " + strNode + " Error: " + cRerr.Message, 0);
                            }
                        }
                        else
                        {
                            rootItem.Tag = cRest;
                        }
                    }

                    // colRestore.SChecked makes new results arrive checked and refreshes the
                    // selected-file count.
                    if (colRestore.SChecked)
                    {
                        rootItem.Checked = true;
                    }

                    if (colRestore.SChecked)
                    {
                        lblFilesSelected.Text = cRestoreList.FileCount.ToString();
                    }
                }
                else
                {
                    if (chkRestorePermissionFile.Checked)
                    {

                        if (cRColl == null)
                        {
                            cRColl = new colRestore();
                        }

                        cRColl.Add(cRest);
                        cTmpColRest.Add(cRest);

                        Manager.WriteLog("Search Query - " + cRest.FileName + ", cTmpColRest count - " + cTmpColRest.Count, LogLevel.Debug);
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message + "in loading items");
            }
        }

        public void UpdateFileDelegate(cRestore cRest)
        {
            UpdateFileInfo ufInfo = new UpdateFileInfo(this.UpdateFileInformation);
            object[] args = new object[1];
            args[0] = cRest;
            this.Invoke(ufInfo, args);
        }

        public void DelegateFileFinishRestore(Int64 lngFileID)
        {
            FileFinishRestore ffInfo = new FileFinishRestore(this.MarkFileRestored);
            object[] args = new object[1];
            args[0] = lngFileID;
            this.Invoke(ffInfo, args);
        }

        private void MarkFileRestored(Int64 lngFileID)
        {
            FileIDEventArgs FiEIA = new FileIDEventArgs();
            FiEIA.FileID = lngFileID;
            OnFileRestoreFinished(FiEIA);
        }

        /// <summary>
        /// Copies details found by the worker onto the queued item with the same StoreName. Results
        /// with no match are dropped.
        /// </summary>
        public void UpdateFileInformation(cRestore cRest)
        {
            cRestore cRestItem = null;
            cRestItem = cRestoreList.EntryByStoreName(cRest.StoreName);
            if (cRestItem != null)
            {
                cRestItem.HasFullInformation = cRest.HasFullInformation;
                cRestItem.BasePatchName = cRest.BasePatchName;
                cRestItem.SQLInstance = cRest.SQLInstance;
                cRestItem.SQLUser = cRest.SQLUser;
                cRestItem.SQLPass = cRest.SQLPass;
                cRestItem.AddBaseInfo(cRest.bRcdID, cRest.bFileName, cRest.bExt, cRest.bSubFolder, cRest.bSNID, cRest.bDateStamp, cRest.bAttrib, cRest.bFileName, cRest.bStoreMethod, cRest.bStoreName, cRest.bEncryptMethod, cRest.bOrigSize, cRest.bPrepSize, cRest.bBaseExists);
                cRestItem.HasDependentFile = cRest.HasDependentFile;
                cRestItem.DependentFolder = cRest.DependentFolder;
            }
        }

        /// <summary>
        /// Maps a node to an image index. Special roots get fixed icons, and every other root gets
        /// 1. Exchange items are matched first by exact name, then by which folder name their key
        /// contains, in the order shown. Example: "Exchange Server\MailBoxes\x\" gives 11, and a
        /// key containing both "Public Folders" and "MailBoxes" gives 8. IndexOf &gt; 0 ignores a
        /// match at the very start.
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
            return iReturn;
        }

        /// <summary>
        /// Returns the text between the first backslash at or after intStartIndex and the next
        /// backslash or the end of the string. It returns null when there is no such backslash,
        /// when it sits at index 0, or when the segment is empty. Example: ("C:\Data\a.txt", 1)
        /// gives "Data", and ("C:\Data\a.txt", 6) gives "a.txt".
        /// </summary>
        string GetChild(string sText, int intStartIndex)
        {
            int i = 0;
            int j = 0;
            string strReturn = null;
            i = sText.IndexOf(@"\", intStartIndex);

            if (i > 0)
            {
                j = sText.IndexOf(@"\", i + 1);
            }

            if (j <= 0)
            {
                j = sText.Length;
            }

            if (i > 0)
            {
                strReturn = sText.Substring(i + 1, j - i - 1);
            }

            if (strReturn == "")
            {
                strReturn = null;
            }

            return strReturn;
        }

        public void AddItemToRestore(cRestore cRest)
        {
            cRestoreList.Add(cRest);
        }

        /// <summary>
        /// Passes a check change upward. A top-level node is left as it is. Otherwise the parent is
        /// updated and the walk repeats until the parent is top-level; that node is updated but not
        /// walked further.
        /// </summary>
        private void CheckParent(TreeNode nodeSource)
        {
            try
            {
                TreeNode thisNode;
                int intCount;
                bool booItemChecked = false;
                TreeNodeCollection N = tvwSelection.Nodes;


                //Check if this is a root node, then dont bubble this to the parent.
                foreach (TreeNode pNode in N)
                {
                    if (pNode == nodeSource)
                        return;
                }

                if (nodeSource.Parent == null)
                {
                    return;
                }
                else
                {
                    intCount = 0;
                    // A checked node with children checks its parent only if one of its own
                    // children is checked. A checked leaf checks its parent unless the parent is
                    // "MailBoxes".
                    if (nodeSource.Checked)
                    {
                        thisNode = nodeSource.FirstNode;
                        if (thisNode != null)
                        {
                            for (; thisNode != null; thisNode = thisNode.NextNode)
                            {
                                if (thisNode.Checked == true)
                                {
                                    intCount = intCount + 1;
                                }
                            }
                            if (intCount > 0)
                            {
                                nodeSource.Parent.Checked = true;
                            }
                            else
                            {
                                nodeSource.Parent.Checked = false;
                            }

                        }
                        else if (nodeSource.Checked && nodeSource.Parent.Text != "MailBoxes")
                            nodeSource.Parent.Checked = true;
                    }
                    else
                    {
                        // An unchecked node leaves its parent checked while any sibling is still
                        // checked.
                        intCount = 0;
                        foreach (TreeNode currNode in nodeSource.Parent.Nodes)
                        {
                            if (currNode.Checked == true)
                            {
                                intCount = intCount + 1;
                            }
                        }

                        if (intCount > 0)
                        {
                            nodeSource.Parent.Checked = true;
                        }
                        else
                        {
                            nodeSource.Parent.Checked = false;
                        }

                    }

                    foreach (TreeNode pNode in N)
                    {
                        if (nodeSource.Parent == pNode)
                        {
                            booItemChecked = true;
                        }
                    }

                    if (!booItemChecked)
                    {
                        CheckParent(nodeSource.Parent);
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in making selection (parent node), Error Information: " + ex.Message);
            }
        }
        #endregion
    }
}
