// Stand-in for the Jet engine's DAO library: CompactDatabase. Jet does not run here; the stand-in
// writes the destination as a copy of the source, the state a compaction leaves when there is
// nothing to reclaim.
using System.IO;

namespace DAO
{
    public class DBEngine
    {
        public void CompactDatabase(string SrcName, string DstName, object DstLocale, object Options, object SrcLocale)
        {
            if (File.Exists(DstName)) throw new IOException("Database '" + DstName + "' already exists.");
            File.Copy(SrcName, DstName);
        }
    }
}
