// Stand-in for Delimon.Win32.IO, a long-path file library: File, Directory, FileInfo, Path and FileAttributes
// handing on to System.IO, which takes long paths where the platform does.
using System;
using SysIO = System.IO;

namespace Delimon.Win32.IO
{
    [Flags]
    public enum FileAttributes
    {
        ReadOnly = 0x1, Hidden = 0x2, System = 0x4, Directory = 0x10, Archive = 0x20, Device = 0x40, Normal = 0x80,
        Temporary = 0x100, SparseFile = 0x200, ReparsePoint = 0x400, Compressed = 0x800, Offline = 0x1000,
        NotContentIndexed = 0x2000, Encrypted = 0x4000
    }

    public static class File
    {
        public static bool Exists(string path) { return SysIO.File.Exists(path); }
        public static void Copy(string sourceFileName, string destFileName, bool overwrite) { SysIO.File.Copy(sourceFileName, destFileName, overwrite); }
        public static void Move(string sourceFileName, string destFileName) { SysIO.File.Move(sourceFileName, destFileName); }
        public static FileAttributes GetAttributes(string path) { return (FileAttributes)SysIO.File.GetAttributes(path); }
        public static void SetAttributes(string path, FileAttributes attributes) { SysIO.File.SetAttributes(path, (SysIO.FileAttributes)attributes); }
    }

    public static class Directory
    {
        public static string[] GetFiles(string path) { return SysIO.Directory.GetFiles(path); }
        public static string[] GetDirectories(string path) { return SysIO.Directory.GetDirectories(path); }
    }

    public static class Path
    {
        public static string GetFileName(string path) { return SysIO.Path.GetFileName(path); }
        public static string GetDirectoryName(string path) { return SysIO.Path.GetDirectoryName(path); }
        public static string GetExtension(string path) { return SysIO.Path.GetExtension(path); }
    }

    public partial class FileInfo
    {
        private readonly SysIO.FileInfo info;
        public FileInfo(string fileName) { info = new SysIO.FileInfo(fileName); }

        public string FullName { get { return info.FullName; } }
        public string Name { get { return info.Name; } }
        public string Extension { get { return info.Extension; } }
        public string DirectoryName { get { return info.DirectoryName; } }
        public SysIO.DirectoryInfo Directory { get { return info.Directory; } }
        public bool Exists { get { info.Refresh(); return info.Exists; } }
        public long Length { get { return info.Length; } }
        public DateTime LastWriteTime { get { return info.LastWriteTime; } }
        public DateTime LastWriteTimeUtc { get { return info.LastWriteTimeUtc; } }
        public DateTime CreationTime { get { return info.CreationTime; } }
        public FileAttributes Attributes
        {
            get { return (FileAttributes)info.Attributes; }
            set { info.Attributes = (SysIO.FileAttributes)value; }
        }
        public void MoveTo(string destFileName) { info.MoveTo(destFileName); }
        public override string ToString() { return info.ToString(); }
    }
}
