/*
 * Builds and drives a restore control. The constructor reads settings from the registry into the
 * shared Manager state and opens a timestamped log, and the UI handlers collect the restore source
 * and options. A timer pass, or the blocking loop variant, moves items through the restore list:
 * it asks subscribers for file info, logs in to FTP, hands one download at a time to the thread
 * pool with base downloads first, starts an extraction while restores lag behind downloads, runs
 * an Exchange step, and then raises RestoreFinished. Cancel only sets a flag that the next pass
 * acts on, and a helper reads backup sets that carry an NTFS permission file.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Dart.PowerTCP.Ftp;
using System.Threading;
using GlacialComponents.Controls;
using System.Collections.Generic;
using System.Security.Cryptography; 
using DESBytes;
using RBSysLibNet82;
using Microsoft.Win32;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using System.Globalization;
using Microsoft.VisualBasic;
using Xceed.FileSystem;


namespace Restore.UIControls
{
	public partial class RestoreUIControl: System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Creates the FTP component and the restore timer with blank server and credentials, which
        /// are filled in later. The timer's Tick goes to tmrRestore_Tick, not to
        /// tmrRestore_Tick_old below.
        /// </summary>
        private void InitializeControls()
        {
            this.ftp1 = new Dart.PowerTCP.Ftp.Ftp();
            this.tmrRestore = new System.Windows.Forms.Timer();
            this.ftp1.ClientDataPort = "";
            // The FTP connection does not pump UI messages while it waits.
            this.ftp1.Connection.DoEvents = false;
            this.ftp1.Editor = this.ftp1;
            this.ftp1.Password = "";
            this.ftp1.Server = "";
            this.ftp1.Username = "";
            this.tmrRestore.Tick += new System.EventHandler(this.tmrRestore_Tick);

        }
		private System.Globalization.CultureInfo cEnglishCulture = new CultureInfo("en-US");
		/// <summary>
		/// Starts unsignaled.
		/// </summary>
		private System.Threading.ManualResetEvent mExitEvent = new System.Threading.ManualResetEvent(false);
		
		public colRestore cRestoreList = new colRestore();
		public FileIDEventArgs fCheckArgs = new FileIDEventArgs();
		public colRestore cColRest = new colRestore();
		
		public event CheckEventHandler Checked;
		public event SearchEventHandler SearchStarted;
		public event RestoreEventHandler RestoreStarted;
		public event EventHandler Cancelled;
		public event FileInfoEventHandler FileInfoRequested;
		public event FileRestoreDoneEventHandler FileRestoreFinished;
		public event RestoreDoneEventHandler RestoreFinished;


		private frmLoading fLoading = new frmLoading();
		private RBSysLibNet82.cCryptoSys disys = new RBSysLibNet82.cCryptoSys();
		private System.Data.DataTable dtFolders = new System.Data.DataTable();
		private System.Data.DataTable dtLPFolder = new System.Data.DataTable();
		private System.Data.DataTable dtFiles = new System.Data.DataTable();
		private System.Collections.Generic.List<string> lstFolders = new List<string>();
		private string sMultiDrives = "";
		private string sOrderByClause = "";
		private string sGroupByClause = "";
		private string sWhereClause = "";
		/// <summary>
		/// SQL fragment that matches rows whose PLUGIN column is empty or NULL.
		/// </summary>
		private string sPlugInCheck = "((PLUGIN = '') Or (PLUGIN IS NULL)) ";
		private string sBackupLoc = "";
		public string strResumeMask = string.Empty;

		private string strRedirect= "";
		private string sMsg2 = "";

		/// <summary>
		/// Both start as DateTime.MinValue until a date range is set.
		/// </summary>
		DateTime dtFrom = new DateTime();
		DateTime dtTo = new DateTime();


        /// <summary>
        /// Restore User Control for a Silent Restore
        /// UI isnt displayed, as a part of control
        /// </summary>
        /// <param name="bSilent">Boolean</param>
        /// <param name="strRedirectPath">String</param>
        public RestoreUIControl(bool bSilent, string strRedirectPath)
        {
            // Any failure while creating the FTP component or timer is swallowed, so construction
            // goes on without them.
            try
            {
                InitializeControls();
            }
            catch (Exception)
            {
            }
            bSilentInterface = bSilent;

            Manager.Is64Bit = false;
            RegistryKey rk;
            // A pointer size of 8 means a 64-bit process, so the settings are read from the
            // Wow6432Node path and Manager.Is64Bit is set; the DLog value defaults to "False".
            if (IntPtr.Size == 8)
            {
                rk = Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node\\FennoVik, Inc.\\QuadaVio\\Settings");
                Manager.sDEVLOG = rk.GetValue("DLog", "False").ToString();
                Manager.Is64Bit = true;
            }
            else
            {
                rk = Registry.LocalMachine.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Settings");
                Manager.sDEVLOG = rk.GetValue("DLog", "False").ToString();
                Manager.Is64Bit = false;
            }

            Microsoft.Win32.RegistryKey rLoc = Microsoft.Win32.Registry.LocalMachine;
            // This key is opened through the plain path whatever the process bitness, and every
            // setting below is read from it.
            Microsoft.Win32.RegistryKey rOpen = rLoc.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Settings");
            string strLogFolder = AppDomain.CurrentDomain.BaseDirectory;
            int intLogLevel = 0;
            // Set before the try, and reset in its catch, so that a missing value still leaves a
            // retry count of 5.
            intDownloadRetryCount = 5;
            // The reads run in order inside one try. The first missing value throws from ToString
            // and ends the block, so the values after it keep their defaults: the base directory
            // for logs, level 0, and 5 retries.
            try
            {
                // These two values are read and converted, but the results are discarded.
                Convert.ToString(rOpen.GetValue("IsVista", "false"));
                Convert.ToString(rOpen.GetValue("DisableNewFolder", "false"));
                strLogFolder = rOpen.GetValue("LogFolder").ToString();
                intLogLevel = Convert.ToInt32(rOpen.GetValue("LogLevel"));
                intDownloadRetryCount = Convert.ToInt32(rOpen.GetValue("DownloadRetryCount", "5"));
                strRedirect = rOpen.GetValue("RestoreFolder").ToString();
            }
            catch (Exception)
            {
                intDownloadRetryCount = 5;
            }

            try
            {
                intDBType = Convert.ToInt32(rOpen.GetValue("DBType"));
            }
            catch (Exception)
            {
                intDBType = 0;
            }

            // If any of the four values is missing, all four are cleared to empty strings, not
            // only the missing one.
            try
            {
                sDBDatabase = rOpen.GetValue("DBName").ToString();
                sDBServer = rOpen.GetValue("DBServer").ToString();
                sDBUser = rOpen.GetValue("DBUser").ToString();
                sDBPass = rOpen.GetValue("DBPass").ToString();
            }
            catch
            {
                sDBDatabase = "";
                sDBServer = "";
                sDBUser = "";
                sDBPass = "";
            }

            gCulture = rOpen.GetValue("Culture").ToString();

            // Copies the database settings into the shared Manager state.
            Manager.DBServer = sDBServer;
            Manager.DBName = sDBDatabase;
            Manager.DBUser = sDBUser;
            Manager.DBPass = sDBPass;
            Manager.DBType = intDBType;
            Manager.DBPath = _DBPath;

            // Builds a stamp of month, day, year, hour, minute and second, so each run writes its
            // own file. ToString("00") pads each part to at least two digits, which turns a 7
            // o'clock hour into "07"; the year keeps all four digits.
            string strNow = DateTime.Now.Month.ToString("00") + DateTime.Now.Day.ToString("00") + DateTime.Now.Year.ToString("00") + DateTime.Now.Hour.ToString("00") + DateTime.Now.Minute.ToString("00") + DateTime.Now.Second.ToString("00") + ".log";
            Manager.LogFile = Path.Combine(strLogFolder, "RestoreLog.log_" + strNow);
            Manager.LogLevel = intLogLevel;
            Manager.WriteLog("Welcome1(NG)");

            // The strRedirectPath argument overwrites the RestoreFolder value read from the
            // registry above.
            RegisterXceed();
            strRedirect = strRedirectPath;
        }


		/// <summary>
		/// Function that gets called when restore form get called
		/// </summary>
		/// <param name="e"></param>
		protected virtual void OnRestoreLoaded(EventArgs e)
		{
			if (RestoreStarted != null)
				RestoreStarted(this, e);
		}

		/// <summary>
		/// Function that gets called when restore button is pressed
		/// </summary>
		/// <param name="e"></param>
		protected virtual void OnRestoreStarted(EventArgs e)
		{
			if (RestoreStarted != null)
				RestoreStarted(this, e);
		}

		/// <summary>
		/// Function that gets called when checkstate of a file is changed
		/// </summary>
		/// <param name="e"></param>
		protected virtual void OnChecked(FileIDEventArgs e)
		{
			if (Checked != null)
				Checked(this, e);
		}

		/// <summary>
		/// Event when file restore finishes
		/// </summary>
		/// <param name="e"></param>
		protected virtual void OnFileRestoreFinished(FileIDEventArgs e)
		{
			if (FileRestoreFinished != null)
				FileRestoreFinished(this, e);
		}

		/// <summary>
		/// Event when the entire restore process finishes
		/// </summary>
		protected void OnRestoreFinished()
		{
			// Not virtual. It creates a fresh EventArgs in the eTemp field on every raise.
			if (RestoreFinished != null)
			{
                eTemp = new EventArgs();
                RestoreFinished(this, eTemp);
			}
		}

		/// <summary>
		/// Start the search of required data in the search dialog
		/// </summary>
		/// <param name="e"></param>
		protected virtual void onSearchStarted(SelectInfoEventArgs e)
		{
			if (SearchStarted != null)
				SearchStarted(this, e);

		}

		protected virtual void OnCancelled(EventArgs e)
		{
			if (Cancelled != null)
				Cancelled(this, e);
		}

		/// <summary>
		/// Get file information of given IDs
		/// </summary>
		/// <param name="e"></param>
		protected virtual void OnFileInfoRequested(FileEventArgs e)
		{
			if (FileInfoRequested != null)
				FileInfoRequested(this, e);
		}

		private void cmbBackupset_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// The comparison is case-insensitive through ToLower. Image and VM backup sets hide
			// both permission checkboxes, and any other set shows them.
			if(cmbBackupset.Text.ToLower()=="full image backup" ||
                cmbBackupset.Text.ToLower() == "vmbackup")
			{
				chkRestorePermissionFile.Visible = false;
				chkShowPermission.Visible = false;
			}
			else
			{
				chkRestorePermissionFile.Visible = true;
				chkShowPermission.Visible = true;
			}
		}


		/// <summary>
		/// Only "Have a Disk" keeps a path in Manager.strHaveDiskPath. Cancelling the folder
		/// dialog, or picking any other location, clears the path to empty and hides its label and
		/// textbox.
		/// </summary>
		private void cmbBackupLocation_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			//load files accordingly

			if(cmbBackupLocation.Text=="Have a Disk")
			{
				if(fldrRestore.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
					Manager.strHaveDiskPath = fldrRestore.SelectedPath;
					lblHaveDiskLocation.Visible=true;
					txtHaveDiskLocation.Visible=true;
					txtHaveDiskLocation.Text=Manager.strHaveDiskPath;
				}
				else
				{
					Manager.strHaveDiskPath = "";
                    lblHaveDiskLocation.Visible = false;
					txtHaveDiskLocation.Visible=false;
					txtHaveDiskLocation.Text="";
				}
			}
			else
			{
				Manager.strHaveDiskPath="";
                lblHaveDiskLocation.Visible = false;
				txtHaveDiskLocation.Visible=false;
				txtHaveDiskLocation.Text="";
			}

		}

		private void chkLatest_CheckedChanged(object sender, System.EventArgs e)
		{

		}

		private void chkRestorePermissionFile_CheckedChanged(object sender, System.EventArgs e)
		{
			// When bLoadCustom is set, the message text comes from the language file, with the
			// English text passed as the default.
			if (chkRestorePermissionFile.Checked)
			{
				if (bLoadCustom)
				{
                    if (System.Windows.Forms.DialogResult.Yes == MessageBox.Show(GetIniFileString(langfile, "restore", "NTFSMessage1", "NTFS permissions can only be restored and applied to the original backup location"), GetIniFileString(langfile, "restore", "NTFSMessage2", "Restore NTFS Permissions"), MessageBoxButtons.OK, MessageBoxIcon.Question))
					{
						if (fldrRestore.ShowDialog() == DialogResult.OK)
						{
							//do nothing		
						}
					}
				}
				else
				{
					if (System.Windows.Forms.DialogResult.Yes == MessageBox.Show("NTFS permissions can only be restored and applied to the original backup location", "Restore NTFS Permissions", MessageBoxButtons.OK, MessageBoxIcon.Question))
					{
						fldrRestore.ShowDialog();
					}
				}

				// With permissions on, the restore location cannot be changed through btnChange,
				// and a set redirect path is passed to UpdateRestoreLocation. Unchecking enables
				// btnChange again.
				btnChange.Enabled = false;
				chkShowPermission.Visible = true;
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

		private void btnList_Click(object sender, System.EventArgs e)
		{
			// Resets the selection tree, the restore list, the byte and file totals, and both
			// progress lists so that a new selection starts empty.
			tvwSelection.Nodes.Clear();
			cRestoreList.Clear();
			this.lblFilesSelected.Text = "";
			this.lblBytesSelected.Text = "";
			this.EProgressGLList.Items.Clear();
			this.RProgressGLList.Items.Clear();
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			// cancel the restore proccess
			Manager.ProcessCancelled=true;
		}

		private void lblRedirect_Click(object sender, System.EventArgs e)
		{
			//nothing
		}

		private void lblRedirectAction_Click(object sender, System.EventArgs e)
		{

		}

		private void ProgressGLList_Click(object sender, System.EventArgs e)
		{

		}

		private void btnChange_Click(object sender, System.EventArgs e)
		{

			UpdateRestoreLocation();
		}

		private void tableLayoutRight_Paint(object sender, PaintEventArgs e)
		{

		}

		private void tableLayoutLeftBottom_Paint(object sender, PaintEventArgs e)
		{

		}
        
		/// <summary>
		/// Runs one pass of the restore state machine on each tick. The Forms timer calls it on the
		/// UI thread, so the download work goes to the thread pool. Each pass starts at most one
		/// download and at most one extraction.
		/// </summary>
		private void tmrRestore_Tick_old(object sender, System.EventArgs e)
		{
			Manager.WriteLog("tmrRestore_Tick_old()...", 0);

			// Keeps a second tick from entering while a pass is still running. A pass can pump
			// messages, for example while a message box is open.
			if (!bOperationinProgress)
			{
				bOperationinProgress = true;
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
						// Downloads are still pending while the regular items, or the base items,
						// have fewer done plus failed than their count.
						if (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count ||
							cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
						{
							// Only one download runs at a time. DownloadinProgress stays true
							// until the restore list clears it after RestoreFTP or RestoreBaseFTP
							// ends.
							if (!cRestoreList.DownloadinProgress)
							{
								//Get File info from UIControlSelect events
								cRestItem = cRestoreList.getNextFile();
								if (cRestItem != null)
								{
									fArgs = new FileEventArgs(cRestItem);
									OnFileInfoRequested(fArgs);
								}

								if (!cRestoreList.FTPConnected())
								{
									// Tries to log in when not connected. If the login fails, the
									// check below skips the download and the next tick tries
									// again.
									DoLogin(false);
								}

								if (cRestoreList.FTPConnected())
								{
									if (bLoadCustom) AddStatus(GetIniFileString(langfile, "restore", "Msg2", "Restore in Progress..."));
									else AddStatus("Restore in Progress...");

									// All base downloads are started before any regular download.
									if (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
									{
										cRestItem = cRestoreList.getNextBaseDownload();
										if (cRestItem != null)
										{
											// The in-progress flag and RestoreClass are set before
											// the worker is queued, because the worker reads the
											// item from RestoreClass.
											cRestoreList.DownloadinProgress = true;
											cRestoreList.RestoreClass = cRestItem;
											System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(cRestoreList.RestoreBaseFTP), state);
											UpdateProgressItem(cRestItem);
										}
									}
									else
									{
										cRestItem = cRestoreList.getNextDownload();
										if (cRestItem != null)
										{
											cRestoreList.DownloadinProgress = true;
											cRestoreList.RestoreClass = cRestItem;
											System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(cRestoreList.RestoreFTP), state);
											UpdateProgressItem(cRestItem);
										}
									}
								}
							}
						}
						else
						{
							//Logout if all files downloads are done or the first file in error
							if (cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress) cRestoreList.Logout();
						}
						Manager.WriteLog("Extracting code...");
						// An extraction starts while fewer items have been restored than
						// downloaded. Example: with 3 items downloaded (2 done, 1 failed) and 2
						// restored, 2 < 3 starts one more extraction. No extraction starts while
						// Manager.bBlockingDecryption is set, so the item waits for a later tick.
						if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
						{
							try
							{
								if (!Manager.bBlockingDecryption)
								{
									cRestoreList.IncrementExtractCount();
									StartRestore();
								}

							}
							catch (Exception)
							{
								//do nothing
							}
						}
						else
						{
							// The finish path runs only when at least one item was restored,
							// restores have caught up with downloads, and downloads have reached
							// Count. In the example above, once restored reaches 3, then 3 == 3
							// and 3 >= 3.
							if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0)
								if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
									if (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)
									{
										Manager.WriteLog("Step 2");
										// Pending Exchange items run once, guarded by
										// bExchRestoreinProgress. Finishing waits until no
										// Exchange items remain and that flag is clear.
										if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
										{
											bExchRestoreinProgress = true;
										    ExchangeRestore();
										}
										else if (cRestoreList.ExchRestoreCount() == 0 && !bExchRestoreinProgress && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)
										{
											UpdateAllItems();
											if (!bSilentInterface) tabRestoreProgress.Show();
											OnRestoreFinished();
											if (cRestoreList.RestoreErrorCount > 0 || hasExchangeRestoreErrors)
											{
                                                if (bLoadCustom) AddStatus(GetIniFileString(langfile, "restore", "Msg3", "Restore Completed With Errors."));
												else AddStatus("Restore Completed With Errors.");
											}
										    else
											{
												if (bLoadCustom) AddStatus(GetIniFileString(langfile, "restore", "RestoreCompleted", "Restore Complete."));
												else AddStatus("Restore Complete.");
											}
											// Stopping the timer ends the passes. The List and
											// Restore buttons are enabled again only when a UI is
											// shown.
											tmrRestore.Enabled = false;
											if (!bSilentInterface)
											{
												btnList.Enabled = true;
												btnRestore.Enabled = true;
											}
											// The restart notice is given once, through the log in
											// silent mode or a message box otherwise, and then the
											// flag is cleared.
											if (Manager.bSysStateRestoreCompleted)
											{
												if (bSilentInterface)
												{
													Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
												}
												else
												{
													System.Windows.Forms.MessageBox.Show("The Machine has to be restarted for the System State Restore to take effect.", "System State Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
												}

												Manager.bSysStateRestoreCompleted = false;
											}
										}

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

		/// <summary>
		/// A blocking form of the timer pass. It loops on the calling thread with a 100 ms sleep
		/// between passes and leaves only after a cancel or a finished restore. It logs its results
		/// instead of updating the UI, status text or progress items.
		/// </summary>
		private void Restore_Tick_old()
		{
            Manager.WriteLog("Restore_Tick_old()", 0);

			bool bdone = false;
			EventArgs e = new EventArgs();
			try
			{
				// The try surrounds the whole loop, so any exception ends the loop and is only
				// logged.
				while (!bdone)
				{
					if (Manager.ProcessCancelled)
					{
						cRestoreList.Logout();
						Manager.CanClose = true;
						cRestoreList.ReleaseFTPComponent();
						OnCancelled(e);
						bdone = true;
					}
					else if (cRestoreList.Count > 0)
					{
						if (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count ||
							cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
						{
							if (!cRestoreList.DownloadinProgress)
							{
								//Get File info from UIControlSelect events
								cRestItem = cRestoreList.getNextFile();
								if (cRestItem != null)
								{
									fArgs = new FileEventArgs(cRestItem);
									OnFileInfoRequested(fArgs);
								}

								if (!cRestoreList.FTPConnected())
								{
									DoLogin(false);
								}

								if (cRestoreList.FTPConnected())
								{
									if (cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
									{
										cRestItem = cRestoreList.getNextBaseDownload();
										if (cRestItem != null)
										{
											cRestoreList.DownloadinProgress = true;
											cRestoreList.RestoreClass = cRestItem;
											System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(cRestoreList.RestoreBaseFTP), state);
										}
									}
									else
									{
										cRestItem = cRestoreList.getNextDownload();
										if (cRestItem != null)
										{
											cRestoreList.DownloadinProgress = true;
											cRestoreList.RestoreClass = cRestItem;
											System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(cRestoreList.RestoreFTP), state);
										}
									}
								}
							}
						}
						else
						{
							//Logout if all files downloads are done or the first file in error
							if (cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress) cRestoreList.Logout();
						}

						// A failed download counts as a restore error too, so both sides count
						// failed downloads and only a successful one triggers an extraction.
						if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
						{
							try
							{
								if (!Manager.bBlockingDecryption)
								{
									cRestoreList.IncrementExtractCount();
									StartRestore();
								}

							}
							catch (Exception)
							{
								//do nothing
							}
						}
						else
						{
							// Uses the same three finish conditions as the timer pass, and setting
							// bdone ends the loop.
							if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0)
								if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
									if (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)
									{
										if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
										{
											bExchRestoreinProgress = true;
											ExchangeRestore();
										}
										else if (cRestoreList.ExchRestoreCount() == 0 && !bExchRestoreinProgress && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)
										{
											OnRestoreFinished();
											if (cRestoreList.RestoreErrorCount > 0 || hasExchangeRestoreErrors)
											{
                                                Manager.WriteLog("Restore Completed With Errors.", 0);
											}
											else
											{
                                                Manager.WriteLog("Restore Complete.", 0);
											}
											bdone = true;
											if (Manager.bSysStateRestoreCompleted)
											{
												Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);

												Manager.bSysStateRestoreCompleted = false;
											}
										}

									}
						}
					}
					if(!bdone) System.Threading.Thread.Sleep(100);
				}
			}
			catch (Exception ex)
			{
				Manager.WriteLog("Error in Restore_Tick, Error: " + ex.Message, 0);
			}
		}
		/// <summary>
		/// Reads the backup sets that have an NTFS permission file name, through the shared
		/// dtNTFSPermission table.
		/// </summary>
		private DataTable GetNTFSPermissionFileInfo()
		{
			Manager.WriteLog("CALLING GetNTFSPermissionFileInfo()...");

			string cfgConnection = null;
			string ctConnection = null;

			Microsoft.Win32.RegistryKey rLoc = Microsoft.Win32.Registry.LocalMachine;
			Microsoft.Win32.RegistryKey rOpen = rLoc.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Settings");

			string sDBPath;
			try
			{
				// Builds the database file path from the ClientDB folder. If that value cannot be
				// read, cfgConnection stays null and the default path below is used.
				sDBPath = rOpen.GetValue("ClientDB").ToString();
				cfgConnection = Path.Combine(sDBPath, "backup.mdb");
			}
			catch (Exception ex)
			{
				Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + ex.Message);
			}

			// ctConnection is still null at this point, so a Jet OLE DB connection string to
			// backup.mdb is always built.
			if (ctConnection == null)
			{
				if (cfgConnection == null)
				{
					cfgConnection = "C:\\Program Files\\QuadaVio\\backup.mdb";
				}
				ctConnection = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + cfgConnection;
			}

			string cstrConnection = ctConnection;
			string sSql = "";

			try
			{
				sSql = "SELECT * FROM [BackupSet] WHERE NTFSFileName <> ''";
				Manager.WriteLog("QUERY - " + sSql);

				// The branch follows Manager.DBType, and both branches pass the same connection
				// string.
				if (Manager.DBType == Manager.eDataBaseType.MDB)
				{
					OleDbConnection conn = new OleDbConnection(cstrConnection);
					try
					{
						OleDbCommand comm = new OleDbCommand();
						OleDbDataAdapter adapter = new OleDbDataAdapter();

						conn.Open();

						comm = new OleDbCommand(sSql, conn);
						adapter.SelectCommand = comm;

						// Fill adds the result rows to the shared dtNTFSPermission table.
						adapter.Fill(dtNTFSPermission);
					}
					catch (Exception ex)
					{
						Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + ex.Message);
						conn.Dispose();
						conn = null;
					}
				}
				else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
				{
					SqlConnection conn = new SqlConnection(cstrConnection);
					try
					{
						SqlCommand comm;
						SqlDataAdapter adapter = new SqlDataAdapter();
						conn.Open();
						comm = new SqlCommand(sSql, conn);
						adapter.SelectCommand = comm;

						adapter.Fill(dtNTFSPermission);
					}
					catch (Exception ex)
					{
						Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + ex.Message);
						conn.Dispose();
					}
				}
				// The shared table is returned even when the query fails. A failure is only
				// logged, so callers get whatever the table already holds.
				return dtNTFSPermission;
			}
			catch (Exception ex)
			{

				Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + ex.Message);
				return dtNTFSPermission;
			}
		}
	}
}
