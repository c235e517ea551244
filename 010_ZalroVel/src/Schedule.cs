/*
 * Holds the set's schedule settings as public fields with no logic; BackupLocation starts as
 * "1000" and the other strings start empty.
 */
namespace ZalroVel
{
    /// <summary>The set's row of the Schedule table and its targets (get_Schedule_Info).</summary>
    public class Schedule
    {
        public string BackupLocation = "1000";
        public bool bServer;
        public bool bCopy2Disk;
        public bool bLocalMirror;
        public bool bCloudService;
        public string Copy2Disk_Path = "";
        public string LocalMirror_Path = "";
        public string CloudServices_Path = "";
        public int EncryptMethod;
        public int FileSelection;
        public int PatchMode;
        public int PatchNumber;
        public int PatchThreshold;
        /// <summary>
        /// This is in megabytes, and Append_Catalog applies it only when it is above 0, so 0 means
        /// no session quota and 10 allows 10,485,760 bytes.
        /// </summary>
        public long SizeLimitSessionQuota;
        public int StoreMethod;
        public int WinLogShut;
        public int Window;
        public bool isKLV;
    }
}
