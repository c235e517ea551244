/*
 * Each test runs a copy of 4BitConsole.exe with the four OFA scripts from a fresh temporary
 * folder, then checks its exit code, the scripts named in scripts.log and the registry values it
 * writes or removes, keyed by the full path of each program in that folder.
 */
using System.IO;
using Microsoft.Win32;
using Xunit;

public class InstallTests
{
    const string Layers = @"SOFTWARE\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers";
    const string Famv4 = @"SYSTEM\CurrentControlSet\Services\FAMv4\CParameters";
    static readonly string[] Scripts = { "data/OFAInstall.cmd", "data/OFAStart.cmd", "data/OFAStop.cmd", "data/OFAUninstall.cmd" };

    [Fact]
    public void InstallStartsTheDriverScriptsAndWritesItsRegistryThenUninstallUndoesIt()
    {
        var dir = ProgramRunner.CopyToTempFolder("4BitConsole.exe", Scripts);
        Registry.LocalMachine.CreateSubKey(Layers).Dispose();
        Registry.LocalMachine.CreateSubKey(Famv4).Dispose();

        // An empty argument list runs the install, which must run the install script and then the
        // start script.
        Assert.Equal(0, ProgramRunner.Run(dir, "4BitConsole.exe", ""));

        Assert.Equal(new[] { "OFAInstall", "OFAStart" }, File.ReadAllLines(dir + "scripts.log"));
        using (var layers = Registry.LocalMachine.OpenSubKey(Layers))
            Assert.Equal("DisableNXShowUI", layers.GetValue(dir + "rbclient.exe"));
        using (var famv4 = Registry.LocalMachine.OpenSubKey(Famv4))
        {
            Assert.Equal(new[] { dir + "rbclient.exe", dir + "rbackup.exe" }, (string[])famv4.GetValue("FriendProcesses"));
            Assert.Equal(new[] { dir }, (string[])famv4.GetValue("IgnoreCompletelyFolders"));
        }

        // The log is removed so that, after the uninstall run, it holds only the scripts that run
        // started.
        File.Delete(dir + "scripts.log");
        Assert.Equal(0, ProgramRunner.Run(dir, "4BitConsole.exe", "UnInstall"));

        Assert.Equal(new[] { "OFAStop", "OFAUninstall" }, File.ReadAllLines(dir + "scripts.log"));
        using (var layers = Registry.LocalMachine.OpenSubKey(Layers))
        {
            Assert.Null(layers.GetValue(dir + "rbclient.exe"));
            Assert.Null(layers.GetValue(dir + "rbsupdate.exe"));
        }
    }

    [Fact]
    public void InstallWithoutTheDriverKeyStillSetsTheDepEntries()
    {
        var dir = ProgramRunner.CopyToTempFolder("4BitConsole.exe", Scripts);
        // Only the Layers key is created here, so the install must still succeed and set the DEP
        // entry while the FAMv4 key is absent.
        Registry.LocalMachine.CreateSubKey(Layers).Dispose();

        Assert.Equal(0, ProgramRunner.Run(dir, "4BitConsole.exe", "install"));

        using (var layers = Registry.LocalMachine.OpenSubKey(Layers))
            Assert.Equal("DisableNXShowUI", layers.GetValue(dir + "rbackup.exe"));
    }
}
