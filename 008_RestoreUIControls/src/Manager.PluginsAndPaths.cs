/*
 * Restores SQL Server databases, SharePoint content and VSS-based plugin backups for the current
 * restore job, and supplies the registry, impersonation, decryption and path-string helpers those
 * restores use. Each restore method reads the job held in cCurrRestore and reports progress by
 * assigning its SubStatus, writing failures to the log as well. SQL restores hand an ADO
 * connection to SQLBackup. SharePoint restores build a command line for the stsadm tool whose path
 * isSharePointInstalled stores in sStsAdmTool. VSS restores unzip each PluginItem into a working
 * folder and give those folders to a VSS session. impersonateValidUser and undoImpersonation share
 * the impersonationContext field, so each successful impersonation must be followed by the undo
 * call.
 */
using System;
using System.Collections;
using System.IO;
using System.Security.Principal;
using Microsoft.Win32;
using Xceed.Zip;
using Xceed.FileSystem;
using System.Diagnostics;
using System.Threading;
using VssLibrary;
using ADODB;
using SQLBackupAgent;
using RemoteExchClient;

namespace Restore.UIControls
{
	public partial class Manager
	{
		/// <summary>
		/// Restores one SQL Server database from the job's backup file and returns true only when
		/// SQLBackup.RestoreBackupSet reports success. Connection failures, a missing data location
		/// and restore failures all return false with a SubStatus message. Exceptions from the main
		/// body are caught, logged and also give false.
		/// </summary>
		private bool SQLRestore(ArrayList arrFiles)
		{
			Connection objCon = new Connection();
			SQLBackup objSQLBackup = new SQLBackup();
			bool bResult = false;
			string sConnect = null;
			// The database name is the backup file's name without folder or last extension, e.g.
			// "C:\Ref\SQL Server\Sales.bak" gives "Sales.bak" and then "Sales".
			string strDatabase = OnlyFileName(FileNameOnly(cCurrRestore.FileName));
			string sSQLOrgPath = "";
			string strNewPath = "";
			Array aFiles;
			object val = null;
			bool bOverWrite = false;
			int iTimeout = 0;
			WriteLog("CALLING SQLRestore()...");
			WriteLog("Manager.DPathNew - " + Manager.DPathNew);
			WriteLog("Manager.RestoreLocation - " + Manager.RestoreLocation);
			WriteLog("arrFiles.Count - " + arrFiles.Count);
			WriteLog("strRefPath - " + strRefPath);
			WriteLog("cCurrRestore.FileName - " + cCurrRestore.FileName);
			WriteLog("cCurrRestore.HasDependentFile - " + cCurrRestore.HasDependentFile);
			string strTmpSysPath = null;
			try
			{
				// With a dependent file the first entry of arrFiles is the file to restore;
				// otherwise the file is expected under the reference path in a "SQL Server"
				// subfolder. Any exception here is swallowed and leaves strTmpSysPath null.
				if (cCurrRestore.HasDependentFile == true)
				{
					strTmpSysPath = arrFiles[0].ToString();
				}
				else
				{
					strTmpSysPath = AppendBS(strRefPath) + AppendBS("SQL Server") + FileNameOnly(cCurrRestore.FileName);
				}
			}
			catch
			{
			}
			WriteLog("strTmpSysPath - " + strTmpSysPath);
			WriteLog("strString - " + strDatabase);
			cCurrRestore.SubStatus = "Restoring SQL Database: " + strDatabase;
			try
			{
				WriteLog("STEP 1");
				// A new Connection is not open, so this normally takes the else branch and sets
				// the OLE DB provider before the connection string is assigned.
				if (Convert.ToInt32(ObjectStateEnum.adStateOpen) == objCon.State)
				{
					objCon.Close();
				}
				else
				{
					objCon.Provider = "SQLOLEDB.1";
				}
				WriteLog("STEP 2");
				// A trusted (Windows) connection is used only when both the SQL user and the
				// password are empty; any other combination puts both into the string as Uid and
				// Pwd.
				if ((cCurrRestore.SQLUser == null) || (cCurrRestore.SQLUser == ""))
				{
					if ((cCurrRestore.SQLPass == null) || (cCurrRestore.SQLPass == ""))
					{
						objCon.ConnectionString = "Server=" + cCurrRestore.SQLInstance + ";Trusted_Connection=yes;";
						sConnect = "Server=" + cCurrRestore.SQLInstance + ";Trusted_Connection=yes;";
					}
					else
					{
						objCon.ConnectionString = "Server=" + cCurrRestore.SQLInstance + "; Uid =" + cCurrRestore.SQLUser + "; Pwd =" + cCurrRestore.SQLPass + ";";
						sConnect = "Server=" + cCurrRestore.SQLInstance + "; Uid =" + cCurrRestore.SQLUser + "; Pwd =" + cCurrRestore.SQLPass + ";";
					}
				}
				else
				{
					objCon.ConnectionString = "Server=" + cCurrRestore.SQLInstance + "; Uid =" + cCurrRestore.SQLUser + "; Pwd =" + cCurrRestore.SQLPass + ";";
					sConnect = "Server=" + cCurrRestore.SQLInstance + "; Uid =" + cCurrRestore.SQLUser + "; Pwd =" + cCurrRestore.SQLPass + ";";
				}
				objCon.CursorLocation = CursorLocationEnum.adUseClient;
				// The timeout comes from the plugin's SQL Server registry key. A missing key makes
				// GetValue throw on null, and a missing value converts to 0, so both cases give a
				// CommandTimeout of 0, which ADO treats as no limit.
				RegistryKey oRegistryM1 = Registry.LocalMachine;
				RegistryKey regKey = oRegistryM1.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Plugins\\SQL Server");
				try
				{
					val = regKey.GetValue("Timeout");
					iTimeout = Convert.ToInt32(val);
				}
				catch (Exception e)
				{
					iTimeout = 0;
				}
				WriteLog("STEP 3");
				objCon.CommandTimeout = iTimeout;
				// The log gets a copy of the connection string with every occurrence of the
				// password replaced, so the password never reaches the log.
				string sConnectLog = sConnect;
				if (!string.IsNullOrEmpty(cCurrRestore.SQLPass))
				{
					sConnectLog = sConnectLog.Replace(cCurrRestore.SQLPass, "****");
				}
				WriteLog("sConnect - " + sConnectLog);
				try
				{
					// A failed Open is only logged; the State check below decides whether the
					// restore goes on.
					objCon.Open(sConnect, cCurrRestore.SQLUser, cCurrRestore.SQLPass, 0);
				}
				catch (Exception e)
				{
					WriteLog("Error - " + e.Message);
				}
				WriteLog("STEP 4");
				if (Convert.ToInt32(ObjectStateEnum.adStateOpen) == objCon.State)
				{
					WriteLog("STEP 5");
					objSQLBackup.ADO_SQLConnection = objCon;
					// SQLBackup finds the default data location on the server it is connected to,
					// for the given backup file.
					sSQLOrgPath = objSQLBackup.GetDbDefaultLocation(strTmpSysPath);
					string strDriveRoot = null;
					// The first three characters are taken as the drive root, e.g. "D:\Data\MSSQL"
					// gives "D:\". Paths of three characters or fewer leave strDriveRoot null and
					// go to the fallback below.
					if (sSQLOrgPath.Length > 3)
					{
						strDriveRoot = sSQLOrgPath.Substring(0, 3);
					}
					WriteLog("STEP 6 - strTempTest : " + strDriveRoot);
					// When the default location has no drive root that exists locally, the
					// location falls back through registry values. First the RedirectSQLLocation
					// value is tried; if it is empty or its drive is missing, the instance's Setup
					// SQLPath is read. The second block keeps that result only if it is non-empty
					// and its drive exists, otherwise it reads the MSSQLServer Setup SQLPath and
					// clears it if that drive is missing too.
					if ((strDriveRoot == null) || (Directory.Exists(strDriveRoot) == false))
					{
						WriteLog("STEP 7");
						bOverWrite = false;
						try
						{
							val = regKey.GetValue("RedirectSQLLocation");
							strNewPath = Convert.ToString(val);
						}
						catch (Exception e)
						{
							strNewPath = "";
						}
						WriteLog("strNewPath - " + strNewPath);
						try
						{
							if (strNewPath != "")
							{
								bOverWrite = true;
							}
							if (bOverWrite == true)
							{
								// Substring(0, 3) is the drive root, e.g. "E:\". A path shorter
								// than three characters throws and the catch clears the path.
								if (Directory.Exists(strNewPath.Substring(0, 3)) == false)
								{
									regKey = oRegistryM1.OpenSubKey("Software\\Microsoft\\Microsoft SQL Server\\" + cCurrRestore.SQLInstance + "\\Setup");
									val = regKey.GetValue("SQLPath");
									strNewPath = Convert.ToString(val);
								}
							}
							else
							{
								regKey = oRegistryM1.OpenSubKey("Software\\Microsoft\\Microsoft SQL Server\\" + cCurrRestore.SQLInstance + "\\Setup");
								val = regKey.GetValue("SQLPath");
								strNewPath = Convert.ToString(val);
							}
						}
						catch (Exception e)
						{
							strNewPath = "";
						}
						// If the first block left a path whose drive exists, this block keeps it
						// unchanged; e.g. RedirectSQLLocation "E:\SQLData" with E: present ends as
						// "E:\SQLData".
						bOverWrite = false;
						try
						{
							if (strNewPath != "")
							{
								bOverWrite = true;
							}
							if (bOverWrite == true)
							{
								if (Directory.Exists(strNewPath.Substring(0, 3)) == false)
								{
									regKey = oRegistryM1.OpenSubKey("Software\\Microsoft\\MSSQLServer\\Setup");
									val = regKey.GetValue("SQLPath");
									strNewPath = Convert.ToString(val);
									if (Directory.Exists(strNewPath.Substring(0, 3)) == false)
									{
										strNewPath = "";
									}
								}
							}
							else
							{
								regKey = oRegistryM1.OpenSubKey("Software\\Microsoft\\MSSQLServer\\Setup");
								val = regKey.GetValue("SQLPath");
								strNewPath = Convert.ToString(val);
								if (Directory.Exists(strNewPath.Substring(0, 3)) == false)
								{
									strNewPath = "";
								}
							}
						}
						catch (Exception e)
						{
							strNewPath = "";
						}
						// An empty result here means no usable data folder was found, which leads
						// to the failure message below.
						sSQLOrgPath = strNewPath;
					}
					WriteLog("STEP 8 - sSQLOrgPath : " + sSQLOrgPath);
					// RestoreBackupSet receives the file list starting at index 1 and leaves index
					// 0 null. The dependent-file array has room for two entries from arrFiles,
					// since index 0 is not used.
					if (sSQLOrgPath != "")
					{
						if (cCurrRestore.HasDependentFile == true)
						{
							aFiles = new string[3];
							for (int i = 0; i < arrFiles.Count; i++)
							{
								aFiles.SetValue(arrFiles[i].ToString(), (i + 1));
							}
						}
						else
						{
							aFiles = new string[2];
							aFiles.SetValue(strTmpSysPath, 1);
						}
						WriteLog("STEP 9");
						// aFiles is passed by ref, so RestoreBackupSet may replace the array.
						bResult = objSQLBackup.RestoreBackupSet(strDatabase, sSQLOrgPath, ref aFiles); // Pass either a DataFolder or File path on the remote system.
						if (bResult == true)
						{
							cCurrRestore.SubStatus = "SQL Server Restore Successful. Database: " + strDatabase;
							// On success the local backup copy is deleted, and ForceFull is set on
							// the plugin key, which is opened writable. Any failure in writing the
							// flag is ignored and does not change the result.
							if (File.Exists(strTmpSysPath))
							{
								File.Delete(strTmpSysPath);
							}
							try
							{
								RegistryKey oRegistryM = Registry.LocalMachine;
								RegistryKey oKey = oRegistryM.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Plugins\\SQL Server", true);
								if (oKey != null)
								{
									oKey.SetValue("ForceFull", true);
								}
							}
							catch (Exception e)
							{
							}
						}
						else
						{
							cCurrRestore.SubStatus = "SQL Server Restore Failed. Database: " + strDatabase + " Check SessionLog for more information.";
							WriteLog("SQL Server Restore Failed. Database: " + strDatabase + " Check SessionLog for more information.", 0);
						}
					}
					else
					{
						cCurrRestore.SubStatus = "SQL Server Restore Failed. Database: " + strDatabase + " Data File Location is null, Please create a Registry Key RedirectSQLLocation in Software\\FennoVik, Inc.\\QuadaVio\\Plugins\\SQL Server and set this key to a valid path.";
						WriteLog("SQL Server Restore Failed. Database: " + strDatabase + " Data File Location is null, Please create a Registry Key RedirectSQLLocation in Software\\FennoVik, Inc.\\QuadaVio\\Plugins\\SQL Server and set this key to a valid path.", 0);
					}
				}
				else
				{
					cCurrRestore.SubStatus = "SQL Server Connection not established, make sure SQL Server is Running.";
					WriteLog("SQL Server Connection not established, make sure SQL Server is Running.", 0);
				}
			}
			catch (Exception ex)
			{
				cCurrRestore.SubStatus = "Error in restoring SQL Databases, File: " + cCurrRestore.FileName + " , Error: " + ex.Message;
				WriteLog("Error in restoring SQL Databases, File: " + cCurrRestore.FileName + " , Error: " + ex.Message, 0);
				return false;
			}
			return bResult;
		}
		/// <summary>
		/// Runs stsadm to restore either a site collection from a backup file or a backup item
		/// unpacked from a zip archive, then deletes the source file. It returns false only when
		/// unpacking or user impersonation fails. Once stsadm has exited it returns true without
		/// reading the exit code.
		/// </summary>
		private bool SharePointRestore(string strFile, string strType)
		{
			// Working folder for unpacked "Backup Items" archives; it is wiped and recreated on
			// each run.
			string sTempUnZip = AppendBS(strRefPath) + "SharePoint-Temp";
			bool bRestoreVisible = false;
			ZipArchive zFolderItem;
			System.Diagnostics.Process oProc= new System.Diagnostics.Process(); 
			string sCmdLine = null;
			char sQ = Convert.ToChar(34); //the "
			char sD = Convert.ToChar(45); //the -
			// For site collections an explicit sSPRestoreSite is used as the target URL together
			// with a host-header web application URL. Otherwise the URL comes from
			// ConvertSPWebsite on the file's base name, e.g. a file "Team.bak" passes "Team".
			if (strType == "Site Collections")
			{
				if ((sSPRestoreSite != null) && (sSPRestoreSite != ""))
				{
					sCmdLine = sD + "o restore " + sD + "url " + sQ + sSPRestoreSite + sQ + " " + sD + "filename " + sQ + strFile + sQ + " " + sD + "hostheaderwebapplicationurl " + sQ + SPRestoreSite + sQ + " " + sD + "overwrite";
				}
				else
				{
					string sTempSPName = "";
					string sSPWebsite = "";
					sTempSPName = Path.GetFileNameWithoutExtension(strFile);
					sSPWebsite = ConvertSPWebsite(sTempSPName, true);
					sCmdLine = sD + "o restore " + sD + "url " + sQ + sSPWebsite + sQ + " " + sD + "filename " + sQ + strFile + sQ + " " + sD + "overwrite";
				}
			}
			else if (strType == "Backup Items")
			{
				cCurrRestore.SubStatus = "UnPacking SharePoint Files...";
				try
				{
					if (Directory.Exists(sTempUnZip) == true)
					{
						Directory.Delete(sTempUnZip, true); //Cleanup any old files
					}
					Directory.CreateDirectory(sTempUnZip);
					// Xceed.Zip extracts every entry into the temp folder, and the zip file is
					// deleted once extraction succeeds.
					zFolderItem = new ZipArchive(new DiskFile(strFile));
					DiskFolder dFolder = new DiskFolder(sTempUnZip);
					zFolderItem.CopyFilesTo(dFolder, true, true);
					File.Delete(strFile);
				}
				catch (Exception ex)
				{
					cCurrRestore.SubStatus = "Error in unpacking SharePoint Files, Error: " + ex.Message;
					return false;
				}
				string sTempSPName = "";
				sTempSPName = Path.GetFileNameWithoutExtension(strFile);
				// The item name is the archive's base name, and the directory is passed without a
				// trailing backslash.
				sCmdLine = sD + "o restore " + sD + "directory " + sQ + UnAppendBS(sTempUnZip) + sQ + " " + sD + "item " + sQ + sTempSPName + sQ;
				// A "new" restore targets sSPSqlInstance as the new database server, adding SQL
				// credentials only when a SQL user name is set. This mode also leaves the stsadm
				// window visible; the overwrite mode runs hidden.
				if (SPNewRestore == true)
				{
					bRestoreVisible = true;
					if ((sSPSqlUsername != null) && (sSPSqlUsername != ""))
					{
						sCmdLine += " " + sD + "restoremethod new " + sD + "suppressprompt " + sD + "username " + sQ + sSPSqlUsername + sQ + " " + sD + "password " + sQ + sSPSqlPassword + sQ + " " + sD + "newdatabaseserver " + sQ + sSPSqlInstance + sQ;
					}
					else
					{
						sCmdLine += " " + sD + "restoremethod new " + sD + "suppressprompt " + sD + "newdatabaseserver " + sQ + sSPSqlInstance + sQ;
					}
				}
				else
				{
					sCmdLine += " " + sD + "restoremethod overwrite " + sD + "suppressprompt";
				}
			}
			cCurrRestore.SubStatus = "Restoring SharePoint...";
			// The service account for running stsadm is stored encrypted under the plugin's
			// SharePoint registry key; missing values come back as empty strings.
			string sBKPUsername = StringDecrypt(getRegistryKey("Local Machine", @"SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Username", ""));
			string sBKPPassword = StringDecrypt(getRegistryKey("Local Machine", @"SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Password", ""));
			string sBKPDomain = StringDecrypt(getRegistryKey("Local Machine", @"SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Domain", ""));
			// Only the SQL password is masked in the logged command line, so the command itself
			// still carries it.
			string sCmdLineLog = sCmdLine;
			if ((sCmdLineLog != null) && !string.IsNullOrEmpty(sSPSqlPassword))
			{
				sCmdLineLog = sCmdLineLog.Replace(sSPSqlPassword, "****");
			}
			WriteLog("SharePoint Restore Command Log " + sStsAdmTool + " " + sCmdLineLog, 0);
			oProc.StartInfo.FileName = sStsAdmTool;
			oProc.StartInfo.Arguments = sCmdLine;
			if (bRestoreVisible == false)
			{
				oProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
				oProc.StartInfo.CreateNoWindow = true;
			}
			// stsadm runs under the stored account only when both user name and password are
			// present; a domain may be empty. Otherwise it runs as the current identity.
			if ((sBKPUsername != "") && (sBKPPassword != ""))
			{
				if (impersonateValidUser(sBKPUsername, sBKPDomain, sBKPPassword) == true)
				{
					oProc.Start();
					// The process is waited on before undoImpersonation so the identity stays in
					// place for the whole run.
					oProc.WaitForExit();
					undoImpersonation();
				}
				else
				{
					WriteLog("User Impersonation Failed, Please enter valid username, password", 0);
					cCurrRestore.SubStatus = "User Impersonation Failed, Please enter valid username, password";
					return false;
				}
			}
			else
			{
				oProc.Start();
				oProc.WaitForExit();
			}
			// The source file may already be gone, because the Backup Items branch deletes the zip
			// after extracting it; a delete error is ignored.
			try
			{
				if (File.Exists(strFile))
				{
					File.Delete(strFile);
				}
			}
			catch (Exception ex)
			{
			}
			cCurrRestore.SubStatus = "Restore Finished.";
			return true;
		}
		/// <summary>
		/// Unzips every PluginItem in sFiles into its own numbered folder, registers the folders
		/// with a VSS restore session and runs the restore with the writer ID and incremental file
		/// masks read from the registry. Any unpack error returns false before VSS is touched. On
		/// success it sets ForceFull and deletes the folders; on failure SubStatus carries the
		/// session's error text.
		/// </summary>
		private bool VssRestore(string sPlugin, string sPluginFolder, ArrayList sFiles)
		{
			string sTempUnZip = null;
			bool bReturn = false; //We will always treat the result as False if we aren't able to get the stuff inside the Zip Files
			ZipArchive zFolderItem;
			int iCounter = 0;
			string[] arrIncFiles;
			string sComponentID = null;
			bool bIs64Bit = false;
			Session vmgr = new Session();
			VssClient vmgr64 = null;
			cCurrRestore.SubStatus = "UnPacking " + sPlugin + " Files...";
			try
			{
				foreach (PluginItem pItem in sFiles)
				{
					iCounter += 1;
					// Each item gets a folder two levels deep named after the plugin folder, e.g.
					// reference path "D:\Ref", folder "Exchange Server(VSS)" and the first item
					// give "D:\Ref\Exchange Server(VSS)\Exchange Server(VSS)\1".
					sTempUnZip = AppendBS(strRefPath) + sPluginFolder + @"\" + AppendBS(sPluginFolder) + iCounter.ToString();
					//Check for not existance of this folder and Create it if its not there
					if (Directory.Exists(sTempUnZip) == false)
					{
						Directory.CreateDirectory(sTempUnZip);
					}
					zFolderItem = new ZipArchive(new DiskFile(pItem.Filename));
					DiskFolder dFolder = new DiskFolder(sTempUnZip);
					zFolderItem.CopyFilesTo(dFolder, true, true);
					// The unpacked folder is stored on the item, because the restore list and the
					// final cleanup both read pItem.Folder.
					pItem.Folder = sTempUnZip;
					File.Delete(pItem.Filename);
				}
			}
			catch (Exception ex)
			{
				cCurrRestore.SubStatus = "Error in unpacking " + sPlugin + " Files, Error: " + ex.Message;
				return false;
			}
			cCurrRestore.SubStatus = "Restoring " + sPlugin + "..";
			try
			{
				RegistryKey oRegistryM = Registry.LocalMachine;
				RegistryKey oKey = oRegistryM.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Plugins\\Exchange Server");
				// The 64-bit client is used only when the Exchange Server plugin key holds "true"
				// in any letter case. A missing key or value throws, and the catch leaves 32-bit
				// selected.
				string sData = oKey.GetValue("64Bit").ToString();
				if (sData.ToLower() == "true")
				{
					bIs64Bit = true;
				}
			}
			catch (Exception ex)
			{
			}
			try
			{
				// Retrive the proper VSS Writer Key in the Helper do the restore
				RegistryKey oRegistryM = Registry.LocalMachine;
				RegistryKey oKey = oRegistryM.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Plugins\\" + sPluginFolder);
				// Get the Writer Controller
				sComponentID = oKey.GetValue("WriterId", "").ToString();
				string sData = oKey.GetValue("ExIncrComponent", "").ToString();
				if ((sData != null) && (sData != ""))
				{
					arrIncFiles = sData.Split(';'); // An array of the Wild Char to use for the incremental backup
				}
				else
				{
					// Without a configured list, the two Exchange plugins default to the single
					// mask "*.chk" and every other plugin gets one empty mask. The catch below
					// applies the same defaults when the key cannot be read.
					arrIncFiles = new string[1];
					if (sPlugin == "Exchange Server(VSS)")
					{
						arrIncFiles[0] = "*.chk";
					}
					else if (sPlugin == "Exchange Server-Database Level")
					{
						arrIncFiles[0] = "*.chk";
					}
					else
					{
						arrIncFiles[0] = "";
					}
				}
			}
			catch (Exception ex)
			{
				arrIncFiles = new string[1];
				if (sPlugin == "Exchange Server(VSS)")
				{
					arrIncFiles[0] = "*.chk";
				}
				else if (sPlugin == "Exchange Server-Database Level")
				{
					arrIncFiles[0] = "*.chk";
				}
				else
				{
					arrIncFiles[0] = "";
				}
			}
			// Both clients receive the items in the same order as sFiles, with each item's backup
			// type, continuation flag and component mode.
			if (bIs64Bit == true)
			{
				vmgr64 = new VssClient();
				foreach (PluginItem pItem in sFiles)
				{
					vmgr64.AddtoRestoreList(pItem.Folder, pItem.BackupType, pItem.HasMoreRestore, pItem.ComponentMode);
				}
				bReturn = vmgr64.PerformRestore(sComponentID, arrIncFiles);
			}
			else
			{
				foreach (PluginItem pItem in sFiles)
				{
					vmgr.AddtoRestoreList(pItem.Folder, pItem.BackupType, pItem.HasMoreRestore, pItem.ComponentMode);
				}
				bReturn = vmgr.PerformRestore(sComponentID, arrIncFiles);
			}
			if (bReturn == true)
			{
				cCurrRestore.SubStatus = sPlugin + " restore finished successfully.";
				try
				{
					RegistryKey oRegistryM = Registry.LocalMachine;
					// ForceFull is written to the Exchange Server(VSS) key, first in the native
					// view and then under Wow6432Node. If neither opens, nothing is written.
					RegistryKey oKey = oRegistryM.OpenSubKey("Software\\FennoVik, Inc.\\QuadaVio\\Plugins\\Exchange Server(VSS)", true);
					if (oKey == null)
					{
						oKey = oRegistryM.OpenSubKey("Software\\Wow6432Node\\FennoVik, Inc.\\QuadaVio\\Plugins\\Exchange Server(VSS)", true);
					}
					if (oKey != null)
					{
						oKey.SetValue("ForceFull", true);
					}
				}
				catch (Exception ex)
				{
				}
				try
				{
					foreach (PluginItem pItem in sFiles)
					{
						Directory.Delete(pItem.Folder, true);
					}
				}
				catch (Exception ex)
				{
				}
			}
			else
			{
				// The error text is taken from whichever client ran the restore.
				cCurrRestore.SubStatus = sPlugin + " restore failed. Error: " + (bIs64Bit ? vmgr64.GetSessionError() : vmgr.GetSessionError()) + ".Check the EventLog for more information.";
			}
			return bReturn;
		}

		/// <summary>
		/// Looks for the stsadm tool and returns true once a candidate path exists on disk, storing
		/// it in the static sStsAdmTool. The order tried is the 6.0 registry entry, the 12.0
		/// registry entry, the fixed "60" and "12" install folders, and finally the path saved in
		/// the plugin's SharePoint key. bWss2 is set for the 6.0 and "60" cases; it is set as soon
		/// as the 6.0 key reports "installed", even if the executable is not found there.
		/// </summary>
		public static bool isSharePointInstalled()
		{
			bool bSPInstalled = false;
			string sSPInstalled = null;
			string sSPRegLocation = null;
			try
			{
				// getRegistryKey returns "" rather than null for a missing value, so ToLower here
				// does not throw on a missing value.
				sSPInstalled = getRegistryKey("Local Machine", @"SOFTWARE\Microsoft\Shared Tools\Web Server Extensions\6.0", "SharePoint", "");
				if (sSPInstalled.ToLower() == "installed")
				{
					sSPRegLocation = getRegistryKey("Local Machine", @"SOFTWARE\Microsoft\Shared Tools\Web Server Extensions\6.0", "Location", "");
					sStsAdmTool = AppendBS(sSPRegLocation) + AppendBS("BIN") + "stsadm.exe";
					if (System.IO.File.Exists(sStsAdmTool) == true)
					{
						bSPInstalled = true;
					}
					bWss2 = true;
				}
				if (bSPInstalled == false)
				{
					sSPInstalled = getRegistryKey("Local Machine", @"SOFTWARE\Microsoft\Shared Tools\Web Server Extensions\12.0", "SharePoint", "");
					if (sSPInstalled.ToLower() == "installed")
					{
						sSPRegLocation = getRegistryKey("Local Machine", @"SOFTWARE\Microsoft\Shared Tools\Web Server Extensions\12.0", "Location", "");
						sStsAdmTool = AppendBS(sSPRegLocation) + AppendBS("BIN") + "stsadm.exe";
						if (System.IO.File.Exists(sStsAdmTool) == true)
						{
							bSPInstalled = true;
						}
					}
				}
				if (bSPInstalled == false)
				{
					if (System.IO.File.Exists(AppendBS("C:\\Program Files\\Common Files\\Microsoft Shared\\Web Server Extensions\\60\\bin") + "stsadm.exe") == true)
					{
						sStsAdmTool = AppendBS("C:\\Program Files\\Common Files\\Microsoft Shared\\Web Server Extensions\\60\\bin") + "stsadm.exe";
						bSPInstalled = true;
						bWss2 = true;
					}
					if ((bSPInstalled == false) && (System.IO.File.Exists(AppendBS("C:\\Program Files\\Common Files\\Microsoft Shared\\Web Server Extensions\\12\\bin") + "stsadm.exe") == true))
					{
						sStsAdmTool = AppendBS("C:\\Program Files\\Common Files\\Microsoft Shared\\Web Server Extensions\\12\\bin") + "stsadm.exe";
						bSPInstalled = true;
					}
					if (bSPInstalled == false)
					{
						sSPRegLocation = getRegistryKey("Local Machine", @"SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "stsadm", "");
						if (System.IO.File.Exists(AppendBS(sSPRegLocation) + "stsadm.exe") == true)
						{
							sStsAdmTool = AppendBS(sSPRegLocation) + "stsadm.exe";
							bSPInstalled = true;
							// IndexOf greater than zero requires "\60\" to appear after the first
							// character, e.g. "C:\...\60\bin\stsadm.exe".
							if (StsAdmTool.IndexOf("\\60\\") > 0)
							{
								bWss2 = true;
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				WriteLog("Error in detecting SharePoint, Error: " + ex.Message, 0);
			}
			return bSPInstalled;
		}
		/// <summary>
		/// Reads a string value from HKEY_LOCAL_MACHINE; "Local Machine" is the only strType
		/// handled, and any other leaves oKey null so the call falls into the catch. The default is
		/// returned only when the subkey is absent or an exception occurs. A missing value under an
		/// existing subkey gives "", because Convert.ToString of a null object returns an empty
		/// string.
		/// </summary>
		public static string getRegistryKey(string strType, string strRegPath, string strKey, string strDefaultValue)
		{
			RegistryKey oKey = null;
			object value = null;
			string strValue = null;
			try
			{
				if (strType == "Local Machine")
				{
					oKey = Registry.LocalMachine;
				}
				RegistryKey subKey = oKey.OpenSubKey(strRegPath);
				if (subKey != null)
				{
					value = subKey.GetValue(strKey, null);
					strValue = Convert.ToString(value);
				}
			}
			catch (Exception ex)
			{
				strValue = null;
			}
			if (strValue == null)
			{
				strValue = strDefaultValue;
			}
			return strValue;
		}
		/// <summary>
		/// Logs on the given account, duplicates the token and impersonates it, storing the context
		/// in impersonationContext for undoImpersonation. RevertToSelf runs first so the logon is
		/// made from the process identity. Both token handles are closed on success and on every
		/// failure path, and the method returns false if any step fails.
		/// </summary>
		private bool impersonateValidUser(String userName, String domain, String password)
		{
			IntPtr token = IntPtr.Zero;
			IntPtr tokenDuplicate = IntPtr.Zero;

			if (RevertToSelf())
			{
				if (LogonUserA(userName, domain, password, 2, 0, ref token) != 0)
				{
					if (DuplicateToken(token, 2, ref tokenDuplicate) != 0)
					{
						WindowsIdentity tempWindowsIdentity = new WindowsIdentity(tokenDuplicate);
						impersonationContext = tempWindowsIdentity.Impersonate();
						if (impersonationContext != null)
						{
							CloseHandle(token);
							CloseHandle(tokenDuplicate);
							return true;
						}
					}
				}
			}
			if (token != IntPtr.Zero)
			{
				CloseHandle(token);
			}
			if (tokenDuplicate != IntPtr.Zero)
			{
				CloseHandle(tokenDuplicate);
			}
			return false;
		}
		/// <summary>
		/// Must only follow a successful impersonateValidUser, since it uses the context stored
		/// there.
		/// </summary>
		private void undoImpersonation()
		{
			impersonationContext.Undo();
		}
		/// <summary>
		/// Decrypts a stored string with cCryptoSys. An empty input returns "" without decrypting.
		/// Any exception is logged and gives "" as well, so callers cannot tell a failure from an
		/// empty value.
		/// </summary>
		public static string StringDecrypt(string sIn)
		{
			string sResult = "";
			try
			{
				RBSysLibNet82.cCryptoSys cCrypto = new RBSysLibNet82.cCryptoSys();
				if (sIn == "")
				{
					sResult = "";
				}
				else
				{
					sResult = cCrypto.stringDecrypt(sIn, "");
				}
			}
			catch (Exception ex)
			{
				if ((sResult == null) || (sResult == ""))
				{
					WriteLog("Error in decryption, Error Information: " + ex.Message, 0);
				}
			}
			return sResult;
		}
		/// <summary>
		/// Shows a modal input dialog prefilled with defaultValue and returns the dialog's
		/// InputResponse after ShowDialog returns.
		/// </summary>
		public static String InputBox(String prompt, String title, String defaultValue)
		{
			InputBoxDialog dlg = new InputBoxDialog();
			dlg.FormPrompt = prompt;
			dlg.FormCaption = title;
			dlg.DefaultValue = defaultValue;
			dlg.ShowDialog();
			String sResult = dlg.InputResponse;
			dlg.Close();
			return sResult;
		}
		/// <summary>
		/// Reads an on/off flag named strKey and its path value named strKey plus "Path" from the
		/// client settings key, e.g. "LocalCopy" also reads "LocalCopyPath". The flag is true only
		/// for "true" in any letter case. A missing key or value returns false with strPath set to
		/// "".
		/// </summary>
		public static bool GetLocalBackupPath(ref string strPath, string strKey)
		{
			bool bResult = false;
			string sTmp;
			try
			{
				RegistryKey oRegistryM = Registry.LocalMachine;
				RegistryKey settingsKey = oRegistryM.OpenSubKey(REG_CLIENT_SETTINGS);
				try
				{
					sTmp = settingsKey.GetValue(strKey).ToString();
					if (sTmp.ToLower() == "true")
					{
						bResult = true;
					}
					else
					{
						bResult = false;
					}
					strPath = settingsKey.GetValue(strKey + "Path").ToString();
				}
				catch (Exception ex)
				{
					bResult = false;
					strPath = "";
				}
			}
			catch (Exception ex)
			{
			}
			return bResult;
		}
		/// <summary>
		/// Returns a file name, without its folder, that does not yet exist in fName's folder, by
		/// adding or raising a numeric suffix after an underscore. For example, if
		/// "C:\d\report.txt" exists the name becomes "report_1"; if "report_1.txt" also exists, the
		/// last "_"-separated part "1" is numeric, so it becomes "report_2", and "report_2.txt" is
		/// returned once no such file exists.
		/// </summary>
		public string ChecktFileNameExists(string fName)
		{
			string strFile = Path.GetFileNameWithoutExtension(fName);
			string strExt = Path.GetExtension(fName);
			string strPath = fName.Replace(strFile + strExt, "");
			string strPostfix = "";
			int i = 0;
			while (File.Exists(strPath + strFile + strExt) == true)
			{
				if (strFile.Contains("_") == true)
				{
					char[] delimiters = new char[] { '_' };
					string[] words = strFile.Split(delimiters);
					if ((words.Length > 0) && (chkForNumericValue(words[words.Length - 1].ToString()) == true))
					{
						strPostfix = words[words.Length - 1].ToString();
						i = Convert.ToInt32(strPostfix) + 1;
						strFile = strFile.Substring(0, strFile.LastIndexOf('_') + 1) + i.ToString();
					}
					else
					{
						break;
					}
				}
				else
				{
					i = i + 1;
					strFile = strFile + "_" + i.ToString();
				}
			}
			strFile = strFile + strExt;
			return strFile;
		}      
		/// <summary>
		/// True when Convert.ToInt32 parses the text; any exception, including overflow past the
		/// int range, gives false.
		/// </summary>
		private bool chkForNumericValue(string num_Str)
		{
			try{
					Convert.ToInt32(num_Str);
				}
			catch{
                    return false;
					 }
          return true;

		}

		/// <summary>
		/// Static, so one value is shared by all Manager instances.
		/// </summary>
		public static string DisAES256
		{
			get
			{
				return strDisAES256;
			}
			set
			{
				strDisAES256 = value;
			}
		}

		public bool CheckPermissionFileExist(string sFile)
		{
			bool bIsDisable = false;
			char sChar = 'a';
			try
			{
				if (!string.IsNullOrEmpty(sFile))
				{
					if (sFile.StartsWith("p@"))
					{
						for (int iCnt = 2; iCnt < sFile.Length - 4; iCnt++)
						{
							sChar = Convert.ToChar(sFile.Substring(iCnt, 1));
							bIsDisable = Char.IsNumber(sChar);
							if (!(bIsDisable))
							{
								break;
							}
						}
					}
				}
				return bIsDisable;
			}
			catch (Exception ex)
			{
				bIsDisable = true;
				return bIsDisable;
			}
		}

		/// <summary>
		/// Returns the text after the last backslash, or the whole input when there is none, e.g.
		/// "C:\Backup\Sales.bak" gives "Sales.bak". The search starts at index 1, so a backslash in
		/// the first position is ignored.
		/// </summary>
		public static string FileNameOnly_OLd(string sIn)
		{
			int i;
			int sPos = 0;
			string sRet = "";
			i = 1;                  // must be not zero to start routine
			if (sIn.Length > 0)
			{
				while ((i > 0))
				{
					i = sIn.IndexOf("\\", i); // search for the \ char
					if (i > 0)
					{
						i = (i + 1);        // jump past the found \ char
						sPos = i;           // ready to export path of file, without file name
					}
				}
			}
			if (sPos > 0) // found the \ char so well export the path and file name
			{
				sRet = sIn.Substring(sPos, (sIn.Length - sPos));
			}                            // export just the file name (path stripped off)
			else
			{
				sRet = sIn;
			}                            // export all incoming data
			return sRet;                               // return to calling function
		}

		/// <summary>
		/// Runs the command through "cmd /c" with no window and echoes all of its standard output
		/// to the console. It returns once the output stream ends. The parameter is object so the
		/// method can serve as a ParameterizedThreadStart.
		/// </summary>
		public void ExecuteCommandSync(object command)
		{
			try
			{
				//Create process
				System.Diagnostics.ProcessStartInfo pStartInfo = new System.Diagnostics.ProcessStartInfo("cmd", "/c " + command);
				pStartInfo.RedirectStandardOutput = true;
				pStartInfo.UseShellExecute = false;
				pStartInfo.CreateNoWindow = true;

				System.Diagnostics.Process process = new System.Diagnostics.Process();
				process.StartInfo = pStartInfo;
				process.Start();
				string result = process.StandardOutput.ReadToEnd();
				Console.WriteLine(result);
			}
			catch (Exception ex)
			{
				WriteLog("CALLING CheckPermissionFileExist().. - " + ex.ToString(),3);
			}
		}

		/// <summary>
		/// Returns at once, running the command on a background thread that does not keep the
		/// process alive. Errors inside the command are handled by ExecuteCommandSync; these
		/// catches only see failures in creating or starting the thread.
		/// </summary>
		public void ExecuteCommandAsync(string command)
		{
			try
			{
				//Asynchronously start the Thread to process the Execute command request.
				Thread objThread = new Thread(new ParameterizedThreadStart(ExecuteCommandSync));
				//Make the thread as background thread.
				objThread.IsBackground = true;
				//Set the Thread priority.
				objThread.Priority = ThreadPriority.AboveNormal;
				//Start the thread.
				objThread.Start(command);
			}
			catch (ThreadStartException ex)
			{
				WriteLog("CALLING ExecuteCommandAsync().. - " + ex.ToString(),3);
			}
			catch (ThreadAbortException ex)
			{
				WriteLog("CALLING ExecuteCommandAsync().. - " + ex.ToString(),3);
			}
			catch (Exception ex)
			{
				WriteLog("CALLING ExecuteCommandAsync().. - " + ex.ToString(),3);
			}
		}

		 /// <summary>
		 /// Returns the system32 folder with a trailing backslash, built from the SystemRoot
		 /// registry value, e.g. "C:\WINDOWS" gives "C:\WINDOWS\system32\". A missing or empty
		 /// value falls back to "C:\Windows".
		 /// </summary>
		 public static string GetSysRoot()
		{
			string strSysLoc = null;
			try
			{
				RegistryKey regLocalKey = Registry.LocalMachine;
				RegistryKey oKey = regLocalKey.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion");
				try
				{
					strSysLoc = oKey.GetValue("SystemRoot").ToString();
				}
				catch (Exception ex)
				{
					strSysLoc = "";
				}
			}
			catch (Exception ex)
			{
				strSysLoc = "";
			}
            if (string.IsNullOrEmpty(strSysLoc))
			{
				strSysLoc = @"C:\Windows";
			}
			strSysLoc += @"\system32\";
			return strSysLoc;
		}

		/// <summary>
		/// Adds a trailing backslash only when one is not already there, so calling it twice gives
		/// the same result.
		/// </summary>
		public static string AppendBS(string strA)
		{
			string strRet;
			if (strA.EndsWith(@"\"))
			{
				strRet = strA;
			}
			else
			{
				strRet = strA + @"\";
			}
			return strRet;
		}
		/// <summary>
		/// Removes a single trailing backslash; "C:\x\\" becomes "C:\x\".
		/// </summary>
		public static string UnAppendBS(string strA)
		{
			string strRet;
			if (strA.EndsWith(@"\"))
			{
				strRet = strA.Substring(0, strA.Length - 1);
			}
			else
			{
				strRet = strA;
			}
			return strRet;
		}
		public static string AppendFS(string strA, string sSub)
		{
			string strRet;
			if (strA.EndsWith(@"/"))
			{
				strRet = strA;
			}
			else
			{
				strRet = strA + "/";
			}
			if (sSub != "")
			{
				if (sSub.StartsWith(@"/"))
				{
					strRet = strRet + sSub.Substring(1, sSub.Length - 1);
				}
				else
				{
					strRet = strRet + sSub;
				}
				if (!sSub.EndsWith(@"/"))
				{
					strRet = strRet + "/";
				}
			}
			return strRet;
		}

		public static string ReverseFS(string strA)
		{
			return strA.Replace("/", @"\");
		}
		
		/// <summary>
		/// Same steps as FileNameOnly_OLd: the text after the last backslash, with a backslash at
		/// index 0 ignored. An empty input returns "".
		/// </summary>
		public static string FileNameOnly(string sIn)
		{
			int i;
			int sPos = 0;
			string sRet = "";
			i = 1;                  // must be not zero to start routine
			if (sIn.Length > 0)
			{
				while ((i > 0))
				{
					i = sIn.IndexOf(@"\", i); // search for the \ char
					if (i > 0)
					{
						i = (i + 1);        // jump past the found \ char
						sPos = i;           // ready to export path of file, without file name
					}
				}
			}
			if (sPos > 0) // found the \ char so well export the path and file name
			{
				sRet = sIn.Substring(sPos, (sIn.Length - sPos));
			}                            // export just the file name (path stripped off)
			else
			{
				sRet = sIn;
			}                            // export all incoming data
			return sRet;                               // return to calling function
		}
		/// <summary>
		/// Forward-slash form of FileNameOnly, e.g. "/sites/team/doc.aspx" gives "doc.aspx".
		/// </summary>
		public static string FileNameOnlyFS(string sIn)
		{
			int i;
			int sPos = 0;
			string sRet = "";
			i = 1;                  // must be not zero to start routine
			if (sIn.Length > 0)
			{
				while ((i > 0))
				{
					i = sIn.IndexOf(@"/", i); // search for the / char
					if (i > 0)
					{
						i = (i + 1);        // jump past the found / char
						sPos = i;           // ready to export path of file, without file name
					}
				}
			}
			if (sPos > 0) // found the / char so well export the path and file name
			{
				sRet = sIn.Substring(sPos, (sIn.Length - sPos));
			}                            // export just the file name (path stripped off)
			else
			{
				sRet = sIn;
			}                            // export all incoming data
			return sRet;                               // return to calling function
		}
		/// <summary>
		/// Returns everything up to and including the last backslash, e.g. "C:\a\b.txt" gives
		/// "C:\a\". Input without a backslash after index 0 is returned whole.
		/// </summary>
		public static string FilePath(string sIn)
		{
			int i;
			int sPos = 0;
			string sRet = "";
			i = 1;                  // must be not zero to start routine
			while ((i > 0))
			{
				i = sIn.IndexOf("\\", i); // search for the \ char
				if (i > 0)
				{
					i = (i + 1);        // jump past the found \ char
					sPos = i;           // ready to export path of file, without file name
				}
			}
			if (sPos > 0) // found the \ char so well export the path and file name
			{
				sRet = sIn.Substring(0, sPos);
			}                         // export just the path of the file
			else
			{
				sRet = sIn;
			}                         // export the incoming data
			return sRet;                            // return to calling function
		}
		/// <summary>
		/// Cuts the text at the last dot, e.g. "Sales.db.bak" gives "Sales.db". The loop stops
		/// before index 0, so ".config" is returned unchanged.
		/// </summary>
		public static string OnlyFileName(string sIn)
		{
			int i;
			string sOnly = "";
			sOnly = sIn;
			for (i = sOnly.Length - 1; i >= 1; i--)
			{
				if (sOnly.Substring(i, 1) == ".")
				{
					sOnly = sOnly.Substring(0, i);
					break;
				}
			}
            return sOnly;
		}
		/// <summary>
		/// Returns the text between the first character and the last slash, e.g. "/sites/team/doc"
		/// gives "sites/team". Input with no slash after index 0 gives "".
		/// </summary>
		public static string GetFilePathFS(string strIn)
		{
			int i;
			string strPath = "";
			for (i = strIn.Length - 1; i > 0; i--)
			{
				if (strIn.Substring(i, 1) == "/")
				{
					strPath = strIn.Substring(1, i - 1);
					break;
				}
			}
			return strPath;
		}

		/// <summary>
		/// Returns the three characters just before the last dot, e.g. "Sales.bak.001" gives "bak".
		/// Null, empty or dot-less input gives "".
		/// </summary>
		public static string extFromNewFileName(string sIn)
		{
			int i;
			string sOnly = "";

			if (sIn != "" && sIn != null)
			{
				i = sIn.LastIndexOf('.');
				if (i >= 0)
				{
					sOnly = sIn.Substring(i - 3, 3);
				}
			}
			return sOnly;
		}
	}
}
