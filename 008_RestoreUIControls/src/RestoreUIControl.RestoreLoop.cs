/*
 * Runs one step of a restore and keeps its on-screen progress and its catalog rows up to date.
 * RestoreLoop reports the next file to listeners, then picks the next pending base download, or a
 * regular download once every base download has finished or failed. It queues that download on the
 * thread pool, logging in first when a server connection is needed, and refreshes the item's row
 * through UpdateProgressItem. The other methods write to the Catalog table: they flag a file after
 * a size mismatch, clear restore marks, and fill FileIndex with the position of the last backslash
 * in each file name, either through one SQL statement or in DataSet batches for MDB.
 * FileIndex_Reset then sets negative FileIndex markers back to zero.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.InteropServices.ComTypes;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;
using System.Windows.Forms;
using GlacialComponents.Controls;
using Restore.UIControls;

namespace Restore.UIControls
{
    public partial class RestoreUIControl : System.Windows.Forms.UserControl
	{
		public delegate void UpdateFileInfo(cRestore cRest);
		
		public delegate void DelSearchFinished();

        public delegate System.Data.DataTable LoadDataFiles(string sQuery);

        public delegate void FileFinishRestore(long lngFileID);

        public delegate void UpdateStatus(string strMessage);

        public delegate void LoadFiles(string sQuery);

        public delegate void AddItemDelegate(string strRootNode, string strNode, cRestore cRest);

        public delegate void IdleDelegate();

        /// <summary>
        /// These fields are static, so every instance of this control in the process shares one
        /// copy rather than each instance having its own.
        /// </summary>
        static public colRestore cTmpColRest = new colRestore();
        static public System.Data.DataTable dtNTFSPermission = new System.Data.DataTable();
        static public string sClientTempPath = "";
        static bool bFirstRun = true;
        public static int iPermAdd = 0;
        public static int iPermSub = 0;

        public delegate void AddNodeToTreeViewDelegate(string subPathAgg, string value);

        /// <summary>
        /// Each call does one step: it raises the file-info event for the next file and then starts
        /// at most one download. The list it works on is the cRestoreList field, and progress is
        /// shown through the ProgressGLList rows.
        /// </summary>
        private void RestoreLoop(colRestore cRestoreColl)
        {
            try
            {
                // This item is used only to raise OnFileInfoRequested. cRestItem is overwritten
                // below by whichever download branch runs.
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

                // Base downloads come first. A base item counts as handled once it is done or has
                // failed. For example, with BaseCount 3, two done and one error, 3 is not less
                // than 3, so the regular-download branch runs instead.
                if ((cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount) < cRestoreList.BaseCount)
                {
                    cRestItem = cRestoreList.getNextBaseDownload();
                    if (cRestItem != null)
                    {
                        // The flag is set before any work is queued, and cleared again only in the
                        // branch where the server connection fails.
                        cRestoreList.DownloadinProgress = true;
                        cRestoreList.RestoreClass = cRestItem;
                        // The list's locations are moved to this item's subfolder and store before
                        // any worker is queued for it.
                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                        // Local and cloud sources are queued straight away with no login. If
                        // neither applies and bSkipServerAuth is true, nothing is queued, but the
                        // progress row is still updated below.
                        if (cRestoreList.bLocal || cRestoreList.bCloud)
                        {
                            ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                        }
                        else if (!cRestoreList.bSkipServerAuth)
                        {
                            // A login is attempted only when no earlier login has succeeded, and
                            // its result is kept in bLoginStatus for later calls.
                            if (!bLoginStatus)
                                bLoginStatus = DoLogin(true);
                            if (cRestoreList.FTPConnected())
                            {
                                ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreBaseFTP), state);
                            }
                            else
                            {
                                // Nothing is queued on this path. The login is cycled off and on
                                // and the connection is checked again, but the current item is not
                                // retried within this call.
                                AddStatus("Unable to connect to server..");
                                cRestoreList.DownloadinProgress = false;
                                DoLogin(false);
                                DoLogin(true);
                                cRestoreList.FTPConnected();
                            }
                        }
                        // The progress row is created or refreshed whichever branch ran, including
                        // when no download was queued.
                        UpdateProgressItem(cRestItem);
                    }
                }
                else
                {
                    // This branch mirrors the base-download branch step for step, but it queues
                    // RestoreFTP instead of RestoreBaseFTP.
                    cRestItem = cRestoreList.getNextDownload();
                    if (cRestItem != null)
                    {
                        cRestoreList.DownloadinProgress = true;
                        cRestoreList.RestoreClass = cRestItem;
                        cRestoreList.UpdateLocations(cRestItem.SubFolder, cRestItem.StoreName);
                        if (cRestoreList.bLocal || cRestoreList.bCloud)
                        {
                            ThreadPool.QueueUserWorkItem(new WaitCallback(cRestoreList.RestoreFTP), state);
                        }
                        else if (!cRestoreList.bSkipServerAuth)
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
                        UpdateProgressItem(cRestItem);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception is only logged, and the method returns normally to its caller.
                Manager.WriteLog("Excp(RestoreLoop) - " + ex.Message);
            }
        }		
		
		/// <summary>
		/// Does nothing when bSilentInterface is set. Otherwise it finds or creates the row whose
		/// Tag is this item and fills column 2 with the size, column 3 with the phase and column 4
		/// with the detail. Column 4 shows a clamped percentage while the item is downloading or
		/// extracting.
		/// </summary>
		private void UpdateProgressItem(cRestore cRest)
		{
			if (!bSilentInterface)
			{
				bool bFound = false;
				int divisor = 0;
				int iValue = 0;
				GLItem progressItem = null;

				// This is a linear scan of every row on each call, comparing each row's Tag with
				// == against the given item.
				foreach (GLItem item in ProgressGLList.Items)
				{
					progressItem = item as GLItem;
					cRestore cTmpRest = (cRestore)progressItem.Tag;
					if (cTmpRest == cRest)
					{
						bFound = true;
						break;
					}
				}
				if(!bFound)
				{
					// When no row matched, the variable still holds the last row scanned, so a new
					// row is added here and replaces it. The file name goes in the first column
					// and the path in column 1.
					progressItem = ProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
					progressItem.SubItems[1].Text = FilePath(cRest.FileName);
					progressItem.Tag = cRest;
				}
				
				progressItem.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);
				// Column 3 is left unchanged for any status not named in this chain.
				if(cRest.Status == (int)Manager.RestoreStatus.RS_NONE)
				{
                    if (bLoadCustom)
                    {
                        progressItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
                    }
                    else
                    {
                        progressItem.SubItems[3].Text = "Initializing";
                    }
				}
				else if(cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADING || cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADED)
				{
                    if (bLoadCustom)
                    {
                        progressItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
                    }
                    else
                    {
                        progressItem.SubItems[3].Text = "Download";
                    }
				}
				else if(cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTING || cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTED)
				{
                    if (bLoadCustom)
                    {
                        progressItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
                    }
                    else
                    {
                        progressItem.SubItems[3].Text = "Extract";
                    }
				}
				else if(cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED || cRest.Status == (int)Manager.RestoreStatus.RS_RESTORE_FAILED)
				{
					// The error text is not taken from the language file. When RetryFailedFiles is
					// on, the item is also passed to UpdateErrorProgressItem.
					progressItem.SubItems[3].Text = "Error in process";
					if(Manager.RetryFailedFiles == true)
					{
						UpdateErrorProgressItem(cRest);
					}
				}
				// Computes divisor, the percentage shown in column 4. Statuses not handled below,
				// such as RS_RESTORE_FAILED, leave it at 0.
				if(cRest.Status == (int)Manager.RestoreStatus.RS_NONE)
				{
					divisor = 0;
				}
				else if (cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADING)
				{	
					// The download progress is TotalDownload over the two prep sizes, times 100.
					// With prep sizes of 150 and 50 and 200 downloaded, the result is 100. More
					// downloaded than expected gives a value above 100, which is clamped below.
					if((cRest.PrepSize + cRest.bPrepSize) > 0) 
					{
						divisor = Convert.ToInt32(cRest.TotalDownload / (cRest.PrepSize + cRest.bPrepSize) * 100);
					}
					else if(cRest.TotalDownload <= 0)
					{
						divisor = 100;
					}
				}
				else if (cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTING)
				{
					// The guard checks only the original sizes, but the divisor adds all four
					// sizes. With prep sizes 100 and 0, original sizes 200 and 0 and 300
					// extracted, the result is 100.
					if((cRest.OrigSize + cRest.bOrigSize) > 0)
						divisor = Convert.ToInt32(cRest.TotalExtract / (cRest.PrepSize + cRest.bPrepSize + cRest.OrigSize + cRest.bOrigSize) * 100);
					else if(cRest.TotalExtract <= 0)
					{
						divisor = 100;
					}
				}
				else if (cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADED || cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTED || cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED)
				{
					divisor = 100;
				}

				// Clamps the value to the range 0 to 100 before it is displayed.
				if(divisor > 100) {iValue = 100;} else if(divisor < 0) {iValue = 0;} else {iValue = divisor;}

				// The percentage is shown only while a step is running. Finished steps show a
				// completion message, and every other status shows SubStatus alone.
				if(cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADING || cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTING)
				{
					progressItem.SubItems[4].Text = "(" + iValue + "%) " + cRest.SubStatus;						
				}
				else if(cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADED || cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTED)
				{
					if(cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADED)
                    {
                        if (bLoadCustom)
                        {
                            progressItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
                        }
                        else
                        {
                            // The built-in messages end with a period, while the defaults passed
                            // to GetIniFileString do not.
                            progressItem.SubItems[4].Text = "Download Completed.";
                        }

                    }
					else
                    {
                        if (bLoadCustom)
                        {
                            progressItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
                        }
                        else
                        {
                            progressItem.SubItems[4].Text = "Restore Completed.";
                        }
                    }
				}
				else
				{
					progressItem.SubItems[4].Text = cRest.SubStatus;
				}
			}
        }

        /// <summary>
        /// Works like the single-argument overload, except that a non-null currentItem is located
        /// by its index in the list and reused. In that case the list is not scanned and no row is
        /// added.
        /// </summary>
        private void UpdateProgressItem(cRestore cRest, GLItem currentItem)
        {
            if (!bSilentInterface)
            {
                bool bFound = false;
                int divisor = 0;
                int iValue = 0;
                int itemIndex = 0;
                GLItem progressItem = null;

                if (currentItem == null)
                {
                    foreach (GLItem item in ProgressGLList.Items)
                    {
                        progressItem = item as GLItem;
                        cRestore cTmpRest = (cRestore)progressItem.Tag;
                        if (cTmpRest == cRest)
                        {
                            bFound = true;
                            break;
                        }
                    }
                    if (!bFound)
                    {
                        progressItem = ProgressGLList.Items.Add(FileNameOnly(cRest.FileName));
                        progressItem.SubItems[1].Text = FilePath(cRest.FileName);
                        progressItem.Tag = cRest;
                    }
                }
                else
                {
                    // The row is fetched back from the list by its index, not used directly from
                    // the argument.
                    itemIndex = ProgressGLList.Items.FindItemIndex(currentItem);
                    progressItem = ProgressGLList.Items[itemIndex];
                }

                progressItem.SubItems[2].Text = Manager.FileSize(cRest.OrigSize);
                if (cRest.Status == (int)Manager.RestoreStatus.RS_NONE)
                {
                    if (bLoadCustom)
                    {
                        progressItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Initializing", "Initializing");
                    }
                    else
                    {
                        progressItem.SubItems[3].Text = "Initializing";
                    }
                }
                else if (cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADING || cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADED)
                {
                    if (bLoadCustom)
                    {
                        progressItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Download", "Download");
                    }
                    else
                    {
                        progressItem.SubItems[3].Text = "Download";
                    }
                }
                else if (cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTING || cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTED)
                {
                    if (bLoadCustom)
                    {
                        progressItem.SubItems[3].Text = GetIniFileString(langfile, "restore", "Extract", "Extract");
                    }
                    else
                    {
                        progressItem.SubItems[3].Text = "Extract";
                    }
                }
                else if (cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED || cRest.Status == (int)Manager.RestoreStatus.RS_RESTORE_FAILED)
                {
                    progressItem.SubItems[3].Text = "Error in process";
                    if (Manager.RetryFailedFiles == true)
                    {
                        UpdateErrorProgressItem(cRest);
                    }
                }

                // The percentage rules are the same as in the other overload: download progress
                // against the prep sizes, extraction against all four sizes, and the result
                // clamped to 0 to 100.
                if (cRest.Status == (int)Manager.RestoreStatus.RS_NONE)
                {
                    divisor = 0;
                }
                else if (cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADING)
                {
                    if ((cRest.PrepSize + cRest.bPrepSize) > 0)
                    {
                        divisor = Convert.ToInt32(cRest.TotalDownload / (cRest.PrepSize + cRest.bPrepSize) * 100);
                    }
                    else if (cRest.TotalDownload <= 0)
                    {
                        divisor = 100;
                    }
                }
                else if (cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTING)
                {
                    if ((cRest.OrigSize + cRest.bOrigSize) > 0)
                        divisor = Convert.ToInt32(cRest.TotalExtract / (cRest.PrepSize + cRest.bPrepSize + cRest.OrigSize + cRest.bOrigSize) * 100);
                    else if (cRest.TotalExtract <= 0)
                    {
                        divisor = 100;
                    }
                }
                else if (cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADED || cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTED || cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED)
                {
                    divisor = 100;
                }

                if (divisor > 100) { iValue = 100; } else if (divisor < 0) { iValue = 0; } else { iValue = divisor; }

                if (cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADING || cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTING)
                {
                    progressItem.SubItems[4].Text = "(" + iValue + "%) " + cRest.SubStatus;
                }
                else if (cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADED || cRest.Status == (int)Manager.RestoreStatus.RS_EXTRACTED)
                {
                    if (cRest.Status == (int)Manager.RestoreStatus.RS_DOWNLOADED)
                    {
                        if (bLoadCustom)
                        {
                            progressItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "DownloadCompleted", "Download Completed");
                        }
                        else
                        {
                            progressItem.SubItems[4].Text = "Download Completed.";
                        }

                    }
                    else
                    {
                        if (bLoadCustom)
                        {
                            progressItem.SubItems[4].Text = GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Completed");
                        }
                        else
                        {
                            progressItem.SubItems[4].Text = "Restore Completed.";
                        }
                    }
                }
                else
                {
                    progressItem.SubItems[4].Text = cRest.SubStatus;
                }

            }
        }

        /// <summary>
        /// Sets the literal status 3 and clears the Restore mark for one catalog row. It returns
        /// true only when ExecuteNonQuery completes without an exception, even if no row has that
        /// ID. It returns false on any error, or when DBType is neither MDB nor MSSQL, in which
        /// case no query runs.
        /// </summary>
        private bool UpdateStatusForSizeMismatch(long lngFileID)
        {
            Manager.WriteLog("CALLING UpdateStatusForSizeMismatch()...");
            bool status = false;
            string sqlSelect = "";
            try
            {
                // The ID is a long, so concatenating it into the SQL text can only produce digits
                // and an optional minus sign.
                sqlSelect = "UPDATE [Catalog] Set [Status] = 3, [Restore] = 0 Where [ID] = " + lngFileID;
                Manager.WriteLog("QUERY - " + sqlSelect);
                // The same statement runs through OleDb for an MDB catalog and through SqlClient
                // for SQL Server, using the shared _ConnString.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection m_Connection = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sqlSelect, m_Connection);
                            m_Connection.Open();
                            cmd.ExecuteNonQuery();
                            status = true;
                            m_Connection.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception)
                    {
                        status = false;
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection m_Connection = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sqlSelect, m_Connection);
                            m_Connection.Open();
                            cmd.ExecuteNonQuery();
                            status = true;
                            m_Connection.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception)
                    {
                        status = false;
                    }
                }
            }
            catch (Exception)
            {
                status = false;
            }
            return status;
        }

        /// <summary>
        /// Gives every search, filter, permission and restore input listed here the same enabled
        /// state, so they change together as a group.
        /// </summary>
        private void EnableControls(bool bStatus)
        {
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
            btnRestore.Enabled = bStatus; 
        }

        /// <summary>
        /// Resets Restore to 0 on every row marked 1 or -1, and leaves other values alone. Errors
        /// at each level are logged and not rethrown, so the caller cannot tell whether the update
        /// succeeded.
        /// </summary>
        private void ClearMarkedFiles()
        {
            Manager.WriteLog("CALLING ClearMarkedFiles()...");
            string sqlSelect = "";
            try
            {
                sqlSelect = "UPDATE [Catalog] Set [Restore] = 0 WHERE (([Restore] = 1) OR ([Restore] = -1))";
                Manager.WriteLog("QUERY - " + sqlSelect);
                // Unlike UpdateStatusForSizeMismatch, this method builds the connection string
                // first when it is still empty.
                if (String.IsNullOrEmpty(_ConnString))
                    InitiateConnection();
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection m_Connection = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cmd = new OleDbCommand(sqlSelect, m_Connection);
                            m_Connection.Open();
                            cmd.ExecuteNonQuery();
                            m_Connection.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Excp(ClearMarkedFiles) - " + excp.Message, 0);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection m_Connection = new SqlConnection(_ConnString))
                        {
                            SqlCommand cmd = new SqlCommand(sqlSelect, m_Connection);
                            m_Connection.Open();
                            cmd.ExecuteNonQuery();
                            m_Connection.Close();
                            cmd = null;
                        }
                    }
                    catch (Exception excp)
                    {
                        Manager.WriteLog("Excp(ClearMarkedFiles) - " + excp.Message, 0);
                    }
                }
            }
            catch (Exception excpmain)
            {
                Manager.WriteLog("Excp(ClearMarkedFiles) - " + excpmain.Message, 0);
            }
        }

        private void Update_FileIndex_BackEnd()
        {
            // Fills FileIndex for every eligible row in one statement sent through set_Data. The
            // statement uses T-SQL string functions such as CHARINDEX, REVERSE and LEN. Only rows
            // without an LPathID whose FileIndex is still null or 0 are touched, so rows already
            // filled are skipped if it runs again.
            string sqlSelect = "";
            try
            {
                // The length less the 1-based position of the first backslash in the reversed
                // name is the 0-based position of the last backslash: for C:\a\b.txt, 10 - 6 = 4.
                // (LEN drops trailing spaces, hence the added '.'.) A name with no backslash gives
                // -2, which FileIndex_Reset later sets back to 0.
                sqlSelect = "UPDATE [Catalog] " +
                    " SET FileIndex = (CASE WHEN CHARINDEX('\\',REVERSE([Filename])) = 0 THEN -2" +
                    " ELSE (LEN([Filename] + '.') - 1 - CHARINDEX('\\',REVERSE([Filename]))) END) " +
                    " WHERE (LPathID IS NULL OR LPathID = 0)" +
                    " AND ([FileName] IS NOT NULL)" +
                    " AND (FileIndex IS NULL OR FileIndex = 0) ";
                int iRowsAffected = set_Data(sqlSelect);
                Manager.WriteLog("Records affected - " + iRowsAffected);
            }
            catch (Exception excp)
            {
                Manager.WriteLog("Excp(Update_FileIndex_BackEnd) - " + excp.Message);
            }
            // Repaints the control once the update has been attempted, whether or not it raised an
            // error.
            this.Refresh();
        }

        /// <summary>
        /// Processes up to 200000 rows per call whose ID is above the lngFileIndexCatID checkpoint.
        /// It computes each name's last backslash position in C# and writes the changed rows back
        /// through a command builder. When a call finds no rows, the checkpoint is reset to 0.
        /// </summary>
        private void Update_FileIndex_MDB()
        {
            try
            {
                var sw = new Stopwatch();
                DataSet ds = new DataSet();
                sw.Start();

                string sqlSelect = "SELECT Top 200000 [ID], [Filename], [FileIndex] " +
                    "FROM [Catalog] " +
                    "WHERE ([FileIndex] IS Null or [FileIndex]= 0) " +
                    "AND (LPathID IS NULL OR LPathID = 0) AND [ID] > " + lngFileIndexCatID;
                Manager.WriteLog("Calling(Update_FileIndex_MDB) - " + sqlSelect);
                OleDbConnection conn = new OleDbConnection();
                conn.ConnectionString = _ConnString;
                conn.Open();

                // CommandTimeout 0 removes the time limit, so a large Fill can run for as long as
                // it needs.
                OleDbDataAdapter dataadapter = new OleDbDataAdapter(new OleDbCommand(sqlSelect, conn) { CommandTimeout = 0 });
                Manager.WriteLog("Phase - 1 => " + lngFileIndexCatID);

                try
                {
                    // DoEvents keeps the window processing messages while this long work runs on
                    // the calling thread.
                    Application.DoEvents();
                    // The table name "Catlog" must match the name passed to Update below.
                    dataadapter.Fill(ds, "Catlog");
                }
                catch (Exception excp)
                {
                    throw excp;
                }
                Manager.WriteLog("Phase - 2");
                string tmp = "";
                int index = 0;
                if (ds != null && ds.Tables[0].Rows.Count > 0)
                {
                    int iRowCnt;
                    for (iRowCnt = 0; iRowCnt <= ds.Tables[0].Rows.Count - 1; iRowCnt++)
                    {
                        Application.DoEvents();
                        tmp = Convert.ToString(ds.Tables[0].Rows[iRowCnt]["FileName"]);
                        if (!String.IsNullOrEmpty(tmp) && tmp.Contains(@"\"))
                        {
                            try
                            {
                                // The checkpoint is taken from the final row of the batch, and
                                // only when that row's name contains a backslash. Otherwise it
                                // keeps its previous value.
                                if(iRowCnt == ds.Tables[0].Rows.Count - 1)
                                    lngFileIndexCatID = Convert.ToInt32(ds.Tables[0].Rows[iRowCnt]["ID"]);
                                index = tmp.LastIndexOf("\\");
                                index = int.Parse(index.ToString());
                                // A backslash at position 0, as in \a.txt, is not written, so that
                                // row keeps FileIndex 0. Names without a backslash are also left
                                // unchanged.
                                if (index > 0)
                                {
                                    ds.Tables[0].Rows[iRowCnt]["FileIndex"] = index.ToString();
                                }
                            }
                            catch
                            {
                            }
                        }
                    }
                    Manager.WriteLog("Phase - 3");
                    // The builder generates the UPDATE statement from the SELECT, which is why
                    // [ID] is selected as the key. The bracket quote strings carry padding spaces
                    // around each identifier.
                    OleDbCommandBuilder objCmdBldr = new OleDbCommandBuilder(dataadapter);
                    objCmdBldr.QuotePrefix = " [";
                    objCmdBldr.QuoteSuffix = "] ";
                    dataadapter.UpdateCommand = objCmdBldr.GetUpdateCommand();
                    // Update sends only rows whose FileIndex was changed in the loop above.
                    dataadapter.Update(ds, "Catlog");
                }
                else
                {
                    lngFileIndexCatID = 0;
                }

                sw.Stop();
                Manager.WriteLog("Phase - 4 => " + string.Format("{0:0.0} seconds", sw.ElapsedMilliseconds / 1000d));
                conn.Close();
            }
            catch (Exception excp)
            {
                // Any failure, including one rethrown from Fill, is logged here, and the method
                // returns normally.
                Manager.WriteLog("Excp(Update_FileIndex_MDB) - " + excp.Message);
            }
        }

        /// <summary>
        /// Sets every negative FileIndex back to 0, such as the -2 written by
        /// Update_FileIndex_BackEnd for names without a backslash. This makes those rows eligible
        /// for indexing again, and the number of rows changed is logged.
        /// </summary>
        private void FileIndex_Reset()
        {
            string sqlSelect = "";
            try
            {
                sqlSelect = "UPDATE [Catalog] SET FileIndex = 0 WHERE FileIndex < 0";
                int iRowsAffected = set_Data(sqlSelect);
                Manager.WriteLog("FIR - Records affected - " + iRowsAffected);
            }
            catch (Exception excp)
            {
                Manager.WriteLog("Excp(FileIndex_Reset) - " + excp.Message);
            }
        }



    }

}
