/*
 * Wraps one PowerShell result object and reads its Status, Mailbox and RequestGuid members on each
 * access.
 */
using System;
using System.Management.Automation;

namespace rbRunPSScript
{
    public class PSRequest
    {
        private PSObject m_Result;

        public PSRequest(PSObject cmdResult)
        {
            m_Result = cmdResult;
        }

        public string Status
        {
            get { return m_Result.Members["Status"].Value as string; }
        }

        public string Mailbox
        {
            get { return m_Result.Members["Mailbox"].Value as string; }
        }

        public Guid RequestGuid
        {
            get
            {
                // A null RequestGuid throws rather than returning an empty Guid; a non-null value
                // that is not a Guid fails the unboxing cast with InvalidCastException.
                if (m_Result.Members["RequestGuid"].Value != null)
                    return (Guid)m_Result.Members["RequestGuid"].Value;
                else
                    throw new Exception("Invalid Property: RequestGuid");
            }
        }
    }
}
