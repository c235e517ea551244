using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using GlacialComponents.Controls;
using Xceed.FileSystem;
using Xceed.Zip;
namespace Restore.UIControls {
    public partial class RestoreUIControl : UserControl {
        #region Variable declarations
        public delegate void AddItemDelegate(string strRootNode, string strNode, cRestore cRest);
        /// <summary>
        /// Runs one scheduling step and starts at most one file per call, so it must be called
        /// again for each further file. The transfer itself runs on a thread-pool thread; this
        /// method only picks the file and starts it.
        /// </summary>
        private void RestoreLoop(colRestore cRestoreColl) {
            try {
                // getNextFile only feeds the FileInfoRequested event. The item actually downloaded
                // is taken again below from getNextBaseDownload or getNextDownload, so the two can
                // be different files.
                cRestItem = cRestoreList.getNextFile();
                if (cRestItem != null) {
                    fArgs = new FileEventArgs(cRestItem);
                    OnFileInfoRequested(fArgs);
                }
                if (bLoadCustom) {
                    AddStatus(GetIniFileString(langfile, "restore", "Msg2", "Restore in Progress..."));
                } else {
                    AddStatus("Restore in Progress...");
                }
                #region Restore BaseFiles First
                // Base files go first. Every base file must have finished or failed, so that done
                // plus error reaches BaseCount, before any ordinary download is picked. Example:
                // with BaseCount 3, one done and one failed, the next call still takes the base
                // branch.
                if ((cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount) < cRestoreList.BaseCount) {
                    cRestItem = cRestoreList.getNextBaseDownload();
                    if (cRestItem != null) {
                        // The in-progress flag and RestoreClass are set before the work is queued,
                        // so the worker and later calls see the current file from the start.
                        cRestoreList.DownloadinProgress = true;
                        cRestoreList.RestoreClass = cRestItem;
                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                        // Local and cloud stores need no server login. If neither applies and
                        // bSkipServerAuth is set, nothing is queued, but the row is still added or
                        // refreshed below.
                        if (cRestoreList.bLocal || cRestoreList.bCloud) {
                            ThreadPool.QueueUserWorkItem(cRestoreList.RestoreBaseFTP, state);
                        } else if (!cRestoreList.bSkipServerAuth) {
                            // The login runs only until it succeeds once. After that, each pick
                            // relies on FTPConnected alone.
                            if (!bLoginStatus) {
                                bLoginStatus = DoLogin(true);
                            }
                            if (cRestoreList.FTPConnected()) {
                                ThreadPool.QueueUserWorkItem(cRestoreList.RestoreBaseFTP, state);
                            } else {
                                AddStatus("Unable to connect to server..");
                                cRestoreList.DownloadinProgress = false;
                                DoLogin(false);
                                DoLogin(true);
                                cRestoreList.FTPConnected();
                            }
                        }
                        // Adds or refreshes this file's row right away, so it shows even before
                        // the worker reports progress.
                        UpdateProgressItem(cRestItem);
                    }
                } else {
                #endregion
                    // Same steps as the base branch, but these files are handed to RestoreFTP
                    // instead of RestoreBaseFTP.
                    cRestItem = cRestoreList.getNextDownload();
                    if (cRestItem != null) {
                        cRestoreList.DownloadinProgress = true;
                        cRestoreList.RestoreClass = cRestItem;
                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                        if (cRestoreList.bLocal || cRestoreList.bCloud) {
                            ThreadPool.QueueUserWorkItem(cRestoreList.RestoreFTP, state);
                        } else if (!cRestoreList.bSkipServerAuth) {
                            if (!bLoginStatus) {
                                bLoginStatus = DoLogin(true);
                            }
                            if (cRestoreList.FTPConnected()) {
                                ThreadPool.QueueUserWorkItem(cRestoreList.RestoreFTP, state);
                            } else {
                                AddStatus("Unable to connect to server..");
                                cRestoreList.DownloadinProgress = false;
                                DoLogin(false);
                                DoLogin(true);
                                cRestoreList.FTPConnected();
                            }
                        }
                        UpdateProgressItem(cRestItem);
                    }
                #region Continue for BaseFiles
                }
                #endregion
            } catch (Exception ex) {
                // Errors are logged and not rethrown, so one failed step does not stop the caller
                // from calling again.
                Manager.WriteLog("Excp(RestoreLoop) - " + ex.Message.ToString());
            }
        }
        /// <summary>
        /// Refreshes every file row, takes finished rows out of the list, and updates the Files and
        /// Bytes total rows. Nothing is shown when the interface is silent.
        /// </summary>
        private void UpdateAllItems() {
            if (!bSilentInterface) {
                GLItem GLItemItem = null;
                cRestore Restor;
                System.Collections.ArrayList aList = new System.Collections.ArrayList();
                // Guards against nested runs. A call made while a run is under way returns without
                // doing anything.
                if (!bUpdateAllItemRunning) {
                    bUpdateAllItemRunning = true;
                    GLItemCollection FileProgressItems = ProgressGLList.Items;
                    System.Collections.IEnumerator collectionEnumerator1 = FileProgressItems.GetEnumerator();
                    // MoveNext followed by Reset only checks that the list has rows before walking
                    // it.
                    if ((collectionEnumerator1.MoveNext())) {
                        collectionEnumerator1.Reset();
                        while (collectionEnumerator1.MoveNext()) {
                            GLItemItem = (GLItem)(collectionEnumerator1.Current);
                            Restor = (cRestore)GLItemItem.Tag;
                            UpdateProgressItem(Restor, GLItemItem);
                            // Any status of 4 or above leaves the list. Only status 4, restore
                            // completed, marks the catalog record as restored; error states are
                            // dropped from view without a mark.
                            if (Restor.Status >= 4) {
                                if (Restor.Status == 4) {
                                    MarkFileRestored(Restor.RcdID);
                                }
                                aList.Add(GLItemItem);
                            }
                        }
                    }
                    // Rows are removed only after the walk has ended. Removing them during the
                    // walk would change the collection the enumerator is reading.
                    if (aList.Count > 0) {
                        foreach (GLItem di in aList) {
                            ProgressGLList.Items.Remove(di);
                        }
                    }
                    FileProgressItems = RProgressGLList.Items;
                    System.Collections.IEnumerator collectionEnumerator2 = FileProgressItems.GetEnumerator();
                    if ((collectionEnumerator2.MoveNext())) {
                        collectionEnumerator2.Reset();
                        while (collectionEnumerator2.MoveNext()) {
                            GLItemItem = (GLItem)(collectionEnumerator2.Current);
                            if (GLItemItem.Text == "Files") {
                                GLItemItem.SubItems[1].Text = cRestoreList.FileCount.ToString();
                                GLItemItem.SubItems[2].Text = cRestoreList.RestoreDoneCount.ToString();
                                GLItemItem.SubItems[3].Text = cRestoreList.RestoreErrorCount.ToString();
                            } else if (GLItemItem.Text == "Bytes") {
                                GLItemItem.SubItems[1].Text = Manager.FileSize(cRestoreList.RestoreSize);
                                GLItemItem.SubItems[2].Text = Manager.FileSize(cRestoreList.RestoredSize);
                                GLItemItem.SubItems[3].Text = Manager.FileSize(cRestoreList.NotRestoredSize);
                            }
                        }
                    } else {
                        GLItemItem = RProgressGLList.Items.Add("Files");
                        GLItemItem.SubItems[1].Text = cRestoreList.FileCount.ToString();
                        GLItemItem.SubItems[2].Text = cRestoreList.RestoreDoneCount.ToString();
                        GLItemItem = RProgressGLList.Items.Add("Bytes");
                        GLItemItem.SubItems[1].Text = Manager.FileSize(cRestoreList.RestoreSize);
                        GLItemItem.SubItems[2].Text = Manager.FileSize(cRestoreList.RestoredSize);
                    }
                    bUpdateAllItemRunning = false;
                }
            }
        }
        /// <summary>
        /// Finds this file's row by comparing the cRestore reference stored in each row's Tag, and
        /// adds a row if none matches. Column 3 shows the phase and column 4 shows the percent or a
        /// message. Status values used: 0 initializing, 1 downloading, 2 download done, 3
        /// extracting, 4 restore done, 5 and 7 error.
        /// </summary>
        private void UpdateProgressItem(cRestore cRest) {
            if (!bSilentInterface) {
                bool bFirstOccurance = false;
                int prCount = 0;
                int prCount2 = 0;
                GLItem GLItemItem = null;
                cRestore Restor;
                GLItemCollection FileProgressItems = ProgressGLList.Items;
                System.Collections.IEnumerator collectionEnumerator = FileProgressItems.GetEnumerator();
                if ((collectionEnumerator.MoveNext())) {
                    collectionEnumerator.Reset();
                    while (collectionEnumerator.MoveNext()) {
                        GLItemItem = (GLItem)(collectionEnumerator.Current);
                        Restor = (cRestore)GLItemItem.Tag;
                        if (Restor == cRest) {
                            bFirstOccurance = true;
                            break;
                        }
                    }
                }
                if (!bFirstOccurance) {
                    GLItemItem = ProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
                    GLItemItem.SubItems[1].Text = FilePath(cRest.FileName);
                    GLItemItem.Tag = cRest;
                }
                GLItemItem.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);
                if (cRest.Status == 0) {
                    if (bLoadCustom) {
                        GLItemItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
                    } else {
                        GLItemItem.SubItems[3].Text = "Initializing";
                    }
                } else if ((cRest.Status == 1) || (cRest.Status == 2)) {
                    if (bLoadCustom) {
                        GLItemItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
                    } else {
                        GLItemItem.SubItems[3].Text = "Download";
                    }
                } else if ((cRest.Status == 3) || (cRest.Status == 4)) {
                    if (bLoadCustom) {
                        GLItemItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
                    } else {
                        GLItemItem.SubItems[3].Text = "Extract";
                    }
                } else if ((cRest.Status == 5) || (cRest.Status == 7)) {
                    GLItemItem.SubItems[3].Text = "Error in process";
                    // With retry enabled, failed files are also passed to UpdateErrorProgressItem.
                    if (Manager.RetryFailedFiles) {
                        UpdateErrorProgressItem(cRest);
                    }
                }
                if (cRest.Status == 0) {
                    prCount = 0;
                } else if (cRest.Status == 1) {
                    if ((cRest.PrepSize + cRest.bPrepSize) > 0) {
                        // Download percent is bytes received over the prepared size plus the base
                        // prepared size. For example, 512 received of 1024 gives 50 when the
                        // values keep their fraction. A zero prepared size with nothing received
                        // shows 100.
                        prCount = Convert.ToInt32((cRest.TotalDownload / (cRest.PrepSize + cRest.bPrepSize)) * 100);
                    } else if ((cRest.TotalDownload <= 0)) {
                        prCount = 100;
                    }
                } else if (cRest.Status == 3) {
                    if ((cRest.OrigSize + cRest.bOrigSize) > 0) {
                        // Extract percent is measured against the sum of all four sizes, prepared
                        // and original, while only the original sizes are checked for zero.
                        prCount = Convert.ToInt32((cRest.TotalExtract / (cRest.PrepSize + cRest.bPrepSize + cRest.OrigSize + cRest.bOrigSize)) * 100);
                    } else if ((cRest.TotalExtract <= 0)) {
                        prCount = 100;
                    }
                } else if ((cRest.Status == 2) || (cRest.Status == 4) || (cRest.Status == 5)) {
                    prCount = 100;
                }
                // The percent shown is clamped to 0 through 100, because the counters can run past
                // the sizes or be negative.
                if (prCount > 100) {
                    prCount2 = 100;
                } else if (prCount < 0) {
                    prCount2 = 0;
                } else {
                    prCount2 = prCount;
                }
                if ((cRest.Status == 1) || (cRest.Status == 3)) {
                    // FIB volume restores show their sub-status without a percent.
                    if (!cRest.isFIBVolumeRestore) {
                        GLItemItem.SubItems[4].Text = "(" + prCount2 + "%) " + cRest.SubStatus;
                    } else {
                        GLItemItem.SubItems[4].Text = cRest.SubStatus.ToString();
                    }
                } else if ((cRest.Status == 2) || (cRest.Status == 4)) {
                    if (cRest.Status == 2) {
                        if (bLoadCustom) {
                            GLItemItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
                        } else {
                            GLItemItem.SubItems[4].Text = "Download Completed.";
                        }
                    } else {
                        if (bLoadCustom) {
                            GLItemItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
                        } else {
                            GLItemItem.SubItems[4].Text = "Restore Completed.";
                        }
                    }
                } else {
                    GLItemItem.SubItems[4].Text = cRest.SubStatus;
                }
            }
        }
        /// <summary>
        /// Same as the single-argument overload. When the caller already holds the row, as
        /// UpdateAllItems does, its position is looked up with FindItemIndex instead of comparing
        /// each row's Tag.
        /// </summary>
        private void UpdateProgressItem(cRestore cRest, GLItem currentItem) {
            if (!bSilentInterface) {
                bool bFirstOccurance = false;
                int prCount = 0;
                int prCount2 = 0;
                int listItemPos = 0;
                GLItem GLItemItem = null;
                if (currentItem == null) {
                    cRestore Restor;
                    GLItemCollection FileProgressItems = ProgressGLList.Items;
                    System.Collections.IEnumerator collectionEnumerator = FileProgressItems.GetEnumerator();
                    if ((collectionEnumerator.MoveNext())) {
                        collectionEnumerator.Reset();
                        while (collectionEnumerator.MoveNext()) {
                            GLItemItem = (GLItem)(collectionEnumerator.Current);
                            Restor = (cRestore)GLItemItem.Tag;
                            if (Restor == cRest) {
                                bFirstOccurance = true;
                                break;
                            }
                        }
                    }
                    if (!bFirstOccurance) {
                        GLItemItem = ProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
                        GLItemItem.SubItems[1].Text = FilePath(cRest.FileName);
                        GLItemItem.Tag = cRest;
                    }
                } else {
                    listItemPos = ProgressGLList.Items.FindItemIndex(currentItem);
                    GLItemItem = ProgressGLList.Items[listItemPos];
                }
                GLItemItem.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);
                if (cRest.Status == 0) {
                    if (bLoadCustom) {
                        GLItemItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
                    } else {
                        GLItemItem.SubItems[3].Text = "Initializing";
                    }
                } else if ((cRest.Status == 1) || (cRest.Status == 2)) {
                    if (bLoadCustom) {
                        GLItemItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
                    } else {
                        GLItemItem.SubItems[3].Text = "Download";
                    }
                } else if ((cRest.Status == 3) || (cRest.Status == 4)) {
                    if (bLoadCustom) {
                        GLItemItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
                    } else {
                        GLItemItem.SubItems[3].Text = "Extract";
                    }
                } else if ((cRest.Status == 5) || (cRest.Status == 7)) {
                    GLItemItem.SubItems[3].Text = "Error in process";
                    if (Manager.RetryFailedFiles) {
                        UpdateErrorProgressItem(cRest);
                    }
                }
                if (cRest.Status == 0) {
                    prCount = 0;
                } else if (cRest.Status == 1) {
                    if ((cRest.PrepSize + cRest.bPrepSize) > 0) {
                        prCount = Convert.ToInt32((cRest.TotalDownload / (cRest.PrepSize + cRest.bPrepSize)) * 100);
                    } else if ((cRest.TotalDownload <= 0)) {
                        prCount = 100;
                    }
                } else if (cRest.Status == 3) {
                    if ((cRest.OrigSize + cRest.bOrigSize) > 0) {
                        prCount = Convert.ToInt32((cRest.TotalExtract / (cRest.PrepSize + cRest.bPrepSize + cRest.OrigSize + cRest.bOrigSize)) * 100);
                    } else if ((cRest.TotalExtract <= 0)) {
                        prCount = 100;
                    }
                } else if ((cRest.Status == 2) || (cRest.Status == 4) || (cRest.Status == 5)) {
                    prCount = 100;
                }
                if (prCount > 100) {
                    prCount2 = 100;
                } else if (prCount < 0) {
                    prCount2 = 0;
                } else {
                    prCount2 = prCount;
                }
                if ((cRest.Status == 1) || (cRest.Status == 3)) {
                    if (!cRest.isFIBVolumeRestore) {
                        GLItemItem.SubItems[4].Text = "(" + prCount2 + "%) " + cRest.SubStatus;
                    } else {
                        GLItemItem.SubItems[4].Text = cRest.SubStatus.ToString();
                    }
                } else if ((cRest.Status == 2) || (cRest.Status == 4)) {
                    if (cRest.Status == 2) {
                        if (bLoadCustom) {
                            GLItemItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
                        } else {
                            GLItemItem.SubItems[4].Text = "Download Completed.";
                        }
                    } else {
                        if (bLoadCustom) {
                            GLItemItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
                        } else {
                            GLItemItem.SubItems[4].Text = "Restore Completed.";
                        }
                    }
                } else {
                    GLItemItem.SubItems[4].Text = cRest.SubStatus;
                }
            }
        }
        /// <summary>
        /// One switch for every selection and search control, so the user cannot change the
        /// selection while work is under way. Pass false to lock them and true to unlock them.
        /// </summary>
        private void EnableControls(bool bStatus) {
            tvwSelection.Enabled = bStatus;
            btnList.Enabled = bStatus;
            btnAdd.Enabled = bStatus;
            btnSearch.Enabled = bStatus;
            btnChange.Enabled = bStatus;
            chkRestoreAll.Enabled = bStatus;
            chkLatest.Enabled = bStatus;
            chkShowPermission.Enabled = bStatus;
            chkRestorePermissionFile.Enabled = bStatus;
            dtpFrom.Enabled = bStatus;
            dtpTo.Enabled = bStatus;
            cmbDate.Enabled = bStatus;
            cmbBackupset.Enabled = bStatus;
            cmbBackupLocation.Enabled = bStatus;
            txtSearchString.Enabled = bStatus;
        }
        #region IdleDelegate / FileFinishRestore Delegates Declarations
        public delegate void IdleDelegate();
        public delegate void FileFinishRestore(Int64 lngFileID);
        #endregion
        private static bool bFirstRun = true;
        public static string sClientTempPath = "";
        public static string QUADAVIO_VERSION = "Quantum Tech, Inc.\\Versions";
        public delegate void UpdateFileInfo(cRestore cRest);
        public delegate void UpdateStatus(string strMessage);
        public delegate void DelSearchFinished();
        /// <summary>
        /// Static fields are shared by every instance of this control in the process.
        /// </summary>
        public static colRestore cTmpColRest = new colRestore();
        public static int iPermAdd = 0;
        public static int iPermSub = 0;
        public static DataTable dtNTFSPermission = new DataTable();
        /// <summary>
        /// Clears restore marks of both 1 and -1 in the Catalog table. A missing connection string
        /// is built first. DBType 0 uses OleDb and 1 uses SQL Server; any other value runs no
        /// query. Failures are only logged, so the caller cannot tell whether the marks were
        /// cleared.
        /// </summary>
        private void ClearMarkedFiles() {
            Manager.WriteLog("CALLING ClearMarkedFiles()...");
            string SQL = "";
            try {
                SQL = "UPDATE [Catalog] Set [Restore] = 0 WHERE (([Restore] = 1) OR ([Restore] = -1))";
                Manager.WriteLog("QUERY - " + SQL);
                if (string.IsNullOrEmpty(_ConnString)) {
                    InitiateConnection();
                }
                if (Manager.DBType == 0) {
                    try {
                        using (OleDbConnection pConn = new OleDbConnection(_ConnString)) {
                            OleDbCommand pCmd = new OleDbCommand(SQL, pConn);
                            pConn.Open();
                            pCmd.ExecuteNonQuery();
                            pConn.Close();
                            pCmd = null;
                        }
                    } catch (Exception ex1) {
                        Manager.WriteLog("Excp(ClearMarkedFiles) - " + ex1.Message.ToString(), Manager.LogTypes.Error);
                    }
                } else if (Manager.DBType == 1) {
                    try {
                        using (SqlConnection pConn = new SqlConnection(_ConnString)) {
                            SqlCommand pCmd = new SqlCommand(SQL, pConn);
                            pConn.Open();
                            pCmd.ExecuteNonQuery();
                            pConn.Close();
                            pCmd = null;
                        }
                    } catch (Exception ex1) {
                        Manager.WriteLog("Excp(ClearMarkedFiles) - " + ex1.Message.ToString(), Manager.LogTypes.Error);
                    }
                }
            } catch (Exception oException) {
                Manager.WriteLog("Excp(ClearMarkedFiles) - " + oException.Message.ToString(), Manager.LogTypes.Error);
            }
        }
        #endregion
    }
}
