using System;
using System.IO;
using System.Management.Automation;

namespace lanriVik
{
    /// <summary>
    /// Kind of a line in the library's log.
    /// </summary>
    public enum LOGTYPE
    {
        MESSAGE
    }

    /// <summary>
    /// A mailbox returned by Get-Mailbox. Also holds the library's log, lanriVik.log beside the
    /// program.
    /// </summary>
    public class Mailbox
    {
        private PSObject m_Result;

        public Mailbox(PSObject cmdResult)
        {
            m_Result = cmdResult;
        }

        public string Name
        {
            get
            {
                return m_Result.Members["Name"].Value as string;
            }
        }

        public static void WriteLog(string message)
        {
            WriteLog(message, LOGTYPE.MESSAGE);
        }

        /// <summary>
        /// Appends one dated line to the log. A log that can't be written is skipped, so logging
        /// never stops a job.
        /// </summary>
        public static void WriteLog(string message, LOGTYPE type)
        {
            try
            {
                lock (typeof(Mailbox))
                {
                    File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lanriVik.log"),
                        DateTime.Now.ToString(RemoteExec.DateTimeFormat) + " [" + type + "] " + message + Environment.NewLine);
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
