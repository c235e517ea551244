using System;

namespace Restore.UIControls
{
	/// <summary>Where a line of NGRestoreUI's log goes.</summary>
	public class Log
	{
		public enum LogType
		{
			FileOnly,
			FileAndConsole
		}
	}

	public partial class Manager
	{
		/// <summary>Writes a line to the restore log, and for FileAndConsole also to the console.</summary>
		public static void WriteLog(string strMessage, Log.LogType logType)
		{
			WriteLog(strMessage, 0);
			if (logType == Log.LogType.FileAndConsole)
			{
				Console.WriteLine(strMessage);
			}
		}
	}
}
