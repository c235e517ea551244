/*
 * Checks that UserBulkCreator creates an organisational unit only when it is missing, reporting
 * through the writer it is given. It also checks that creating users without a domain throws to
 * the caller and leaves no John_ mailbox.
 */
using System;
using System.IO;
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
        // The second call on the same host finds the unit and writes no creation line.
        Assert.True(creator.CreateOUPS("TestUsers", "demo.local", 2, log));
        Assert.DoesNotContain("Creating it", log.ToString());
    }

    [Fact]
    public void WithoutADomainNoUserIsCreatedAndTheErrorReachesTheCaller()
    {
        var exec = Server.Connect(out _);
        Assert.ThrowsAny<Exception>(() => new UserBulkCreator(exec).CreateUsers("TestUsers", "demo.local", 2, new StringWriter()));
        Assert.DoesNotContain(exec.GetMailboxes("EXCH01"), m => m.Name.StartsWith("John_"));
    }
}
