// Stand-in for Delimon.Win32.IO (long-path file IO): the member of FileInfo that 010's scan calls.
using System;

namespace Delimon.Win32.IO
{
    public partial class FileInfo
    {
        public DateTime CreationTimeUtc { get { return info.CreationTimeUtc; } }
    }
}
