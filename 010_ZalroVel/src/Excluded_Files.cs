namespace ZalroVel
{
    /// <summary>A file that the scan leaves out (exclusions, plug-in files).</summary>
    public class Excluded_Files
    {
        public string Filepath { get; set; }
        public string Extension { get; set; }
        public bool LongPath { get; set; }

        public Excluded_Files(string filepath, string extension, bool longPath)
        {
            Filepath = filepath;
            Extension = extension;
            LongPath = longPath;
        }
    }
}
