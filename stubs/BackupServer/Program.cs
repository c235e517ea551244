// Stands in for the backup server, which is not here: a small FTP server on 127.0.0.1 that keeps each account's
// files under <folder>/<user>/ and speaks what the client sends. Its welcome line ends with a key after two 0xFF
// characters; the client encrypts its login with that key (RBSysLibNet82.LoginCipher, linked in), sends
// USER (331), PASS (332, or 230 for a login without a version) and ACCT (230), and the server decrypts and checks
// the login against its accounts file. Then REST, PWD, SYST, MKD, PASV/PORT, binary STOR/APPE/RETR with REST,
// SIZE, DELE, LIST. A store file sent as "<name>.rbx1" is kept as "<name>.rbx" (see Local).
//
// Usage: BackupServer <port, 0 for any> <folder> <accounts file> [<pid>: stop when that process ends]
// Accounts file (read at each login): one account a line, "<user> <password> [<group>] [active|suspended|quota|userquota|trial]".
// Once listening it prints "Listening on 127.0.0.1:<port>".
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text;
using RBSysLibNet82;

namespace BackupServerStandIn;

record Account(string User, string Password, string Group, string Status);

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 3)
        {
            Console.Error.WriteLine("usage: BackupServer <port> <folder> <accounts file>");
            return 2;
        }
        if (args.Length > 3)
        {
            var parent = System.Diagnostics.Process.GetProcessById(int.Parse(args[3]));
            new Thread(() => { parent.WaitForExit(); Environment.Exit(0); }) { IsBackground = true }.Start();
        }
        string root = Path.GetFullPath(args[1]);
        Directory.CreateDirectory(root);
        var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
        listener.Start();
        Console.WriteLine("Listening on 127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port);
        Console.Out.Flush();
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            var session = new Session(client, root, args[2]);
            new Thread(session.Run) { IsBackground = true }.Start();
        }
    }
}

class Session
{
    static readonly Encoding Latin1 = Encoding.Latin1;
    readonly TcpClient control;
    readonly string root;
    readonly string accountsFile;
    readonly long key = Random.Shared.Next(1000, 1000000);
    StreamReader reader;
    Stream stream;
    string loginUser, home, cwd = "/";
    Account pending, user;
    bool versionLogin;
    long restart;
    TcpListener passive;
    IPEndPoint active;

    public Session(TcpClient control, string root, string accountsFile)
    {
        this.control = control;
        this.root = root;
        this.accountsFile = accountsFile;
    }

    // The accounts file is read at each login, so accounts added while the server runs count.
    Dictionary<string, Account> Accounts()
    {
        var accounts = new Dictionary<string, Account>(StringComparer.OrdinalIgnoreCase);
        foreach (string line in File.ReadAllLines(accountsFile))
        {
            string[] f = line.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
            if (f.Length < 2 || f[0].StartsWith('#')) continue;
            accounts[f[0]] = new Account(f[0], f[1], f.Length > 2 ? f[2] : "", f.Length > 3 ? f[3].ToLowerInvariant() : "active");
        }
        return accounts;
    }

    public void Run()
    {
        try
        {
            stream = control.GetStream();
            reader = new StreamReader(stream, Latin1);
            Reply("220 Backup server stand-in ready \u00ff\u00ff" + key * 13 + ".");
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                int sp = line.IndexOf(' ');
                string verb = (sp < 0 ? line : line[..sp]).ToUpperInvariant();
                string arg = sp < 0 ? "" : line[(sp + 1)..];
                // REST stays set across TYPE, PASV, EPSV and PORT as well as a further REST,
                // whereas RFC 959 wants the transfer command immediately after it.
                if (verb != "REST" && verb != "TYPE" && verb != "PASV" && verb != "EPSV" && verb != "PORT"
                    && verb != "STOR" && verb != "RETR") restart = 0;
                if (!Handle(verb, arg)) break;
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        finally
        {
            passive?.Stop();
            control.Close();
        }
    }

    void Reply(string text)
    {
        byte[] b = Latin1.GetBytes(text + "\r\n");
        stream.Write(b, 0, b.Length);
    }

    bool Handle(string verb, string arg)
    {
        switch (verb)
        {
            case "QUIT": Reply("221 Goodbye."); return false;
            case "REIN": loginUser = null; pending = user = null; Reply("220 Service ready for new user."); return true;
            case "USER": loginUser = arg; pending = user = null; Reply("331 User name okay, need password."); return true;
            case "PASS": Pass(arg); return true;
            case "ACCT": Acct(arg); return true;
            case "NOOP": Reply("200 OK."); return true;
            case "SYST": Reply("215 UNIX:" + new string('0', 32)); return true; // flag 25 = 0: normal (not compression) mode
            case "FEAT": Reply("211-Features\r\n SIZE\r\n REST STREAM\r\n211 End"); return true;
            // TYPE, MODE and STRU get 200 whatever their argument, and every transfer copies bytes
            // unchanged, whereas under RFC 959 TYPE A converts line ends to CRLF.
            case "OPTS": case "TYPE": case "MODE": case "STRU": Reply("200 OK."); return true;
        }
        if (user == null) { Reply("530 Not logged in."); return true; }
        try
        {
            switch (verb)
            {
                case "PWD": Reply("257 \"" + cwd + "\" is the current directory."); break;
                case "CWD": ChangeDir(arg); break;
                case "CDUP": ChangeDir(".."); break;
                case "MKD":
                    if (Directory.Exists(Local(arg)) || File.Exists(Local(arg))) Reply("550 Already exists.");
                    else { Directory.CreateDirectory(Local(arg)); Reply("257 \"" + Remote(arg) + "\" created."); }
                    break;
                case "RMD": Directory.Delete(Local(arg)); Reply("250 Removed."); break;
                case "DELE":
                    if (!File.Exists(Local(arg))) Reply("550 No such file.");
                    else { File.Delete(Local(arg)); Reply("250 Deleted."); }
                    break;
                case "SIZE":
                    if (!File.Exists(Local(arg))) Reply("550 No such file.");
                    else Reply("213 " + new FileInfo(Local(arg)).Length);
                    break;
                case "MDTM":
                    if (!File.Exists(Local(arg))) Reply("550 No such file.");
                    else Reply("213 " + File.GetLastWriteTimeUtc(Local(arg)).ToString("yyyyMMddHHmmss"));
                    break;
                case "REST": restart = long.Parse(arg); Reply("350 Restarting at " + restart + "."); break;
                case "PASV": case "EPSV": Passive(verb); break;
                case "PORT": Port(arg); break;
                case "STOR": case "APPE": Store(arg, verb == "APPE"); break;
                case "RETR": Retrieve(arg); break;
                case "LIST": case "NLST": List(arg, verb == "NLST"); break;
                // Commands are read only between transfers, so an ABOR sent during one waits for
                // it to end, whereas RFC 959 aborts the transfer in progress.
                case "ABOR": Reply("226 No transfer to abort."); break;
                default: Reply("502 Command not implemented."); break;
            }
        }
        catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is FormatException)
        {
            // File, access and format errors all get 550, whereas RFC 959 gives 425 or 426 for a
            // data connection that fails and 501 for a badly formed argument such as a non-numeric
            // REST.
            Reply("550 Requested action not taken.");
        }
        return true;
    }

    // The login is "[<alt serial>$$$]<user>$V.<version>[[<record id>]]", encrypted with the key of the welcome
    // line, and may be followed by "x" [ "\u00ff<token>" ] "$$@$$<key>". A login the key does not decrypt is plain.
    void Pass(string arg)
    {
        if (loginUser == null) { Reply("503 Login with USER first."); return; }
        string login = loginUser;
        int at = login.LastIndexOf("$$@$$", StringComparison.Ordinal);
        if (at >= 0)
        {
            login = login[..at];
            int x = login.IndexOf('x');
            if (x >= 0) login = login[..x];
        }
        string k = (key).ToString(CultureInfo.InvariantCulture);
        if (LoginCipher.TryDecrypt(login, k, out string plain)) login = plain;
        string password = LoginCipher.TryDecrypt(arg, k, out plain) ? plain : arg;
        int serial = login.IndexOf("$$$", StringComparison.Ordinal);
        if (serial >= 0) login = login[(serial + 3)..];
        int version = login.IndexOf("$V.", StringComparison.Ordinal);
        versionLogin = version >= 0;
        if (versionLogin) login = login[..version];
        if (!Accounts().TryGetValue(login, out Account account) || account.Password != password)
        {
            Reply("530 Login incorrect.");
            return;
        }
        pending = account;
        if (versionLogin) Reply("332 Need account for login.");
        else Acct("");
    }

    void Acct(string group)
    {
        if (pending == null) { Reply("503 Login with USER and PASS first."); return; }
        switch (pending.Status)
        {
            case "suspended": Reply("531 Account suspended."); return;
            case "quota": Reply("536 Quota exceeded."); return;
            case "userquota": Reply("538 User quota exceeded."); return;
            case "trial": Reply("334 Trial expired."); return;
        }
        if (group != "" && group != "TryAllAccounts" && !string.Equals(group, pending.Group, StringComparison.OrdinalIgnoreCase))
        {
            Reply("530 No such account.");
            return;
        }
        user = pending;
        home = Path.Combine(root, user.User);
        Directory.CreateDirectory(home);
        cwd = "/";
        Reply("230 User logged in.");
    }

    string Remote(string path)
    {
        path = path.Replace('\\', '/');
        var parts = new List<string>();
        foreach (string p in ((path.StartsWith('/') ? "" : cwd + "/") + path).Split('/'))
        {
            if (p == "" || p == ".") continue;
            if (p == "..") { if (parts.Count > 0) parts.RemoveAt(parts.Count - 1); }
            else parts.Add(p);
        }
        return "/" + string.Join("/", parts);
    }

    // The client sends a store file's name with "1" after its extension (its NewExt setting: "x.rbx1"), and
    // then looks it up without it ("x.rbx"): the server keeps it under the name without the "1".
    string Local(string path) => Path.Combine(home, System.Text.RegularExpressions.Regex.Replace(Remote(path).TrimStart('/'), @"(\.(rbx|vhd))1$", "$1", System.Text.RegularExpressions.RegexOptions.IgnoreCase));

    void ChangeDir(string arg)
    {
        if (!Directory.Exists(Local(arg))) { Reply("550 No such directory."); return; }
        cwd = Remote(arg);
        Reply("250 Directory changed to " + cwd + ".");
    }

    void Passive(string verb)
    {
        passive?.Stop();
        passive = new TcpListener(IPAddress.Loopback, 0);
        passive.Start();
        active = null;
        int port = ((IPEndPoint)passive.LocalEndpoint).Port;
        Reply(verb == "EPSV" ? "229 Entering Extended Passive Mode (|||" + port + "|)."
                             : "227 Entering Passive Mode (127,0,0,1," + port / 256 + "," + port % 256 + ").");
    }

    void Port(string arg)
    {
        string[] f = arg.Split(',');
        active = new IPEndPoint(IPAddress.Parse(string.Join(".", f, 0, 4)), int.Parse(f[4]) * 256 + int.Parse(f[5]));
        passive?.Stop();
        passive = null;
        Reply("200 PORT command successful.");
    }

    Stream OpenData()
    {
        TcpClient data;
        if (passive != null)
        {
            var accept = passive.AcceptTcpClientAsync();
            if (!accept.Wait(TimeSpan.FromSeconds(30))) throw new IOException("No data connection.");
            data = accept.Result;
            passive.Stop();
            passive = null;
        }
        else if (active != null)
        {
            data = new TcpClient();
            data.Connect(active);
            active = null;
        }
        else throw new IOException("Use PASV or PORT first.");
        return data.GetStream();
    }

    void Store(string arg, bool append)
    {
        string path = Local(arg);
        long offset = restart;
        restart = 0;
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        Reply("150 Opening binary mode data connection for " + Remote(arg) + ".");
        using (Stream data = OpenData())
        using (var file = new FileStream(path, append ? FileMode.Append : FileMode.OpenOrCreate, FileAccess.Write))
        {
            if (!append)
            {
                if (offset > file.Length) offset = file.Length;
                file.SetLength(offset);
                file.Position = offset;
            }
            data.CopyTo(file);
        }
        Reply("226 Transfer complete.");
    }

    void Retrieve(string arg)
    {
        string path = Local(arg);
        long offset = restart;
        restart = 0;
        if (!File.Exists(path)) { Reply("550 No such file."); return; }
        Reply("150 Opening binary mode data connection for " + Remote(arg) + ".");
        using (Stream data = OpenData())
        using (var file = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        {
            file.Position = Math.Min(offset, file.Length);
            file.CopyTo(data);
        }
        Reply("226 Transfer complete.");
    }

    // Lists a folder, a file, or the files of a folder that match a pattern with * and ? in its last part.
    void List(string arg, bool namesOnly)
    {
        string spec = string.Join(" ", arg.Split(' ').Where(a => !a.StartsWith('-')));
        string local = Local(spec), pattern = "*";
        IEnumerable<FileSystemInfo> entries;
        if (Directory.Exists(local)) entries = new DirectoryInfo(local).EnumerateFileSystemInfos();
        else if (File.Exists(local)) entries = new[] { new FileInfo(local) };
        else
        {
            pattern = Path.GetFileName(local);
            string folder = Path.GetDirectoryName(local);
            entries = Directory.Exists(folder) ? new DirectoryInfo(folder).EnumerateFileSystemInfos(pattern) : [];
        }
        var text = new StringBuilder();
        foreach (FileSystemInfo e in entries.OrderBy(e => e.Name, StringComparer.Ordinal))
        {
            if (namesOnly) { text.Append(e.Name).Append("\r\n"); continue; }
            DateTime t = e.LastWriteTime;
            string when = t > DateTime.Now.AddMonths(-6) ? t.ToString("MMM dd HH:mm", CultureInfo.InvariantCulture)
                                                         : t.ToString("MMM dd  yyyy", CultureInfo.InvariantCulture);
            bool dir = e is DirectoryInfo;
            text.Append(dir ? "drwxr-xr-x" : "-rw-r--r--").Append(" 1 owner group ")
                .Append((dir ? 0 : ((FileInfo)e).Length).ToString().PadLeft(12)).Append(' ')
                .Append(when).Append(' ').Append(e.Name).Append("\r\n");
        }
        Reply("150 Opening data connection for the listing.");
        using (Stream data = OpenData())
        {
            byte[] b = Latin1.GetBytes(text.ToString());
            data.Write(b, 0, b.Length);
        }
        Reply("226 Transfer complete.");
    }
}
