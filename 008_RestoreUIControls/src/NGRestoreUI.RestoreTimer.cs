/*
 * Advances a restore run one step on each tick of tmrRestore, using counters on cRestoreList and
 * on Manager to decide whether to download, extract, run the Exchange restore, or finish. Each
 * tick first refreshes the status and progress display, then runs the pipeline only if
 * bOperationinProgress is clear, so a tick that arrives while an earlier one is still working does
 * nothing. Unlimited mode (Manager.ENH_Batch false) compares downloads against cRestoreList.Count.
 * Batch mode compares them against Updated_ListCount and ends a batch by setting
 * Manager.ENH_LoadNextBatch or by enabling tmrRetryRestore.
 */
using System;
using System.Data.SqlClient;
using System.Windows.Forms;
using Microsoft.Win32;

namespace Restore.UIControls
{
	public partial class NGRestoreUI : UserControl
{
	/// <summary>
	/// Shows a status line and refreshes progress on every tick. When the guard flag is clear, it
	/// logs in if needed and checks the connection. It then chooses one stage of work by comparing
	/// done+error counts: downloads against the list size, and restores against downloads. The
	/// whole chosen step runs on the UI thread.
	/// </summary>
	private void tmrRestore_Tick(System.Object sender, System.EventArgs e)
	{
		// A non-empty Manager.BMRINIStatus takes priority over the generic in-progress text. No
		// text is added while files are still loading.
		if (!string.IsNullOrEmpty(Manager.BMRINIStatus))
		{
			AddStatus(Manager.BMRINIStatus);
		}
		else if (!Manager.ENH_LoadingFiles)
		{
			AddStatus(CultureText.s_Restoreinprogress);
		}
		Update_Progress();
		// Lets the form handle pending messages before the long work below. That is why the
		// bOperationinProgress guard is needed against re-entry.
		Application.DoEvents();
		if (bFirstRun)
		{
			// This runs on every tick for which bFirstRun is set, and this method never clears the
			// flag.
			DeleteOldPermissionFiles();
		}
		if (!bOperationinProgress)
		{
			// Set before any work so that overlapping ticks skip the body. It is cleared on the
			// disconnect path and again after the outer try.
			bOperationinProgress = true;
			bRestoreinProgress = true;

			// Login is retried on each tick until it succeeds, and the result is cached in
			// bLoginStatus.
			if (!bLoginStatus)
			{
				bLoginStatus = DoLogin(true);
			}

			cRestoreList.FTPConnected();

			// The connection decision comes from Manager.bSReConnect. On failure the timer is
			// stopped and the guard flag is cleared, so a later re-enable of tmrRestore can run
			// again.
			if (!Manager.bSReConnect)
			{
				Manager.WriteLog("tRT 1", 4);
				AddStatus(CultureText.s_NotConnected);
				cRestoreList.Logout();
				cRestoreList.ReleaseFTPComponent();
				UpdateAllItems();
				tmrRestore.Enabled = false;
				bOperationinProgress = false;
				return;
			}

			try
			{
				Manager.WriteLog("tRT 2", 4);
				// When the run is cancelled, the FTP session is closed and the host is allowed to
				// close before OnCancelled fires.
				if (Manager.ProcessCancelled)
				{
					Manager.WriteLog("tRT 3", 4);
					cRestoreList.Logout();
					Manager.CanClose = true;
					cRestoreList.ReleaseFTPComponent();
					OnCancelled(e);
				}
				else
				{
					Manager.WriteLog("ENH_LoadingFiles - " + Manager.ENH_LoadingFiles, 4);

					var bShrinkDB = false;
					if (Manager.ENH_LoadingFiles)
					{
						bShrinkDB = true;
					}

					try
					{
						// The list size for this pass is the current list plus the items already
						// removed, capped at the overall total. For example, 40 listed plus 70
						// removed against a total of 100 gives 100. iFR_RestoredCount holds the
						// done+error count carried in Manager.
						Updated_ListCount = cRestoreList.Count + Manager.Counter_colRemoved;
						if (Updated_ListCount > Manager.ENH_Total_Files_Count)
						{
							Updated_ListCount = Manager.ENH_Total_Files_Count;
						}
						iFR_RestoredCount = Manager.RES_Restore_Done_Count + Manager.RES_Restore_Error_Count;

						Manager.WriteLog("Updated_ListCount - " + Updated_ListCount, 4);
					}
					catch
					{

					}

					// No pipeline work happens until the list has items and file loading has
					// finished.
					if (Updated_ListCount > 0 && !Manager.ENH_LoadingFiles)
					{
						Manager.WriteLog("bShrinkDB - " + bShrinkDB, 4);

						if (bShrinkDB)
						{
							Shrink_DB();
							System.Threading.Thread.Sleep(1000);
							bShrinkDB = false;
						}

						if (!Manager.ENH_Batch) // ------- Unlimited logic
						{
							// Downloads are pending while done+error is below the list count, or
							// while base downloads lag behind BaseCount. RestoreLoop is started
							// only when no download is already running, so one tick never starts a
							// second download.
							if (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < cRestoreList.Count || cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
							{
								if (!cRestoreList.DownloadinProgress)
								{
									Manager.WriteLog("Step 0");
									RestoreLoop(cRestoreList);
								}
							}

							// Extraction lags when restored done+error is below downloaded
							// done+error. For example, 9+1 restored against 10+2 downloaded gives
							// 10 < 12, so one more restore is started unless decryption is
							// blocking.
							if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
							{
								try
								{
									Manager.WriteLog("Step 1");
									if (!Manager.bBlockingDecryption)
									{
										cRestoreList.IncrementExtractCount();

										StartRestore();
									}


								}
								catch (Exception ex)
								{
								}
							}
							else if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0 && cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)
							{
								// This point is reached when every downloaded item has been
								// processed, at least one item exists, and downloads cover the
								// whole list. Pending Exchange items are restored first, and
								// bExchRestoreinProgress keeps them from starting twice.
								Manager.WriteLog("Step 2");
								if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
								{
									bExchRestoreinProgress = true;
									ExchangeRestore();
								}
								else if (cRestoreList.ExchRestoreCount() == 0 && !bExchRestoreinProgress && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= cRestoreList.Count)
								{
									UpdateAllItems();

									OnRestoreFinished();

									// On errors, the counters are rewound so that failed items
									// count as not yet downloaded. For example, Count 20 with 17
									// done and 3 errors sets DownloadDoneCount to 17, so 17 < 20
									// makes downloads pending again.
									if (cRestoreList.RestoreErrorCount > 0 || hasExchangeRestoreErrors)
									{
										Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
										Manager.WriteLog("Retrying failed files(" + cRestoreList.RestoreErrorCount + ")...", 0);
										Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
										cRestoreList.DownloadinProgress = false;
										cRestoreList.RestoreErrorCount = 0;
										cRestoreList.DownloadDoneCount = cRestoreList.RestoreDoneCount;
										cRestoreList.DownloadErrorCount = 0;
										cRestoreList.BaseDownloadDoneCount = 0;
										cRestoreList.BaseDownloadErrorCount = 0;
										cRestoreList.SizeMismatchCount = 0;
										cRestoreList.NotRestoredSize = 0;
									}
									else
									{
										Manager.WriteLog("==> tmrRestore_Tick()");
										AddStatus(CultureText.sCompleteStatus);
										if (chkRestorePermissionFile.Checked)
										{
											RestorePermissionFiles();
										}
										if (cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress)
										{
											cRestoreList.Logout();
										}
									}

									// The run stops here whether it succeeded or is waiting for a
									// retry.
									tmrRestore.Enabled = false;

									if (!bSilentInterface)
									{
										btnRestore.Enabled = true;
									}

									if (lblStatus.Text.Trim() == CultureText.sCompleteStatus)
									{
										btnRestore.Enabled = false;
										lblFileProgress.ForeColor = Colors.FORE_COLOR_WHITE;
									}
									else
									{
										lblFileProgress.ForeColor = Colors.FORE_COLOR_WHITE;
									}

									// Leaves the control with only Add enabled and copies the
									// final status into the file-progress label.
									EnableControls(false);
									btnAdd.Enabled = true;
									btnRestore.Enabled = false;
									lblFileProgress.Text = lblStatus.Text;
									bRestoreinProgress = false;
									// The restart notice is shown or logged only once, because the
									// flag is cleared right after.
									if (Manager.bSysStateRestoreCompleted)
									{
										if (bSilentInterface)
										{
											Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
										}
										else
										{
											// ------- Added for Culture support.
											if (bLoadCustom)
											{
												MessageBox.Show(CultureText.s_SysstateRestore, CultureText.s_SysstateRestoreTitle, MessageBoxButtons.OK, MessageBoxIcon.Information);
											}
											else
											{
												MessageBox.Show("The Machine has to be restarted for the System State Restore to take effect.", "System State Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
											}
										}
										Manager.bSysStateRestoreCompleted = false;
									}
									// The retry timer takes over when this was the last batch and
									// the status does not start with "Restore Complete".
									if (Manager.ENH_LastBatch && !lblStatus.Text.StartsWith("Restore Complete"))
									{
										tmrRetryRestore.Enabled = true;
									}
								}
							}
						}
						else
						{
							// Batch mode: each pass works on one loaded batch, and totals are
							// checked against Manager.ENH_Total_Files_Count.
							log_Counters_Info(4);

							// Counters are reconciled when Manager asks for it, or when fewer
							// items are restored than have been removed. The current list is
							// copied to Manager.CollRestore before Adjust_Counters runs.
							if (Manager.Adjust_Counters || cRestoreList.RestoreDoneCount < Manager.Counter_colRemoved)
							{
								Manager.WriteLog("TMR-Checking Counters routine..", 4);
								Manager.CollRestore = cRestoreList.GetList;
								Manager.NullCounter_Extract = 0;
								Manager.NullCounter_Download = 0;
								Adjust_Counters(cRestoreList.Count);
							}

							// The overall processed count is this batch's done+error plus earlier
							// batches, capped at the total. For example, 30+2 here plus 60 earlier
							// gives 92.
							long lngAllSuccessAndError = cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount + iFR_RestoredCount;
							Manager.WriteLog("lngAllSuccessAndError - " + lngAllSuccessAndError, 4);
							if (lngAllSuccessAndError > Manager.ENH_Total_Files_Count)
							{
								lngAllSuccessAndError = Manager.ENH_Total_Files_Count;
							}

							Manager.FRestart = false;
							if (!Manager.FRestart && cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0 && lngAllSuccessAndError % Manager.ForceRestart_Limit == 0)
							{
							}

							// Download
							if (cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount < Updated_ListCount || cRestoreList.BaseDownloadDoneCount + cRestoreList.BaseDownloadErrorCount < cRestoreList.BaseCount)
							{
								// This matches the unlimited download check, but uses the capped
								// Updated_ListCount instead of the list count.
								if (!cRestoreList.DownloadinProgress)
								{
									Manager.WriteLog("TMR-Download routine..", 4);
									RestoreLoop(cRestoreList);
								}
							}

							// Extract
							if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount < cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
							{
								try
								{
									Manager.WriteLog("TMR-Extract routine..", 4);
									// Per-file progress is refreshed on each extraction tick, even
									// when decryption is blocking.
									Show_CurrentFile_Progress();
									if (!Manager.bBlockingDecryption)
									{
										Manager.WriteLog("ExtractCount - " + cRestoreList.ExtractCount, 4);
										StartRestore();
									}
								}
								catch (Exception ex)
								{
									Manager.WriteLog("Excp(Extract) - " + ex.Message);
								}
							}

							// Counters
							else if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount)
							{
								// If restored done+error exceeds downloaded done+error, the
								// counters are out of step and are rebuilt from the current list.
								Manager.WriteLog("TMR-Updating Counters routine..", 4);
								if (cRestoreList.RestoreDoneCount > 0)
								{
									Manager.WriteLog("RestoreDoneCount - " + cRestoreList.RestoreDoneCount, 4);
								}

								if (cRestoreList.RestoreErrorCount > 0)
								{
									Manager.WriteLog("RestoreErrorCount - " + cRestoreList.RestoreErrorCount, 4);
								}

								Manager.CollRestore = cRestoreList.GetList;
								Adjust_Counters(cRestoreList.Count);
							}
							else if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount > 0 && cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= Updated_ListCount)
							{
								// Every downloaded item in this batch has been processed. The
								// batch is now either finished, moved to the next batch, or
								// retried.
								Manager.WriteLog("TMR-Final/Error routine..", 4);
								if (Manager.Restored_DB_UpdateCount > 0)
								{
									Manager.WriteLog("Restored_DB_UpdateCount - " + Manager.Restored_DB_UpdateCount, 4);
								}
								if (Manager.RStatusUpdateCount > 0)
								{
									Manager.WriteLog("RStatusUpdateCount - " + Manager.RStatusUpdateCount, 4);
								}
								if (cRestoreList.ExchRestoreCount() == 0)
								{
									// Clears a stale Exchange flag once no Exchange items remain,
									// so the test below can end the batch.
									bExchRestoreinProgress = false;
								}
								Update_Progress();
								if (cRestoreList.ExchRestoreCount() > 0 && !bExchRestoreinProgress)
								{
									Manager.WriteLog("TMR-Exchange routine..", 4);
									bExchRestoreinProgress = true;
									ExchangeRestore();
								}
								else if (cRestoreList.ExchRestoreCount() == 0 && !bExchRestoreinProgress && cRestoreList.DownloadDoneCount + cRestoreList.DownloadErrorCount >= Updated_ListCount)
								{
									Manager.WriteLog("tRT-Step 3", 4);
									UpdateAllItems();
									if (cRestoreList.RestoreErrorCount <= 0 && !hasExchangeRestoreErrors)
									{
										Manager.WriteLog("tRT-Step 4", 4);
										if (!Manager.ENH_Batch)
										{
											if (chkRestorePermissionFile.Checked)
											{
												RestorePermissionFiles();
											}
											if (cRestoreList.FTPConnected() && !cRestoreList.DownloadinProgress)
											{
												cRestoreList.Logout();
											}
										}

									}
									Manager.WriteLog("ENH_Total_Files_Count - " + Manager.ENH_Total_Files_Count, 4);

									// The flag is set when the restored-files label equals the
									// total. Label text that cannot be converted leaves it false.
									var lngFilesRestored = false;
									try
									{
										long iFilesRestored = Convert.ToInt32(lblFilesRestored.Text);
										if (iFilesRestored == Manager.ENH_Total_Files_Count)
										{
											lngFilesRestored = true;
										}
									}
									catch
									{
									}

									// Success means the overall processed count equals the total,
									// or the label shows the total.
									if (lngAllSuccessAndError == Manager.ENH_Total_Files_Count || lngFilesRestored)
									{
										Manager.WriteLog("TMR-Success Routine", 4);
										Manager.ENH_LastBatch = true;
										tmrRestore.Enabled = false;
										if (!bSilentInterface)
										{
											btnRestore.Enabled = true;
										}

										// Full completion requires every file to be restored with
										// no errors across all batches. For example, 40 done now
										// plus 60 done earlier against a total of 100. Otherwise
										// any errors mark this as the last batch, so the retry
										// check below can fire.
										if (cRestoreList.RestoreDoneCount + Manager.RES_Restore_Done_Count == Manager.ENH_Total_Files_Count)
										{
											tmrRestore.Enabled = false;
											System.Threading.Thread.Sleep(1000);
											AddStatus(CultureText.sCompleteStatus);
											lblStatus.Text = CultureText.sCompleteStatus;

											lblFileProgress.Text = lblStatus.Text;
											Manager.Restore_Complete_Status = CultureText.sCompleteStatus;
											tmrRetryRestore.Enabled = false;
											Update_SetNames_Status(0, 0);
											System.Threading.Thread.Sleep(500);
											Manager.RESTORE_COMPLETED = true;
											Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
											Manager.WriteLog("Files Selected      : " + Manager.ENH_Total_Files_Count + " file(s)", 0);
											// The logged restored count is capped at the total and
											// is written only when this batch restored something.
											long lngRestoredCount = cRestoreList.RestoreDoneCount + Manager.RES_Restore_Done_Count;

											if (cRestoreList.RestoreDoneCount > 0)
											{
												if (lngRestoredCount > Manager.ENH_Total_Files_Count)
												{
													lngRestoredCount = Manager.ENH_Total_Files_Count;
												}

												Manager.WriteLog("Files Restored     : " + lngRestoredCount + " file(s)", 0);
											}
											Manager.WriteLog("---------------------------------------------------------------------------------------------", 0);
											if (lblStatus.Text.Trim() == CultureText.sCompleteStatus)
											{
												btnRestore.Enabled = false;
												lblFileProgress.ForeColor = Colors.FORE_COLOR_WHITE;
											}
											else
											{
												lblFileProgress.ForeColor = Colors.FORE_COLOR_WHITE;
											}

											btnRestore.Enabled = false;
											lblFileProgress.Text = lblStatus.Text;
											bRestoreinProgress = false;
											if (Manager.bSysStateRestoreCompleted)
											{
												if (bSilentInterface)
												{
													Manager.WriteLog("The Machine has to be restarted for the System State Restore to take effect.", 0);
												}
												else
												{
													// ------- Added for Culture support.
													if (bLoadCustom)
													{
														MessageBox.Show(CultureText.s_SysstateRestore, CultureText.s_SysstateRestoreTitle, MessageBoxButtons.OK, MessageBoxIcon.Information);
													}
													else
													{
														MessageBox.Show("The Machine has to be restarted for the System State Restore to take effect.", "System State Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
													}
												}
												Manager.bSysStateRestoreCompleted = false;
											}
											// Returning here leaves bOperationinProgress set and
											// skips the two UpdateAllItems calls below.
											return;
										}
										else
										{
											if (cRestoreList.RestoreErrorCount > 0)
											{
												Manager.ENH_LastBatch = true;
											}
										}

									}
									else if (cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == Updated_ListCount)
									{
										// The batch is fully processed but the total is not
										// reached. For example, Updated_ListCount 50 with 48 done
										// and 2 errors. The timer stops and
										// Manager.ENH_LoadNextBatch tells the loader to bring in
										// more files.
										Manager.WriteLog("TMR-Next Batch routine..", 4);

										cRestoreList.SizeMismatchCount = 0;
										cRestoreList.DownloadinProgress = false;
										tmrRestore.Enabled = false;
										bRestoreinProgress = false;
										AddStatus("Loading Next Batch ... ");
										Manager.ENH_LoadNextBatch = true;
									}

									// A retry starts only after the last batch, when errors exist
									// and done+error covers every selected file. The retry timer
									// then replaces this one.
									if (Manager.ENH_LastBatch && cRestoreList.RestoreErrorCount > 0 && cRestoreList.RestoreDoneCount + cRestoreList.RestoreErrorCount == Manager.ENH_Total_Files_Count)
									{
										Manager.WriteLog("TMR-Retry routine..", 4);
										Manager.RetryFailedFiles = true;
										tmrRetryRestore.Enabled = true;
										tmrRestore.Enabled = false;
									}
									else
									{
										Manager.WriteLog("tRT-Step 5", 4);
									}
								}
								else
								{
									Manager.WriteLog("tRT-Step 6");
								}
							}
							else
							{
								Manager.WriteLog("tRT-Step 7");
							}


						}

						// Refreshes the item display after any pipeline work on this tick.
						UpdateAllItems();
					}
				}

				UpdateAllItems();
			}
			catch (Exception ex)
			{
				// Exceptions are logged and not rethrown, so the guard flag is still cleared
				// below.
				Manager.WriteLog("Error in Timer_Event, Error: " + ex.Message, 0);
			}
			bOperationinProgress = false;
		}
	}
}
}
