// Stand-in for the Xceed Zip COM control (XceedZipLib): zips the files under BasePath that match
// FilesToProcess into ZipFilename, handing on to System.IO.Compression. The control works only
// after License() has accepted a licence key; no key is known here, so License() accepts none and
// Zip() answers xerNotLicensed, as the control does without a valid key.
using System;
using System.IO;
using System.IO.Compression;

namespace XceedZipLib
{
    public enum xcdError { xerSuccess = 0, xerNothingToDo = 526, xerNotLicensed = 999, xerWriteError = 514 }
    public enum xcdValueType { xvtError = 0, xvtWarning = 1 }

    public class XceedZip
    {
        private bool licensed;

        public bool ProcessSubfolders { get; set; }
        public string BasePath { get; set; }
        public string FilesToProcess { get; set; }
        public string ZipFilename { get; set; }

        public bool License(string key)
        {
            licensed = false;
            return licensed;
        }

        public xcdError Zip()
        {
            if (!licensed) return xcdError.xerNotLicensed;
            if (string.IsNullOrEmpty(BasePath) || !Directory.Exists(BasePath)) return xcdError.xerNothingToDo;
            string[] files = Directory.GetFiles(BasePath, string.IsNullOrEmpty(FilesToProcess) ? "*" : FilesToProcess,
                ProcessSubfolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
            if (files.Length == 0) return xcdError.xerNothingToDo;
            try
            {
                using (ZipArchive zip = ZipFile.Open(ZipFilename, File.Exists(ZipFilename) ? ZipArchiveMode.Update : ZipArchiveMode.Create))
                {
                    string root = Path.GetFullPath(BasePath).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                    foreach (string f in files)
                    {
                        if (Path.GetFullPath(f) == Path.GetFullPath(ZipFilename)) continue;
                        zip.CreateEntryFromFile(f, Path.GetFullPath(f).Substring(root.Length));
                    }
                }
                return xcdError.xerSuccess;
            }
            catch (Exception)
            {
                return xcdError.xerWriteError;
            }
        }

        public string GetErrorDescription(xcdValueType type, int code)
        {
            return Enum.IsDefined(typeof(xcdError), code) ? ((xcdError)code).ToString() : "Error " + code;
        }
    }
}
