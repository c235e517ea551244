// Stand-in for the Windows shell's COM library (Shell32): a folder's items and whether an item
// is a shortcut (.lnk), as the scan uses it to skip shortcuts.
using System.IO;

namespace Shell32
{
    public class Shell
    {
        public Folder NameSpace(object dir)
        {
            string path = System.Convert.ToString(dir);
            return Directory.Exists(path) ? new Folder(path) : null;
        }
    }

    public class Folder
    {
        private readonly string path;

        internal Folder(string path)
        {
            this.path = path;
        }

        public FolderItem ParseName(string name)
        {
            string full = Path.Combine(path, name);
            return File.Exists(full) || Directory.Exists(full) ? new FolderItem(full) : null;
        }
    }

    public class FolderItem
    {
        public string Path { get; private set; }

        internal FolderItem(string path)
        {
            Path = path;
        }

        /// <summary>A shell link is a file that starts with the .lnk header (size 0x4C).</summary>
        public bool IsLink
        {
            get
            {
                try
                {
                    using (FileStream f = File.OpenRead(Path))
                    {
                        byte[] head = new byte[4];
                        return f.Read(head, 0, 4) == 4 && head[0] == 0x4C && head[1] == 0 && head[2] == 0 && head[3] == 0;
                    }
                }
                catch (System.Exception)
                {
                    return false;
                }
            }
        }
    }
}
