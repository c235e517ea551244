// Stand-in for Windows PowerShell's remote runspaces (System.Management.Automation.Runspaces): a WSMan
// connection to a computer opens a session on the RemoteHost registered under that name, with its credentials.
using System.Management.Automation.Remoting;

namespace System.Management.Automation.Runspaces
{
    /// <summary>
    /// The four timeouts keep whatever is set, start at 0 and are never read by Open here, whereas
    /// in PowerShell they bound how long the connection's operations may wait.
    /// </summary>
    public abstract class RunspaceConnectionInfo
    {
        public abstract string ComputerName { get; }
        public abstract PSCredential Credential { get; }
        public int OpenTimeout { get; set; }
        public int CancelTimeout { get; set; }
        public int OperationTimeout { get; set; }
        public int IdleTimeout { get; set; }
    }

    public sealed class WSManConnectionInfo : RunspaceConnectionInfo
    {
        private readonly string computerName;
        private readonly PSCredential credential;

        public WSManConnectionInfo(Uri uri, string shellUri, PSCredential credential)
            : this(uri.Scheme == Uri.UriSchemeHttps, uri.Host, uri.Port, uri.AbsolutePath, shellUri, credential) { }

        /// <summary>
        /// useSsl, port and appName are dropped here, so only the computer name, credential and
        /// shell URI reach Open; the PowerShell WSManConnectionInfo keeps them as the connection's
        /// scheme, Port and AppName.
        /// </summary>
        public WSManConnectionInfo(bool useSsl, string computerName, int port, string appName, string shellUri, PSCredential credential)
        {
            this.computerName = computerName;
            this.credential = credential;
            ShellUri = shellUri;
        }

        public override string ComputerName => computerName;
        public override PSCredential Credential => credential;
        public string ShellUri { get; }
    }

    public static class RunspaceFactory
    {
        public static Runspace CreateRunspace(RunspaceConnectionInfo connectionInfo) => new Runspace(connectionInfo);
    }

    public class Runspace
    {
        internal Runspace(RunspaceConnectionInfo connectionInfo) { ConnectionInfo = connectionInfo; }

        public RunspaceConnectionInfo ConnectionInfo { get; }
        internal RemoteSession Session { get; private set; }
        internal bool Opened => Session != null;

        /// <summary>Connects to the computer and logs on; fails as WinRM does for an unknown computer or a wrong logon.</summary>
        public void Open()
        {
            RemoteHost host = RemoteHost.Find(ConnectionInfo.ComputerName);
            if (host == null)
                throw new PSRemotingTransportException("Connecting to remote server " + ConnectionInfo.ComputerName +
                    " failed with the following error message : WinRM cannot process the request. The computer could not be found.");
            // With no credential this stub refuses the logon as access denied, whereas PowerShell
            // then connects with the current user's credentials.
            var cred = ConnectionInfo.Credential?.GetNetworkCredential();
            if (cred == null || !host.LogsOn(cred.UserName, cred.Password))
                throw new PSRemotingTransportException("Connecting to remote server " + ConnectionInfo.ComputerName +
                    " failed with the following error message : Access is denied.");
            bool exchange = (ConnectionInfo as WSManConnectionInfo)?.ShellUri?.EndsWith("Microsoft.Exchange", StringComparison.OrdinalIgnoreCase) == true;
            Session = new RemoteSession(host, exchange);
        }
    }
}

namespace System.Management.Automation.Remoting
{
    public class PSRemotingTransportException : Exception
    {
        internal PSRemotingTransportException(string message) : base(message) { }
    }
}
