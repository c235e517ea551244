using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using Dart.PowerTCP.Ftp;

namespace Restore.UIControls
{
	/// <summary>
	/// The files of one restore and their download engine. The restore screen's timer hands out the next file
	/// (getNextFile for its full information, getNextDownload, getNextBaseDownload for a patch's base file,
	/// getNextExtract once downloaded) and queues RestoreFTP/RestoreBaseFTP on the thread pool; Manager then
	/// decrypts, unzips and writes each downloaded file and counts it restored or failed. A stored copy is read
	/// in place from the local store or the cloud folder where it lies there, else it is downloaded from the
	/// backup server into RefPath\Cache\&lt;StoreName&gt;.zqx, where Manager reads it.
	/// </summary>
	public partial class colRestore
	{
		/// <summary>The extension that Manager gives a downloaded store in the cache.</summary>
		private const string CacheExtension = "zqx";

		private readonly List<cRestore> items = new List<cRestore>();
		private readonly List<cRestore> baseItems = new List<cRestore>();
		private readonly HashSet<cRestore> infoRequested = new HashSet<cRestore>();
		private readonly HashSet<cRestore> baseHandedOut = new HashSet<cRestore>();
		private readonly ArrayList exchangeList = new ArrayList();
		private readonly object sync = new object();
		private Ftp ftp;

		/// <summary>Set while the host resumes marked files, so the tree keeps their marks.</summary>
		public static bool SChecked;

		public colRestore()
		{
			FtpError = "";
			RefPath = "";
			PatchRefPath = "";
			LocalBackupDir = "";
			DownloadRetryCount = 1;
		}

		#region Files

		public void Add(cRestore cRest)
		{
			lock (sync)
			{
				items.Add(cRest);
				RestoreSize += cRest.OrigSize + cRest.bOrigSize;
			}
		}

		/// <summary>Takes an unticked file out of the restore list.</summary>
		public void Remove(cRestore cRest)
		{
			lock (sync)
			{
				if (items.Remove(cRest))
					RestoreSize -= cRest.OrigSize + cRest.bOrigSize;
			}
		}

		public cRestore EntryByIndex(int index)
		{
			lock (sync) return items[index];
		}

		public void Clear()
		{
			lock (sync)
			{
				items.Clear();
				baseItems.Clear();
				infoRequested.Clear();
				baseHandedOut.Clear();
				exchangeList.Clear();
				RestoreSize = RestoredSize = NotRestoredSize = 0;
				DownloadDoneCount = DownloadErrorCount = RestoreDoneCount = RestoreErrorCount = 0;
				BaseCount = BaseDownloadDoneCount = BaseDownloadErrorCount = 0;
				ExtractCount = SizeMismatchCount = 0;
				DownloadinProgress = false;
			}
		}

		public int Count
		{
			get { lock (sync) return items.Count; }
		}

		public long FileCount
		{
			get { return Count; }
		}

		public cRestore EntryByStoreName(string sStoreName)
		{
			lock (sync) return items.Find(c => c.StoreName == sStoreName);
		}

		/// <summary>The file whose stored copy is handed to the next RestoreFTP or RestoreBaseFTP.</summary>
		public cRestore RestoreClass { get; set; }

		/// <summary>The next file whose full information the host has not been asked for yet.</summary>
		public cRestore getNextFile()
		{
			lock (sync)
			{
				cRestore cRest = items.Find(c => c.Status == (int)Manager.RestoreStatus.RS_NONE && !infoRequested.Contains(c));
				if (cRest != null)
					infoRequested.Add(cRest);
				return cRest;
			}
		}

		/// <summary>The next failed file to retry whose full information never arrived.</summary>
		public cRestore getNextFile_Retry()
		{
			lock (sync)
				return items.Find(c => c.Status == (int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED && !c.RetryDone && c.HasFullInformation != 1);
		}

		/// <summary>The next file to download: one that is pending and whose information was asked for.</summary>
		public cRestore getNextDownload()
		{
			lock (sync)
				return items.Find(c => c.Status == (int)Manager.RestoreStatus.RS_NONE && infoRequested.Contains(c));
		}

		/// <summary>The next failed file that has not been retried: it is downloaded and restored again.</summary>
		public cRestore getNextDownload_Retry()
		{
			lock (sync)
			{
				cRestore cRest = items.Find(c => c.Status == (int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED && !c.RetryDone);
				if (cRest != null)
				{
					cRest.Status = (int)Manager.RestoreStatus.RS_DOWNLOADING;
					cRest.SubStatus = "";
					cRest.DownloadCompleted = cRest.bDownloadCompleted = 0;
					cRest.ExtractCompleted = cRest.bExtractCompleted = 0;
				}
				return cRest;
			}
		}

		/// <summary>The next downloaded file that no restore has taken yet.</summary>
		public cRestore getNextExtract()
		{
			lock (sync)
				return items.Find(c => c.Status == (int)Manager.RestoreStatus.RS_DOWNLOADED && !c.ExtractinProgress);
		}

		#endregion

		#region Base files

		/// <summary>Queues the base file of a patch (bStoreName in bSubFolder); its restore waits while Status is 1.</summary>
		public void AddBaseDownload(cRestore cRest)
		{
			lock (sync)
			{
				baseItems.Add(cRest);
				baseHandedOut.Remove(cRest);
				BaseCount++;
			}
		}

		public cRestore getNextBaseDownload()
		{
			lock (sync)
			{
				cRestore cRest = baseItems.Find(c => !baseHandedOut.Contains(c));
				if (cRest != null)
					baseHandedOut.Add(cRest);
				return cRest;
			}
		}

		#endregion

		#region Counters

		public int DownloadDoneCount { get; set; }
		public int DownloadErrorCount { get; set; }
		public int RestoreDoneCount { get; set; }
		public int RestoreErrorCount { get; set; }
		public int BaseCount { get; set; }
		public int BaseDownloadDoneCount { get; set; }
		public int BaseDownloadErrorCount { get; set; }
		public int ExtractCount { get; set; }
		public int SizeMismatchCount { get; set; }
		public double RestoreSize { get; set; }
		public double RestoredSize { get; set; }
		public double NotRestoredSize { get; set; }

		public void IncrementRestoreCount()
		{
			lock (sync) RestoreDoneCount++;
		}

		public void IncrementRestoreErrorCount()
		{
			lock (sync) RestoreErrorCount++;
		}

		public void IncrementExtractCount()
		{
			lock (sync) ExtractCount++;
		}

		public void AddRestoredBytes(double dBytes)
		{
			lock (sync) RestoredSize += dBytes;
		}

		public void AddNotRestoredBytes(double dBytes)
		{
			lock (sync) NotRestoredSize += dBytes;
		}

		#endregion

		#region Where the stored copies are

		public string RefPath { get; set; }
		public string PatchRefPath { get; set; }
		/// <summary>The Settings value LocalTransfer: the sets are also stored in LocalBackupDir.</summary>
		public bool LocalBackup { get; set; }
		public string LocalBackupDir { get; set; }
		/// <summary>The current file's stored copy lies in the local store.</summary>
		public bool bLocal { get; set; }
		/// <summary>The current file's stored copy lies in the cloud folder (Settings CS/CSPath).</summary>
		public bool bCloud { get; set; }
		/// <summary>Set by Override.ini: files are read from the stores alone and the server is not asked.</summary>
		public bool bSkipServerAuth { get; set; }
		public int DownloadRetryCount { get; set; }
		public bool DownloadinProgress { get; set; }

		/// <summary>
		/// Reads &lt;sPath&gt;\&lt;sFile&gt;, [Settings]: LocalTransfer and LocalTransferPath point the restore at a
		/// local store, SkipServerAuth=True restores from the stores without the server. Missing values leave
		/// the settings as they are.
		/// </summary>
		public void GetOverrideVaues(string sPath, string sFile)
		{
			try
			{
				string sIni = Path.Combine(sPath ?? "", sFile);
				if (!System.IO.File.Exists(sIni))
					return;
				Dictionary<string, string> values = ReadIniSection(sIni, "Settings");
				string sValue;
				if (values.TryGetValue("LocalTransfer", out sValue))
					LocalBackup = sValue.Trim().ToLower() == "true";
				if (values.TryGetValue("LocalTransferPath", out sValue))
					LocalBackupDir = sValue.Trim();
				if (values.TryGetValue("SkipServerAuth", out sValue))
					bSkipServerAuth = sValue.Trim().ToLower() == "true";
				Manager.WriteLog("Override values read from " + sIni + ": LocalTransfer " + LocalBackup + ", SkipServerAuth " + bSkipServerAuth, 0);
			}
			catch (Exception ex)
			{
				Manager.WriteLog("Error in GetOverrideVaues(): " + ex.Message, 0);
			}
		}

		private static Dictionary<string, string> ReadIniSection(string sIni, string sSection)
		{
			var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
			bool bInSection = false;
			foreach (string sRawLine in System.IO.File.ReadAllLines(sIni))
			{
				string sLine = sRawLine.Trim();
				if (sLine.StartsWith("[") && sLine.EndsWith("]"))
				{
					bInSection = string.Equals(sLine.Substring(1, sLine.Length - 2).Trim(), sSection, StringComparison.OrdinalIgnoreCase);
				}
				else if (bInSection && sLine.Contains("=") && !sLine.StartsWith(";"))
				{
					int iPos = sLine.IndexOf('=');
					values[sLine.Substring(0, iPos).Trim()] = sLine.Substring(iPos + 1);
				}
			}
			return values;
		}

		/// <summary>
		/// Finds where the stored copy sStoreName of sSubFolder is read from for RestoreClass: the local store,
		/// else the cloud folder, else (bLocal and bCloud false) the backup server.
		/// </summary>
		public void UpdateLocations(string sSubFolder, string sStoreName)
		{
			bLocal = LocalBackup && StoredCopyExists(LocalBackupDir, sSubFolder, sStoreName);
			bCloud = !bLocal && Manager.CSBackup && StoredCopyExists(Manager.CSBackupDir, sSubFolder, sStoreName);
			cRestore cRest = RestoreClass;
			if (cRest != null)
			{
				cRest.LocalFile = bLocal;
				cRest.LocalPath = bLocal ? LocalBackupDir : "";
				cRest.CSFile = bCloud;
				cRest.CloudPath = bCloud ? Manager.CSBackupDir : "";
			}
			Manager.WriteLog("UpdateLocations(1) - " + bLocal);
			Manager.WriteLog("UpdateLocations(2) - " + bCloud);
		}

		private static bool StoredCopyExists(string sStore, string sSubFolder, string sStoreName)
		{
			if (string.IsNullOrEmpty(sStore) || string.IsNullOrEmpty(sStoreName))
				return false;
			return System.IO.File.Exists(Manager.AppendBS(sStore) + Path.Combine(sSubFolder ?? "", sStoreName));
		}

		#endregion

		#region Backup server

		public string FTPUser { get; set; }
		public string FTPPass { get; set; }
		public string FTPAccount { get; set; }
		/// <summary>The server's reply to the last failed login or transfer, e.g. "530 Login incorrect.".</summary>
		public string FtpError { get; set; }

		/// <summary>Makes the FTP component, if there is none, with the login of FTPParameters.</summary>
		public void SetFtpProperties()
		{
			if (ftp == null)
				ftp = new Ftp();
			ftp.Username = FTPUser ?? "";
			ftp.Password = FTPPass ?? "";
			ftp.Account = FTPAccount ?? "";
			ftp.Passive = true;
		}

		/// <summary>Logs in to the backup server at sIP:iPort (USER, PASS, and ACCT when it asks for an account).</summary>
		public bool ConnectToServer(string sIP, int iPort)
		{
			SetFtpProperties();
			FtpError = "";
			try
			{
				ftp.Close();
				ftp.Server = sIP;
				ftp.ServerPort = iPort;
				string sReply = ftp.SendCommand("USER " + ftp.Username);
				if (sReply.StartsWith("331"))
					sReply = ftp.SendCommand("PASS " + ftp.Password);
				if (sReply.StartsWith("332"))
					sReply = ftp.SendCommand("ACCT " + ftp.Account);
				if (sReply.StartsWith("230"))
					return true;
				FtpError = sReply;
			}
			catch (FtpProtocolException ex)
			{
				FtpError = ex.Response.ToString();
			}
			catch (Exception ex)
			{
				FtpError = "000 " + ex.Message;
			}
			Manager.WriteLog("ConnectToServer() failed: " + FtpError, 0);
			return false;
		}

		public bool FTPConnected()
		{
			return ftp != null && ftp.Connected;
		}

		public void Logout()
		{
			try
			{
				if (ftp != null)
					ftp.Close();
			}
			catch (Exception ex)
			{
				Manager.WriteLog("Error in Logout(): " + ex.Message, 0);
			}
		}

		public void ReleaseFTPComponent()
		{
			if (ftp != null)
			{
				ftp.Dispose();
				ftp = null;
			}
		}

		/// <summary>Fetches RestoreClass's stored copy (thread-pool worker; DownloadinProgress is cleared when it ends).</summary>
		public void RestoreFTP(object state)
		{
			cRestore cRest = RestoreClass;
			try
			{
				if (cRest == null)
					return;
				cRest.Status = (int)Manager.RestoreStatus.RS_DOWNLOADING;
				cRest.SubStatus = "Downloading File...";
				bool bDone = Fetch(cRest, cRest.SubFolder, cRest.StoreName, cRest.PrepSize, cRest.LocalFile || cRest.CSFile, false);
				lock (sync)
				{
					if (bDone)
					{
						cRest.Status = (int)Manager.RestoreStatus.RS_DOWNLOADED;
						cRest.SubStatus = "Download Completed.";
						DownloadDoneCount++;
					}
					else
					{
						// A file that is not downloaded is not restored either, so the restore count
						// still reaches the download count.
						cRest.Status = (int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED;
						DownloadErrorCount++;
						RestoreErrorCount++;
						NotRestoredSize += cRest.OrigSize;
					}
				}
			}
			finally
			{
				DownloadinProgress = false;
			}
		}

		/// <summary>Fetches the base file of RestoreClass's patch; its restore goes on once Status leaves 1.</summary>
		public void RestoreBaseFTP(object state)
		{
			cRestore cRest = RestoreClass;
			try
			{
				if (cRest == null)
					return;
				cRest.SubStatus = "Downloading Base File...";
				cRest.BaseLocalFile = LocalBackup && StoredCopyExists(LocalBackupDir, cRest.bSubFolder, cRest.bStoreName);
				cRest.BaseCSFile = !cRest.BaseLocalFile && Manager.CSBackup && StoredCopyExists(Manager.CSBackupDir, cRest.bSubFolder, cRest.bStoreName);
				if (cRest.BaseLocalFile)
					cRest.LocalPath = LocalBackupDir;
				if (cRest.BaseCSFile)
					cRest.CloudPath = Manager.CSBackupDir;
				bool bDone = Fetch(cRest, cRest.bSubFolder, cRest.bStoreName, cRest.bPrepSize, cRest.BaseLocalFile || cRest.BaseCSFile, true);
				lock (sync)
				{
					if (bDone)
						BaseDownloadDoneCount++;
					else
						BaseDownloadErrorCount++;
				}
				cRest.Status = bDone ? (int)Manager.RestoreStatus.RS_DOWNLOADED : (int)Manager.RestoreStatus.RS_DOWNLOAD_FAILED;
			}
			finally
			{
				DownloadinProgress = false;
			}
		}

		/// <summary>
		/// A stored copy in a store is read in place; else it is downloaded, with up to DownloadRetryCount
		/// further tries, from /&lt;sSubFolder&gt;/&lt;sStoreName&gt; into the cache. A copy whose size is not the
		/// catalogue's prepared size is counted as a size mismatch and fails.
		/// </summary>
		private bool Fetch(cRestore cRest, string sSubFolder, string sStoreName, double dPrepSize, bool bInStore, bool bBase)
		{
			if (bInStore)
			{
				if (bBase)
					cRest.bDownloadCompleted = dPrepSize;
				else
					cRest.DownloadCompleted = dPrepSize;
				return true;
			}
			string sCacheFile = Manager.AppendBS(Manager.AppendBS(RefPath) + "Cache") + sStoreName + "." + CacheExtension;
			string sRemote = RemotePath(sSubFolder, sStoreName);
			for (int iTry = 0; iTry <= Math.Max(0, DownloadRetryCount); iTry++)
			{
				if (Manager.ProcessCancelled)
					break;
				try
				{
					Directory.CreateDirectory(Path.GetDirectoryName(sCacheFile));
					if (ftp == null)
						SetFtpProperties();
					FtpProgressEventHandler progress = (sender, e) =>
					{
						if (bBase)
							cRest.bDownloadCompleted = e.Position;
						else
							cRest.DownloadCompleted = e.Position;
					};
					ftp.Progress += progress;
					try
					{
						ftp.Get(sRemote, sCacheFile);
					}
					finally
					{
						ftp.Progress -= progress;
					}
					long lSize = new FileInfo(sCacheFile).Length;
					if (dPrepSize > 0 && lSize != (long)dPrepSize)
					{
						lock (sync)
							SizeMismatchCount++;
						cRest.SubStatus = "Downloaded size " + lSize + " does not match the stored size " + (long)dPrepSize + ".";
						Manager.WriteLog(cRest.SubStatus + " File: " + cRest.FileName, 0);
						System.IO.File.Delete(sCacheFile);
						return false;
					}
					return true;
				}
				catch (FtpProtocolException ex)
				{
					FtpError = ex.Response.ToString();
					cRest.SubStatus = "Error in downloading file: " + FtpError;
				}
				catch (Exception ex)
				{
					FtpError = ex.Message;
					cRest.SubStatus = "Error in downloading file: " + ex.Message;
				}
				Manager.WriteLog(cRest.SubStatus + " File: " + sRemote, 0);
			}
			return false;
		}

		/// <summary>The file's path on the backup server: "/&lt;sub folder&gt;/&lt;store name&gt;", as the transfer stores it.</summary>
		private static string RemotePath(string sSubFolder, string sStoreName)
		{
			string sSub = (sSubFolder ?? "").Replace('\\', '/').Trim('/');
			return sSub == "" ? "/" + sStoreName : "/" + sSub + "/" + sStoreName;
		}

		#endregion

		#region Exchange items

		/// <summary>The Exchange items (paths) that wait for the Exchange restore after their files are restored.</summary>
		public ArrayList ExchangeList
		{
			get { lock (sync) return new ArrayList(exchangeList); }
		}

		public void AddExchangeItem(string sItem)
		{
			lock (sync)
			{
				if (!exchangeList.Contains(sItem))
					exchangeList.Add(sItem);
			}
		}

		public void RemoveExchangeItem(string sItem)
		{
			lock (sync) exchangeList.Remove(sItem);
		}

		public int ExchRestoreCount()
		{
			lock (sync) return exchangeList.Count;
		}

		/// <summary>Reports the Exchange restore of sItem on its file: iStatus 4 restored, 5 failed.</summary>
		public void UpdateExchItems(string sItem, string sMessage, int iStatus)
		{
			lock (sync)
			{
				foreach (cRestore cRest in items)
				{
					if (cRest.ExchangeItem == sItem || cRest.File == sItem)
					{
						cRest.SubStatus = sMessage;
						cRest.Status = iStatus;
					}
				}
			}
			Manager.WriteLog(sMessage, 0);
		}

		#endregion
	}
}
