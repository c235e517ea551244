/*
 * Holds one file's patch state as public fields with no logic; every string field starts as an
 * empty string or "Full" rather than null.
 */
using System;

namespace ZalroVel
{
    /// <summary>One file of a BitBackup (binary patch) run: its base, patch and catalogue state.</summary>
    public class BitBackup
    {
        public string FileName = "";
        public string LPFileName = "";
        public long LPathID;
        public string FileExt = "";
        public long FileSize;
        public DateTime ModifiedDate;
        public bool IsUnicodeFile;
        public bool VSSFile;
        public string VSSFileName = "";
        public string BasePatchName = "";
        public string Last_BasePatchName = "";
        public string PatchName = "";
        /// <summary>
        /// Both folder fields start as "Full", the value Append_Catalog writes to FullPFolder for
        /// each new catalog row.
        /// </summary>
        public string FullPFolder = "Full";
        public string DepFolder = "Full";
        public int Patch;
        public long PatchCount;
        public int PatchStatus;
        public int PatchResult;
        public long CatalogID;
    }
}
