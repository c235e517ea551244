using System;
using System.IO;
using System.Windows.Forms;

namespace Restore.UIControls
{
	public partial class RestoreUIControl : UserControl
	{
		// The path helpers of Manager, also reached through the control by its host.
		public string AppendBS(string strA)
		{
			return Manager.AppendBS(strA);
		}

		public string FileNameOnly(string sIn)
		{
			return Manager.FileNameOnly(sIn);
		}

		public string FilePath(string sIn)
		{
			return Manager.FilePath(sIn);
		}

		public string OnlyFileName(string sIn)
		{
			return Manager.OnlyFileName(sIn);
		}

		/// <summary>The end of a background search started by SearchFiles: nothing is left to do there.</summary>
		private void DoNothingCallBack(IAsyncResult ar)
		{
		}

		/// <summary>The restored NTFS permission files (p@&lt;number&gt;.&lt;ext&gt;) in the client's temp folder NTFS.</summary>
		private string[] PermissionFiles(Manager mg)
		{
			if (string.IsNullOrEmpty(sClientTempPath))
			{
				GetClientTempPath();
			}
			string sFolder = string.IsNullOrEmpty(sClientTempPath) ? "" : AppendBS(sClientTempPath) + "NTFS";
			if (sFolder == "" || !Directory.Exists(sFolder))
			{
				return new string[0];
			}
			return Array.FindAll(Directory.GetFiles(sFolder, "p@*"), sFile => mg.CheckPermissionFileExist(FileNameOnly(sFile)));
		}

		/// <summary>Before the first restore, removes permission files left by an earlier one, so only the new ones are applied.</summary>
		private void DeleteOldPermissionFiles()
		{
			bFirstRun = false;
			try
			{
				foreach (string sFile in PermissionFiles(new Manager()))
				{
					File.Delete(sFile);
				}
			}
			catch (Exception ex)
			{
				Manager.WriteLog("Error in DeleteOldPermissionFiles() - " + ex.Message, 0);
			}
		}

		/// <summary>Applies each restored permission file to its drive (icacls /restore), counting them in iPermAdd.</summary>
		private void RestorePermissionFiles()
		{
			Manager mg = new Manager();
			try
			{
				foreach (string sFile in PermissionFiles(mg))
				{
					string sRoot = Path.GetPathRoot(string.IsNullOrEmpty(strRedirect) ? sFile : strRedirect);
					Manager.WriteLog("Restoring NTFS permissions from " + sFile, 0);
					mg.ExecuteCommandSync("icacls \"" + sRoot + "\" /restore \"" + sFile + "\" /c");
					iPermAdd++;
				}
			}
			catch (Exception ex)
			{
				Manager.WriteLog("Error in RestorePermissionFiles() - " + ex.Message, 0);
			}
		}
	}
}
