// Example: backs up and restores a mailbox through lanriVik's remote PowerShell calls, against a stand-in
// Exchange server that this program fills first (the example's own part), then tries the directory helpers.
using System;
using System.IO;
using System.Linq;
using System.Management.Automation.Runspaces;
using lanriVik;

class Program
{
    static void Main(string[] args)
    {
        string backupFolder = args.Length > 0 ? Path.GetFullPath(args[0]) : Path.Combine(Path.GetTempPath(), "ExchangeExample");
        Directory.CreateDirectory(backupFolder);

        // The server side: one Exchange 2010 SP1 server with a database and two mailboxes.
        RemoteHost server = RemoteHost.Add("exch01.demo.local", @"demo.local\administrator", "Secret1");
        server.AddExchangeServer("EXCH01", "14.1.218.15");
        server.AddDatabase("Mailbox Database 01", "EXCH01");
        server.AddMailbox("jdoe", "Mailbox Database 01", "Inbox", "Sent Items", "Deleted Items");
        server.AddMailbox("asmith", "Mailbox Database 01", "Inbox");

        var exec = new RemoteExec("exch01", @"demo.local\administrator", "Secret1");
        Console.WriteLine("Prerequisites met: " + exec.CheckEchangePrerequisites(Console.Out));
        Console.WriteLine("Exchange servers: " + string.Join(", ", exec.GetExchangeServers()));
        Console.WriteLine("Databases: " + string.Join(", ", exec.GetMailboxDatabases("EXCH01")));
        foreach (Mailbox mailbox in exec.GetMailboxes("EXCH01"))
            Console.WriteLine("Mailbox: " + mailbox.Name);
        foreach (MailboxFolder folder in exec.GetMailBoxFolders("jdoe"))
            Console.WriteLine("  folder " + folder.FolderPath);

        // Backup: share the folder, export the mailbox into it, list the requests and the files.
        Console.WriteLine("Share created (0 = done): " + exec.ShareFolder(backupFolder, "ExchBackup"));
        string command = null;
        foreach (MailboxRequest request in exec.CreateFullBackupRequestWithExcludeFilter("jdoe", "\"Deleted Items\"", @"\\exch01\ExchBackup\jdoe.pst", ref command))
            Console.WriteLine("Export " + request.Mailbox + " " + request.Status + " (" + command + ")");
        exec.CreateIncrementalBackupRequest("asmith", @"\\exch01\ExchBackup\asmith.pst", DateTime.Today.AddDays(-1), DateTime.Now, ref command);
        foreach (MailboxRequest request in exec.GetAllBackupRequest())
        {
            Console.WriteLine("Export request " + request.RequestGuid + " " + request.Mailbox + " " + request.Status);
            exec.RemoveAllBackupRequest(request.RequestGuid.ToString());
        }
        foreach (var file in exec.GetDirBackupFolder(@"\\exch01\ExchBackup"))
            Console.WriteLine("Backup file: " + file.Name);

        // Restore: import the file into the other mailbox.
        exec.CreateImportBackupRequest("asmith", Path.Combine(backupFolder, "jdoe.pst"), ref command);
        foreach (MailboxRequest request in exec.GetAllRestoreRequest())
        {
            Console.WriteLine("Import request " + request.Mailbox + " " + request.Status);
            exec.RemoveAllImportRequest(request.RequestGuid.ToString());
        }
        Console.WriteLine("asmith now holds: " + string.Join(", ", exec.GetMailBoxFolders("asmith").Select(f => f.Name)));

        // The directory helpers: no domain here.
        try
        {
            Console.WriteLine("Domains: " + ADStore.EnumerateDomains().Count);
        }
        catch (Exception e)
        {
            Console.WriteLine("Domains not listed, no directory here: " + e.Message);
        }
    }
}
