// Stand-in for the remote Windows server that a WSMan runspace connects to: its Exchange organisation
// (servers, databases, mailboxes, export and import requests), its shares and files, and its directory
// module's organisational units, answering the cmdlets that the client sends. The example and the tests fill
// it; the mailbox export writes its file and the import reads it back. No directory server is rebuilt.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace System.Management.Automation.Runspaces
{
    public class RemoteHost
    {
        private static readonly Dictionary<string, RemoteHost> hosts = new Dictionary<string, RemoteHost>(StringComparer.OrdinalIgnoreCase);

        private readonly string userName, password;
        internal readonly List<ExchangeServerEntry> Servers = new List<ExchangeServerEntry>();
        internal readonly List<DatabaseEntry> Databases = new List<DatabaseEntry>();
        internal readonly List<MailboxEntry> Mailboxes = new List<MailboxEntry>();
        internal readonly List<RequestEntry> ExportRequests = new List<RequestEntry>();
        internal readonly List<RequestEntry> ImportRequests = new List<RequestEntry>();
        internal readonly Dictionary<string, string> Shares = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        internal readonly List<string> OrganizationalUnits = new List<string>();

        private RemoteHost(string computerName, string userName, string password)
        {
            ComputerName = computerName;
            this.userName = userName;
            this.password = password;
        }

        /// <summary>Makes a computer reachable by WinRM under its name, for one logon (DOMAIN\user).</summary>
        public static RemoteHost Add(string computerName, string userName, string password)
        {
            var host = new RemoteHost(computerName, userName, password);
            lock (hosts) hosts[computerName] = host;
            return host;
        }

        internal static RemoteHost Find(string computerName)
        {
            lock (hosts) return hosts.TryGetValue(computerName ?? "", out var host) ? host : null;
        }

        internal bool LogsOn(string user, string pwd) => string.Equals(user, userName, StringComparison.OrdinalIgnoreCase) && pwd == password;

        public string ComputerName { get; }

        /// <summary>An Exchange server of the organisation, its version as Major.Minor.Build.Revision.</summary>
        public void AddExchangeServer(string name, string version)
        {
            lock (this) Servers.Add(new ExchangeServerEntry { Name = name, AdminDisplayVersion = new Version(version) });
        }

        public void AddDatabase(string name, string server)
        {
            lock (this) Databases.Add(new DatabaseEntry { Name = name, Server = server });
        }

        public void AddMailbox(string name, string database, params string[] folders)
        {
            lock (this)
            {
                var db = Databases.First(d => Same(d.Name, database));
                Mailboxes.Add(new MailboxEntry { Name = name, Alias = name, Database = db.Name, ServerName = db.Server, Folders = folders.ToList() });
            }
        }

        internal static bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

        /// <summary>A local path for a path on this computer: \\computer\share\rest through its shares.</summary>
        internal string LocalPath(string path)
        {
            var unc = Regex.Match(path, @"^\\\\[^\\]+\\([^\\]+)\\?(.*)$");
            if (unc.Success && Shares.TryGetValue(unc.Groups[1].Value, out var local))
                path = Path.Combine(local, unc.Groups[2].Value);
            return path.Replace('\\', Path.DirectorySeparatorChar);
        }

        internal class ExchangeServerEntry
        {
            public string Name { get; set; }
            public Version AdminDisplayVersion { get; set; }
            public override string ToString() => Name;
        }

        internal class DatabaseEntry
        {
            public string Name { get; set; }
            public string Server { get; set; }
            public override string ToString() => Name;
        }

        internal class MailboxEntry
        {
            public string Name { get; set; }
            public string Alias { get; set; }
            public string Database { get; set; }
            public string ServerName { get; set; }
            public List<string> Folders { get; set; }
            public override string ToString() => Name;
        }

        internal class FolderEntry
        {
            public string Name { get; set; }
            public string FolderPath { get; set; }
            public override string ToString() => Name;
        }

        internal class RequestEntry
        {
            public string Name { get; set; }
            public string Mailbox { get; set; }
            public string Status { get; set; }
            public Guid RequestGuid { get; set; }
            public string FilePath { get; set; }
            public override string ToString() => Mailbox + "\\" + Name;
        }
    }

    /// <summary>An error that a cmdlet writes, with the name of the exception it stands for.</summary>
    internal class CmdletError : Exception
    {
        public CmdletError(string reason, string message) : base(message) { Reason = reason; }
        public string Reason { get; }
    }

    /// <summary>One remote session: the Exchange endpoint, or plain PowerShell with its imported modules and snap-ins.</summary>
    internal class RemoteSession
    {
        private const string NotFound = "ManagementObjectNotFoundException";
        private readonly RemoteHost host;
        private readonly bool exchangeEndpoint;
        private bool exchangeSnapIn, adModule;

        public RemoteSession(RemoteHost host, bool exchangeEndpoint)
        {
            this.host = host;
            this.exchangeEndpoint = exchangeEndpoint;
        }

        public void Run(string script, Collection<PSObject> output, PSDataCollection<ErrorRecord> errors)
        {
            try
            {
                lock (host)
                    foreach (object o in Evaluate(script.Trim()))
                        output.Add(o as PSObject ?? new PSObject(o));
            }
            catch (Exception e)
            {
                errors.Add(new ErrorRecord(e, (e as CmdletError)?.Reason ?? e.GetType().Name));
            }
        }

        private IEnumerable<object> Evaluate(string script)
        {
            // Only three forms are understood: one command with its arguments, a parenthesised
            // command followed by .Property, or a [WMICLASS] method call. Pipelines, semicolons
            // and assignments are not, unlike PowerShell.
            if (!script.StartsWith("("))
                return Command(new Parser(script));
            var p = new Parser(script);
            string inner = p.Group();
            p.Expect('.');
            string member = p.Word();
            if (inner.StartsWith("[WMICLASS]", StringComparison.OrdinalIgnoreCase))
            {
                p.Expect('(');
                return WmiMethod(new Parser(inner.Substring(10)).Element() as string, member, p.Arguments());
            }
            // (command).Property: the property of each result.
            return Evaluate(inner).Select(o => (o as PSObject ?? new PSObject(o)).Members[member]?.Value).Where(v => v != null).ToList();
        }

        private IEnumerable<object> Command(Parser p)
        {
            string name = p.Word();
            var named = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            var positional = new List<object>();
            while (!p.AtEnd)
            {
                if (p.AtParameter)
                {
                    string param = p.Parameter(out bool colon);
                    // A parameter without a colon takes the next value unless another parameter or
                    // the end follows, so a switch placed before a positional argument swallows
                    // it; PowerShell decides this by the parameter's type.
                    named[param] = colon || !(p.AtEnd || p.AtParameter) ? p.Value() : true;
                }
                else
                    positional.Add(p.Value());
            }
            string Arg(string param, int position = -1)
            {
                // Only string values come back, so a list or $true given for a parameter reads as
                // absent.
                object v = named.TryGetValue(param, out var n) ? n : position >= 0 && position < positional.Count ? positional[position] : null;
                return v as string;
            }

            bool exchange = exchangeEndpoint || exchangeSnapIn;
            switch (name.ToLowerInvariant())
            {
                case "get-exchangeserver" when exchange:
                    string id = Arg("Identity", 0);
                    var servers = host.Servers.Where(s => id == null || RemoteHost.Same(s.Name, id)).ToList();
                    if (id != null && servers.Count == 0)
                        throw new CmdletError(NotFound, "The operation couldn't be performed because object '" + id + "' couldn't be found.");
                    return servers;
                case "get-mailboxdatabase" when exchange:
                    string dbServer = Arg("Server");
                    if (dbServer != null) KnownServer(dbServer);
                    return host.Databases.Where(d => dbServer == null || RemoteHost.Same(d.Server, dbServer)).ToList();
                case "get-mailbox" when exchange:
                    string mbServer = Arg("Server");
                    if (mbServer != null) KnownServer(mbServer);
                    return host.Mailboxes.Where(m => mbServer == null || RemoteHost.Same(m.ServerName, mbServer)).ToList();
                case "get-mailboxfolderstatistics" when exchange:
                    // Only the folders given to AddMailbox are returned, each at top level,
                    // without the system folders and subfolders that Exchange reports.
                    return FindMailbox(Arg("Identity", 0)).Folders.Select(f => new RemoteHost.FolderEntry { Name = f, FolderPath = "/" + f }).ToList();
                case "new-mailboxexportrequest" when exchange:
                    return new[] { Export(FindMailbox(Arg("Mailbox")), Arg("FilePath"), List(named, "IncludeFolders"), List(named, "ExcludeFolders")) };
                case "new-mailboximportrequest" when exchange:
                    return new[] { Import(FindMailbox(Arg("Mailbox")), Arg("FilePath")) };
                case "get-mailboxexportrequest" when exchange:
                    // Any identity or status filter given is ignored, and every request is
                    // returned.
                    return host.ExportRequests.ToList();
                case "get-mailboximportrequest" when exchange:
                    return host.ImportRequests.ToList();
                case "remove-mailboxexportrequest" when exchange:
                    return Remove(host.ExportRequests, Arg("Identity", 0));
                case "remove-mailboximportrequest" when exchange:
                    return Remove(host.ImportRequests, Arg("Identity", 0));
                case "add-pssnapin" when RemoteHost.Same(Arg("Name", 0), "Microsoft.Exchange.Management.PowerShell.E2010"):
                    exchangeSnapIn = true;
                    return new object[0];
                case "get-childitem":
                    string dir = host.LocalPath(Arg("Path", 0) ?? ".");
                    if (!Directory.Exists(dir))
                        throw new CmdletError("ItemNotFoundException", "Cannot find path '" + Arg("Path", 0) + "' because it does not exist.");
                    // Only the path is read; -Filter, -Recurse and the other parameters are
                    // ignored.
                    return new DirectoryInfo(dir).GetFileSystemInfos().OrderBy(f => f.Name).ToList();
                case "importsystemmodules":
                    adModule = true;
                    return new object[0];
                case "import-module" when RemoteHost.Same(Arg("Name", 0), "ActiveDirectory"):
                    adModule = true;
                    return new object[0];
                case "get-module":
                    // Without the name ActiveDirectory nothing is returned, whereas Get-Module
                    // without a name lists every imported module.
                    return adModule && RemoteHost.Same(Arg("Name", 0), "ActiveDirectory") ? new object[] { Note("Name", "ActiveDirectory") } : new object[0];
                case "get-adorganizationalunit" when adModule:
                    // Only a filter of the form Name -like "pattern" is understood, with * and ?
                    // as wildcards; any other filter yields no units instead of being evaluated or
                    // rejected.
                    var like = Regex.Match(Arg("Filter") ?? "", "^\\s*Name\\s+-like\\s+\"(.*)\"\\s*$", RegexOptions.IgnoreCase);
                    var pattern = new Regex("^" + Regex.Escape(like.Groups[1].Value).Replace("\\*", ".*").Replace("\\?", ".") + "$", RegexOptions.IgnoreCase);
                    return host.OrganizationalUnits.Where(ou => like.Success && pattern.IsMatch(ou)).Select(ou => Note("Name", ou)).ToList();
                case "new-adorganizationalunit" when adModule:
                    // Only the name is kept and -Path is ignored; a repeated name is added again,
                    // where the directory would refuse it.
                    host.OrganizationalUnits.Add(Arg("Name", 0));
                    return new object[0];
                default:
                    throw new CmdletError("CommandNotFoundException", "The term '" + name + "' is not recognized as the name of a cmdlet, function, script file, or operable program.");
            }
        }

        private void KnownServer(string name)
        {
            if (!host.Servers.Any(s => RemoteHost.Same(s.Name, name)))
                throw new CmdletError(NotFound, "The operation couldn't be performed because object '" + name + "' couldn't be found.");
        }

        private RemoteHost.MailboxEntry FindMailbox(string identity)
        {
            return host.Mailboxes.FirstOrDefault(m => RemoteHost.Same(m.Name, identity) || RemoteHost.Same(m.Alias, identity))
                ?? throw new CmdletError(NotFound, "The operation couldn't be performed because object '" + identity + "' couldn't be found.");
        }

        private static List<string> List(Dictionary<string, object> named, string param)
        {
            if (!named.TryGetValue(param, out var v)) return null;
            return (v as object[] ?? new[] { v }).Select(o => o.ToString().Trim('#').Replace("#/*", "").TrimEnd('*', '/')).ToList();
        }

        /// <summary>Writes the mailbox's folders, those kept by the folder filters, to the export file: one line a folder.</summary>
        private object Export(RemoteHost.MailboxEntry mailbox, string filePath, List<string> include, List<string> exclude)
        {
            // A local path is accepted as well as a UNC one, where Exchange requires a UNC path.
            string local = host.LocalPath(filePath ?? "");
            if (!Directory.Exists(Path.GetDirectoryName(local) ?? ""))
                throw new CmdletError("RemotePermanentException", "Unable to open PST file '" + filePath + "'. Error details: Could not find a part of the path.");
            var folders = mailbox.Folders.Where(f => (include == null || include.Any(i => RemoteHost.Same(i, f))) && (exclude == null || !exclude.Any(x => RemoteHost.Same(x, f))));
            // The export file is plain text with one [folder] line per folder, not a PST.
            File.WriteAllLines(local, folders.Select(f => "[" + f + "]"));
            // Every request is Completed when created, unlike Exchange, which queues it and
            // completes it later in the background.
            var request = new RemoteHost.RequestEntry { Name = "MailboxExport", Mailbox = mailbox.Name, Status = "Completed", RequestGuid = Guid.NewGuid(), FilePath = filePath };
            host.ExportRequests.Add(request);
            return request;
        }

        /// <summary>Reads an export file back into the mailbox: the folders it holds are added where missing.</summary>
        private object Import(RemoteHost.MailboxEntry mailbox, string filePath)
        {
            string local = host.LocalPath(filePath ?? "");
            if (!File.Exists(local))
                throw new CmdletError("RemotePermanentException", "Unable to open PST file '" + filePath + "'. Error details: Could not find file.");
            foreach (string line in File.ReadAllLines(local).Where(l => l.StartsWith("[")))
                if (!mailbox.Folders.Any(f => RemoteHost.Same(f, line.Trim('[', ']'))))
                    mailbox.Folders.Add(line.Trim('[', ']'));
            var request = new RemoteHost.RequestEntry { Name = "MailboxImport", Mailbox = mailbox.Name, Status = "Completed", RequestGuid = Guid.NewGuid(), FilePath = filePath };
            host.ImportRequests.Add(request);
            return request;
        }

        private static IEnumerable<object> Remove(List<RemoteHost.RequestEntry> requests, string identity)
        {
            if (requests.RemoveAll(r => RemoteHost.Same(r.RequestGuid.ToString(), identity) || RemoteHost.Same(r.ToString(), identity)) == 0)
                throw new CmdletError(NotFound, "The operation couldn't be performed because object '" + identity + "' couldn't be found.");
            return new object[0];
        }

        /// <summary>Win32_Share.Create(path, name, type): 0 when shared, 22 for a name already shared, 24 for a missing folder.</summary>
        private IEnumerable<object> WmiMethod(string wmiClass, string method, List<object> args)
        {
            // Only Win32_Share.Create is answered; its type argument and any further arguments are
            // not checked.
            if (!RemoteHost.Same(wmiClass, "WIN32_Share") || !RemoteHost.Same(method, "Create") || args.Count < 3)
                throw new CmdletError("MethodException", "Method invocation failed: " + wmiClass + "." + method);
            string path = host.LocalPath((string)args[0]), share = (string)args[1];
            uint result = host.Shares.ContainsKey(share) ? 22u : !Directory.Exists(path) ? 24u : 0u;
            if (result == 0)
                host.Shares[share] = path;
            return new[] { Note("ReturnValue", result) };
        }

        private static PSObject Note(string name, object value)
        {
            var o = new PSObject();
            o.Members.Add(new PSNoteProperty(name, value));
            return o;
        }
    }

    /// <summary>Reads the words, quoted strings, script blocks, variables and lists of one command line.</summary>
    internal class Parser
    {
        private readonly string s;
        private int p;

        public Parser(string text) { s = text; }

        private void Skip() { while (p < s.Length && char.IsWhiteSpace(s[p])) p++; }

        public bool AtEnd { get { Skip(); return p >= s.Length; } }

        public bool AtParameter { get { Skip(); return p + 1 < s.Length && s[p] == '-' && char.IsLetter(s[p + 1]); } }

        private static bool IsQuote(char c) => c == '\'' || (c >= '\u2018' && c <= '\u201B');

        public void Expect(char c)
        {
            Skip();
            if (p >= s.Length || s[p] != c)
                throw new CmdletError("ParseException", "Unexpected token at position " + p + " of '" + s + "'.");
            p++;
        }

        public string Word()
        {
            Skip();
            int start = p;
            while (p < s.Length && !char.IsWhiteSpace(s[p]) && ",(){}:".IndexOf(s[p]) < 0)
                p++;
            return s.Substring(start, p - start);
        }

        public string Parameter(out bool colon)
        {
            p++;
            string name = Word();
            colon = p < s.Length && s[p] == ':';
            if (colon) p++;
            return name;
        }

        /// <summary>The text between a parenthesis and its match.</summary>
        public string Group()
        {
            Expect('(');
            int start = p, depth = 1;
            for (; p < s.Length; p++)
            {
                if (IsQuote(s[p]) || s[p] == '"') { Quoted(); p--; continue; }
                if (s[p] == '(') depth++;
                if (s[p] == ')' && --depth == 0) break;
            }
            string inner = s.Substring(start, p - start);
            Expect(')');
            return inner.Trim();
        }

        /// <summary>Arguments of a method call up to its closing parenthesis.</summary>
        public List<object> Arguments()
        {
            var args = new List<object>();
            object v = Value();
            args.AddRange(v as object[] ?? new[] { v });
            Expect(')');
            return args;
        }

        /// <summary>One argument; comma-separated elements make a list.</summary>
        public object Value()
        {
            var items = new List<object> { Element() };
            for (Skip(); p < s.Length && s[p] == ','; Skip())
            {
                p++;
                items.Add(Element());
            }
            return items.Count == 1 ? items[0] : items.ToArray();
        }

        public object Element()
        {
            Skip();
            if (p >= s.Length) return null;
            char c = s[p];
            if (IsQuote(c) || c == '"') return Quoted();
            if (c == '{')
            {
                int start = p, depth = 0;
                do { if (s[p] == '{') depth++; else if (s[p] == '}') depth--; p++; } while (p < s.Length && depth > 0);
                return s.Substring(start, p - start);
            }
            if (c == '$')
            {
                p++;
                string name = Word();
                // Only $true and $false have values; any other variable reads as null rather than
                // being looked up.
                return RemoteHost.Same(name, "true") ? (object)true : RemoteHost.Same(name, "false") ? (object)false : null;
            }
            return Word();
        }

        /// <summary>A single-quoted string (a doubled quote stands for one) or a double-quoted one.</summary>
        private string Quoted()
        {
            // Smart double quotes are not recognised, and double-quoted text is taken literally,
            // with no variable expansion or backtick escapes, unlike PowerShell.
            bool single = IsQuote(s[p]);
            var text = new StringBuilder();
            for (p++; p < s.Length; p++)
            {
                bool closes = single ? IsQuote(s[p]) : s[p] == '"';
                if (closes && p + 1 < s.Length && (single ? IsQuote(s[p + 1]) : s[p + 1] == '"'))
                    text.Append(s[++p]);
                else if (closes)
                {
                    p++;
                    return text.ToString();
                }
                else
                    text.Append(s[p]);
            }
            throw new CmdletError("ParseException", "The string is missing the terminator: " + s);
        }
    }
}
