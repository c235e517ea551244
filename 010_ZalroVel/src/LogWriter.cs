using System;
using System.IO;
using System.Text;

namespace ZalroVel
{
    /// <summary>
    /// The run's log files. WriteLog(message, level, logType, category) writes a line when level
    /// is at most RKey.LOG_LEVEL; logType 0 is the session log, 1 the backup log, 2 the debug log
    /// (the scan log for category "S"), 3 both the session and the backup log. Category "TC" goes
    /// to the temp-check log.
    /// </summary>
    public class LogWriter
    {
        public static string LOG_PATH = "";
        public static string BACKUP_LOG_PATH = "";
        public static string SESSION_LOG_PATH = "";
        public static string DEBUG_LOG_PATH = "";
        public static string SCAN_LOG_PATH = "";
        public static string TEMPCHECK_LOG_PATH = "";

        private static readonly object sync = new object();

        public void WriteLog(string message)
        {
            WriteLog(message, 0, 0, "");
        }

        public void WriteLog(string message, int level, int logType)
        {
            WriteLog(message, level, logType, "");
        }

        public void WriteLog(string message, int level, int logType, string category)
        {
            if (level > RKey.LOG_LEVEL) return;
            string line = DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss") + " " + (string.IsNullOrEmpty(category) ? "" : "[" + category + "] ") + message;
            if (category == "TC") { Append(TEMPCHECK_LOG_PATH, line); return; }
            switch (logType)
            {
                case 0: Append(SESSION_LOG_PATH, line); break;
                case 1: Append(BACKUP_LOG_PATH, DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss") + " " + message); break;
                case 2: Append(category == "S" ? SCAN_LOG_PATH : DEBUG_LOG_PATH, line); break;
                default:
                    Append(SESSION_LOG_PATH, line);
                    Append(BACKUP_LOG_PATH, DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss") + " " + message);
                    break;
            }
        }

        private static void Append(string path, string line)
        {
            if (string.IsNullOrEmpty(path)) return;
            try
            {
                lock (sync) File.AppendAllText(path, line + Environment.NewLine, Encoding.UTF8);
            }
            catch (Exception) { }
        }
    }
}
