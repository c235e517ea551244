/*
 * Runs a copy of rbregconsole.exe against Mono's registry and checks which arguments mark the
 * machine as a server and write rbregconsole-output.txt in the install folder. The tests run in
 * one collection because all of them share the Settings key.
 */
using System.IO;
using Microsoft.Win32;
using Xunit;

// One at a time: each test changes the same settings key in Mono's registry.
[Collection("registry")]
public class RegistrationTests
{
    const string Settings = @"SOFTWARE\FennoVik, Inc.\QuadaVio\Settings";
    const string CurrentVersion = @"SOFTWARE\Microsoft\Windows NT\CurrentVersion";

    /// <summary>
    /// Points ClientDB at a fresh copy of the program, without its trailing slash, and removes
    /// ServerOS so each test starts unmarked.
    /// </summary>
    static string InstalledCopy()
    {
        var dir = ProgramRunner.CopyToTempFolder("rbregconsole.exe");
        using (var key = Registry.LocalMachine.CreateSubKey(Settings))
        {
            key.SetValue("ClientDB", dir.TrimEnd('/'));
            key.DeleteValue("ServerOS", false);
        }
        return dir;
    }

    [Fact]
    public void InstallOnAServerMarksItAndLogsIntoTheInstallFolder()
    {
        var dir = InstalledCopy();
        using (var key = Registry.LocalMachine.CreateSubKey(CurrentVersion))
            key.SetValue("ProductName", "Windows Server 2016 Standard");

        Assert.Equal(0, ProgramRunner.Run(dir, "rbregconsole.exe", "install"));

        using (var key = Registry.LocalMachine.OpenSubKey(Settings))
            Assert.Equal("True", key.GetValue("ServerOS"));
        // The returned folder ends in a slash, so the log name is appended directly.
        var log = File.ReadAllText(dir + "rbregconsole-output.txt");
        Assert.Contains("Framework:", log);
    }

    [Fact]
    public void UninstallLeavesTheServerMarkUnwritten()
    {
        var dir = InstalledCopy();
        using (var key = Registry.LocalMachine.CreateSubKey(CurrentVersion))
            key.SetValue("ProductName", "Windows Server 2016 Standard");

        Assert.Equal(0, ProgramRunner.Run(dir, "rbregconsole.exe", "UNINSTALL"));

        using (var key = Registry.LocalMachine.OpenSubKey(Settings))
            Assert.Null(key.GetValue("ServerOS"));
        Assert.True(File.Exists(dir + "rbregconsole-output.txt"));
    }

    [Fact]
    public void NoArgumentDoesNothing()
    {
        // On a server, as for the install above: an install would mark it and write the log.
        var dir = InstalledCopy();
        using (var key = Registry.LocalMachine.CreateSubKey(CurrentVersion))
            key.SetValue("ProductName", "Windows Server 2016 Standard");

        // An empty argument exits 0 without marking the server or writing the log, even on a
        // server edition.
        Assert.Equal(0, ProgramRunner.Run(dir, "rbregconsole.exe", ""));

        Assert.False(File.Exists(dir + "rbregconsole-output.txt"));
        using (var key = Registry.LocalMachine.OpenSubKey(Settings))
            Assert.Null(key.GetValue("ServerOS"));
    }
}
