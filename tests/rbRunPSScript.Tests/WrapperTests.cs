using System;
using System.IO;
using System.Linq;
using System.Management.Automation;
using System.Management.Automation.Runspaces;
using System.Net;
using rbRunPSScript;
using Xunit;

public class WrapperTests
{
    [Fact]
    public void ReadsTheExportRequestsAndBackupFilesThatPowerShellLists()
    {
        string folder = Path.Combine(Path.GetTempPath(), "rbRunPSScript-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        string name = "exch" + Guid.NewGuid().ToString("N").Substring(0, 8) + ".demo.local";
        RemoteHost host = RemoteHost.Add(name, @"demo.local\administrator", "Secret1");
        host.AddExchangeServer("EXCH01", "14.1.218.15");
        host.AddDatabase("DB01", "EXCH01");
        host.AddMailbox("jdoe", "DB01", "Inbox");
        var credential = new PSCredential(@"demo.local\administrator", new NetworkCredential("", "Secret1").SecurePassword);
        Runspace runspace = RunspaceFactory.CreateRunspace(new WSManConnectionInfo(new Uri("http://" + name + "/powershell"),
            "http://schemas.microsoft.com/powershell/Microsoft.Exchange", credential));
        runspace.Open();
        PowerShell ps = PowerShell.Create();
        ps.Runspace = runspace;

        ps.AddScript("New-MailboxExportRequest -Mailbox 'jdoe' -FilePath '" + Path.Combine(folder, "jdoe.pst") + "'");
        Guid id = new PSRequest(ps.Invoke().Single()).RequestGuid;
        // Without clearing, the export script would stay in the pipeline and run again with the
        // next one.
        ps.Commands.Clear();
        ps.AddScript("Get-MailboxExportRequest");
        var request = new PSRequest(ps.Invoke().Single());
        Assert.Equal(("jdoe", "Completed", id), (request.Mailbox, request.Status, request.RequestGuid));
        ps.Commands.Clear();
        ps.AddScript("Get-ChildItem '" + folder + "'");
        Assert.Equal(new[] { "jdoe.pst" }, ps.Invoke().Select(result => new BackupFile(result).Name));
        // The folder is deleted only when every assertion before this line passes.
        Directory.Delete(folder, true);
    }
}
