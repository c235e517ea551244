using System;
using VssLibrary;

namespace RemoteExchClient
{
	/// <summary>
	/// The VSS client used where the 64-bit agent runs the shadow copy: it drives one VssLibrary session
	/// for writer checks, writer restores and the open-file snapshot of a backup.
	/// </summary>
	public class VssClient
	{
		private readonly Session vssSession = new Session();

		public bool Checkavailability(string strWriterId)
		{
			return vssSession.Checkavailability(strWriterId);
		}

		public string GetSessionError()
		{
			return vssSession.GetSessionError();
		}

		public void AddtoRestoreList(string sFolder, string sBackupType, bool bHasMoreRestore, bool bComponentMode)
		{
			vssSession.AddtoRestoreList(sFolder, sBackupType, bHasMoreRestore, bComponentMode);
		}

		public bool PerformRestore(string sComponentID, string[] arrIncludeFiles)
		{
			return vssSession.PerformRestore(sComponentID, arrIncludeFiles);
		}

		public void PerformVSSVolumeBackup(string sSnapshotFolder, string sBackupType, string sTempFolder, string[] arrFiles, string sComponent)
		{
			vssSession.PerformVSSVolumeBackup(sSnapshotFolder, sBackupType, sTempFolder, arrFiles, sComponent);
		}

		public bool isBackupRunning
		{
			get { return vssSession.isBackupRunning; }
		}

		public bool BackupSuccess
		{
			get { return vssSession.BackupSuccess; }
		}

		public void CancelBackup()
		{
			vssSession.CancelBackup();
		}
	}
}
