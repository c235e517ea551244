using System;
using System.IO;
using System.Linq;
using System.Management.Automation.Runspaces;
using lanriVik;
using Xunit;

public class DirectoryTests
{
    [Fact]
    public void CreatesTheOrganisationalUnitOnceThroughTheDirectoryModule()
    {
        var creator = new UserBulkCreator(Server.Connect(out _));
        var log = new StringWriter();
        Assert.True(creator.CreateOUPS("TestUsers", "demo.local", 2, log));
        Assert.Contains("The Organizacional Unit TestUsers don't exist. Creating it ...", log.ToString());
        log = new StringWriter();
        Assert.True(creator.CreateOUPS("TestUsers", "demo.local", 2, log));
        Assert.DoesNotContain("Creating it", log.ToString());
    }

    [Fact]
    public void WithoutTheDirectoryModuleTheOrganisationalUnitIsNotMade()
    {
        var exec = Server.Connect(out RemoteHost host);
        host.ActiveDirectoryModuleInstalled = false;
        var log = new StringWriter();
        Assert.Throws<ExchangePSException>(() => new UserBulkCreator(exec).CreateOUPS("TestUsers", "demo.local", 2, log));
        Assert.DoesNotContain("Creating it", log.ToString());
    }

    [Fact]
    public void WithoutADomainNoUserIsCreatedAndTheErrorReachesTheCaller()
    {
        var exec = Server.Connect(out _);
        Assert.ThrowsAny<Exception>(() => new UserBulkCreator(exec).CreateUsers("TestUsers", "demo.local", 2, new StringWriter()));
        Assert.DoesNotContain(exec.GetMailboxes("EXCH01"), m => m.Name.StartsWith("John_"));
    }

    [Fact]
    public void WithoutADomainTheDirectoryHelpersFailRatherThanReportAnOrganisationalUnit()
    {
        Assert.ThrowsAny<Exception>(() => ADStore.Intance.CreateOUInRoot("TestUsers"));
        Assert.Null(ADStore.Intance.AllADObjectsByClassType(null, "user"));
    }
}
