using System;
using System.Management.Automation;
using rbRunPSScript;
using Xunit;

public class WrapperTests
{
    [Fact]
    public void BackupFileReadsTheNameOfAResult()
    {
        var result = new PSObject(new System.IO.FileInfo("/tmp/mailbox1.pst"));
        Assert.Equal("mailbox1.pst", new BackupFile(result).Name);
    }

    [Fact]
    public void RequestReadsStatusMailboxAndGuid()
    {
        var id = Guid.NewGuid();
        var result = new PSObject();
        result.Members.Add(new PSNoteProperty("Status", "Completed"));
        result.Members.Add(new PSNoteProperty("Mailbox", "jdoe"));
        result.Members.Add(new PSNoteProperty("RequestGuid", id));
        var request = new PSRequest(result);
        Assert.Equal("Completed", request.Status);
        Assert.Equal("jdoe", request.Mailbox);
        Assert.Equal(id, request.RequestGuid);
    }

    [Fact]
    public void RequestWithoutGuidThrowsRatherThanGivingEmpty()
    {
        var result = new PSObject();
        result.Members.Add(new PSNoteProperty("RequestGuid", null));
        Assert.Throws<Exception>(() => new PSRequest(result).RequestGuid);
    }
}
