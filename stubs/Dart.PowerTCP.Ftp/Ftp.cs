// Stand-in for the Dart PowerTCP FTP component (Dart.PowerTCP.Ftp.Ftp), which is not to be had. It does real FTP
// over TCP and hands the connection, the data channels and the listing parser on to FluentFTP. Raw commands
// (REIN, USER, PASS, ACCT, PWD, SYST, REST, PASV, ...) go over the control connection exactly as callers send them,
// so the backup server's own login dialect (a 332 reply to PASS, then ACCT) works.
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using FluentFTP;

namespace Dart.PowerTCP.Ftp
{
    public class Ftp : Component
    {
        // The welcome line carries its key after two 0xFF characters, so the control connection reads bytes 1:1.
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
        private Client client;
        private volatile bool abortTransfer;
        private bool wasConnected;

        public Ftp() { }
        public Ftp(IContainer container) : this() { container?.Add(this); }

        public string Server { get; set; } = "";
        public int ServerPort { get; set; } = 21;
        public string Username { get; set; } = "";
        public string Password { get; set; } = "";
        /// <summary>Sent with ACCT when the server answers PASS with 332 (used by the automatic login of a transfer).</summary>
        public string Account { get; set; } = "";
        /// <summary>Passive (PASV) data connections; else active (PORT).</summary>
        public bool Passive { get; set; }
        /// <summary>Seconds to wait for the server; 0 keeps FluentFTP's defaults.</summary>
        public int Timeout { get; set; }
        /// <summary>When true, Put and Get resume a partly transferred file from where it stops.</summary>
        public bool Restart { get; set; }
        public StoreType StoreType { get; set; } = StoreType.Replace;
        /// <summary>Bits per second that a transfer may use; 0 means no limit.</summary>
        public int MaxTransferRate { get; set; }
        /// <summary>Local data port range for active mode ("" lets the system choose).</summary>
        public string ClientDataPort { get; set; } = "";
        public object Editor { get; set; }
        public ControlConnection Connection { get; } = new ControlConnection();

        public bool Connected => client != null && client.IsConnected;

        public event FtpProgressEventHandler Progress;
        public event SegmentEventHandler Trace;
        public event EventHandler ConnectedChanged;

        /// <summary>Opens the control connection without logging in and returns the server's welcome reply.</summary>
        public Response RawConnect(string server, int port)
        {
            Server = server;
            ServerPort = port;
            Drop();
            client = new Client(server, port);
            client.Encoding = Latin1;
            client.Credentials = null;
            client.Config.CheckCapabilities = false;
            client.Config.SocketKeepAlive = true;
            client.Config.StaleDataCheck = false;
            client.Config.LogUserName = client.Config.LogPassword = true; // there are no credentials to mask
            client.Config.LogHost = true;
            client.Config.DataConnectionType = Passive ? FtpDataConnectionType.PASV : FtpDataConnectionType.PORT;
            client.Config.ListingParser = FtpParser.Unix;
            client.Config.SanitizeUrlEncoding = false; // the client names its session file "%session$info.ini"
            if (Timeout > 0)
            {
                client.Config.ConnectTimeout = client.Config.ReadTimeout = Timeout * 1000;
                client.Config.DataConnectionConnectTimeout = client.Config.DataConnectionReadTimeout = Timeout * 1000;
            }
            client.LegacyLogger = (level, line) =>
            {
                bool sent = line.StartsWith("Command:  ");
                if (!sent && !line.StartsWith("Response: ")) return;
                line = line.Substring(10);
                if (sent && line.StartsWith("PASS ")) line = "PASS ********";
                int took = line.LastIndexOf(" [");
                if (!sent && took > 0) line = line.Substring(0, took);
                Trace?.Invoke(this, new SegmentEventArgs(new Segment(line, sent)));
            };
            client.ConnectWithoutLogin();
            OnConnectedChanged();
            FtpReply hello = client.Welcome;
            return new Response(CodeOf(hello), hello.Message);
        }

        /// <summary>Sends one command as it is and returns the reply line ("331 ..."); a reply of 400 or above throws.</summary>
        public string SendCommand(string command)
        {
            if (!Connected) RawConnect(Server, ServerPort);
            return Execute(command).ToString();
        }

        public Response Invoke(FtpCommand command, string argument)
        {
            if (!Connected) RawConnect(Server, ServerPort);
            string verb = command == FtpCommand.Mkdir ? "MKD" : command == FtpCommand.Rmdir ? "RMD" : "REST";
            return Execute(string.IsNullOrEmpty(argument) ? verb : verb + " " + argument);
        }

        /// <summary>Uploads a file: STOR, APPE for <see cref="StoreType.Append"/>, and with <see cref="Restart"/>
        /// it sends only what the server does not hold yet.</summary>
        public void Put(string localFile, string remoteFile)
        {
            EnsureLoggedIn();
            SetDataMode();
            using (var local = new FileStream(localFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                long offset = 0;
                if (Restart && StoreType == StoreType.Replace)
                {
                    long held = SizeOrMinusOne(remoteFile);
                    if (held > 0 && held <= local.Length) offset = held;
                }
                local.Position = offset;
                Stream remote = offset > 0 || StoreType == StoreType.Append
                    ? client.OpenAppend(remoteFile, FtpDataType.Binary, false)
                    : client.OpenWrite(remoteFile, FtpDataType.Binary, false);
                Copy(local, remote, remoteFile, offset, local.Length);
            }
        }

        /// <summary>Downloads a file; with <see cref="Restart"/> it goes on from the end of a partial local copy.</summary>
        public void Get(string remoteFile, string localFile)
        {
            EnsureLoggedIn();
            SetDataMode();
            long offset = Restart && File.Exists(localFile) ? new FileInfo(localFile).Length : 0;
            long length = SizeOrMinusOne(remoteFile);
            if (offset > 0 && length >= 0 && offset > length) offset = 0;
            using (var local = new FileStream(localFile, offset > 0 ? FileMode.Append : FileMode.Create, FileAccess.Write))
            {
                Stream remote = client.OpenRead(remoteFile, FtpDataType.Binary, offset, false);
                Copy(remote, local, remoteFile, offset, length);
            }
        }

        /// <summary>The size of a remote file (SIZE); throws when the server has none.</summary>
        public long GetSize(string remoteFile)
        {
            EnsureLoggedIn();
            Response r = Execute("SIZE " + remoteFile);
            return long.Parse(r.Text.Trim());
        }

        public void Delete(string remoteFile)
        {
            EnsureLoggedIn();
            Execute("DELE " + remoteFile);
        }

        /// <summary>Lists the entries that match a path or pattern (LIST).</summary>
        public Listing List(string listSpec, bool full)
        {
            EnsureLoggedIn();
            SetDataMode();
            var listing = new Listing();
            foreach (string line in client.ExecuteDownloadText(string.IsNullOrEmpty(listSpec) ? "LIST" : "LIST " + listSpec))
            {
                // "drwxr-xr-x 1 owner group 4096 Jan 01 12:00 name" (Unix listing)
                string[] cols = line.Split(new[] { ' ' }, 9, StringSplitOptions.RemoveEmptyEntries);
                if (cols.Length < 9) continue;
                listing.Add(new ListEntry
                {
                    Name = cols[8],
                    Size = long.TryParse(cols[4], out long size) ? size : 0,
                    Type = line[0] == 'd' ? EntryType.Directory : line[0] == 'l' ? EntryType.Link : EntryType.File,
                    TimeStamp = cols[5] + " " + cols[6] + " " + cols[7],
                    Text = line
                });
            }
            return listing;
        }

        /// <summary>Logs out (QUIT) and closes the connection.</summary>
        public void Close()
        {
            if (client == null) return;
            try { if (client.IsConnected) client.Disconnect(); } catch (Exception) { }
            Drop();
        }

        /// <summary>Drops the connection at once, without QUIT.</summary>
        public void Abort()
        {
            abortTransfer = true;
            Drop();
        }

        /// <summary>Stops the transfer in progress; the connection stays.</summary>
        public void AbortTransfer() => abortTransfer = true;

        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }

        private Response Execute(string command)
        {
            FtpReply reply = client.Execute(command);
            var r = new Response(CodeOf(reply), reply.Message);
            if (r.Code >= 400 || r.Code == 0)
            {
                if (!client.IsConnected) OnConnectedChanged();
                throw new FtpProtocolException(r);
            }
            return r;
        }

        private long SizeOrMinusOne(string remoteFile)
        {
            FtpReply reply = client.Execute("SIZE " + remoteFile);
            return reply.Code == "213" && long.TryParse(reply.Message.Trim(), out long size) ? size : -1;
        }

        private static int CodeOf(FtpReply reply) => int.TryParse(reply.Code, out int code) ? code : 0;

        // Logs in with the plain Username/Password/Account when a transfer finds no connection, as the component did.
        private void EnsureLoggedIn()
        {
            if (Connected) return;
            RawConnect(Server, ServerPort);
            Response r = Execute("USER " + Username);
            if (r.Code == 331) r = Execute("PASS " + Password);
            if (r.Code == 332) Execute("ACCT " + Account);
        }

        private void SetDataMode()
        {
            client.Config.DataConnectionType = Passive ? FtpDataConnectionType.PASV : FtpDataConnectionType.PORT;
        }

        private void Copy(Stream from, Stream to, string remoteFile, long position, long length)
        {
            string name = Path.GetFileName(remoteFile.Replace('\\', '/'));
            abortTransfer = false;
            bool aborted = false;
            Progress?.Invoke(this, new FtpProgressEventArgs(name, position, length, FtpFileStatus.ftpStarting));
            Stream data = from is FileStream ? to : from;
            try
            {
                var buffer = new byte[64 * 1024];
                var clock = Stopwatch.StartNew();
                long sent = 0;
                int n;
                while ((n = from.Read(buffer, 0, buffer.Length)) > 0)
                {
                    to.Write(buffer, 0, n);
                    position += n;
                    sent += n;
                    Progress?.Invoke(this, new FtpProgressEventArgs(name, position, length, FtpFileStatus.ftpInProgress));
                    if (abortTransfer) { aborted = true; break; }
                    if (MaxTransferRate > 0)
                    {
                        long due = sent * 8 * 1000 / MaxTransferRate;
                        if (due > clock.ElapsedMilliseconds) Thread.Sleep((int)Math.Min(due - clock.ElapsedMilliseconds, 5000));
                    }
                }
            }
            finally
            {
                try
                {
                    data.Dispose();
                    FtpReply done = client.GetReply();
                    if (!done.Success && !aborted) throw new FtpProtocolException(new Response(CodeOf(done), done.Message));
                }
                catch (Exception) when (aborted) { }
            }
            if (aborted)
            {
                Progress?.Invoke(this, new FtpProgressEventArgs(name, position, length, FtpFileStatus.ftpAborted));
                throw new IOException("The transfer of " + name + " was aborted.");
            }
            Progress?.Invoke(this, new FtpProgressEventArgs(name, position, length, FtpFileStatus.ftpCompleted));
        }

        private void Drop()
        {
            if (client == null) return;
            try { client.Dispose(); } catch (Exception) { }
            client = null;
            OnConnectedChanged();
        }

        private class Client : FtpClient
        {
            public Client(string host, int port) : base(host, port) { }

            // FluentFTP keeps the welcome reply to itself.
            public FtpReply Welcome => HandshakeReply;

            // FluentFTP's Connect ends with a PWD, which a server refuses before the login: the connection
            // stands then, and the state that Connect leaves after its PWD is set here.
            public void ConnectWithoutLogin()
            {
                try { Connect(); }
                catch (FluentFTP.Exceptions.FtpCommandException) when (IsConnected)
                {
                    Status.AllowCheckStaleData = true;
                    Status.InCriticalSequence = false;
                }
            }
        }

        private void OnConnectedChanged()
        {
            bool now = Connected;
            if (now == wasConnected) return;
            wasConnected = now;
            ConnectedChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
