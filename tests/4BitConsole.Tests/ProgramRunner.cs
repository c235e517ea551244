using System;
using System.Diagnostics;
using System.IO;

// Runs a copy of a client console program in its own temporary folder, as an installed copy would run.
static class ProgramRunner
{
    public static string CopyToTempFolder(string exe, params string[] dataFiles)
    {
        var dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        Directory.CreateDirectory(dir);
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe), Path.Combine(dir, exe));
        foreach (var f in dataFiles)
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(dir, Path.GetFileName(f)));
        if (dataFiles.Length > 0)
            Process.Start("chmod", "+x " + string.Join(" ", Array.ConvertAll(dataFiles, f => "\"" + Path.Combine(dir, Path.GetFileName(f)) + "\""))).WaitForExit();
        return dir + "/";
    }

    // Runs it as the README does, with MONO_IOMAP=all.
    public static int Run(string dir, string exe, string args)
    {
        var psi = new ProcessStartInfo("mono", "\"" + dir + exe + "\" " + args) { UseShellExecute = false, WorkingDirectory = dir };
        psi.EnvironmentVariables["MONO_IOMAP"] = "all";
        using (var p = Process.Start(psi))
        {
            p.WaitForExit(60000);
            return p.ExitCode;
        }
    }
}
