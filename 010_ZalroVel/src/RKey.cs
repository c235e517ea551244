/*
 * Holds run-wide settings as public static fields: settings key paths, logging level and size,
 * backup tuning numbers, SQL backup options, VSS and scan switches, and product and OS details.
 * The key paths are relative subkey paths with no hive name in them. Fields without an initializer
 * start at their type default, 0 or false, and all of them can be reassigned by any code in the
 * process.
 */
namespace ZalroVel
{
    public class RKey
    {
        /// <summary>
        /// The doubled backslashes are C# escapes, so each stored path uses single backslashes as
        /// separators.
        /// </summary>
        static public string QUADAVIO_SETTINGS = "FennoVik, Inc.\\QuadaVio\\Settings";
        static public string QUADAVIO_VERSION = "FennoVik, Inc.\\Versions";
        static public string QUADAVIO_SQL_SERVER = "FennoVik, Inc.\\QuadaVio\\Plugins\\SQL Server";
        static public string QUADAVIO_EXCHANGE_SERVER = "FennoVik, Inc.\\QuadaVio\\Plugins\\Exchange Server(VSS)";
        static public string QUADAVIO_ACTIVE_DIRECTORY = "FennoVik, Inc.\\QuadaVio\\Plugins\\Active Directory(VSS)";
        static public string BMR_STATUS = "";
        static public int LOG_LEVEL = 0;
        static public int LOG_SIZE;
        static public bool OVERRIDE_INCLUDE = false;
        static public int Bit_Priority;
        static public int Bit_MemoryLimit = 16;
        static public int Bit_SpeedLevel = 4;
        static public string Bit_MDBFullPatch = "";
        static public int Bit_MDBPatchThreshold = 4;
        static public double Bit_MDBLastPatchSize = 4;
        static public double Bit_MDBBaseCompSize = 4;
        static public bool Bit_EncryptionChange = false;
        /// <summary>
        /// SubfolderLimit, BitBackupFolderLimit, the SQL_Diff values, SQL_Timeout, LOG_SIZE and
        /// Bit_Priority have no initializer, so they read 0 until assigned.
        /// </summary>
        static public int SubfolderLimit;
        static public int BitBackupFolderLimit;
        static public bool SQL_AllowDifferential = false;
        static public bool SQL_ForceFull = false;
        static public bool SQL_EnableThreshold = false;
        static public bool SQL_ShrinkDB = false;
        static public int SQL_DiffMaxCount;
        static public int SQL_DiffCount;
        static public int SQL_DiffPerct;
        static public int SQL_Timeout;
        static public bool NPLog = false;
        static public bool EnableVSS = false;
        static public string OSInfo = "";
        static public bool Fast_Scan = false;
        static public string SVERSION = "";
        static public string LOGFolder = "";
        static public int QueueLimit = 100;
        static public int StoreNameChars;
        static public string ProductName = "";
        static public long MaxFileSizeLimit;
        static public string gSQLVersion = "";
        static public string PreBackupLog = "";
        static public bool gSyncAlways = false ;
	    static public bool DisableFirstFull = false;
        static public bool IncPartialCheck = true;
        /// <summary>
        /// A static initializer runs once, when the class is first used. This value is therefore
        /// the local time at that moment, not a stored setting, until something assigns it.
        /// </summary>
        static public System.DateTime DisableFirstFull_ModifiedDate = System.DateTime.Now;
        static public int EncryptionMethod = 0;
        static public bool OverrideAS = false;
	 	static public bool Is64Bit = false;
        static public string NPLogs = "";
    }
}
