using System.Collections;

namespace Restore.UIControls
{
	// What NGRestoreUI calls on the restore list beyond what RestoreUIControl calls.
	public partial class colRestore
	{
		/// <summary>A copy of the files in the list, in their order.</summary>
		public ArrayList GetList
		{
			get { lock (sync) return new ArrayList(items); }
		}

		/// <summary>
		/// Finds where the stored copy is read from, for a file whose catalogue row carries its BackupLocation flags:
		/// the copy itself is looked for, locally and in the cloud, as for any file.
		/// </summary>
		public void UpdateLocations(string sSubFolder, string sStoreName, string sBackupLoc)
		{
			Manager.WriteLog("UpdateLocations - " + sStoreName + " (" + sBackupLoc + ")");
			UpdateLocations(sSubFolder, sStoreName);
		}

		/// <summary>Reports one outcome on the files of every queued Exchange item.</summary>
		public void UpdateAllExchItems(string sMessage, int iStatus)
		{
			foreach (string sItem in ExchangeList)
			{
				UpdateExchItems(sItem, sMessage, iStatus);
			}
		}

		public void RemoveAllExchangeItems()
		{
			lock (sync) exchangeList.Clear();
		}
	}
}
