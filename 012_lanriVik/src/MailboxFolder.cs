/*
 * Wraps one PowerShell result object and reads its Name and FolderPath members from it on each
 * access, holding no other state.
 */
using System.Management.Automation;

namespace lanriVik
{
    /// <summary>
    /// A folder of a mailbox, as returned by Get-MailboxFolderStatistics.
    /// </summary>
    public class MailboxFolder
    {
        private PSObject m_Result;

        public MailboxFolder(PSObject cmdResult)
        {
            m_Result = cmdResult;
        }

        public string Name
        {
            get
            {
                // The as cast yields null, not an exception, when the member's value is not a
                // string.
                return m_Result.Members["Name"].Value as string;
            }
        }

        public string FolderPath
        {
            get
            {
                return m_Result.Members["FolderPath"].Value as string;
            }
        }
    }
}
