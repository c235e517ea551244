/*
 * Reads the program's settings from the registry through GetRegKeyValue and spreads them into
 * shared static holders (DBConn, BackupSet_Info, LogWriter, RKey, Sch_Prop) and into fields of
 * this form. The order matters: the database folder is resolved first, and the temp, cache,
 * long-path, bit-backup and default log locations are all derived from it. Most settings follow
 * one pattern: read a string with a default, then assign only when it is non-empty or matches
 * "true" or "false", so a value that fails the test leaves the earlier value in place. An
 * EnKey.ini file in the database folder can supply the extension and key values, and the second
 * block deletes it when found. Any exception that no inner try catches ends the method, and every
 * setting after that point keeps its earlier value.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using System.Diagnostics;
using System.IO;
using Delimon.Win32.IO;

using VelreVel;
using rbsstamina;
using rbsBMR;
using RBSysLibNet82;
using System.Security.Cryptography;


namespace ZalroVel
{
	public partial class frmBackupProgress : System.Windows.Forms.Form
	{

        #region SYSTEM AND INI
        #region REGISTRY
        
        /// <summary>
        /// Returns nothing; all of its results are side effects on the static holders and on this
        /// form's fields, written from top to bottom in a single pass.
        /// </summary>
        private void Load_Registry()
        {
            try
            {

                // ApplicationFolder is preferred; ClientDB is read only when ApplicationFolder
                // comes back empty.
                DBConn.DB_Path = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "ApplicationFolder", "");
                if (string.IsNullOrEmpty(DBConn.DB_Path))
                {
                    DBConn.DB_Path = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "ClientDB", "");
                }

                if (!string.IsNullOrEmpty(DBConn.DB_Path))
                {
                    // The first three characters of the database path are taken as the drive root,
                    // so "D:\Data\App" gives a temp folder of "D:\Temp". A path shorter than three
                    // characters throws here, and the outer catch then ends the whole load.
                    BackupSet_Info.Temp_Folder = DBConn.DB_Path.Substring(0, 3) + @"Temp";
                    // The cache folder is built on the temp folder through AppendBS, for example
                    // "D:\Temp" plus "Cache".
                    BackupSet_Info.Cache_Folder = AppendBS(BackupSet_Info.Temp_Folder) + "Cache";
                    // LOG_PATH is assigned only when a database path was found; otherwise it keeps
                    // whatever it held before.
                    LogWriter.LOG_PATH = AppendBS(DBConn.DB_Path) + @"\RBScanLog.Log";
                }
    

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "LogFolder", "");
                // This folder decides below which base folder the default log files go.
                RKey.LOGFolder = sTemp;

                // Temp_Folder is assigned only at the drive-root step above, so without a database
                // path it keeps its earlier value, and the fixed C:\Temp path is used when that
                // value is empty.
                if (!string.IsNullOrEmpty(BackupSet_Info.Temp_Folder))
                {
                    BackupSet_Info.Long_Path = AppendBS(BackupSet_Info.Temp_Folder) + "LongFileName";
                }
                else
                {
                    BackupSet_Info.Long_Path = @"C:\Temp\LongFileName";
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "LFPathLength", "150");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    // Convert.ToInt16 throws on non-numeric text or on values above 32767, and the
                    // outer catch then skips every remaining setting.
                    BackupSet_Info.Long_Path_Length = Convert.ToInt16(sTemp);
                }
                else
                {
                    // Reached only when GetRegKeyValue returns an empty string despite the "150"
                    // default.
                    BackupSet_Info.Long_Path_Length = 150;
                }

                if (!string.IsNullOrEmpty(BackupSet_Info.Temp_Folder))
                {
                    // Follows the same temp-folder-or-C:\Temp rule as Long_Path.
                    BITBACKUP_TEMPPATH = AppendBS(BackupSet_Info.Temp_Folder) + "BitBackup";
                }
                else
                {
                    BITBACKUP_TEMPPATH = @"C:\Temp\BitBackup";
                }



                // LOG FILE PATH
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "NP_BackupLog", "");
                // The NP_BackupLog registry value takes precedence; the defaults below fill
                // BACKUP_LOG_PATH only when this value is empty.
                LogWriter.BACKUP_LOG_PATH = sTemp;

                // With no LogFolder, the log files default into the database folder; otherwise
                // they go into LogFolder. Each of the five paths is filled only when empty, so a
                // path assigned before this call survives.
                if (string.IsNullOrEmpty(RKey.LOGFolder))
                {
                    if (string.IsNullOrEmpty(LogWriter.BACKUP_LOG_PATH))
                        LogWriter.BACKUP_LOG_PATH = AppendBS(DBConn.DB_Path) + "BackupLog.log";
                    if (string.IsNullOrEmpty(LogWriter.SESSION_LOG_PATH))
                        LogWriter.SESSION_LOG_PATH = AppendBS(DBConn.DB_Path) + "SessionLog.txt";
                    if (string.IsNullOrEmpty(LogWriter.DEBUG_LOG_PATH))
                        LogWriter.DEBUG_LOG_PATH = AppendBS(DBConn.DB_Path) + "RBScanDebug.log";
                    if (string.IsNullOrEmpty(LogWriter.SCAN_LOG_PATH))
                        LogWriter.SCAN_LOG_PATH = AppendBS(DBConn.DB_Path) + "rbScan.log";
                    if (string.IsNullOrEmpty(LogWriter.TEMPCHECK_LOG_PATH))
                        LogWriter.TEMPCHECK_LOG_PATH = AppendBS(DBConn.DB_Path) + "TempCheck.log";

                }
                else
                {
                    if (string.IsNullOrEmpty(LogWriter.BACKUP_LOG_PATH))
                        LogWriter.BACKUP_LOG_PATH = AppendBS(RKey.LOGFolder) + "BackupLog.log";
                    if (string.IsNullOrEmpty(LogWriter.SESSION_LOG_PATH))
                        LogWriter.SESSION_LOG_PATH = AppendBS(RKey.LOGFolder) + "SessionLog.txt";
                    if (string.IsNullOrEmpty(LogWriter.DEBUG_LOG_PATH))
                        LogWriter.DEBUG_LOG_PATH = AppendBS(RKey.LOGFolder) + "RBScanDebug.log";
                    if (string.IsNullOrEmpty(LogWriter.SCAN_LOG_PATH))
                        LogWriter.SCAN_LOG_PATH = AppendBS(RKey.LOGFolder) + "rbScan.log";
                    if (string.IsNullOrEmpty(LogWriter.TEMPCHECK_LOG_PATH))
                        LogWriter.TEMPCHECK_LOG_PATH = AppendBS(RKey.LOGFolder) + "TempCheck.log";

                }


                // NP LOG
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "NPLog", "False");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    // Accepts "true" or "scan" in any case, with surrounding spaces trimmed.
                    // Nothing here sets NPLog to false, so a value of true from before stays true.
                    if (sTemp.ToLower().Trim() == "true" || sTemp.ToLower().Trim() == "scan")
                        RKey.NPLog = true;
                }

                // NP LOG 2
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "NPLog", "False");
                // The same NPLog value is read again, and its raw text is kept in RKey.NPLogs;
                // NPLogs is assigned only when the text is non-empty.
                if (!string.IsNullOrEmpty(sTemp))
                {
                    RKey.NPLogs = sTemp;
                }
                // strNpLog takes the raw text even when it is empty.
                strNpLog = sTemp;


                // VSS
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "EnableVSS", "False");
                // The comparison is case-insensitive but does not trim spaces. Any other text
                // leaves EnableVSS unchanged rather than false.
                if (sTemp.ToUpper() == "TRUE")
                {
                    RKey.EnableVSS = true;
                }


                // OSInfo
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "OSInfo", "");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    RKey.OSInfo = sTemp;
                }

                // File Size Limit
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "MaxFileSizeLimit", "0");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    // The setting is in megabytes and is converted to bytes: 10 becomes
                    // 10*1024*1024 = 10485760. Zero or a negative value is stored unconverted.
                    RKey.MaxFileSizeLimit = Convert.ToInt64(sTemp);
                    if (RKey.MaxFileSizeLimit > 0)
                        RKey.MaxFileSizeLimit = RKey.MaxFileSizeLimit * 1024 * 1024;
                }


                // BITBACKUP
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "Priority", "0");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    // Any text that Convert.ToInt16 cannot parse ends the load through the outer
                    // catch; the same holds for the Int16 and Int64 settings below.
                    RKey.Bit_Priority = Convert.ToInt16(sTemp);
                }

                


                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "NP_BackupLog", "");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    // The same NP_BackupLog value that set BACKUP_LOG_PATH is kept here as well.
                    RKey.PreBackupLog = sTemp;
                }

                RKey.gSQLVersion = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "SQLServerVersion", "");

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BitMaxMemoryUsage", "16");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    RKey.Bit_MemoryLimit = Convert.ToInt16(sTemp);
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BitSpeedLevel", "4");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    RKey.Bit_SpeedLevel = Convert.ToInt16(sTemp);
                }

                // BITBACKUP - OVERRIDE




                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "OverrideInclude", "False");
                // Only "TRUE" in any case sets the flag; other text leaves OVERRIDE_INCLUDE as it
                // was.
                if (sTemp.ToUpper() == "TRUE")
                {
                    RKey.OVERRIDE_INCLUDE = true;
                }



                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "MDBFullPatch", "");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    RKey.Bit_MDBFullPatch = sTemp;
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "MDBPatchThreshold", "100");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    RKey.Bit_MDBPatchThreshold = Convert.ToInt16(sTemp);
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "MDBLastPatchSize", "0");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    RKey.Bit_MDBLastPatchSize = Convert.ToInt64(sTemp);
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "MDBBaseCompSize", "0");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    RKey.Bit_MDBBaseCompSize = Convert.ToInt64(sTemp);
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "EncryptionChange", "False");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    // Convert.ToBoolean accepts only "true" or "false", in any case and with
                    // surrounding spaces. Text such as "1" or "yes" throws FormatException and
                    // ends the load, and the same holds for SyncAlways and Trace below.
                    RKey.Bit_EncryptionChange = Convert.ToBoolean(sTemp);
                }


                // SyncAlways
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "SyncAlways", "False");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    RKey.gSyncAlways = Convert.ToBoolean(sTemp);
                }


                // INTERRUPT RETRY
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "SetWindow", "False");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    // The raw text is stored without conversion, so the code that uses it compares
                    // the strings itself.
                    strIsBackupWindow = sTemp;
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "NGScheduleBackup", "False");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    strIsScheduleBackup = sTemp;
                }

                // Trace log
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "Trace", "False");
                if (!string.IsNullOrEmpty(sTemp))
                {
                    bTraceLog = Convert.ToBoolean(sTemp);
                }

                // DB
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DBType", "0");
                // Only the exact text "1" changes DB_Type; any other value leaves the earlier type
                // in place.
                if (sTemp == "1")
                {
                    DBConn.DB_Type = 1;
                }

                DBConn.DB_Server = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DBServer", "");
                DBConn.DB_User = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DBUser", "");
                DBConn.DB_Pass = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DBPass", "");
                // The string uses integrated security, so the user and password read above are not
                // part of it. The database name is whatever DBConn.DB_Name_SQL holds when this
                // line runs.
                DBConn.ConnectionString = "Server=" + DBConn.DB_Server + ";Integrated security=SSPI;database=" + DBConn.DB_Name_SQL;
                // This inner try keeps a failure reading the INI file from ending the rest of the
                // load.
                try
                {
                    // This first read takes only NP_Ext, and the file is left in place.
                    if (System.IO.File.Exists(AppendBS(DBConn.DB_Path) + "EnKey.ini"))
                    {


                        INIFile iniFile = new INIFile(AppendBS(DBConn.DB_Path) + "EnKey.ini");
                        DBConn.NP_Ext = iniFile.IniReadValue("EnKey", "NP_Ext");
                    }
                }
                catch (Exception)
                {
                }



                try
                {
                    // The registry values come first; the INI file is consulted only when either
                    // key is empty.
                    DBConn.Prep_UKey = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "NP_UKey", "");
                    DBConn.Prep_HKey = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "NP_HKey", "");

                    try
                    {
                        if (System.IO.File.Exists(AppendBS(DBConn.DB_Path) + "EnKey.ini"))
                        {
                            if (string.IsNullOrEmpty(DBConn.Prep_UKey) || string.IsNullOrEmpty(DBConn.Prep_HKey))
                            {
                                INIFile iniFile = new INIFile(AppendBS(DBConn.DB_Path) + "EnKey.ini");
                                DBConn.Prep_UKey = iniFile.IniReadValue("EnKey", "NP_UKey");
                                DBConn.Prep_HKey = iniFile.IniReadValue("EnKey", "NP_HKey");
                                // NP_Ext is read again here, so it matches the INI file whenever
                                // the keys come from it.
                                DBConn.NP_Ext = iniFile.IniReadValue("EnKey", "NP_Ext");
                            }
                            // The file is deleted whenever it exists, even when both registry keys
                            // were present. A later call therefore finds no file and relies on the
                            // registry alone.
                            System.IO.File.Delete(AppendBS(DBConn.DB_Path) + "EnKey.ini");
                        }

                    }
                    catch (Exception)
                    {

                    }

                }
                catch (Exception)
                {
                }



                // The client version is read from the version key, not the settings key, falls
                // back to a built-in default, and is copied into gsVersion.
                RKey.SVERSION = GetRegKeyValue(RKey.QUADAVIO_VERSION, "client", "11.16.3");
                gsVersion = RKey.SVERSION;
                RKey.ProductName = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "ProductName", "QuadaVio");

                // LOCAL TRANSFER PATH
                Sch_Prop.LocalMirror_Path = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "LocalTransferPath", "");
                // These transfer paths are stored as read, and an empty string means the setting
                // is absent.
                Sch_Prop.CloudServices_Path = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "CSPath", "");
                Sch_Prop.Copy2Disk_Path = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "C2DPath", "");

                // Subfolder Limit

                try
                {
                    sTemp = "";
                    sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "SubfolderLimit", "0");
                    // The limit is preset to 6000 before parsing, so a missing value, "0", or text
                    // that throws in Convert.ToInt32 (caught below) all give 6000, while "2500"
                    // gives 2500.
                    RKey.SubfolderLimit = 6000;
                    if (!string.IsNullOrEmpty(sTemp) && sTemp != "0")
                    {
                        RKey.SubfolderLimit = Convert.ToInt32(sTemp);
                    }
                }
                catch
                {
                    RKey.SubfolderLimit = 6000;
                }


                // BitBackup Subfolder Limit

                try
                {
                    sTemp = "";
                    sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BitBackupFolderLimit", "0");
                    // Follows the same rule as SubfolderLimit with a default of 10000, which also
                    // applies for "0" or unparsable text.
                    RKey.BitBackupFolderLimit = 10000;
                    if (!string.IsNullOrEmpty(sTemp) && sTemp != "0")
                    {
                        RKey.BitBackupFolderLimit = Convert.ToInt32(sTemp);
                    }
                }
                catch
                {
                    RKey.BitBackupFolderLimit = 10000;
                }




                #region Log Level
                // Log Level
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "LogLevel", "0");
                if (string.IsNullOrEmpty(sTemp))
                {
                    RKey.LOG_LEVEL = 0;
                }
                else
                {
                    // Unlike the Log Size setting below, a non-numeric LogLevel throws here and
                    // ends the load.
                    RKey.LOG_LEVEL = Convert.ToInt16(sTemp);
                }

                // Log Size
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "LogSize", "0");
                Int32 loglimit;
                if (!string.IsNullOrEmpty(sTemp))
                {
                    // LogSize is in megabytes with a floor of 50. For example "100" gives
                    // 104857600 bytes, while "20", "abc" or an empty value give 52428800, which is
                    // 50*1024*1024.
                    if (Int32.TryParse(sTemp, out loglimit))
                    {
                        if (loglimit >= 50)
                        {
                            RKey.LOG_SIZE = loglimit * 1024 * 1024;
                        }
                        else
                        {
                            RKey.LOG_SIZE = 52428800;
                        }
                    }
                    else
                    {
                        RKey.LOG_SIZE = 52428800;
                    }
                }
                else
                {
                    RKey.LOG_SIZE = 52428800;
                }

                #endregion

                #region Queue Limit
                // Queue Limit
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "QueueLimit", "");
                if (string.IsNullOrEmpty(sTemp))
                {
                    // A missing value gives 1000; a value that Convert.ToInt16 cannot parse throws
                    // and ends the load.
                    RKey.QueueLimit = 1000;
                }
                else
                {
                    RKey.QueueLimit = Convert.ToInt16(sTemp);
                }

                #endregion
                #region Sotore Name Characters
                // Store Name Characters
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "StoreNameChars", "");
                if (string.IsNullOrEmpty(sTemp))
                {
                    RKey.StoreNameChars = 0;
                }
                else
                {
                    RKey.StoreNameChars = Convert.ToInt16(sTemp);
                }
                #endregion
                #region Disable_First_Full
                // Disable First Full (Space Management)
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "DisableFirstFull", "");
                // Empty or "false" clears the flag and "true" sets it. Any other text leaves
                // DisableFirstFull unchanged, and OverrideAS below works the same way.
                if (string.IsNullOrEmpty(sTemp))
                {
                    RKey.DisableFirstFull = false;
                }
                else if (sTemp.ToLower() == "false")
                {
                    RKey.DisableFirstFull = false;
                }
                else if (sTemp.ToLower() == "true")
                {
                    RKey.DisableFirstFull = true;
                }

                #endregion

                #region Override Autosync
                // Override Autosync
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "OverrideAS", "");
                if (string.IsNullOrEmpty(sTemp))
                {
                    RKey.OverrideAS = false;
                }
                else if (sTemp.ToLower() == "false")
                {
                    RKey.OverrideAS = false;
                }
                else if (sTemp.ToLower() == "true")
                {
                    RKey.OverrideAS = true;
                }

                #endregion




                #region IncPartialCheck
                // Incrememtal Partial check
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "IncPartialCheck", "");
                if (string.IsNullOrEmpty(sTemp))
                {
                    // Unlike most flags here, a missing IncPartialCheck value defaults to true.
                    RKey.IncPartialCheck = true;
                }
                else if (sTemp.ToLower() == "false")
                {
                    RKey.IncPartialCheck = false;
                }
                else if (sTemp.ToLower() == "true")
                {
                    RKey.IncPartialCheck = true;
                }
                #endregion

                #region IsSkipFreeSpaceThreshold
                // Free Space
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "FreeSpaceThreshold", "");
                Int32 minFree;

                // FreeSpaceThreshold is in megabytes. The 1024L factors make the product a long,
                // so 500 gives 524288000. An empty, unparsable or zero value clears the threshold
                // and sets the skip flag. A non-zero value sets only the threshold, and
                // isSkipFreeSpaceThreshold keeps whatever it held before.
                if (string.IsNullOrEmpty(sTemp))
                {
                    lngMAXFreeSpaceThreshold = 0;
                    isSkipFreeSpaceThreshold = true;
                }
                else if (Int32.TryParse(sTemp, out minFree))
                {
                    if (minFree != 0)
                    {
                        lngMAXFreeSpaceThreshold = minFree * 1024L * 1024L;
                    }
                    else
                    {
                        lngMAXFreeSpaceThreshold = 0;
                        isSkipFreeSpaceThreshold = true;
                    }
                }
                else
                {
                    lngMAXFreeSpaceThreshold = 0;
                    isSkipFreeSpaceThreshold = true;
                }

                #endregion

                #region Verify Each
                // Verify Each
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "VerifyEach", "");
                // Empty or "false" gives false and "true" gives true; other text leaves the
                // earlier value. PauseMode and VerifyBaseFileinServer below use the same rule.
                if (string.IsNullOrEmpty(sTemp))
                {
                    bVerifyEach = false;
                }
                else if (sTemp.ToLower() == "false")
                {
                    bVerifyEach = false;
                }
                else if (sTemp.ToLower() == "true")
                {
                    bVerifyEach = true;
                }


                // Pause Mode
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "PauseMode", "");
                if (string.IsNullOrEmpty(sTemp))
                {
                    bPauseMode = false;
                }
                else if (sTemp.ToLower() == "false")
                {
                    bPauseMode = false;
                }
                else if (sTemp.ToLower() == "true")
                {
                    bPauseMode = true;
                }


                // Verify Base File in Server
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "VerifyBaseFileinServer", "");
                if (string.IsNullOrEmpty(sTemp))
                {
                    bVerifyBaseFileinServer = false;
                }
                else if (sTemp.ToLower() == "false")
                {
                    bVerifyBaseFileinServer = false;
                }
                else if (sTemp.ToLower() == "true")
                {
                    bVerifyBaseFileinServer = true;
                }



                // Verify File in Server
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "VerifyFileinServer", "");
                // Unlike the other verify flags, a missing VerifyFileinServer value defaults to
                // true.
                if (string.IsNullOrEmpty(sTemp))
                {
                    bVerifyFileinServer = true;
                }
                else if (sTemp.ToLower() == "false")
                {
                    bVerifyFileinServer = false;
                }
                else if (sTemp.ToLower() == "true")
                {
                    bVerifyFileinServer = true;
                }

                #endregion

                #region Auto Update
                // Auto Update
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "AutoUpdate", "");
                if (string.IsNullOrEmpty(sTemp))
                {
                    // The setting stays a string, with the text "False" standing in for a missing
                    // value.
                    strAutoUpdate = "False";
                }
                else
                {
                    strAutoUpdate = sTemp;
                }

                // Update Info URL
                sTemp = GetRegKeyValue(RKey.QUADAVIO_VERSION, "UpdateInfo", "");
                // UpdateInfo comes from the version key, and a built-in address is used when it is
                // empty.
                if (!string.IsNullOrEmpty(sTemp))
                {
                    strUpdateInfo = sTemp;
                }
                else
                {
                    strUpdateInfo = "http://updates.example/upgrades/_rbs900.txt";
                }



                #endregion

                #region Session Start
                //Session Start
                strSessionStart = System.DateTime.Now.ToString();


                #endregion





                #region SQL Backup Parameters

                // The SQL settings come from a separate SQL Server key. TryParse keeps a bad
                // Timeout value from throwing, and such a value yields 0.
                sTemp = GetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "Timeout", "");
                RKey.SQL_Timeout = 0;
                int otimeout;
                if (!string.IsNullOrEmpty(sTemp) && int.TryParse(sTemp, out otimeout))
                {
                    RKey.SQL_Timeout = otimeout;
                }
                if (RKey.SQL_Timeout == 0)
                {
                    RKey.SQL_Timeout = 0;
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "AllowDifferential", "");
                // AllowDifferential defaults to true, and only "false" in any case turns it off.
                RKey.SQL_AllowDifferential = true;
                if (!string.IsNullOrEmpty(sTemp) && sTemp.ToLower() == "false")
                {
                    RKey.SQL_AllowDifferential = false;
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "ForceFull", "");
                // ForceFull, EnableThreshold and ShrinkDB default to false, and only "true" in any
                // case turns them on.
                RKey.SQL_ForceFull = false;
                if (!string.IsNullOrEmpty(sTemp) && sTemp.ToLower() == "true")
                {
                    RKey.SQL_ForceFull = true;
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "EnableThreshold", "");
                RKey.SQL_EnableThreshold = false;
                if (!string.IsNullOrEmpty(sTemp) && sTemp.ToLower() == "true")
                {
                    RKey.SQL_EnableThreshold = true;
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "DiffMaxCount", "");
                RKey.SQL_DiffMaxCount = 0;
                if (!string.IsNullOrEmpty(sTemp))
                {
                    // Unlike Timeout, the three differential counters use Convert.ToInt16, which
                    // throws on bad text and ends the load through the outer catch.
                    RKey.SQL_DiffMaxCount = Convert.ToInt16(sTemp);
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "DiffCount", "");
                RKey.SQL_DiffCount = 0;
                if (!string.IsNullOrEmpty(sTemp))
                {
                    RKey.SQL_DiffCount = Convert.ToInt16(sTemp);
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "DiffPerct", "");
                RKey.SQL_DiffPerct = 0;
                if (!string.IsNullOrEmpty(sTemp))
                {
                    RKey.SQL_DiffPerct = Convert.ToInt16(sTemp);
                }

                sTemp = GetRegKeyValue(RKey.QUADAVIO_SQL_SERVER, "ShrinkDB", "");
                RKey.SQL_ShrinkDB = false;
                if (!string.IsNullOrEmpty(sTemp) && sTemp.ToLower() == "true")
                {
                    RKey.SQL_ShrinkDB = true;
                }


                #endregion

            }
            catch (Exception)
            {
            }
        }
        #endregion
        #endregion


    }
}
