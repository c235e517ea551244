namespace Restore.UIControls
{
	/// <summary>One downloaded plug-in archive (VSS writer data) and the folder it is unpacked to.</summary>
	public class PluginItem
	{
		public PluginItem(string filename, string backupType, bool hasMoreRestore, bool componentMode)
		{
			Filename = filename;
			BackupType = backupType;
			HasMoreRestore = hasMoreRestore;
			ComponentMode = componentMode;
		}

		public string Filename { get; set; }
		public string BackupType { get; set; }
		public bool HasMoreRestore { get; set; }
		public bool ComponentMode { get; set; }
		public string Folder { get; set; }
	}
}
