using System;
using System.IO;
using System.Linq;
using System.Management.Automation.Runspaces;
using lanriVik;
using Xunit;

public class BackupTests : IDisposable
{
    private readonly string folder = Path.Combine(Path.GetTempPath(), "lanriVik.Tests." + Guid.NewGuid().ToString("N"));
    private readonly RemoteExec exec;
    private readonly RemoteHost host;

    public BackupTests()
    {
        Directory.CreateDirectory(folder);
        exec = Server.Connect(out host);
    }

    public void Dispose() => Directory.Delete(folder, true);

    [Fact]
    public void SharesTheBackupFolderOnceAndListsItsFiles()
    {
        // Sharing the same folder under the same name a second time returns 22 instead of 0.
        Assert.Equal(0, exec.ShareFolder(folder, "ExchBackup"));
        Assert.Equal(22, exec.ShareFolder(folder, "ExchBackup"));
        File.WriteAllText(Path.Combine(folder, "jdoe.pst"), "");
        Assert.Equal(new[] { "jdoe.pst" }, exec.GetDirBackupFolder(@"\\exch01\ExchBackup").Select(f => f.Name));
        // A folder that does not exist gives an empty listing, not an exception.
        Assert.Empty(exec.GetDirBackupFolder(Path.Combine(folder, "missing")));
    }

    [Fact]
    public void ExportsAMailboxWithoutTheExcludedFoldersAndRemovesTheRequest()
    {
        string command = null, pst = Path.Combine(folder, "jdoe.pst");
        // The filter string is split on commas, the double quotes round "Deleted Items" are
        // dropped, and each name is single-quoted in the command.
        var request = exec.CreateFullBackupRequestWithExcludeFilter("jdoe", "Inbox,\"Deleted Items\"", pst, ref command).Single();
        Assert.Equal("New-MailboxExportRequest -Mailbox 'jdoe' -ExcludeFolders 'Inbox','Deleted Items' -FilePath '" + pst + "'", command);
        // jdoe has Inbox, Sent Items and Deleted Items; excluding two leaves only Sent Items in
        // the exported file.
        Assert.Equal(new[] { "[Sent Items]" }, File.ReadAllLines(pst));
        Assert.Equal(request.RequestGuid, exec.GetAllBackupRequest().Single().RequestGuid);
        exec.RemoveAllBackupRequest(request.RequestGuid.ToString());
        Assert.Empty(exec.GetAllBackupRequest());
    }

    [Fact]
    public void AnIncrementalExportFiltersOnReceivedDatesAndQuotesTheName()
    {
        host.AddMailbox("O'Brien", "DB01", "Inbox");
        string command = null;
        var from = new DateTime(2024, 3, 1, 13, 5, 0);
        exec.CreateIncrementalBackupRequest("O'Brien", Path.Combine(folder, "obrien.pst"), from, from.AddDays(1), ref command);
        // The apostrophe is doubled inside the single quotes. The dates are written month first in
        // twelve-hour form, so 13:05 becomes 01:05:00 PM, and the upper bound is one day later.
        Assert.Contains("-Mailbox 'O''Brien' -ContentFilter {(Received -gt \"03/01/2024 01:05:00 PM\") -and (Received -lt \"03/02/2024 01:05:00 PM\")}", command);
        Assert.Equal("O'Brien", exec.GetAllBackupRequest().Single().Mailbox);
    }

    [Fact]
    public void AFailedExportGivesNoRequestAndTheNextCommandStillRuns()
    {
        string command = null;
        Assert.Empty(exec.CreateFullBackupRequest("nobody", Path.Combine(folder, "x.pst"), ref command));
        Assert.StartsWith("New-MailboxExportRequest -Mailbox 'nobody'", command);
        // The failure does not throw: the command is still built, the error is logged to
        // lanriVik.log in the base directory, and the next call runs normally.
        Assert.Contains("[MESSAGE] Error in CreateFullBackupRequest(). Err : The operation couldn't be performed because object 'nobody' couldn't be found.",
            File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lanriVik.log")));
        Assert.Empty(exec.GetAllBackupRequest());
    }

    [Fact]
    public void ImportsABackupIntoAMailbox()
    {
        string command = null, pst = Path.Combine(folder, "jdoe.pst");
        exec.CreateFullBackupRequest("jdoe", pst, ref command);
        // The path is passed wrapped in double quotes, and the command shows it single-quoted
        // without them.
        var request = exec.CreateImportBackupRequest("asmith", "\"" + pst + "\"", ref command).Single();
        Assert.Equal("New-MailboxImportRequest -Mailbox 'asmith' -FilePath '" + pst + "'", command);
        // asmith had only Inbox; the import adds jdoe's Sent Items and Deleted Items.
        Assert.Equal(new[] { "Inbox", "Sent Items", "Deleted Items" }, exec.GetMailBoxFolders("asmith").Select(f => f.Name));
        Assert.Equal("Completed", exec.GetAllRestoreRequest().Single().Status);
        exec.RemoveAllImportRequest(request.RequestGuid.ToString());
        Assert.Empty(exec.GetAllRestoreRequest());
    }

    [Fact]
    public void ImportingAMissingFileGivesNoRequest()
    {
        string command = null;
        Assert.Empty(exec.CreateImportBackupRequest("asmith", Path.Combine(folder, "none.pst"), ref command));
        Assert.Empty(exec.GetAllRestoreRequest());
    }
}
