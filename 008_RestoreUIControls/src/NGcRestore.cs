namespace Restore.UIControls
{
    // What NGRestoreUI adds to a file to restore: the catalogue's BackupLocation flags (server, local, cloud; "1" where
    // a copy was written).
    public partial class cRestore
    {
        public cRestore(long lRcdID, string sFileName, string sExt, string sSubFolder, long lSNID, System.DateTime dtDateStamp,
            string sAttrib, string sOrigName, int iStoreMethod, string sStoreName, int iEncryptMethod, string sPlugIn,
            string sFile, double dOrigSize, double dPrepSize, long lPatchType, string sPatchName, bool bPatchExist,
            string sBasePatchName, long lLPathID, string sBackupLoc)
            : this(lRcdID, sFileName, sExt, sSubFolder, lSNID, dtDateStamp, sAttrib, sOrigName, iStoreMethod, sStoreName,
                iEncryptMethod, sPlugIn, sFile, dOrigSize, dPrepSize, lPatchType, sPatchName, bPatchExist, sBasePatchName, lLPathID)
        {
            BackupLoc = sBackupLoc;
        }

        public string BackupLoc { get; set; }
    }
}
