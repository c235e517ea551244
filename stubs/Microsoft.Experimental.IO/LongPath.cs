// Stand-in for Microsoft.Experimental.IO (the BCL team's long-path library): LongPathFile and LongPathDirectory
// handing on to System.IO, which takes long paths where the platform does. File names match in any capitals,
// as on the Windows file systems the library serves.
using System;
using System.IO;

namespace Microsoft.Experimental.IO
{
    public static class LongPathFile
    {
        public static bool Exists(string path)
        {
            if (File.Exists(path)) return true;
            string file = path.Replace('\\', '/'), dir = Path.GetDirectoryName(file);
            return Directory.Exists(dir) && Array.Exists(Directory.GetFiles(dir), f => string.Equals(Path.GetFileName(f), Path.GetFileName(file), StringComparison.OrdinalIgnoreCase));
        }
        public static void Delete(string path) { File.Delete(path); }
        public static void Copy(string sourcePath, string destinationPath, bool overwrite) { File.Copy(sourcePath, destinationPath, overwrite); }
    }

    public static class LongPathDirectory
    {
        public static bool Exists(string path) { return Directory.Exists(path); }
        public static void Create(string path) { Directory.CreateDirectory(path); }
    }
}
