// Stands in for the Windows Script Host object model (COM, ProgId WScript.Shell) that makes desktop shortcuts.
// The shortcut is written as a small text file of its target, arguments and icon, since the Windows shell
// link format has no use here.
using System.IO;
using System.Runtime.InteropServices;

namespace IWshRuntimeLibrary
{
    public interface IWshShortcut
    {
        string FullName { get; }
        string TargetPath { get; set; }
        string Arguments { get; set; }
        string IconLocation { get; set; }
        void Save();
    }

    [ProgId("WScript.Shell")]
    public class WshShell
    {
        public object CreateShortcut(string pathLink) => new WshShortcut(pathLink);
    }

    internal class WshShortcut : IWshShortcut
    {
        public WshShortcut(string fullName) { FullName = fullName; }
        public string FullName { get; }
        public string TargetPath { get; set; }
        public string Arguments { get; set; }
        public string IconLocation { get; set; }

        public void Save()
            => File.WriteAllText(FullName, "[Shortcut]\r\nTarget=" + TargetPath + "\r\nArguments=" + Arguments + "\r\nIcon=" + IconLocation + "\r\n");
    }
}
