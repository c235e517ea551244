using System.Collections.Generic;
using System.IO;

namespace lanriVik
{
    /// <summary>
    /// A settings file of [sections] and lines.
    /// </summary>
    public class INIFile
    {
        public readonly string Path;

        public INIFile(string path)
        {
            Path = path;
        }

        /// <summary>
        /// Adds the value as the last line of the section, and the section at the end of the file
        /// when it is not there yet.
        /// </summary>
        public void WriteSection(string section, string value)
        {
            var lines = new List<string>(File.Exists(Path) ? File.ReadAllLines(Path) : new string[0]);
            string header = "[" + section + "]";
            int start = lines.FindIndex(l => string.Equals(l.Trim(), header, System.StringComparison.OrdinalIgnoreCase));
            if (start < 0)
            {
                lines.Add(header);
                lines.Add(value);
            }
            else
            {
                int end = start + 1;
                while (end < lines.Count && !lines[end].TrimStart().StartsWith("["))
                    end++;
                while (end > start + 1 && lines[end - 1].Trim().Length == 0)
                    end--;
                lines.Insert(end, value);
            }
            File.WriteAllLines(Path, lines);
        }
    }
}
