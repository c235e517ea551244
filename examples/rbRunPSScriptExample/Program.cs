// Example: runs PowerShell commands on an Exchange server, here the stand-in that this program fills first (the
// example's own part), and reads their results through rbRunPSScript: the mailbox export requests that
// Get-MailboxExportRequest lists as PSRequest, and the files that Get-ChildItem lists in the backup folder as BackupFile.
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Management.Automation;
using System.Management.Automation.Runspaces;
using System.Net;
using rbRunPSScript;

class Program
{
    static void Main(string[] args)
    {
        string backupFolder = args.Length > 0 ? Path.GetFullPath(args[0]) : Path.Combine(Path.GetTempPath(), "rbRunPSScriptExample");
        Directory.CreateDirectory(backupFolder);

        // The server side: one Exchange server with a database and two mailboxes.
        RemoteHost server = RemoteHost.Add("exch01.demo.local", @"demo.local\administrator", "Secret1");
        server.AddExchangeServer("EXCH01", "14.1.218.15");
        server.AddDatabase("DB01", "EXCH01");
        server.AddMailbox("jdoe", "DB01", "Inbox", "Sent Items");
        server.AddMailbox("asmith", "DB01", "Inbox");

        var credential = new PSCredential(@"demo.local\administrator", new NetworkCredential("", "Secret1").SecurePassword);
        var connection = new WSManConnectionInfo(new Uri("http://exch01.demo.local/powershell?serializationLevel=Full"),
            "http://schemas.microsoft.com/powershell/Microsoft.Exchange", credential);
        Runspace runspace = RunspaceFactory.CreateRunspace(connection);
        runspace.Open();
        PowerShell ps = PowerShell.Create();
        ps.Runspace = runspace;
        foreach (string mailbox in new[] { "jdoe", "asmith" })
            Run(ps, "New-MailboxExportRequest -Mailbox '" + mailbox + "' -FilePath '" + Path.Combine(backupFolder, mailbox + ".pst") + "'");

        foreach (PSObject result in Run(ps, "Get-MailboxExportRequest"))
        {
            var request = new PSRequest(result);
            Console.WriteLine("Export request " + request.RequestGuid + ": " + request.Mailbox + " " + request.Status);
        }
        foreach (PSObject result in Run(ps, "Get-ChildItem '" + backupFolder + "'"))
            Console.WriteLine("Backup file: " + new BackupFile(result).Name);
    }

    // One command; an error that it writes ends the example.
    static Collection<PSObject> Run(PowerShell ps, string command)
    {
        ps.Commands.Clear();
        ps.AddScript(command);
        Collection<PSObject> results = ps.Invoke();
        if (ps.Streams.Error.Count > 0)
            throw new Exception(command + ": " + ps.Streams.Error.ReadAll()[0]);
        return results;
    }
}
