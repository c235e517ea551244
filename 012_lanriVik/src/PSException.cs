#region --------==== USING ====--------

using System;
using System.Collections.Generic;
using System.Management.Automation;
using System.Text;

#endregion --------==== END USING ====--------

namespace lanriVik
{
    /// <summary>
    /// Carries all error records of one shell run. The message joins the records' exception
    /// messages.
    /// </summary>
    public class PSException : Exception
    {
        #region --------==== VARIABLES DECLARATION ====--------

        private List<ErrorRecord>
            m_Errors = new List<ErrorRecord>();

        /// <summary>
        /// Compared with CategoryInfo.Reason, and only when the run produced exactly one record.
        /// </summary>
        private string
            ManagementObjectNotFoundExceptionReason =
            "ManagementObjectNotFoundException";

        #endregion --------==== END VARIABLES DECLARATION ====--------


        #region --------==== CONSTRUCTORS ====--------

        /// <summary>
        /// The base message is built from errors before the records are copied, so errors must not
        /// be null. Later changes to that collection leave m_Errors unchanged.
        /// </summary>
        public PSException(PSDataCollection<ErrorRecord> errors)
            : base(GetErrorMessage(errors))
        {
            foreach (ErrorRecord e in errors)
                m_Errors.Add(e);
        }

        #endregion --------==== END CONSTRUCTORS ====--------


        #region --------==== METHODS ====--------

        /// <summary>
        /// Verifies if the exchange server reported that
        /// the requested resource does not exist.
        /// </summary>
        public bool IsManagementObjectNotFound()
        {
            // The checking for if the exchange mailbox server doesn't
            // exist, Maybe should be in a proper Exchange namespace
            // and not on the PSException class.
            if (m_Errors.Count == 1)
                return
                    (m_Errors[0].CategoryInfo.Reason.Equals(
                    ManagementObjectNotFoundExceptionReason));
            else
                return false;
        }

        private static string GetErrorMessage(
            PSDataCollection<ErrorRecord> errors)
        {
            StringBuilder sbErrorMessage = new StringBuilder();

            foreach (ErrorRecord record in errors)
            {
                // Messages are joined without a separator, so "A." and "B." become "A.B.".
                sbErrorMessage.Append(record.Exception.Message);
            }

            return sbErrorMessage.ToString();
        }

        #endregion --------==== END METHODS ====--------
    }
}
