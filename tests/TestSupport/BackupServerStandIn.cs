// Starts the backup server stand-in (stubs/BackupServer, a net10.0 FTP server) for a test: on 127.0.0.1 on a
// free port, with a temporary folder and one account, and stops it on Dispose (or when the test host ends).
// It gives the test what points the client at it: the Preferences row fields (FTPLogin, FTPPassword, ServerURL,
// Authentication stored encrypted as the client's DecryptString reads them, FTPPort as text), and it sets
// OverrideHS=True in the client's registry settings so that no fixed hot-site address is tried after it.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;

namespace TestSupport
{
    public sealed class BackupServerStandIn : IDisposable
    {
        public const string SettingsKey = @"SOFTWARE\FennoVik, Inc.\QuadaVio\Settings";
        private readonly Process server;
        private readonly string accountsFile;

        public BackupServerStandIn(string user = "backupuser", string password = "backuppass", string account = "Default")
        {
            User = user;
            Password = password;
            Account = account;
            WorkFolder = Path.Combine(Path.GetTempPath(), "backupserver-" + Guid.NewGuid().ToString("N"));
            Folder = Path.Combine(WorkFolder, "store");
            Directory.CreateDirectory(Folder);
            accountsFile = Path.Combine(WorkFolder, "accounts.txt");
            File.WriteAllText(accountsFile, "");
            AddAccount(user, password, account);

            string dll = Path.Combine(CheckoutRoot(), "stubs", "BackupServer", "bin", "BackupServer.dll");
            var start = new ProcessStartInfo("dotnet", "\"" + dll + "\" 0 \"" + Folder + "\" \"" + accountsFile + "\" " + Process.GetCurrentProcess().Id)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                CreateNoWindow = true
            };
            server = Process.Start(start);
            string line = server.StandardOutput.ReadLine();
            const string ready = "Listening on 127.0.0.1:";
            if (line == null || !line.StartsWith(ready))
            {
                Dispose();
                throw new InvalidOperationException("The backup server stand-in did not start (" + dll + "): " + line);
            }
            Port = int.Parse(line.Substring(ready.Length));

            using (RegistryKey settings = Registry.LocalMachine.CreateSubKey(SettingsKey))
                settings.SetValue("OverrideHS", "True");
        }

        public string Host => "127.0.0.1";
        public int Port { get; }
        public string User { get; }
        public string Password { get; }
        /// <summary>The account group that the client sends with ACCT ("TryAllAccounts" also logs in).</summary>
        public string Account { get; }
        /// <summary>The server's store: each account's files lie under Folder/&lt;user&gt;/.</summary>
        public string Folder { get; }
        private string WorkFolder { get; }

        /// <summary>The local file that holds a remote path of <see cref="User"/> ("/A1F/name").</summary>
        public string FileOf(string remotePath) => Path.Combine(Folder, User, remotePath.Replace('\\', '/').TrimStart('/'));

        /// <summary>Adds an account; <paramref name="status"/> is active, suspended, quota, userquota or trial.</summary>
        public void AddAccount(string user, string password, string account = "", string status = "active")
            => File.AppendAllText(accountsFile, user + " " + password + " " + account + " " + status + Environment.NewLine);

        /// <summary>The Preferences row fields that point the client at this server, as the client stores them.</summary>
        public IDictionary<string, string> PreferencesValues => new Dictionary<string, string>
        {
            ["FTPLogin"] = Encrypt(User),
            ["FTPPassword"] = Encrypt(Password),
            ["ServerURL"] = Encrypt(Host),
            ["FTPPort"] = Port.ToString(),
            ["Authentication"] = Encrypt(Account)
        };

        /// <summary>A value as the client keeps it encrypted in its catalogue (hex, decrypted with DESBytes).</summary>
        public static string Encrypt(string value) => new DESBytes.clsDESBytes().EncryptBYTES(ref value);

        public void Dispose()
        {
            try { if (!server.HasExited) server.Kill(); server.WaitForExit(5000); }
            catch (InvalidOperationException) { }
            try { Directory.Delete(WorkFolder, true); }
            catch (IOException) { }
        }

        private static string CheckoutRoot()
        {
            for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
                if (File.Exists(Path.Combine(dir.FullName, "Client.sln"))) return dir.FullName;
            throw new InvalidOperationException("Client.sln not found above " + AppDomain.CurrentDomain.BaseDirectory);
        }
    }
}
