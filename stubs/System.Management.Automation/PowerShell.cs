// Stand-in for Windows PowerShell's hosting API (System.Management.Automation): PowerShell, its commands and
// streams, credentials and error records. A script runs synchronously against the RemoteHost that its runspace
// is connected to (see RemoteHost.cs); errors go to the error stream, as the cmdlets' non-terminating errors do.
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Management.Automation.Runspaces;
using System.Net;
using System.Security;

namespace System.Management.Automation
{
    public sealed class PowerShell
    {
        private PowerShell() { }

        public static PowerShell Create() => new PowerShell();

        public Runspace Runspace { get; set; }
        public PSCommand Commands { get; } = new PSCommand();
        public PSDataStreams Streams { get; } = new PSDataStreams();
        public PSInvocationStateInfo InvocationStateInfo { get; private set; } = new PSInvocationStateInfo(PSInvocationState.NotStarted);

        public PowerShell AddScript(string script)
        {
            Commands.Scripts.Add(script);
            return this;
        }

        /// <summary>Runs the scripts one after the other on the runspace's host and returns their output.</summary>
        public Collection<PSObject> Invoke()
        {
            lock (this)
            {
                if (InvocationStateInfo.State == PSInvocationState.Running)
                    throw new InvalidPowerShellStateException(InvocationStateInfo.State);
                // With no runspace set, this stub throws, unlike PowerShell, which then opens a
                // runspace of its own.
                if (Runspace == null || !Runspace.Opened)
                    throw new InvalidOperationException("The runspace is not opened.");
                InvocationStateInfo = new PSInvocationStateInfo(PSInvocationState.Running);
            }
            var output = new Collection<PSObject>();
            try
            {
                // Each script runs on its own and adds to one shared output, unlike PowerShell,
                // where commands added in turn form a pipeline and each is fed the previous one's
                // output.
                foreach (string script in Commands.Scripts)
                    Runspace.Session.Run(script, output, Streams.Error);
            }
            finally
            {
                InvocationStateInfo = new PSInvocationStateInfo(PSInvocationState.Completed);
            }
            return output;
        }
    }

    public sealed class PSCommand
    {
        internal readonly List<string> Scripts = new List<string>();

        public void Clear() => Scripts.Clear();
    }

    public sealed class PSDataStreams
    {
        public PSDataCollection<ErrorRecord> Error { get; } = new PSDataCollection<ErrorRecord>();
    }

    public class PSDataCollection<T> : IEnumerable<T>
    {
        private readonly List<T> items = new List<T>();

        public int Count { get { lock (items) return items.Count; } }

        /// <summary>
        /// Add is internal here, unlike PSDataCollection, whose Add is public.
        /// </summary>
        internal void Add(T item) { lock (items) items.Add(item); }

        public void Clear() { lock (items) items.Clear(); }

        /// <summary>Takes every item out of the buffer.</summary>
        public Collection<T> ReadAll()
        {
            lock (items)
            {
                var all = new Collection<T>(items.ToArray());
                items.Clear();
                return all;
            }
        }

        public IEnumerator<T> GetEnumerator() { lock (items) return new List<T>(items).GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public enum PSInvocationState
    {
        NotStarted = 0,
        Running = 1,
        Stopping = 2,
        Stopped = 3,
        Completed = 4,
        Failed = 5,
        Disconnected = 6
    }

    public sealed class PSInvocationStateInfo
    {
        internal PSInvocationStateInfo(PSInvocationState state) { State = state; }

        public PSInvocationState State { get; }
    }

    public class InvalidPowerShellStateException : SystemException
    {
        internal InvalidPowerShellStateException(PSInvocationState state)
            : base("The operation cannot be performed because the pipeline is " + state + ".")
        {
            CurrentState = state;
        }

        public PSInvocationState CurrentState { get; }
    }

    public sealed class PSCredential
    {
        public PSCredential(string userName, SecureString password)
        {
            UserName = userName;
            Password = password;
        }

        public string UserName { get; }
        public SecureString Password { get; }

        public NetworkCredential GetNetworkCredential() => new NetworkCredential(UserName, Password);
    }

    public class ErrorRecord
    {
        internal ErrorRecord(Exception exception, string reason)
        {
            Exception = exception;
            CategoryInfo = new ErrorCategoryInfo(reason);
        }

        public Exception Exception { get; }
        public ErrorCategoryInfo CategoryInfo { get; }

        public override string ToString() => Exception.Message;
    }

    public class ErrorCategoryInfo
    {
        internal ErrorCategoryInfo(string reason) { Reason = reason; }

        /// <summary>The name of the exception that the cmdlet raised on the server.</summary>
        public string Reason { get; }
    }
}
