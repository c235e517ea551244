using System;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using CryptoSysAPI;

namespace Restore.UIControls
{
	// The helpers that NGRestoreUI's pieces call and none of them holds.
	public partial class NGRestoreUI : UserControl
	{
		private DESBytes.clsDESBytesClass desNEW = new DESBytes.clsDESBytesClass();

		public string AppendBS(string strA)
		{
			return Manager.AppendBS(strA);
		}

		public string FileNameOnly(string sIn)
		{
			return Manager.FileNameOnly(sIn);
		}

		public string StringDecrypt(string sIn)
		{
			return Manager.StringDecrypt(sIn);
		}

		/// <summary>Decrypts a stored credential or attribute: hex text with DESBytes, other text with DES (ECB).</summary>
		public string DecryptString(string sIn)
		{
			string decryptstr = "";
			try
			{
				string sKey = "YOUR_DES_KEY";
				if (sIn == "") return decryptstr;
				if (Regex.IsMatch(sIn, @"\A\b[0-9a-fA-F]+\b\Z"))
				{
					decryptstr = desNEW.DecryptBYTES(ref sIn);
				}
				else
				{
					string enc = Des.Decrypt(Cnv.ToHex(sIn), Cnv.ToHex(sKey), Mode.ECB, null);
					decryptstr = Cnv.StringFromHex(enc).TrimEnd(' ', '\0');
				}
			}
			catch (Exception Ex)
			{
				Manager.WriteLog("Erron in decryption, Error Information: " + Ex.Message, 0);
			}
			return decryptstr;
		}

		/// <summary>The end of a background search started by SearchFiles: nothing is left to do there.</summary>
		private void DoNothingCallBack(IAsyncResult ar)
		{
		}

		private void UpdateProgressItem(cRestore cRest)
		{
			UpdateProgressItems(cRest);
		}

		/// <summary>The control's own removal of an Exchange item: it leaves the restore list's Exchange queue.</summary>
		private void RemoveExchangeItem(string sItem)
		{
			cRestoreList.RemoveExchangeItem(sItem);
		}

		private void DeleteQuery(string sQuery)
		{
			set_Data("DROP VIEW " + sQuery);
		}

		/// <summary>Drops the view if it exists and creates it again from the query (a stored query on Access).</summary>
		private void CheckViewExists(string sQuery, string sViewname)
		{
			if (Manager.DBType == 1)
			{
				System.Data.DataTable objTable = get_Data("SELECT 1 FROM SYS.VIEWS WHERE [NAME] = '" + sViewname + "'");
				if (objTable != null && objTable.Rows.Count > 0)
				{
					set_Data("DROP VIEW " + sViewname);
				}
				set_Data("CREATE VIEW " + sViewname + " AS " + sQuery);
			}
			else
			{
				DeleteQuery(sViewname);
				set_Data("CREATE PROC " + sViewname + " AS " + sQuery);
			}
		}

		private void Reset_Marked_Files()
		{
			set_Data("UPDATE [CATALOG] SET [RESTORE] = 0 WHERE ((PLUGIN = '') Or (PLUGIN IS NULL))");
		}

		private void ClearMarkedFiles()
		{
			if (String.IsNullOrEmpty(_ConnString))
				InitiateConnection();
			set_Data("UPDATE [Catalog] Set [Restore] = 0 WHERE (([Restore] = 1) OR ([Restore] = -1))");
		}

		/// <summary>Points the FULLCATALOG view at the long path of each row (SQL Server).</summary>
		private void Update_View_FullCatalog_SQL()
		{
			string sQuery = "SELECT Catalog.[ID], Catalog.DateStamp, Catalog.SetNameID, Catalog.Extension, Catalog.[File], Catalog.[Restore], Catalog.[Status], " +
					" Catalog.Attributes, Catalog.[Filename], Catalog.StoreMethod, Catalog.StoreName, Catalog.LongPathID, Catalog.OrigSize, Catalog.PrepSize, " +
					" Catalog.TrfResult, Catalog.PrepResult, Catalog.Patch, Catalog.FullPFolder, '' AS LongPath, " +
					" CASE WHEN Catalog.LPathID > 0 AND Catalog.Extension = L.Extension AND Catalog.SetNameID = L.SetNameID THEN " +
					" (L.SourceFolder + '' + L.SourceFile) ELSE Catalog.Filename END AS OrigName, Catalog.SubFolder, Catalog.EncryptMethod, Catalog.Plugin, " +
					" Catalog.ModifiedDate, Catalog.PatchName, Catalog.DependentFolder, Catalog.BackupLocation, Catalog.LPathID, Catalog.[Delete], " +
					" Catalog.[FileIndex], SetNames.[Name] AS SetName " +
					" FROM SetNames INNER JOIN (LongPaths256 L RIGHT JOIN [Catalog] ON L.LPathID = Catalog.LPathID) ON SetNames.ID = Catalog.SetNameID ";
			set_Data("ALTER VIEW FULLCATALOG AS " + sQuery);
		}

		/// <summary>The marked files of the current search, read from SQL Server.</summary>
		private SqlDataReader get_Data_SQL()
		{
			return RestoreQuery_SQL(lngSetID, Convert.ToBoolean(chkLatest.Checked), "", dtFrom, dtTo, bAllSets, bAllDate, cmbDate.Text, sBackupLoc);
		}

		/// <summary>The marked files of the current search, read from the Access catalogue.</summary>
		private OleDbDataReader get_Data_MDB()
		{
			return RestoreQuery(lngSetID, Convert.ToBoolean(chkLatest.Checked), "", dtFrom, dtTo, bAllSets, bAllDate, cmbDate.Text, sBackupLoc);
		}

		/// <summary>Shows the restored and not-restored counters.</summary>
		private void Visible_Progress()
		{
			lblFilesRestored.Visible = true;
			lblRestored.Visible = true;
			lblBytesRestored.Visible = true;
			lblFilesnotRestored.Visible = true;
			lblNotRestored.Visible = true;
		}

		/// <summary>Puts the counts of this run and of the batches before it on the restored and not-restored counters.</summary>
		private void Update_Progress()
		{
			lblFilesRestored.Text = (cRestoreList.RestoreDoneCount + Manager.RES_Restore_Done_Count).ToString();
			lblBytesRestored.Text = Manager.FileSize(cRestoreList.RestoredSize + Manager.RES_Restore_Done_Bytes);
			lblFilesnotRestored.Text = (cRestoreList.RestoreErrorCount + Manager.RES_Restore_Error_Count).ToString();
		}

		/// <summary>After a forced restart, shows the totals and counts that the interrupted restore left in BackupSetUp.ini.</summary>
		private void update_Counters_For_ForceResume()
		{
			lblFilesSelected.Text = Manager.ENH_Total_Files_Count.ToString();
			lblBytesSelected.Text = Manager.FileSize(Manager.RES_Total_Bytes_Selected);
			lblFilesSelected.Visible = true;
			lblBytesSelected.Visible = true;
			Visible_Progress();
			Update_Progress();
		}

		/// <summary>
		/// Restores the marked files in batches of iBatchSize: each batch is read by the optimised views, queued and run by
		/// tmrRestore; the next one is read when the timer asks for it (ENH_LoadNextBatch), until the last.
		/// </summary>
		private void Start_ENH_Batch(string sFilters, int iBatchSize, EventArgs e)
		{
			Manager.ENH_Batch_Size = iBatchSize;
			Manager.ENH_Current_Batch = 0;
			Manager.ENH_LastBatch = false;
			do
			{
				Manager.ENH_LoadNextBatch = false;
				cRestoreList.Clear();
				get_Million_Data(RestoreQuery_OPTIMIZED_VIEWS(lngSetID, Convert.ToBoolean(chkLatest.Checked), sFilters, dtFrom, dtTo, bAllSets, bAllDate, cmbDate.Text, sBackupLoc));
				if (cRestoreList.Count == 0)
				{
					break;
				}
				if ((long)(Manager.ENH_Current_Batch + 1) * iBatchSize >= Manager.ENH_Total_Files_Count)
				{
					Manager.ENH_LastBatch = true;
				}
				OnRestoreStarted(e);
				cRestoreList.DownloadRetryCount = intDownloadRetryCount;
				tmrRestore.Enabled = true;
				while (tmrRestore.Enabled && !Manager.ENH_LoadNextBatch)
				{
					Application.DoEvents();
					Thread.Sleep(100);
				}
				Manager.ENH_Current_Batch++;
			}
			while (Manager.ENH_LoadNextBatch && !Manager.ENH_LastBatch);
		}

		private string PermissionFileFolder()
		{
			if (string.IsNullOrEmpty(sClientTempPath))
			{
				GetClientTempPath();
			}
			return string.IsNullOrEmpty(sClientTempPath) ? "" : AppendBS(sClientTempPath) + "NTFS";
		}

		/// <summary>Before the first restore, removes permission files left by an earlier one.</summary>
		private void DeleteOldPermissionFiles()
		{
			bFirstRun = false;
			Manager mg = new Manager();
			string sFolder = PermissionFileFolder();
			if (sFolder == "" || !Directory.Exists(sFolder))
			{
				return;
			}
			foreach (string sFile in Directory.GetFiles(sFolder, "p@*"))
			{
				if (mg.CheckPermissionFileExist(FileNameOnly(sFile)))
				{
					File.Delete(sFile);
				}
			}
		}

		/// <summary>Applies each restored permission file to its drive (icacls /restore).</summary>
		private void RestorePermissionFiles()
		{
			Manager mg = new Manager();
			string sFolder = PermissionFileFolder();
			if (sFolder == "" || !Directory.Exists(sFolder))
			{
				return;
			}
			foreach (string sFile in Directory.GetFiles(sFolder, "p@*"))
			{
				if (mg.CheckPermissionFileExist(FileNameOnly(sFile)))
				{
					string sRoot = Path.GetPathRoot(string.IsNullOrEmpty(strRedirect) ? sFile : strRedirect);
					mg.ExecuteCommandSync("icacls \"" + sRoot + "\" /restore \"" + sFile + "\" /c");
				}
			}
		}
	}
}
