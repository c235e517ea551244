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
        public static void WriteLog(string strMessage, Log.LogType logType) => WriteLog(strMessage, 0);
    }
}
