using System;
using System.IO;
using System.Linq;
using System.Management.Automation.Runspaces;
using lanriVik;
using Xunit;

public class SessionTests
{
    [Fact]
    public void OpensBothSessionsOnTheServerNamedWithTheUsersDomain()
    {
        var exec = Server.Connect(out _);
        Assert.Equal(Server.User, exec.UserName);
        Assert.Equal(new[] { "EXCH01" }, exec.GetExchangeServers());
    }

    [Fact]
    public void RefusesAShortServerNameWithAUserWithoutDomain()
    {
        // A server name without a domain, together with a user without one, is refused in the
        // constructor, before any listing.
        var e = Assert.Throws<Exception>(() => new RemoteExec("exch01", "administrator", "Secret1"));
        Assert.StartsWith("Bad username format", e.Message);
    }

    [Fact]
    public void ListsDatabasesAndMailboxesAndWritesTheMailboxListLeavingOutDiscovery()
    {
        var exec = Server.Connect(out RemoteHost host);
        host.AddMailbox("Discovery Search Mailbox", "DB01");
        Assert.Equal(new[] { "DB01" }, exec.GetMailboxDatabases("EXCH01"));
        Assert.Equal(new[] { "jdoe", "asmith", "Discovery Search Mailbox" }, exec.GetMailboxes("EXCH01").Select(m => m.Name));
        string ini = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PSMailboxes.ini");
        // GetMailboxes returns the discovery mailbox, but the PSMailboxes.ini it writes in the
        // base directory leaves it out.
        Assert.Equal(new[] { "[Mailboxes]", "jdoe", "asmith" }, File.ReadAllLines(ini));
    }

    [Fact]
    public void AnUnknownServerGivesNoMailboxesInsteadOfAnError()
    {
        var exec = Server.Connect(out _);
        Assert.Empty(exec.GetMailboxes("EXCH99"));
        // An unknown server gives an empty list, and the known one still lists its two mailboxes.
        Assert.Equal(2, exec.GetMailboxes("EXCH01").Count);
    }

    [Fact]
    public void ListsTheFoldersOfAMailbox()
    {
        var exec = Server.Connect(out _);
        Assert.Equal(new[] { "/Inbox", "/Sent Items", "/Deleted Items" }, exec.GetMailBoxFolders("jdoe").Select(f => f.FolderPath));
    }

    /// <summary>
    /// Versions 8.3 and 14.1 (2007 SP3 and 2010 SP1) and anything later pass; the earlier 8.2 and
    /// 14.0 are refused with their product name.
    /// </summary>
    [Theory]
    [InlineData("8.2.176.2", "Exchange 2007")]
    [InlineData("8.3.83.6", null)]
    [InlineData("14.0.639.21", "Exchange 2010")]
    [InlineData("14.1.218.15", null)]
    [InlineData("15.0.847.32", null)]
    public void SupportsExchange2007SP3And2010SP1AndUp(string version, string refusedProduct)
    {
        var exec = Server.Connect(out _, version);
        string error = ExchangeServer.GetServers(exec).Single().IsSupported();
        if (refusedProduct == null)
            Assert.Null(error);
        else
            Assert.Contains("This " + refusedProduct + " version is unsupported", error);
    }

    [Fact]
    public void PrerequisitesFailWhenAnyServerIsTooOld()
    {
        var exec = Server.Connect(out RemoteHost host);
        var log = new StringWriter();
        Assert.True(exec.CheckEchangePrerequisites(log));
        host.AddExchangeServer("EXCH02", "14.0.639.21");
        Assert.False(exec.CheckEchangePrerequisites(log));
        Assert.Contains("EXCH02: This Exchange 2010 version is unsupported", log.ToString());
    }

    [Fact]
    public void APowerShellErrorBecomesAnExceptionThatTellsAMissingObjectFromOtherErrors()
    {
        var exec = Server.Connect(out _);
        // Before the snap-in is added, the error is not reported as a missing object; after it, an
        // unknown mailbox is.
        var notFound = Assert.Throws<ExchangePSException>(() => exec.ExecPWshellCommand("Get-MailboxFolderStatistics 'jdoe'"));
        Assert.False(notFound.IsManagementObjectNotFound());
        exec.ExecPWshellCommand("Add-PSSnapin Microsoft.Exchange.Management.PowerShell.E2010");
        var missing = Assert.Throws<ExchangePSException>(() => exec.ExecPWshellCommand("Get-MailboxFolderStatistics 'nobody'"));
        Assert.True(missing.IsManagementObjectNotFound());
    }
}
