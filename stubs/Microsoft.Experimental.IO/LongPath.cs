// Stand-in for Microsoft.Experimental.IO (the BCL team's long-path library): LongPathFile and LongPathDirectory
// handing on to System.IO, which takes long paths where the platform does.
using System.IO;

namespace Microsoft.Experimental.IO
{
    public static class LongPathFile
    {
        public static bool Exists(string path) { return File.Exists(path); }
        public static void Delete(string path) { File.Delete(path); }
        public static void Copy(string sourcePath, string destinationPath, bool overwrite) { File.Copy(sourcePath, destinationPath, overwrite); }
    }

    public static class LongPathDirectory
    {
        public static bool Exists(string path) { return Directory.Exists(path); }
        public static void Create(string path) { Directory.CreateDirectory(path); }
    }
}
