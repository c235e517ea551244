/*
 * Restores the queued Exchange items on a worker thread. It reads the connection, decryption and
 * overwrite settings from the registry, opens an ExchangeBackup session, and then restores each
 * entry of cRestoreList.ExchangeList one at a time. Public folder paths use startRestore, and
 * other paths use initiateRestore followed by polling. Each item is logged, shown through Invoke
 * on AddThreadStatus, recorded with UpdateExchItems and removed from the list. Paths of successful
 * items are collected and their directories deleted at the end. The shared fields
 * hasExchangeRestoreErrors and bExchRestoreinProgress are set on exit, and bExchRestoreinProgress
 * is also set when the user cancels.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Net.NetworkInformation;
using System.Threading;
using Microsoft.Win32;
using System.IO;
using Microsoft.VisualBasic;


namespace Restore.UIControls
{
	public partial class RestoreUIControl : UserControl
	{
		#region Exchange
		/// <summary>
		/// Restores the queued Exchange items through an ExchangeBackup session, using connection
		/// and restore settings read from the Exchange Server plugin registry key. The state
		/// argument is not used.
		/// </summary>
		private void RestoreExchange(object state)
		{
			// Reloaded from cRestoreList after every item, so it never holds an item that has
			// already been removed.
			ArrayList arrList;
			// Collects directories to delete after the restores. The placeholder " " entry is
			// skipped when deleting.
			ArrayList arRestore = new ArrayList();

			string gExchDomain = null;
			string gExchFQDN = null;
			string gExchUsername = null;
			string gExchPassword = null;

			string encguid = "1";
			string gbOverwrite = "false";

			// Passed unchanged to both startRestore and initiateRestore for every item.
			bool bOverWrite = false;
			// Decides the final value of hasExchangeRestoreErrors once all items are done.
			bool bError = false;
			// Reset for each item, and set when the polling loop has already reported that item's
			// failure.
			bool bExchangeErr = false;
			// When true, a non-empty RestoreRecoverableError no longer marks an item as failed.
			bool b64Bit = false;

			ExchangeBackup.Session oExcBakSession = new ExchangeBackup.Session();

			//for deleting items after restoring from server filesystem
			arRestore.Add(" ");
			// With nothing queued, every step below is skipped, and the method only clears both
			// shared flags.
			if (cRestoreList.ExchRestoreCount() > 0)
			{
				RegistryKey oKey;
				RegistryKey oSubKey;
				oKey = Registry.LocalMachine;
				oSubKey = oKey.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Plugins\\Exchange Server");
				try
				{
					gExchDomain = oSubKey.GetValue("Domain").ToString();
					gExchFQDN = oSubKey.GetValue("FQDN").ToString();
					// EncryptionMethod selects the routine that decrypts the stored username and
					// password.
					encguid = oSubKey.GetValue("EncryptionMethod").ToString();
					// Any value other than "1" routes both the username and the password through
					// DecryptString.
					if (encguid == "1")
					{
						gExchUsername = StringDecrypt(oSubKey.GetValue("Username").ToString());
						gExchPassword = StringDecrypt(oSubKey.GetValue("Password").ToString());
					}
					else
					{
						gExchUsername = DecryptString(oSubKey.GetValue("Username").ToString());
						gExchPassword = DecryptString(oSubKey.GetValue("Password").ToString());
					}

					try
					{
						// A missing 64Bit value leaves b64Bit false, so recoverable errors are
						// then reported as failures.
						string s64Bit = oSubKey.GetValue("64Bit").ToString();
						if (s64Bit.ToLower() == "true")
						{
							b64Bit = true;
						}
					}
					catch (Exception)
					{ }

					// If RestoreOverwrite is missing, the exception is caught and overwriting
					// stays off. Any value read earlier in the try keeps the value it got, and any
					// value after the failure point stays null.
					gbOverwrite = oSubKey.GetValue("RestoreOverwrite").ToString();
					if (gbOverwrite.ToLower() == "true")
					{
						bOverWrite = true;
					}
				}
				catch (Exception)
				{ }

				try
				{
					// The session was created just above, so this check opens it on the first
					// pass.
					if (!oExcBakSession.IsOpened)
					{
						this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Connecting to Exchange Server" });
						oExcBakSession.Open(gExchFQDN, gExchDomain, gExchUsername, gExchPassword);
					}
				}
				catch (Exception ex)
				{
					// A failed Open is logged and flagged here. IsOpened then stays false, so the
					// login-failure branch below runs.
					Manager.WriteLog(("\n Error: " + ex.Message), 0);
					this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error: " + ex.Message });
					hasExchangeRestoreErrors = true;
					bError = true;
				}

				if (oExcBakSession.IsOpened)
				{
					arrList = cRestoreList.ExchangeList;
					IEnumerator enumExchList = arrList.GetEnumerator();
					while (enumExchList.MoveNext())
					{
						// The list is expected to hold plain strings. Each one is both the display
						// name and the path below the reference folder.
						string strExchObj = (string)enumExchList.Current;
						Manager.WriteLog(("Restore Exchange Item " + strExchObj), 0);
						bExchangeErr = false;
						// For example, "Public Folders\Docs" becomes a path ending in "Exchange
						// Server\Public Folders\Docs". The Contains test then sends that path to
						// startRestore.
						string strItemPath = System.IO.Path.Combine(Manager.AppendBS(Manager.RefPath) + "Exchange Server", strExchObj);
						Manager.WriteLog(("Restoring Exchange Objects: " + strExchObj), 0);
						this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Updating " + strExchObj });
						try
						{
							// Public folder restores run through the synchronous startRestore.
							// Other paths start with initiateRestore and are polled until they
							// finish.
							if (strItemPath.Contains("Exchange Server\\Public Folders"))
							{
								// A false return means the restore did not complete. The session's
								// error message is used as the reason.
								if (!oExcBakSession.startRestore(strItemPath, bOverWrite))
								{
									this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Update Failed, " + strExchObj });
									cRestoreList.UpdateExchItems(strExchObj, ("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreErrorMessage), logUploadError.ERR);
									cRestoreList.RemoveExchangeItem(strExchObj);
									Manager.WriteLog(("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreErrorMessage), 0);
									bError = true;
									hasExchangeRestoreErrors = true;
								}
								else if (oExcBakSession.hasRestoreErrors)
								{
									this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Update Failed, " + strExchObj });
									cRestoreList.UpdateExchItems(strExchObj, ("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreErrorMessage), logUploadError.ERR);
									cRestoreList.RemoveExchangeItem(strExchObj);
									Manager.WriteLog(("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreErrorMessage), 0);
									bError = true;
									// Clears the session's error state so that it does not carry
									// over to the next item.
									oExcBakSession.RestoreErrorMessage = "";
									oExcBakSession.hasRestoreErrors = false;
									hasExchangeRestoreErrors = true;
								}
								else if (!b64Bit && !string.IsNullOrEmpty(oExcBakSession.RestoreRecoverableError))
								{
									this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Update Failed, " + strExchObj });
									cRestoreList.UpdateExchItems(strExchObj, ("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreErrorMessage), logUploadError.ERR);
									cRestoreList.RemoveExchangeItem(strExchObj);
									Manager.WriteLog(("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreErrorMessage), 0);
									bError = true;
									oExcBakSession.RestoreErrorMessage = "";
									oExcBakSession.hasRestoreErrors = false;
									// All three error fields are cleared here, including the
									// recoverable one, before the next item runs.
									oExcBakSession.RestoreRecoverableError = null;
									hasExchangeRestoreErrors = true;
								}
								else
								{
									this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Update Successful, " + strExchObj });
									cRestoreList.RemoveExchangeItem(strExchObj);
									cRestoreList.UpdateExchItems(strExchObj, "Exchange Server Folder Restore Finished Successfully.", logUploadError.SUCCESS);
									// The Contains check keeps a path from being queued twice for
									// deletion.
									if (!arRestore.Contains(strItemPath))
									{
										arRestore.Add(strItemPath);
									}
								}
							}
							else
							{
								// Starts the restore and returns. Completion is tracked through
								// isRestoreRunning and isRestoreSuccess.
								oExcBakSession.initiateRestore(strItemPath, bOverWrite);
								// Errors raised during polling are reported inside the loop and
								// set bExchangeErr, so the not-successful branch below does not
								// report them a second time.
								while (oExcBakSession.isRestoreRunning)
								{
									// Cancelling returns at once. The collected directories are
									// not deleted and hasExchangeRestoreErrors is left as it was.
									if (Manager.ProcessCancelled == true)
									{
										this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Restore Cancelled" });
										bExchRestoreinProgress = false;
										return;
									}

									// Errors can arrive while the restore runs. Each one is
									// reported and then cleared, so a later error on the same item
									// is reported again.
									if (oExcBakSession.hasRestoreErrors)
									{
										cRestoreList.UpdateExchItems(strExchObj, ("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreErrorMessage), logUploadError.ERR);
										this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Update Failed, " + strExchObj });
										cRestoreList.RemoveExchangeItem(strExchObj);
										Manager.WriteLog(("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreErrorMessage), 0);
										bError = true;
										oExcBakSession.RestoreErrorMessage = "";
										oExcBakSession.hasRestoreErrors = false;
										bExchangeErr = true;
										hasExchangeRestoreErrors = true;
									}
								}

								// Read only after polling stops. A success that carries a
								// recoverable error still counts as a partial failure unless 64Bit
								// is set.
								if (oExcBakSession.isRestoreSuccess)
								{
									if (!b64Bit && !string.IsNullOrEmpty(oExcBakSession.RestoreRecoverableError))
									{
										cRestoreList.UpdateExchItems(strExchObj, ("Exchange Server Folder Restore Partially Failed, Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreRecoverableError), logUploadError.ERR);
										this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Update Failed, " + strExchObj });
										cRestoreList.RemoveExchangeItem(strExchObj);
										Manager.WriteLog(("Exchange Server Folder Restore Partially Failed, Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreRecoverableError), 0);
										bError = true;
										oExcBakSession.RestoreErrorMessage = "";
										oExcBakSession.hasRestoreErrors = false;
										oExcBakSession.RestoreRecoverableError = null;
										bExchangeErr = true;
										hasExchangeRestoreErrors = true;
									}
									else
									{
										this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Update Successful, " + strExchObj });
										cRestoreList.RemoveExchangeItem(strExchObj);
										cRestoreList.UpdateExchItems(strExchObj, "Exchange Server Folder Restore Finished Successfully.", logUploadError.SUCCESS);
										if (!arRestore.Contains(strItemPath))
										{
											arRestore.Add(strItemPath);
										}
									}
								}
								else if (!bExchangeErr)
								{
									cRestoreList.UpdateExchItems(strExchObj, ("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreErrorMessage), logUploadError.ERR);
									this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Update Failed, " + strExchObj });
									cRestoreList.RemoveExchangeItem(strExchObj);
									Manager.WriteLog(("Exchange Server Folder Restore Failed(Not Reported), Path(" + strExchObj + ") Reason: " + oExcBakSession.RestoreErrorMessage), 0);
									bError = true;
									oExcBakSession.RestoreErrorMessage = "";
									oExcBakSession.hasRestoreErrors = false;
									hasExchangeRestoreErrors = true;
								}
							}
						}
						catch (Exception ex)
						{
							// An exception drops the item from the queue but does not call
							// UpdateExchItems or set bError.
							cRestoreList.RemoveExchangeItem(strExchObj);
							this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error in Updating Exchange Objects,Error: " + ex.Message });
							hasExchangeRestoreErrors = true;
						}
						// As in the 2010 path, the list is read again after each item because
						// items are removed while the loop runs.
						arrList = cRestoreList.ExchangeList;
						// A new enumerator over the refreshed list resumes with whatever items
						// remain.
						enumExchList = arrList.GetEnumerator();
					}
				}
				else
				{
					// Login failure: every queued item is marked "Exchange Server Login Failed"
					// and removed.
					Manager.WriteLog(("\n Error: " + oExcBakSession.SessionError), 0);
					this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error: " + oExcBakSession.SessionError });
					bError = true;
					arrList = cRestoreList.ExchangeList;
					foreach (string strExchObj in arrList)
					{
						cRestoreList.UpdateExchItems(strExchObj, "Exchange Server Login Failed", logUploadError.ERR);
						cRestoreList.RemoveExchangeItem(strExchObj);
						if (!arRestore.Contains(strExchObj))
						{
							// These entries are item names, not the combined paths used on the
							// success branches.
							arRestore.Add(strExchObj);
						}
					}
					// Waits 10 seconds after a failed session open before cleanup and return.
					Thread.Sleep(10000);
				}

				// Directory.Delete without the recursive flag removes only empty directories. Any
				// exception, such as for a non-empty or missing folder, is ignored.
				foreach (string item in arRestore)
				{
					try
					{
						Manager.WriteLog(("Delete Item: " + item), 0);
						if (item != " ")
							System.IO.Directory.Delete(item);
					}
					catch (Exception)
					{
					}
				}
			}

			// The final value comes from bError alone and replaces whatever the item branches set
			// on hasExchangeRestoreErrors.
			if (bError == true)
			{
				hasExchangeRestoreErrors = true;
			}
			else
			{
				hasExchangeRestoreErrors = false;
			}
			// Cleared on every normal exit, and separately on the cancel path.
			bExchRestoreinProgress = false;
		}
		#endregion


	}
}
