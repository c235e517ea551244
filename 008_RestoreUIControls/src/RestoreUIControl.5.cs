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
		#region Exchange 2010
		/// <summary>
		/// Restores the Exchange items queued in cRestoreList, either through an RBExch2010 session
		/// or, when bExch2010Redirect is set, by copying each item's files as PST files under
		/// Exch2010RedirectLocation. Each item gets a result in cRestoreList, and its temporary
		/// folder under the reference path is deleted afterwards.
		/// </summary>
		private void RestoreExch2010(string strExch)
		{
			ArrayList arrList;
			ArrayList arRestore = new ArrayList();
			string gExchServer = null;
			string gExchUsername = null;
			string gExchPassword = null;
			string encguid = "1";
			bool bError = false;
			bool bDExchangeDn = false;
			string sDExchangeDn = "";
			if (!bExch2010Redirect)
			{
				try
				{
					rExch2010 = new RBExch2010.session();
					rExch2010.IsRestore = true;
					rExch2010.RestoreLog = Manager.LogFile;
				}
				catch (Exception ex)
				{
					Manager.WriteLog(("Error in creating Exchange Session: " + ex.Message), 0);
					this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error: " + ex.Message });
					hasExchangeRestoreErrors = true;
					bError = true;
				}
				
				//for deleting items after restoring from server filesystem
				arRestore.Add(" ");
				if (cRestoreList.ExchRestoreCount() > 0)
				{
					RegistryKey oKey;
					RegistryKey oSubKey;
					oKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
					oSubKey = oKey.OpenSubKey("Software\\Quantum Tech, Inc.\\QuadaVio\\Plugins\\Exchange Server");
					try
					{
						gExchServer = oSubKey.GetValue("ServerName").ToString();
						// encguid is set to "1" at the top of this method, so StringDecrypt is the
						// routine used here.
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
							sDExchangeDn = oSubKey.GetValue("DExchDn").ToString();
							if (sDExchangeDn.ToLower() == "true")
							{
								bDExchangeDn = true;
							}
						}
						catch (Exception)
						{ }
						

						// When DExchDn is "true" the stored username is used as is; otherwise it
						// goes through GetUSerNameforExch2010. A missing DExchDn value throws
						// inside the inner try and leaves the conversion on.
						if (!bDExchangeDn)
						{
							gExchUsername = GetUSerNameforExch2010(gExchUsername);
						}
					}
					catch (Exception ex)
					{
						Manager.WriteLog(("Error in reading Exchange Server Connection parameters: " + ex.Message), 0);
					}

					

					try
					{
						// gExch2010Connected persists between calls, so a session that is already
						// connected is reused without reconnecting.
						if (!gExch2010Connected)
						{
							this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Connecting to Exchange Server" });

							rExch2010.ExchServerName = gExchServer;
							rExch2010.ExchUsername = gExchUsername;
							rExch2010.ExchPassword = gExchPassword;

							string strBkpLoc = AppendBS(strRefpath) + "Exchange Server";
							rExch2010.ExchTemp = AppendBS(strBkpLoc);
							rExch2010.LogLevel = 2;
							rExch2010.Version = "V11.3.0";

							// An empty server list counts as a failed login; any non-empty result
							// counts as connected.
							string strExchangeServers = rExch2010.GetExchangeServers();

							if (strExchangeServers != "")
							{
								gExch2010Connected = true;
							}
							else
							{
								gExch2010Connected = false;
								Manager.WriteLog(("\n Error connecting to Exchange " + strExch + ": " + rExch2010.Messages()), 0);
								this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error connecting to Exchange Server" });
								hasExchangeRestoreErrors = true;
								bError = true;
							}
						}
					}
					catch (Exception ex)
					{
						Manager.WriteLog(("\n Error: " + ex.Message), 0);
						this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error: " + ex.Message });
						hasExchangeRestoreErrors = true;
						bError = true;
					}

					if (gExch2010Connected)
					{
						arrList = cRestoreList.ExchangeList;
						IEnumerator enumExchList = arrList.GetEnumerator();
						while (enumExchList.MoveNext())
						{
							string strExchObj = (string)enumExchList.Current;
							Manager.WriteLog(("Restore Exchange Item " + strExchObj), 0);
							string strItemPath = System.IO.Path.Combine(Manager.AppendBS(Manager.RefPath) + "Exchange Server", strExchObj);
							Manager.WriteLog(("Item path: " + strItemPath), 0);
							this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Updating " + strExchObj });
							try
							{
								string[] arrFiles = System.IO.Directory.GetFiles(strItemPath);
								foreach (string strFilePath in arrFiles)
								{
									rExch2010.StartRestore(strExchObj, strItemPath, FileNameOnly(strFilePath));

									// Polls until the session finishes this file. Cancelling
									// returns right away, which skips the folder cleanup and the
									// final error-flag update.
									while (rExch2010.isRestoreRunning())
									{
										if (Manager.ProcessCancelled == true)
										{
											this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Restore Cancelled" });
											bExchRestoreinProgress = false;
											return;
										}

										// The flag is cleared after it is reported, so each error
										// is logged once while polling goes on.
										if (rExch2010.hasRestoreErrors)
										{
											cRestoreList.UpdateExchItems(strExchObj, ("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + rExch2010.sessionerror()), logUploadError.ERR);
											this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Update Failed, " + strExchObj });
											cRestoreList.RemoveExchangeItem(strExchObj);
											Manager.WriteLog(("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + rExch2010.sessionerror()), 0);
											bError = true;
											rExch2010.hasRestoreErrors = false;
											hasExchangeRestoreErrors = true;
										}
									}
								}

								// Success is checked once, after the last file of the item, so it
								// reflects the session state at that point.
								if (rExch2010.isRestoreSucessful() == true)
								{
									cRestoreList.UpdateExchItems(strExchObj, "Exchange Server Folder Restore Finished Successfully.", logUploadError.SUCCESS);
									this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Update Successful, " + strExchObj });
									cRestoreList.RemoveExchangeItem(strExchObj);
									bError = false;
									rExch2010.hasRestoreErrors = false;
									hasExchangeRestoreErrors = true;
									try
									{
										if (arRestore.Count > 0)
										{
											if (!arRestore.Contains(strItemPath))
											{
												arRestore.Add(strItemPath);
											}
										}
										else
										{
											arRestore.Add(strItemPath);
										}}
									catch (Exception ex)
									{
									}									
								}

								else
								{
									cRestoreList.UpdateExchItems(strExchObj, ("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + rExch2010.sessionerror()), logUploadError.ERR);
									this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Update Failed, " + strExchObj });
									cRestoreList.RemoveExchangeItem(strExchObj);
									Manager.WriteLog(("Exchange Server Folder Restore Failed, Path(" + strExchObj + ") Reason: " + rExch2010.sessionerror()), 0);
									bError = true;
									rExch2010.hasRestoreErrors = false;
									hasExchangeRestoreErrors = true;
								}
							}
							catch (Exception ex)
							{
								cRestoreList.RemoveExchangeItem(strExchObj);
								this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error in Updating Exchange Objects,Error: " + ex.Message });
								hasExchangeRestoreErrors = true;
							}
							// Items are taken out of cRestoreList while this loop runs, so the
							// list is read again and a new enumerator started after each item.
							// This only ends because every path through the body calls
							// RemoveExchangeItem; a path that skips it would restore the same item
							// again and again.
							arrList = cRestoreList.ExchangeList;
							enumExchList = arrList.GetEnumerator();
						}
					}
					else
					{
						Manager.WriteLog(("\n Error: Error connecting to Exchange Server"), 0);
						this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error: Error connecting to Exchange Server" });
						bError = true;
						arrList = cRestoreList.ExchangeList;
						// Every queued item is marked as failed and removed, so the queue is empty
						// when the method ends.
						foreach (string strExchObj in arrList)
						{
							cRestoreList.UpdateExchItems(strExchObj, "Exchange Server Login Failed", logUploadError.ERR);
							cRestoreList.RemoveExchangeItem(strExchObj);
							if (arRestore.Count > 0)
							{
								if (!arRestore.Contains(strExchObj))
								{
									arRestore.Add(strExchObj);
								}
							}
							else
							{
								arRestore.Add(strExchObj);
							}
						}
						// Waits 10 seconds after a login failure before cleanup and return.
						Thread.Sleep(10000);
					}
					 // Deletes recursively. Errors are ignored so that one locked folder does not
					 // stop the rest from being removed.
					 foreach (string item in arRestore)
						 {
							 try
							 {
								 Manager.WriteLog(("Delete Item: " + item), 0);
								 if (item != " ")							 
									System.IO.Directory.Delete(item, true);
							 }
							 catch (Exception exc)
							 {
							 }
						 }
					
				}
			}

			else //-----------------for Exchange 2010 mailbox redirection
			{
				//For deleting items after restoring from server file system
				arRestore.Add(" ");
				if (cRestoreList.ExchRestoreCount() > 0)
				{
					try
					{
						this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Restoring Exchange data to PST format" });
						arrList = cRestoreList.ExchangeList;

						foreach (string strExchObj in arrList)
						{
							Manager.WriteLog(("Restore Exchange Item " + strExchObj), 0);

							string strItemPath = System.IO.Path.Combine(Manager.AppendBS(Manager.RefPath) + "Exchange Server", strExchObj);

							Manager.WriteLog(("Item path: " + strItemPath), 0);

							try
							{
								string[] arrFiles = System.IO.Directory.GetFiles(strItemPath);
								foreach (string strFilePath in arrFiles)
								{
									string strFilePathonly = FileNameOnly(strFilePath);

									// The file name is split on "." and the first two parts form
									// the PST name. For example "box.edb" becomes "box_edb.pst"
									// under the item's subfolder of the redirect location. A name
									// without a dot has no second part, so strtemp[1] throws and
									// the per-item catch reports the item as failed.
									string[] strtemp = Strings.Split(strFilePathonly, ".", -1, CompareMethod.Text);

									string strFilePathfinal = System.IO.Path.Combine(Manager.AppendBS(strItemPath), strFilePathonly);
									string strPathfinal = AppendBS(System.IO.Path.Combine(AppendBS(Exch2010RedirectLocation), strExchObj)) + strtemp[0] + ".pst";

									string strPst = strtemp[1].ToString();
									strPst = strPst.Replace(".rbexag", ".pst");

									strPst = strtemp[0] + "_" + strPst;
									strPst = AppendBS(System.IO.Path.Combine(AppendBS(Exch2010RedirectLocation), strExchObj)) + strPst + ".pst";
									Manager.WriteLog("str: " + strPst, 0);

									// Replaces the destination built above with the name that
									// includes the second part of the file name.
									strPathfinal = strPst;

									Manager.WriteLog("                                                                                        ", 0);
									Manager.WriteLog(("Complete path: " + strFilePathfinal), 0);
									Manager.WriteLog(("Destination path: " + strPathfinal), 0);
									this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Updating " + strExchObj });

									// The redirect location itself is never created here; only the
									// per-item subfolder beneath it is.
									if (System.IO.Directory.Exists(Exch2010RedirectLocation))
									{
										if (!System.IO.Directory.Exists(System.IO.Path.Combine(AppendBS(Exch2010RedirectLocation), strExchObj)))
										{
											System.IO.Directory.CreateDirectory(System.IO.Path.Combine(AppendBS(Exch2010RedirectLocation), strExchObj));
										}

										// An existing PST with the same name is overwritten.
										System.IO.File.Copy(strFilePathfinal, strPathfinal, true);

										if (System.IO.File.Exists(strPathfinal))
										{
											try
											{
												if (arRestore.Count > 0)
												{
													if (!arRestore.Contains(strItemPath))
													{
														arRestore.Add(strItemPath);
													}
												}
												else
												{
													arRestore.Add(strItemPath);
												}}
											catch (Exception ex)
											{
											}
											// Moves on to the next file. The item is reported as
											// successful only after all of its files are copied.
											continue;
										}
										else
										{
											this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Copy Failed, " + strExchObj });
											cRestoreList.UpdateExchItems(strExchObj, "Exchange Item Copy Failed.", logUploadError.ERR);
											cRestoreList.RemoveExchangeItem(strExchObj);
											bError = true;
											hasExchangeRestoreErrors = true;
										}
									}
									else
									{
										cRestoreList.UpdateExchItems(strExchObj, "Exchange Item restore failed. Redirected path does not exist.", logUploadError.ERR);
										Manager.WriteLog("Exchange Redirected path does not exist.", 0);
										cRestoreList.RemoveExchangeItem(strExchObj);
										bError = true;
										hasExchangeRestoreErrors = true;
									}

								}
								// bError is shared by all items in this call, so after any earlier
								// failure no later item is marked successful here.
								if (bError == false)
								{
									cRestoreList.UpdateExchItems(strExchObj, "Exchange Server Folder Restore Finished Successfully.", logUploadError.SUCCESS);
									this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Copy Successful, " + strExchObj });
									cRestoreList.RemoveExchangeItem(strExchObj);
									bError = false;
								}
							}
							catch (Exception ex)
							{
								cRestoreList.UpdateExchItems(strExchObj, ("Exchange Item Restore Failed, Path(" + strExchObj + ") Reason: " + ex.Message), logUploadError.ERR);
								cRestoreList.RemoveExchangeItem(strExchObj);
								Manager.WriteLog(("Error in Restoring Exchange Objects,Error: " + ex.Message), 0);
								this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error in Restoring Exchange Objects,Error: " + ex.Message });
								hasExchangeRestoreErrors = true;
							}
						}
						// Any exception outside the per-item handling is swallowed, and cleanup
						// still runs.
						arrList = cRestoreList.ExchangeList;
					}
					catch (Exception ex)
					{
					}
					
					foreach (string item in arRestore)
					{
						try
						{
							Manager.WriteLog(("Delete Item: " + item), 0);
							if (item != " ")
								System.IO.Directory.Delete(item, true);
						}
						catch (Exception exc)
						{
						}
					}
				}
			}
			
			// The final value depends only on bError. It replaces any value of
			// hasExchangeRestoreErrors set earlier in this call.
			if (bError == true)
			{
				hasExchangeRestoreErrors = true;
			}

			else
			{
				hasExchangeRestoreErrors = false;
			}

			bExchRestoreinProgress = false;
		}

		#endregion

		#region Exchange
		/// <summary>
		/// Restores the queued Exchange items through an ExchangeBackup session, using connection
		/// and restore settings read from the Exchange Server plugin registry key. The state
		/// argument is not used.
		/// </summary>
		private void RestoreExchange(object state)
		{
			ArrayList arrList;
			ArrayList arRestore = new ArrayList();

			string gExchDomain = null;
			string gExchFQDN = null;
			string gExchUsername = null;
			string gExchPassword = null;

			string encguid = "1";
			string gbOverwrite = "false";

			bool bOverWrite = false;
			bool bError = false;
			bool bExchangeErr = false;
			bool b64Bit = false;

			ExchangeBackup.Session oExcBakSession = new ExchangeBackup.Session();

			//for deleting items after restoring from server filesystem
			arRestore.Add(" ");
			if (cRestoreList.ExchRestoreCount() > 0)
			{
				RegistryKey oKey;
				RegistryKey oSubKey;
				oKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
				oSubKey = oKey.OpenSubKey("Software\\Quantum Tech, Inc.\\QuadaVio\\Plugins\\Exchange Server");
				try
				{
					gExchDomain = oSubKey.GetValue("Domain").ToString();
					gExchFQDN = oSubKey.GetValue("FQDN").ToString();
					// EncryptionMethod selects the routine that decrypts the stored username and
					// password.
					encguid = oSubKey.GetValue("EncryptionMethod").ToString();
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
					if (!oExcBakSession.IsOpened)
					{
						this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Connecting to Exchange Server" });
						oExcBakSession.Open(gExchFQDN, gExchDomain, gExchUsername, gExchPassword);
					}
				}
				catch (Exception ex)
				{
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
						string strExchObj = (string)enumExchList.Current;
						Manager.WriteLog(("Restore Exchange Item " + strExchObj), 0);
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
									oExcBakSession.RestoreRecoverableError = null;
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
							else
							{
								oExcBakSession.initiateRestore(strItemPath, bOverWrite);
								// Errors raised during polling are reported inside the loop and
								// set bExchangeErr, so the not-successful branch below does not
								// report them a second time.
								while (oExcBakSession.isRestoreRunning)
								{
									if (Manager.ProcessCancelled == true)
									{
										this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Restore Cancelled" });
										bExchRestoreinProgress = false;
										return;
									}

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
							cRestoreList.RemoveExchangeItem(strExchObj);
							this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error in Updating Exchange Objects,Error: " + ex.Message });
							hasExchangeRestoreErrors = true;
						}
						// As in the 2010 path, the list is read again after each item because
						// items are removed while the loop runs.
						arrList = cRestoreList.ExchangeList;
						enumExchList = arrList.GetEnumerator();
					}
				}
				else
				{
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
							arRestore.Add(strExchObj);
						}
					}
					// Waits 10 seconds after a failed session open before cleanup and return.
					Thread.Sleep(10000);
				}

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

			if (bError == true)
			{
				hasExchangeRestoreErrors = true;
			}
			else
			{
				hasExchangeRestoreErrors = false;
			}
			bExchRestoreinProgress = false;
		}
		#endregion


	}
}
