// Stands in for SQL Server: a TDS server on 127.0.0.1 that runs the client's T-SQL on a SQLite database file.
// Usage: SqlServer <port> <database file> [<schema script>]
// The schema script (T-SQL, batches split by GO lines) is loaded when the database file is new.
using System.Net;
using System.Net.Sockets;

namespace SqlServerStandIn;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 2 || !int.TryParse(args[0], out int port))
        {
            Console.Error.WriteLine("usage: SqlServer <port> <database file> [<schema script>]");
            return 2;
        }
        string dbFile = Path.GetFullPath(args[1]);
        bool isNew = !File.Exists(dbFile) || new FileInfo(dbFile).Length == 0;
        Database.Init(dbFile);
        if (isNew && args.Length > 2)
        {
            using var session = new Session();
            foreach (string batch in SplitGo(File.ReadAllText(args[2])))
            {
                var sink = new ScriptSink();
                session.ExecuteBatch(batch, sink, null);
                if (sink.Error != null)
                {
                    Console.Error.WriteLine("schema: " + sink.Error);
                    return 1;
                }
            }
        }
        // Started by a test run: the stand-in ends with the process that started it, and removes the folders
        // that the test run named in SQLSTANDIN_CLEANUP (its temp folder, whose database file it held).
        if (int.TryParse(Environment.GetEnvironmentVariable("SQLSTANDIN_PARENT"), out int parent))
        {
            new Thread(() =>
            {
                while (true)
                {
                    Thread.Sleep(2000);
                    bool gone;
                    try { gone = System.Diagnostics.Process.GetProcessById(parent).HasExited; }
                    catch (ArgumentException) { gone = true; }
                    if (!gone) continue;
                    foreach (var folder in (Environment.GetEnvironmentVariable("SQLSTANDIN_CLEANUP") ?? "").Split(Path.PathSeparator, StringSplitOptions.RemoveEmptyEntries))
                    {
                        try { Directory.Delete(folder, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
                    }
                    Environment.Exit(0);
                }
            }) { IsBackground = true }.Start();
        }
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," + port + " (database " + dbFile + ")");
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            client.NoDelay = true;
            var thread = new Thread(() => new TdsSession(client).Run()) { IsBackground = true };
            thread.Start();
        }
    }

    // A script's batches: the text between lines that hold only GO.
    static IEnumerable<string> SplitGo(string script)
    {
        var sb = new System.Text.StringBuilder();
        foreach (string line in script.Replace("\r\n", "\n").Split('\n'))
        {
            if (line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase))
            {
                if (sb.ToString().Trim().Length > 0) yield return sb.ToString();
                sb.Clear();
            }
            else sb.Append(line).Append('\n');
        }
        if (sb.ToString().Trim().Length > 0) yield return sb.ToString();
    }

    // Collects the first error of a schema batch; results are dropped.
    sealed class ScriptSink : IResultSink
    {
        public string Error;
        public void ResultSet(List<ColumnInfo> columns, List<object[]> rows, bool inProc, bool count) { }
        public void Done(long? rows, bool inProc) { }
        public void Info(string message) { }
        public void Fail(SqlError error) { Error ??= error.Message; }
    }
}
