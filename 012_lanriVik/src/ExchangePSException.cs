using System.Management.Automation;

namespace lanriVik
{
    /// <summary>
    /// The error records of one command sent to the Exchange or PowerShell session.
    /// </summary>
    public class ExchangePSException : PSException
    {
        public ExchangePSException(PSDataCollection<ErrorRecord> errors)
            : base(errors)
        {
        }
    }
}
