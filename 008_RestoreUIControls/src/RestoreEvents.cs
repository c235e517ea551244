using System;

namespace Restore.UIControls
{
	/// <summary>A catalogue file that the host is told about: checked or unchecked, or restored.</summary>
	public class FileIDEventArgs : EventArgs
	{
		public long FileID;
		public bool Checked;

		public void SetSelection(long fileID, bool bChecked)
		{
			FileID = fileID;
			Checked = bChecked;
		}
	}

	/// <summary>A file whose full information the host is asked to fill in before it is restored.</summary>
	public class FileEventArgs : EventArgs
	{
		public FileEventArgs(cRestore restoreList)
		{
			RestoreList = restoreList;
		}

		public cRestore RestoreList { get; }
	}

	/// <summary>The search that the host runs against the catalogue: the mask and the filters of the control.</summary>
	public class SelectInfoEventArgs : EventArgs
	{
		public SelectInfoEventArgs(string searchString, string backupSet, string searchDate, DateTime dateFrom, DateTime dateTo,
			bool latest, string backupLocation, bool restorePermissionFile, bool showPermission)
		{
			SearchString = searchString;
			BackupSet = backupSet;
			SearchDate = searchDate;
			DateFrom = dateFrom;
			DateTo = dateTo;
			Latest = latest;
			BackupLocation = backupLocation;
			RestorePermissionFile = restorePermissionFile;
			ShowPermission = showPermission;
		}

		public string SearchString { get; }
		public string BackupSet { get; }
		public string SearchDate { get; }
		public DateTime DateFrom { get; }
		public DateTime DateTo { get; }
		public bool Latest { get; }
		public string BackupLocation { get; }
		public bool RestorePermissionFile { get; }
		public bool ShowPermission { get; }

		/// <summary>True when no date filter is chosen ("All" in the date list, or none).</summary>
		public bool AllDate
		{
			get { return string.IsNullOrEmpty(SearchDate) || SearchDate == "All"; }
		}
	}

	public delegate void CheckEventHandler(object sender, FileIDEventArgs e);
	public delegate void SearchEventHandler(object sender, SelectInfoEventArgs e);
	public delegate void RestoreEventHandler(object sender, EventArgs e);
	public delegate void RestoreDoneEventHandler(object sender, EventArgs e);
	public delegate void FileInfoEventHandler(object sender, FileEventArgs e);
	public delegate void FileRestoreDoneEventHandler(object sender, FileIDEventArgs e);
}
