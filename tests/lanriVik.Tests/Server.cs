using System;
using System.Management.Automation.Runspaces;
using lanriVik;

/// <summary>A stand-in Exchange server of its own for each test, and a session opened on it.</summary>
static class Server
{
    public const string User = @"demo.local\administrator", Password = "Secret1";

    public static RemoteExec Connect(out RemoteHost host, string version = "14.1.218.15")
    {
        string name = "exch" + Guid.NewGuid().ToString("N").Substring(0, 8);
        host = RemoteHost.Add(name + ".demo.local", User, Password);
        host.AddExchangeServer("EXCH01", version);
        host.AddDatabase("DB01", "EXCH01");
        host.AddMailbox("jdoe", "DB01", "Inbox", "Sent Items", "Deleted Items");
        host.AddMailbox("asmith", "DB01", "Inbox");
        return new RemoteExec(name, User, Password);
    }
}
