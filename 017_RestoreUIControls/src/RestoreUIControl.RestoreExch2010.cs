/*
 * Restores the Exchange 2010 items queued in cRestoreList in one of two ways chosen by
 * bExch2010Redirect. One way connects an RBExch2010 session with connection settings read from the
 * registry and feeds it each backed-up file. The other copies each backed-up file as a .pst under
 * Exch2010RedirectLocation. Every item is reported through UpdateExchItems (code 4 for success, 5
 * for failure) and then passed to RemoveExchangeItem. Status lines go through Invoke so
 * AddThreadStatus runs on the control's UI thread. Folders of finished items are deleted
 * recursively at the end, and the field-level flags hasExchangeRestoreErrors and
 * bExchRestoreinProgress are set on the way out.
 */
using System;
using System.IO;
using System.Net.Mail;
using System.Data;
using System.Threading;
using System.Collections;   // Arraylist
using System.Windows.Forms;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using Microsoft.VisualBasic;
using ADODB;

namespace Restore.UIControls
{
	public partial class RestoreUIControl : System.Windows.Forms.UserControl
	{
		private void RestoreExch2010(string strExch)
		{

			ArrayList cBackupList;
			ArrayList removeDirList = new ArrayList();
			string server=null;
			string user=null;
			string pass=null;
			// Fixed to "1" here, so only the StringDecrypt branch below runs for the stored
			// username and password.
			string strEncMethod="1";
			// Local failure flag for this call; the block at the end copies it into
			// hasExchangeRestoreErrors.
			bool hasRestoreErrors = false;


			Manager.WriteLog("CALLING RestoreExch2010().." + strExch);

			bool bsExchDn = false;

			string s_dExchDn = "";
			
			Manager.WriteLog("Exch2010Redirect - "+bExch2010Redirect);


			// With redirect off, items are restored through the live session; with it on, backup
			// files are only copied as .pst files and no session is created.
			if (!bExch2010Redirect)
			{

				try
				{
					// A fresh session is built on every call, and clearing gExch2010Connected
					// forces the connect step further down to run for it. If the constructor
					// throws, rExch2010 is not reassigned, so that connect step works on whatever
					// object it held before.
					gExch2010Connected = false;
					rExch2010 = new RBExch2010.session();
					rExch2010.IsRestore = true;
					rExch2010.RestoreLog = Manager.LogFile;
				}
				catch(Exception e)
				{
					Manager.WriteLog("Error in creating Exchange Session: " + e.Message , 0);
					UpdateStatus uStatus = new UpdateStatus(AddThreadStatus);
					this.Invoke(uStatus, new Object[]{"Error: " +e.Message});
					this.hasExchangeRestoreErrors = true;
					hasRestoreErrors = true;
				}

				// The single space is a placeholder so Count is never zero; the deletion loop
				// skips it by comparing against " ".
				removeDirList.Add(" ");

				// With nothing queued, no connection is made, no folders are deleted, and only the
				// final flag update runs.
				if(this.cRestoreList.ExchRestoreCount() > 0) 
				{
					RegistryKey LM = Registry.LocalMachine;
					// OpenSubKey returns null when the key is missing, so the GetValue calls below
					// then throw. That exception lands in the catch further down and leaves
					// server, user and pass null.
					RegistryKey subkey = LM.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server");

				

					try
					{
						server = subkey.GetValue("ServerName").ToString();
					
						if(strEncMethod == "1")
						{
							user = StringDecrypt(subkey.GetValue("Username").ToString());
							pass = StringDecrypt(subkey.GetValue("Password").ToString());
						}
						else
						{
							user = DecryptString(subkey.GetValue("Username").ToString());
							pass = DecryptString(subkey.GetValue("Password").ToString());
						}

						try
						{	
							// A missing DExchDn value makes ToString throw; the empty catch keeps
							// bsExchDn false, so the name is then passed through
							// GetUSerNameforExch2010.
							s_dExchDn = subkey.GetValue("DExchDn").ToString();
							if (s_dExchDn.ToLower() == "true")
							{
								bsExchDn = true;
							}
						}
						catch(Exception ex)
						{								
						}
						
						if(!bsExchDn)
						{
							user = GetUSerNameforExch2010(user);	
						}
						Manager.WriteLog("RestoreExch2010() => : bsExchDn : " + bsExchDn.ToString(),0);
						Manager.WriteLog("RestoreExch2010() => : strUser : " + user.ToString(),0);

						// Drops one trailing backslash, for example "DOMAIN\" becomes "DOMAIN". An
						// empty user makes Substring throw, which is caught below and leaves the
						// name as it was.
						if(user.Substring(user.Length -1,1) == @"\")
						{
							user = user.Substring(0,user.Length -1);
							Manager.WriteLog("RestoreExch2010() => : strUser(1) : " + user,0);
						}

					}
					catch(Exception e)
					{
						Manager.WriteLog("Error in reading Exchange Server Connection parameters: " + e.Message, 0);
                     	
					}
					
				
					try
					{
						// gExch2010Connected is reset when a new session is created above, so each
						// new session is set up and connected here.
						if(!gExch2010Connected)
						{
							UpdateStatus uStatus = new UpdateStatus(AddThreadStatus);
							this.Invoke(uStatus, new Object[]{"Connecting to Exchange Server"});
							rExch2010.ExchServerName = server;
							rExch2010.ExchUsername = user;
							rExch2010.ExchPassword = pass;
							string saveTemp = AppendBS(this.strRefpath) + "Exchange Server";
							rExch2010.ExchTemp = AppendBS(saveTemp);
							rExch2010.LogLevel = 2;
							rExch2010.Version = "V11.3.0";
					              
							// A non-empty reply from GetExchangeServers is the only test of a
							// working connection; an empty string counts as a login failure.
							string resultStr = rExch2010.GetExchangeServers();

							if(resultStr != "")
							{
								gExch2010Connected = true;
							}
							else
							{
								gExch2010Connected = false;
								Manager.WriteLog("\n Error connecting to Exchange " + strExch + ": " + rExch2010.Messages() , 0);
								UpdateStatus uStatus2 = new UpdateStatus(AddThreadStatus);
								this.Invoke(uStatus2, new Object[]{"Error connecting to Exchange Server"});
								this.hasExchangeRestoreErrors = true;
								hasRestoreErrors = true;
							}
						
						}
					}
					catch(Exception e)
					{
						Manager.WriteLog("\n Error: " + e.Message , 0);
						UpdateStatus uStatus = new UpdateStatus(AddThreadStatus);
						this.Invoke(uStatus, new Object[]{"Error: " +e.Message});
						this.hasExchangeRestoreErrors = true;
						hasRestoreErrors = true;
					}

				
					if(gExch2010Connected)
					{
						// Each pass takes the first item from the enumerator, then re-fetches
						// ExchangeList and a new enumerator at the end of the loop body. An
						// ArrayList enumerator throws InvalidOperationException once its list has
						// changed, and the items handled here have been passed to
						// RemoveExchangeItem.
						cBackupList = cRestoreList.ExchangeList;

						IEnumerator myEnumerator = cBackupList.GetEnumerator();
						string sCurItem = string.Empty;
						while ( myEnumerator.MoveNext() ) 
						{
							string sExchItem = (string)myEnumerator.Current;
							Manager.WriteLog("Restore Exchange Item " + sExchItem, 0);
							Manager.WriteLog("Manager.RefPath(1) : " + Manager.RefPath.ToString(), 0);
							Manager.WriteLog("sExchItem : " + sExchItem.ToString() ,0);
							Manager.WriteLog("sCurItem : " + sCurItem.ToString() ,0);

							// Items that already carry the "Exchange Server\Exchange Server"
							// segment are joined straight onto RefPath; others get an "Exchange
							// Server" folder in between. For example, RefPath "D:\Ref" and item
							// "Mbx1" give "D:\Ref\Exchange Server\Mbx1", assuming AppendBS adds
							// the separator.
							if(sExchItem.Contains(@"Exchange Server\Exchange Server"))
							{
								sCurItem = Path.Combine(Manager.AppendBS(Manager.RefPath) , sExchItem);
							}
							else
							{
								sCurItem = Path.Combine(Manager.AppendBS(Manager.RefPath)  + "Exchange Server", sExchItem);
							}

							


							Manager.WriteLog("Item path(2) : " + sCurItem,0);
                    
							UpdateStatus uStatus = new UpdateStatus(AddThreadStatus);
							this.Invoke(uStatus, new Object[]{"Updating " + sExchItem});
							try
							{
                       
								// A missing folder makes GetFiles throw; the catch below removes
								// the item without an UpdateExchItems status and without setting
								// the local flag.
								string[] filename = Directory.GetFiles(sCurItem);
								foreach(string file in filename)
								{
									Manager.WriteLog("Filename - " + file);
									Manager.WriteLog("[DEBUG] Restoring file: " + file, 0);

									// One restore is started per file, and the loop below polls
									// the session until it stops; only one file is in flight at a
									// time.
									rExch2010.StartRestore(sExchItem , sCurItem , FileNameOnly(file));
									Manager.WriteLog("FileNameOnly(filename) : " + FileNameOnly(file).ToString(), 0);
									Manager.WriteLog("Phase - 1");
							
									while(rExch2010.isRestoreRunning())
									{
										Manager.WriteLog("Phase - 2");
										// Cancelling returns at once, so the folder deletion and
										// the final flag update at the end of the method are
										// skipped for this call.
										if(Manager.ProcessCancelled)
										{
											Manager.WriteLog("Phase - 3");
											UpdateStatus uStatus2 = new UpdateStatus(AddThreadStatus);
											this.Invoke(uStatus2, new Object[]{"Restore Cancelled"});
								
											bExchRestoreinProgress = false;
											return;
										}

										// Errors are handled while still polling. The session flag
										// is cleared so the same failure is not reported again on
										// the next poll, and the current file keeps running until
										// isRestoreRunning is false.
										if(rExch2010.hasRestoreErrors)
										{
											Manager.WriteLog("Phase - 4");
											this.cRestoreList.UpdateExchItems(sExchItem,"Exchange Server Folder Restore Failed, Path(" + sExchItem  + ") Reason: " + rExch2010.sessionerror() ,5);
											UpdateStatus uStatus2 = new UpdateStatus(AddThreadStatus);
											this.Invoke(uStatus2, new Object[]{"Update Failed, " +sExchItem});
											this.cRestoreList.RemoveExchangeItem(sExchItem);
											Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + sExchItem  + ") Reason: " + rExch2010.sessionerror(), 0);
											hasRestoreErrors = true;
											rExch2010.hasRestoreErrors = false;
											this.hasExchangeRestoreErrors = true;
								
										}
									}
								}

								Manager.WriteLog("Phase - 5");

								// The session is asked only once, after all files of the item. The
								// outcome therefore reflects its state after the last file, and an
								// item already failed above can be reported again here.
								if(rExch2010.isRestoreSucessful())
								{
									Manager.WriteLog("Phase - 6");
									this.cRestoreList.UpdateExchItems(sExchItem, "Exchange Server Folder Restore Finished Successfully.",4);
						
									UpdateStatus uStatus2 = new UpdateStatus(AddThreadStatus);
									this.Invoke(uStatus2,new Object[]{"Update Successful, " + sExchItem} );
									this.cRestoreList.RemoveExchangeItem(sExchItem);
									rExch2010.hasRestoreErrors = false;
									this.hasExchangeRestoreErrors = true;
									try
									{
										if(removeDirList.Count > 0 ) 
										{ 
											// Only folders of items the session reports as
											// successful are queued for deletion; Contains keeps a
											// folder from being listed twice.
											if(!removeDirList.Contains(sCurItem)) removeDirList.Add(sCurItem);
										}
										else
										{                
											removeDirList.Add(sCurItem);
										}
									}
									catch(Exception e) { }
								}
								else
								{
									this.cRestoreList.UpdateExchItems(sExchItem,"Exchange Server Folder Restore Failed, Path(" + sExchItem  + ") Reason: " + rExch2010.sessionerror() ,5);
									UpdateStatus uStatus2 = new UpdateStatus(AddThreadStatus);
									this.Invoke(uStatus2, new Object[]{"Update Failed, " +sExchItem});
									this.cRestoreList.RemoveExchangeItem(sExchItem);
									Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + sExchItem  + ") Reason: " + rExch2010.sessionerror(), 0);
									hasRestoreErrors = true;
									rExch2010.hasRestoreErrors = false;
									this.hasExchangeRestoreErrors = true;
								
								}
								
							
							



							}
							catch(Exception update)
							{
								this.cRestoreList.RemoveExchangeItem(sExchItem);
								UpdateStatus uStatus2 = new UpdateStatus(AddThreadStatus);
								this.Invoke(uStatus2, new Object[]{"Error in Updating Exchange Objects,Error: " + update.Message});
								this.hasExchangeRestoreErrors = true;


							}


							// The next MoveNext runs on this new enumerator, so the loop goes on
							// with the first entry of the list as it is now.
							cBackupList = cRestoreList.ExchangeList;
							myEnumerator = cBackupList.GetEnumerator();
						}
					}
					else
					{
						Manager.WriteLog("\n Error: Error connecting to Exchange Server" , 0);
						UpdateStatus uStatus = new UpdateStatus(AddThreadStatus);
						this.Invoke(uStatus, new Object[]{"Error: Error connecting to Exchange Server"});
						hasRestoreErrors = true;

						// With no connection, every queued item is marked "Login Failed" (code 5)
						// and removed without any restore attempt.
						cBackupList = cRestoreList.ExchangeList;

						IEnumerator myEnumerator = cBackupList.GetEnumerator();

						while ( myEnumerator.MoveNext() ) 
						{
							string sExchItem = (string)myEnumerator.Current;
							this.cRestoreList.UpdateExchItems(sExchItem,"Exchange Server Login Failed" , 5);
							this.cRestoreList.RemoveExchangeItem(sExchItem);
							if(removeDirList.Count > 0 ) 
							{ 
								// In this branch the bare item name is queued, not a path built
								// from RefPath.
								if(!removeDirList.Contains(sExchItem)) removeDirList.Add(sExchItem);
							}
							else
							{                
								removeDirList.Add(sExchItem);
							}
						}
						// Blocks the calling thread for ten seconds before the cleanup loop.
						Thread.Sleep(10000);
					}
					

					// Deletes each queued folder with its contents; the placeholder is skipped,
					// and any failure to delete is ignored so later folders are still tried.
					foreach(string itemToRemove in removeDirList)
					{
						try
						{
							Manager.WriteLog("Delete Item: " + itemToRemove, 0);
                    
							if(itemToRemove != " ")
							{
								Directory.Delete(itemToRemove,true);
							}
						}
						catch(Exception e) { }
					}
				}

			}
			else
			{
				

				removeDirList.Add(" ");

				if(this.cRestoreList.ExchRestoreCount() > 0) 
				{

				


					try
					{
						UpdateStatus uStatus = new UpdateStatus(AddThreadStatus);
						this.Invoke(uStatus, new Object[]{"Restoring Exchange data to PST format"});

						cBackupList = cRestoreList.ExchangeList;

						IEnumerator myEnumerator = cBackupList.GetEnumerator();

						while ( myEnumerator.MoveNext() ) 
						{
							string sExchItem = (string)myEnumerator.Current;
							Manager.WriteLog("Restore Exchange Item : " + sExchItem, 0);
                    
							// The item is first looked for under RefPath\Exchange Server, as in
							// the live branch.
							string sCurItem = Path.Combine(Manager.AppendBS(Manager.RefPath) + "Exchange Server" , sExchItem);
							
							try
							{
								
								// Fallback when that folder does not exist. Substring(3) drops the
								// first three characters of RefPath, so "D:\Backups\Set1" becomes
								// "Backups\Set1" under the redirect location. A RefPath shorter
								// than three characters throws, and the empty catch keeps the
								// first path.
								if(!Directory.Exists(sCurItem) && !string.IsNullOrEmpty(Exch2010RedirectLocation))
								{
								    sCurItem = AppendBS(Exch2010RedirectLocation) + AppendBS(Manager.RefPath.Substring(3)) + sExchItem;
								}
							}
							catch {}

							Manager.WriteLog("Item path(2) : " + sCurItem,0);
							
							bool itemFailed = false;
							try
							{
								Manager.WriteLog("Phase 0 " );
								string[] filename = Directory.GetFiles(sCurItem);
								Manager.WriteLog("Phase 1 " );
								foreach(string file in filename)
								{
									Manager.WriteLog("Phase 2  - " + file );

									string OnlyFilename = FileNameOnly(file);
									// Splits the bare file name on every dot; parts[0] is the text
									// before the first dot and parts[1] the text before the
									// second. A name with no dot has no parts[1], which throws and
									// fails the item in the catch below.
									string [] parts = Strings.Split(OnlyFilename,".",-1,CompareMethod.Text );
                                    Manager.WriteLog("Phase 3 - " + OnlyFilename);

									string sourceFileName = Path.Combine(Manager.AppendBS(sCurItem), OnlyFilename);
									// This first destination is always replaced by the value built
									// in exten.
									string destinationFileName = AppendBS(Path.Combine(AppendBS(Exch2010RedirectLocation),sExchItem)) + parts[0] + ".pst";
									string exten = parts[1].ToString();
									Manager.WriteLog("Phase 4 - " + sourceFileName);
									// parts[1] never contains a dot after splitting, so this
									// Replace leaves it unchanged. For example, "Mail#.rbexag"
									// gives parts "Mail#" and "rbexag", and then
									// "...\Mail#_rbexag.pst".
									exten = exten.Replace(".rbexag",".pst");
									exten = parts[0] + "_" + exten;
									exten = AppendBS(Path.Combine(AppendBS(Exch2010RedirectLocation),sExchItem)) + exten + ".pst";
									Manager.WriteLog("str: " + exten, 0);
                                    try
                                    {
                                        // Continuing the example, "#_rbexag" is removed and
                                        // "...\Mail#_rbexag.pst" becomes "...\Mail.pst". Any other
                                        // "#" anywhere in the full path, folders included, becomes
                                        // "_".
                                        if (exten.Contains("#_rbexag"))
                                        {
                                           exten =  exten.Replace("#_rbexag", "");
                                        }

                                        if (exten.Contains("#"))
                                        {
                                            exten=exten.Replace("#","_");
                                        }
                                    }
                                    catch { }
                                    
									destinationFileName = exten;

									Manager.WriteLog("                                                                                        ",0);
									Manager.WriteLog("Complete path: "+sourceFileName, 0);
									Manager.WriteLog("Destination path: "+destinationFileName, 0);

									UpdateStatus uStatus2 = new UpdateStatus(AddThreadStatus);
									this.Invoke(uStatus2, new Object[]{"Updating " + sExchItem});
									// The redirect root must already exist; only the per-item
									// subfolder beneath it is created on demand. File.Copy
									// overwrites an existing .pst of the same name.
									if(Directory.Exists(Exch2010RedirectLocation))
									{
										if(!Directory.Exists(Path.Combine(AppendBS(Exch2010RedirectLocation), sExchItem)))
										{
											Directory.CreateDirectory(Path.Combine(AppendBS(Exch2010RedirectLocation),sExchItem)); 
										}							
                                        File.Copy(sourceFileName,destinationFileName,true);				
									
										// A folder is queued for deletion only after its copied
										// file is confirmed to exist at the destination.
										if(File.Exists(destinationFileName))
										{																					
											try
											{
												if(removeDirList.Count > 0 ) 
												{ 
													if(!removeDirList.Contains(sCurItem)) removeDirList.Add(sCurItem);
												}
												else
												{                
													removeDirList.Add(sCurItem);
												}
											}
											catch(Exception e) { }
										}
										else
										{
											UpdateStatus uStatus3 = new UpdateStatus(AddThreadStatus);
											this.Invoke(uStatus3,new Object[]{"Copy Failed, " +sExchItem} );	
											this.cRestoreList.UpdateExchItems(sExchItem,"Exchange Item Copy Failed." ,5);
											this.cRestoreList.RemoveExchangeItem(sExchItem);
											itemFailed = true;
											hasRestoreErrors = true;											
											this.hasExchangeRestoreErrors = true;
										}
									}
									else	
									{
										// A missing redirect root fails the item once per file in
										// the folder, since the file loop keeps going after this.
										this.cRestoreList.UpdateExchItems(sExchItem,"Exchange Item restore failed. Redirected path does not exist." ,5);
										Manager.WriteLog("Exchange Redirected path does not exist.",0);
										this.cRestoreList.RemoveExchangeItem(sExchItem);
										itemFailed = true;
										hasRestoreErrors = true;
										this.hasExchangeRestoreErrors = true;
									}
								}


								Manager.WriteLog("Phase 5 " );
                                
								// itemFailed is this item's own flag, so an earlier failure in this
								// run does not stop the success of later items.
								if(!itemFailed)
								{	
									this.cRestoreList.UpdateExchItems(sExchItem, "Exchange Server Folder Restore Finished Successfully.",4);
						
									UpdateStatus uStatus2 = new UpdateStatus(AddThreadStatus);
									this.Invoke(uStatus2,new Object[]{"Copy Successful, " + sExchItem} );
									this.cRestoreList.RemoveExchangeItem(sExchItem);
								}
							}
							catch(Exception update)
							{
								// Exceptions here come from path building, GetFiles or File.Copy;
								// they fail only this item, and the outer loop moves on to the
								// next.
								this.cRestoreList.UpdateExchItems(sExchItem, "Exchange Item Restore Failed, Path(" + sExchItem  + ") Reason: " + update.Message ,5);
								this.cRestoreList.RemoveExchangeItem(sExchItem);
								Manager.WriteLog("Error in Restoring Exchange Objects,Error: " + update.Message, 0);
								UpdateStatus uStatus2 = new UpdateStatus(AddThreadStatus);
								this.Invoke(uStatus2, new Object[]{"Error in Restoring Exchange Objects,Error: " + update.Message});
								this.hasExchangeRestoreErrors = true;


							}
						}
						Manager.WriteLog("Phase 6 " );
						


						cBackupList = cRestoreList.ExchangeList;
						myEnumerator = cBackupList.GetEnumerator();
					}
					catch(Exception e) { } 

					

					foreach(string itemToRemove in removeDirList)
					{
						try
						{
							Manager.WriteLog("Delete Item: " + itemToRemove, 0);
                    
							if(itemToRemove != " ")
							{
								Directory.Delete(itemToRemove,true);
                            }
						}
						catch(Exception e) { }
					}
				}

			}
			// The field ends up matching the local flag only. Earlier assignments that set the
			// field without also setting hasRestoreErrors are overwritten by this step.
			if(hasRestoreErrors)
				hasExchangeRestoreErrors = true;
			else
				hasExchangeRestoreErrors = false;

			// Cleared here and on the cancel path, so callers can tell the Exchange step has
			// ended.
			bExchRestoreinProgress = false;

		}

	}
}
