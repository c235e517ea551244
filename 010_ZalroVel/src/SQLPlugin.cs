/*
 * Holds one SQL plug-in file's fields with no logic; PluginBkupType and DepFolder start as "Full",
 * and the other strings start empty.
 */
using System;

namespace ZalroVel
{
    /// <summary>A SQL plug-in backup file and its full/differential state.</summary>
    public class SQLPlugin
    {
        public string FilePath = "";
        public string FileName = "";
        public string FileExt = "";
        public long FileSize;
        public DateTime ModifiedDate;
        public string PluginBkupType = "Full";
        public string DepFolder = "Full";
        public string FullBackupStamp = "";
        public bool FirstFull;
        public int SQLBackupType;
    }
}
