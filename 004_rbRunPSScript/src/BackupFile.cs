/*
 * Wraps one PowerShell result object and exposes its Name member as a string; non-string values
 * read as null.
 */
using System.Management.Automation;

namespace rbRunPSScript
{
    public class BackupFile
    {
        private PSObject m_Result;

        public BackupFile(PSObject cmdResult)
        {
            m_Result = cmdResult;
        }

        public string Name
        {
            get { return m_Result.Members["Name"].Value as string; }
        }
    }
}
