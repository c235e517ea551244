using System.Management.Automation;
using System.Management.Automation.Runspaces;

namespace rbRunPSScript
{
    /// <summary>
    /// Severity levels attached to trace messages.
    /// </summary>
    public enum TraceType { INFO, ERROR, DEBUG }
}
