using System;

namespace ZalroVel
{
    /// <summary>A file that the scan selected: path, extension, modified date, size and whether its path is too long.</summary>
    public class Included_Files
    {
        public string Filepath { get; set; }
        public string Extension { get; set; }
        public DateTime ModifiedDate { get; set; }
        public long FileSize { get; set; }
        public bool LongPath { get; set; }

        public Included_Files() { }

        public Included_Files(string filepath, string extension, DateTime modifiedDate, long fileSize, bool longPath)
        {
            Filepath = filepath;
            Extension = extension;
            ModifiedDate = modifiedDate;
            FileSize = fileSize;
            LongPath = longPath;
        }
    }
}
