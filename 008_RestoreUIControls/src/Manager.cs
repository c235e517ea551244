/*
 * Holds the shared state of a restore run and a few helpers that the restore UI uses around
 * extraction and file placement. Most members are static properties that pass straight through to
 * static fields, so every Manager instance and every caller in the process reads and writes the
 * same settings, counters and flags. The constructor sets the Xceed license keys. The zip event
 * handlers then add per-file byte deltas to the current cRestore object's extraction counters and
 * log item errors. Logging goes through two WriteLog overloads that append to one log file, choose
 * a default file lazily and rotate it through Split_Logfile once it reaches 50 MB.
 * MoveLongPathFile relocates a file with long-path APIs and falls back to a second folder,
 * rebasing onto RestoreLocation, when the source is not where expected.
 */
using System;
using System.Collections;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using System.ServiceProcess;
using System.Security;
using System.Security.Principal;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ADODB;
using Xceed.FileSystem;
using System.Security.AccessControl;
using System.Net.NetworkInformation;
using Xceed.Zip;
using RBSysLibNet82;
using Path = System.IO.Path;
using Microsoft.Win32;
using System.Net.Sockets;
using Microsoft.Experimental.IO;

namespace Restore.UIControls
{
    public partial class Manager
    {
        #region Private Variables

        private const string RBS_DB_ONHOST = "backup!mdb";

        /// <summary>
        /// These are the Win32 values LogonUserA expects for dwLogonType (interactive logon) and
        /// dwLogonProvider (the system's default provider).
        /// </summary>
        public const int LOGON32_LOGON_INTERACTIVE = 2;
        public const int LOGON32_PROVIDER_DEFAULT = 0;

        // Constants
        private const string REG_CLIENT_SETTINGS = @"Software\FennoVik, Inc.\QuadaVio\Settings";
        /// <summary>
        /// This is the same settings key as seen under Wow6432Node, the registry view where a
        /// 32-bit program's Software keys live on 64-bit Windows.
        /// </summary>
        private const string REG_CLIENT_SETTINGS_64 = @"Software\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings";

        /// <summary>
        /// This is the restore whose ExtractCompleted and bExtractCompleted counters
        /// zEvents_ByteProgression increments. It is set through CRestoreClass, and it has to be
        /// assigned before an unzip raises byte events, or the handler throws a
        /// NullReferenceException inside the zip event.
        /// </summary>
        private cRestore cCurrRestore;
        private colRestore cRestList;
        
        #endregion

        #region Public Variables

        /// <summary>
        /// Backing field of the instance DestPath property. Unlike most state in this class it
        /// belongs to one Manager object rather than being shared.
        /// </summary>
        private string _sDestpath;


        /// <summary>
        /// These are instance-level connection and database settings. They are separate fields from
        /// the static DBType, DBPath and ConnString properties, which read other, shared fields, so
        /// setting one set does not change the other.
        /// </summary>
        private OleDbConnection oleDB;
        private System.Data.SqlClient.SqlConnection sqlConn;

        private int intDBType = 0;
        public string _DBPath;
        private string _ConnString;
        /// <summary>
        /// This is the shared target root. When it is non-empty, MoveLongPathFile rebases a
        /// destination path onto it after the source file is not found at its first location.
        /// </summary>
        private static String sRestoreLocation;

        #region Private Properties

        #region Common Propeties

        /// <summary>
        /// Static, so the VHD completion flag is one value for the whole process, read and written
        /// through isVHDVolumeCompleted.
        /// </summary>
        private static Boolean bIsVHDVolumeCompleted = false;
        /// <summary>
        /// These hold the local and CS backup directories and their on/off flags. Each is exposed
        /// through a static pass-through property further down, and the directory strings start
        /// empty rather than null.
        /// </summary>
        private static string sLocalBackupDir = "";
        private static bool bLocalBackup = false;
        private static string sCSBackupDir = "";
        private static bool bCSBackup = false;

        /// <summary>
        /// Full name of the item the zip handlers last reported. Each of the three handlers
        /// overwrites it, so it always names the most recent item seen in any event.
        /// </summary>
        private string sUnZipFile = "";
        /// <summary>
        /// These hold the item name and cumulative byte count from the previous byte-progression
        /// event. zEvents_ByteProgression uses them to turn Xceed's per-file running total into a
        /// delta, so the same bytes are never added to the restore counters twice.
        /// </summary>
        private string sUnZipByteItem = "";
        private long lUnZipLastProcessed = 0;
        private string sFullBasePath = "";
        private string strUnZipFileName = "";
        private static string sBackupLocation;
        private int intDFleCNT = 0;
        private WindowsImpersonationContext impersonationContext = null;
        #endregion

        #region Common Object Data

        /// <summary>
        /// This is one list of restore items shared by every instance, exposed by CollRestore.
        /// Assigning CollRestore replaces the list reference itself, so holders of the old
        /// reference keep seeing the old list.
        /// </summary>
        private static System.Collections.ArrayList aCollRestore = new System.Collections.ArrayList();

        #endregion

        #endregion


        #endregion

        #region Public Methods

        #region Impersonation

        /// <summary>
        /// These are Win32 entry points for logging a user on and impersonating. LogonUserA and
        /// DuplicateToken return nonzero on success and hand token handles back through their ref
        /// argument, and those handles are released with CloseHandle.
        /// </summary>
        [DllImport("advapi32.dll")]
        public static extern int LogonUserA(String lpszUserName,
            String lpszDomain,
            String lpszPassword,
            int dwLogonType,
            int dwLogonProvider,
            ref IntPtr phToken);
        [DllImport("advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern int DuplicateToken(IntPtr hToken,
                                                int impersonationLevel,
                                                ref IntPtr hNewToken);
        [DllImport("advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        public static extern bool RevertToSelf();
        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        public static extern bool CloseHandle(IntPtr handle);
        [DllImport("stamin32.dll")]
        public static extern String DxXCrypted(String Txt, String Key, Int64 Offset);
        [DllImport("stamin32.dll")]
        public static extern int DxECode();
        [DllImport("stamin32.dll")]
        public static extern String DxSystemErrorText(int ErrorNum);

        #endregion

        #region COMMON PROPERTIES

        public static bool isVHDVolumeCompleted
        {
            get { return bIsVHDVolumeCompleted; }
            set { bIsVHDVolumeCompleted = value; }
        }

        #region Restore UI Properties

        /// <summary>
        /// This property and the ones that follow read and write static fields directly, with no
        /// checks or side effects. A value set from any form or instance is therefore the value
        /// every other caller sees, until someone sets it again.
        /// </summary>
        public static int RStatusUpdateCount
        {
            get { return iRStatusUpdateCount; }
            set { iRStatusUpdateCount = value; }
        }
        public static int Restored_DB_UpdateCount
        {
            get { return iRestored_DB_UpdateCount; }
            set { iRestored_DB_UpdateCount = value; }
        }
        public static string BkupSetUp_INI_Path
        {
            get { return sBkupSetUp_INI_Path; }
            set { sBkupSetUp_INI_Path = value; }
        }
        public static string RES_FileSearch
        {
            get { return sRES_FileSearch; }
            set { sRES_FileSearch = value; }
        }
        public static string RES_SetName
        {
            get { return sRES_SetName; }
            set { sRES_SetName = value; }
        }
        public static int RES_SetNameID
        {
            get { return iRES_SetNameID; }
            set { iRES_SetNameID = value; }
        }

        public static string RES_BackupLoc
        {
            get { return sRES_BackupLoc; }
            set { sRES_BackupLoc = value; }
        }
        public static string RES_BackupLocPath
        {
            get { return sRES_BackupLocPath; }
            set { sRES_BackupLocPath = value; }
        }
        public static string RES_RestorePath
        {
            get { return sRES_RestorePath; }
            set { sRES_RestorePath = value; }
        }
        public static string RES_LOGFileName
        {
            get { return sRES_LOGFileName; }
            set { sRES_LOGFileName = value; }
        }

        public static int RES_Total_Files_Selected
        {
            get { return iTotal_Files_Selected; }
            set { iTotal_Files_Selected = value; }
        }
        public static double RES_Total_Bytes_Selected
        {
            get { return dblTotal_Bytes_Selected; }
            set { dblTotal_Bytes_Selected = value; }
        }
        public static int RES_Restore_Done_Count
        {
            get { return iRestore_Done_Count; }
            set { iRestore_Done_Count = value; }
        }
        public static double RES_Restore_Done_Bytes
        {
            get { return dblRestore_Done_Bytes; }
            set { dblRestore_Done_Bytes = value; }
        }
        public static int RES_Restore_Error_Count
        {
            get { return iRestore_Error_Count; }
            set { iRestore_Error_Count = value; }
        }
        public static double RES_Not_Restored_Bytes
        {
            get { return dblNot_Restored_Bytes; }
            set { dblNot_Restored_Bytes = value; }
        }
        public static double RES_Coll_Removed_Bytes
        {
            get { return dblColl_Removed_Bytes; }
            set { dblColl_Removed_Bytes = value; }
        }
        public static bool RES_OMRV
        {
            get { return bRES_OMRV; }
            set { bRES_OMRV = value; }
        }
        public static bool RES_NTFS
        {
            get { return bRES_NTFS; }
            set { bRES_NTFS = value; }
        }
        public static bool RES_Show_NTFS
        {
            get { return bRES_Show_NTFS; }
            set { bRES_Show_NTFS = value; }
        }
        public static TimeSpan RES_ElapsedTime
        {
            get { return tsRES_ElapsedTime; }
            set { tsRES_ElapsedTime = value; }
        }
        public static string SQLServiceName
        {
            get { return sSQLServiceName; }
            set { sSQLServiceName = value; }
        }
        public static bool ForceRestart
        {
            get { return bForceRestart; }
            set { bForceRestart = value; }
        }
        public static bool FRestart
        {
            get { return bFRestart; }
            set { bFRestart = value; }
        }
        public static int ForceRestart_Limit
        {
            get { return iForceRestart_Limit; }
            set { iForceRestart_Limit = value; }
        }
        public static string RES_DateSearch
        {
            get { return sDateSearch; }
            set { sDateSearch = value; }
        }
        public static DateTime RES_DateFrom
        {
            get { return dtDateFrom; }
            set { dtDateFrom = value; }
        }
        public static DateTime RES_DateTo
        {
            get { return dtDateTo; }
            set { dtDateTo = value; }
        }

        #region Added code on 12/11/2007

        /// <summary>
        /// true indicates the restore is performed via Source code; this must be set to false while releasing statically linked DLLs
        /// </summary>
        public static bool RUN_Via_SourceCode
        {
            get { return bRUN_Via_SourceCode; }
            set { bRUN_Via_SourceCode = value; }
        }
        /// <summary>
        /// true indicates that the restore process is complete
        /// </summary>
        public static bool RESTORE_COMPLETED
        {
            get { return bRESTORE_COMPLETED; }
            set { bRESTORE_COMPLETED = value; }
        }
        /// <summary>
        /// true indicates that the restore process is complete with errors
        /// </summary>
        public static bool RESTORE_COMPLETED_WITH_ERRORS
        {
            get { return bRESTORE_COMPLETED_WITH_ERRORS; }
            set { bRESTORE_COMPLETED_WITH_ERRORS = value; }
        }

        /// <summary>
        /// indicates the path where Client DLLs are available
        /// NOTE: for staticly linked DLLS but for source code - this must be null (or) String.Empty
        /// </summary>
        public static string CLIENT_PATH
        {
            get { return sCLIENT_PATH; }
            set { sCLIENT_PATH = value; }
        }
        #endregion

        #region ADDED ON 12/20/2007
        public static string ForceRestart_SectionName
        {
            get { return sForceRestart_SectionName; }
            set { sForceRestart_SectionName = value; }
        }
        #endregion

        #region ADDED ON 7/11/2008
        public static int Grid_PageSize
        {
            get { return iGrid_PageSize; }
            set { iGrid_PageSize = value; }
        }
        #endregion

        /// <summary>
        /// Exposes the shared aCollRestore list. Callers mutate it in place or swap in a new
        /// ArrayList, and all instances see the change because the field is static.
        /// </summary>
        public static System.Collections.ArrayList CollRestore
        {
            get { return aCollRestore; }
            set { aCollRestore = value; }
        }
        #endregion

        #region PlugIn specific

        public static string Filters_Filename
        {
            get { return sFilters_Filename; }
            set { sFilters_Filename = value; }
        }
        public static bool IsPlugIn_BackupSet
        {
            get { return bIsPlugIn_BackupSet; }
            set { bIsPlugIn_BackupSet = value; }
        }
        public static string Filters_Date
        {
            get { return sFilters_Date; }
            set { sFilters_Date = value; }
        }
        public static string Filters_SetName
        {
            get { return sFilters_SetName; }
            set { sFilters_SetName = value; }
        }

        public static string Filters_BkupLoc
        {
            get { return sFilters_BkupLoc; }
            set { sFilters_BkupLoc = value; }
        }

        #endregion

        #region Draft

        #region SERVER AUTH

        public static bool SKIP_SERVER_AUTH
        {
            get { return bSKIP_SERVER_AUTH; }
            set { bSKIP_SERVER_AUTH = value; }
        }

        #endregion

        #endregion

        #region ENH_Grid

        /// <summary>
        /// These grid and batch flags, counters and status strings are plain static pass-throughs.
        /// Their meaning and update order are defined entirely by the code that reads and writes
        /// them.
        /// </summary>
        public static bool ENH_Batch
        {
            get { return bENH_Batch; }
            set { bENH_Batch = value; }
        }
        public static bool Adjust_Counters
        {
            get { return bAdjust_Counters; }
            set { bAdjust_Counters = value; }
        }
        public static bool GridEventsInProgress
        {
            get { return bGridEventsInProgress; }
            set { bGridEventsInProgress = value; }
        }
        public static bool Grid_ProcessA
        {
            get { return bGrid_ProcessA; }
            set { bGrid_ProcessA = value; }
        }
        public static bool Grid_ProcessB
        {
            get { return bGrid_ProcessB; }
            set { bGrid_ProcessB = value; }
        }
        public static bool Grid_RowClick
        {
            get { return bGrid_RowClick; }
            set { bGrid_RowClick = value; }
        }
        public static bool ENH_LoadNextBatch
        {
            get { return bENH_LoadNextBatch; }
            set { bENH_LoadNextBatch = value; }
        }

        public static bool ENH_FirstBatch
        {
            get { return bENH_FirstBatch; }
            set { bENH_FirstBatch = value; }
        }
        public static bool ENH_LastBatch
        {
            get { return bENH_LastBatch; }
            set { bENH_LastBatch = value; }
        }

        public static string Restore_Complete_Status
        {
            get { return sRestore_Complete_Status; }
            set { sRestore_Complete_Status = value; }
        }
        public static string ENH_Status
        {
            get { return sENH_Status; }
            set { sENH_Status = value; }
        }
        public static bool ENH_RestoreAll
        {
            get { return bENH_RestoreAll; }
            set { bENH_RestoreAll = value; }
        }
        public static bool ENH_LoadingFiles
        {
            get { return bENH_LoadingFiles; }
            set { bENH_LoadingFiles = value; }
        }
        public static bool ENH_ResumeRestore
        {
            get { return bENH_ResumeRestore; }
            set { bENH_ResumeRestore = value; }
        }
        public static bool UpdateInProgress
        {
            get { return bUpdateInProgress; }
            set { bUpdateInProgress = value; }
        }
        public static bool TVChecked
        {
            get { return bTVChecked; }
            set { bTVChecked = value; }
        }
        public static int Grid_BatchSize
        {
            get { return iGrid_BatchSize; }
            set { iGrid_BatchSize = value; }
        }
        public static int Counter_colRemoved
        {
            get { return iCounter_colRemoved; }
            set { iCounter_colRemoved = value; }
        }
        public static int NullCounter_Extract
        {
            get { return iNullCounter_Extract; }
            set { iNullCounter_Extract = value; }
        }
        public static int NullCounter_Download
        {
            get { return iNullCounter_Download; }
            set { iNullCounter_Download = value; }
        }
        public static int ENH_Batch_Size
        {
            get { return iENH_Batch_Size; }
            set { iENH_Batch_Size = value; }
        }
        public static int ENH_Current_Batch
        {
            get { return iENH_Current_Batch; }
            set { iENH_Current_Batch = value; }
        }
        public static int Folders_Count
        {
            get { return iFolders_Count; }
            set { iFolders_Count = value; }
        }

        public static long ENH_Total_Files_Count
        {
            get { return iENH_Total_Files_Count; }
            set { iENH_Total_Files_Count = value; }
        }

        public static long Restored_Count
        {
            get { return iRestored_Count; }
            set { iRestored_Count = value; }
        }

        public static string ENH_Total_Bytes_Count
        {
            get { return sENH_Total_Bytes_Count; }
            set { sENH_Total_Bytes_Count = value; }
        }
        public static bool ENH_DownloadDone
        {
            get { return bENH_DownloadDone; }
            set { bENH_DownloadDone = value; }
        }

        public static string ENH_StatusMsg
        {
            get { return sENH_StatusMsg; }
            set { sENH_StatusMsg = value; }
        }
        public static string ENH_SubStatus
        {
            get { return sENH_SubStatus; }
            set { sENH_SubStatus = value; }
        }
        public static string HaveADiskLoc_RestoreAll
        {
            get { return sHaveADiskLoc_RestoreAll; }
            set { sHaveADiskLoc_RestoreAll = value; }
        }
        public static string BkupLoc_RestoreAll
        {
            get { return sBkupLoc_RestoreAll; }
            set { sBkupLoc_RestoreAll = value; }
        }

        public static bool Exch2010
        {
            get { return bExch2010; }
            set { bExch2010 = value; }
        }

        public static bool Exch2013
        {
            get { return bExch2013; }
            set { bExch2013 = value; }
        }

        public static bool Exch2016
        {
            get { return bExch2016; }
            set { bExch2016 = value; }
        }
        public static bool Exch2007
        {
            get { return bExch2007; }
            set { bExch2007 = value; }
        }
        public static bool DEVLog
        {
            get { return bDEVLog; }
            set { bDEVLog = value; }
        }
        public static string ExchangeUsername
        {
            get { return sExchangeUsername; }
            set { sExchangeUsername = value; }
        }
        public static string ExchangePassword
        {
            get { return sExchangePassword; }
            set { sExchangePassword = value; }
        }
        public static string ExchangeServerName
        {
            get { return sExchangeServerName; }
            set { sExchangeServerName = value; }
        }
        public static bool ExchangeExchDn
        {
            get { return bExchangeExchDn; }
            set { bExchangeExchDn = value; }
        }
        public static bool RefreshFolders
        {
            get { return bRefreshFolders; }
            set { bRefreshFolders = value; }
        }

        #endregion

        #endregion

        #region TEMP

        /// <summary>
        /// temp - method to write log before clogger found/defined on client
        /// </summary>
        /// <param name="strMessage"></param>
        public static void WriteLog(string strMessage, int iLevel)
        {
            // Writes one timestamped line only when iLevel is at or below LogLevel. The outer and
            // inner catch blocks swallow every exception, so a logging failure can never interrupt
            // a restore step.
            try
            {
                // On first use with no LogFile set, the method falls back to a fixed file on drive
                // C and creates it empty. A failure to create it is ignored, because StreamWriter
                // in append mode below would create the file anyway.
                if (string.IsNullOrEmpty(strLog))
                {
                    strLog = @"C:\RestoreTemp.log";

                    try
                    {
                        if (!File.Exists(strLog))
                            File.Create(strLog).Close();
                    }
                    catch
                    {
                    }
                }
                // Lower levels are more important. For example, with LogLevel 2 the messages at
                // levels 0, 1 and 2 are written and level 3 is dropped; level 0 is written
                // whenever LogLevel is zero or more.
                if (iLevel <= LogLevel)
                {
                    try
                    {
                        if (strLog != null)
                        {

                            // Without a VERSION string the line is "<now> message"; with one it
                            // becomes "<now> <VERSION>: message", using the current culture's date
                            // format.
                            if (string.IsNullOrEmpty(VERSION))
                            {
                                DateTime d = DateTime.Now;

                                strMessage = d.ToString() + " " + strMessage;
                            }
                            else
                            {
                                strMessage = DateTime.Now.ToString() + " " + VERSION + ": " + strMessage;
                            }
                            // The file is opened in append mode, written and closed on every call,
                            // so no handle stays open between lines. This lets Split_Logfile
                            // rename the file right after the write.
                            StreamWriter w = new StreamWriter(strLog, true);
                            w.WriteLine(strMessage);
                            w.Close();
                            // Checked after every write, so the log is rotated as soon as it
                            // crosses the size limit, not at some later point.
                            Split_Logfile(strLog); //logsize
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// temp - method to write log before clogger found/defined on client
        /// </summary>
        /// <param name="strMessage"></param>
        public static void WriteLog(string strMessage)
        {
            // This overload ignores LogLevel entirely; it writes only while DEVLog is true and
            // marks each line with a [DEVLOG] tag. Like the levelled overload, it swallows every
            // exception.
            try
            {
                if (DEVLog == true)
                {
                    if (string.IsNullOrEmpty(strLog))
                    {
                        // It uses the same lazy default file as the levelled overload, so both
                        // overloads end up appending to one log.
                        strLog = @"C:\RestoreTemp.log";
                        try
                        {
                            if (!File.Exists(strLog))
                                File.Create(strLog).Close();
                        }
                        catch
                        {
                        }
                    }
                    if (strLog != null)
                    {
                        if (string.IsNullOrEmpty(VERSION))
                        {
                            DateTime d = DateTime.Now;

                            strMessage = d.ToString() + " [DEVLOG] " + strMessage;
                        }
                        else
                        {
                            strMessage = DateTime.Now.ToString() + " " + VERSION + ":  [DEVLOG] " + strMessage;

                        }
                        // Like the other overload, it appends and closes each time and then lets
                        // Split_Logfile rotate the file if it has grown too large.
                        StreamWriter w = new StreamWriter(strLog, true);
                        w.WriteLine(strMessage);
                        w.Close();
                        Split_Logfile(strLog);
                    }
                }
            }
            catch (Exception)
            {
            }
        }
        public static void Split_Logfile(string sFilename)
        {
            System.IO.FileInfo fi = new FileInfo(sFilename);

            try
            {
                // If the file does not exist, reading Length throws FileNotFoundException. That
                // exception is caught below, so no rotation happens.
                long flength = fi.Length;

                // The limit is 50 × 1024 × 1024 = 52,428,800 bytes. Any smaller file is left
                // alone.
                if (flength >= 50 * 1024 * 1024)
                {
                    // For example, "RestoreTemp.log" gives the name "RestoreTemp" and the
                    // extension ".log". Replace removes every occurrence of the extension text
                    // from the name, not just the trailing one.
                    string sFname = fi.Name.Replace(fi.Extension, String.Empty);
                    string sDirName = fi.Directory.FullName;
                    string sFext = fi.Extension;

                    if (fi.Exists)
                    {
                        int fCount = 0;
                        string fNum;

                        // This picks the smallest free number starting from 1. If
                        // "RestoreTemp(1).log" already exists, the rotated name becomes
                        // "RestoreTemp(2).log", and so on.
                        do
                        {
                            fCount = fCount + 1;
                            fNum = "(" + fCount + ")";
                        }
                        while (File.Exists(sDirName + "\\" + sFname + fNum + sFext));

                        sFname = sFname + fNum;
                    }

                    // Renames the full log out of the way. The next WriteLog call appends to the
                    // original name, which StreamWriter recreates as a new, empty file.
                    fi.MoveTo(sDirName + "\\" + sFname + sFext);
                }
            }
            catch (Exception)
            {
            }
        }

        public static string sRedirectdisplay_Text
        {
            get { return sredirectdisplay_text; }
            set { sredirectdisplay_text = value; }
        }
        public static bool Is64Bit
        {
            get { return b64Bit; }
            set { b64Bit = value; }
        }

        public static string IniBMRSPath
        {
            // The getter always returns this fixed path, and the setter stores the same fixed path
            // in strIniBMRSPath, ignoring the assigned value.
            get { return @"C:\Windows\bmrs.ini"; }
            set { strIniBMRSPath = @"C:\Windows\bmrs.ini"; }
        }
        public static string sDEVLOG
        {
            get { return strIsDevLog; }
            set { strIsDevLog = value; }
        }

        #endregion
        /// <summary>
        /// These static database settings are shared process-wide and are independent of the
        /// instance fields intDBType, _DBPath and _ConnString declared above.
        /// </summary>
        public static int DBType
        {
            get { return iDBType; }
            set { iDBType = value; }
        }
        public static string DBPath
        {
            get { return sDBPath; }
            set { sDBPath = value; }
        }
        public static string ConnString
        {
            get { return sConnString; }
            set { sConnString = value; }
        }
        public static string DBServer
        {
            get { return sDBServer; }
            set { sDBServer = value; }
        }
        public static string DBName
        {
            get { return sDBName; }
            set { sDBName = value; }
        }
        public static string DBUser
        {
            get { return sDBUser; }
            set { sDBUser = value; }
        }
        public static string DBPass
        {
            get { return sDBPass; }
            set { sDBPass = value; }
        }

        /// <summary>
        /// These resume and backup-location settings are static pass-throughs. LocalBackupDir and
        /// CSBackupDir return their empty-string defaults until they are set.
        /// </summary>
        public static bool ResumeRestore
        {
            get { return bResumeRestore; }
            set { bResumeRestore = value; }
        }
        public static string LocalBackupDir
        {
            get { return sLocalBackupDir; }
            set { sLocalBackupDir = value; }
        }
        public static bool LocalBackup
        {
            get { return bLocalBackup; }
            set { bLocalBackup = value; }
        }

        public static string CSBackupDir
        {
            get { return sCSBackupDir; }
            set { sCSBackupDir = value; }
        }
        public static bool CSBackup
        {
            get { return bCSBackup; }
            set { bCSBackup = value; }
        }

        /// <summary>
        /// One-line static pass-throughs for path and identifier strings. They hold whatever was
        /// last assigned and do no formatting or validation.
        /// </summary>
        public static string sDPathNew { get { return DPathNew; } set { DPathNew = value; } }
        public static string sDPathTemps { get { return DPathTemps; } set { DPathTemps = value; } }
        public static string sDTLoc { get { return DTLoc; } set { DTLoc = value; } }
        public static string strLPBSID { get { return LPBSID; } set { LPBSID = value; } }
        public static string strLPID { get { return LPID; } set { LPID = value; } }
        public static string BackupLocation
        {
            get { return sBackupLocation; }
            set { sBackupLocation = value; }
        }

        public static bool ProcessCancelled
        {
            get { return bProcessCancelled; }
            set { bProcessCancelled = value; }
        }

        public static bool CanClose
        {
            get { return bCanClose; }
            set { bCanClose = value; }
        }

        public static string StsAdmTool
        {
            get { return sStsAdmTool; }
            set { sStsAdmTool = value; }
        }

        public static bool Wss2
        {
            get { return bWss2; }
            set { bWss2 = value; }
        }

        #region SHAREPOINT CODE STARTS

        /// <summary>
        /// These SharePoint restore settings, including the SQL credentials, are held as plain
        /// static strings for the rest of the process once they are set.
        /// </summary>
        public static bool SPNewRestore
        {
            get { return bSPNewRestore; }
            set { bSPNewRestore = value; }
        }

        public static string SPSQLInstance
        {
            get { return sSPSqlInstance; }
            set { sSPSqlInstance = value; }
        }

        public static string SPSQLUsername
        {
            get { return sSPSqlUsername; }
            set { sSPSqlUsername = value; }
        }

        public static string SPSQLPassword
        {
            get { return sSPSqlPassword; }
            set { sSPSqlPassword = value; }
        }

        public static string SPRestoreSite
        {
            get { return sSPRestoreSite; }
            set { sSPRestoreSite = value; }
        }
        #endregion

        #region Logging Declares

        //declare resaources for logging
        public static string LogFile
        {
            // The first WriteLog call fills this with the fixed default path if it is still empty,
            // so reading it after any log call returns a non-empty name.
            get { return strLog; }
            set { strLog = value; }
        }

        public static int LogLevel
        {
            get { return intLogLevel; }
            set { intLogLevel = value; }
        }

        #endregion

        #region COMMON PROPERTIES - ADDED 10/03/2007

        #region FreezeResolution related Properties

        public static string RefPath
        {
            get { return strRefPath; }
            set { strRefPath = value; }
        }
        public static string PatchRefPath
        {
            get { return strPatchRefPath; }
            set { strPatchRefPath = value; }
        }
        #endregion

        //CRestore_CLASS
        public cRestore CRestoreClass
        {
            // Assigning this sets the restore object that the zip byte-progression handler adds
            // extracted byte counts to.
            get { return cCurrRestore; }
            set { cCurrRestore = value; }
        }

        //colRestore_CLASS
        public colRestore cRestoreList
        {
            get { return cRestList; }
            set { cRestList = value; }
        }

        ///RESTORE LOCATION


        public string DestPath
        {
            get { return _sDestpath; }
            set { _sDestpath = value; }
        }

        /// <summary>
        /// Shared by all instances. A non-empty value makes MoveLongPathFile place fallback
        /// destinations under this root.
        /// </summary>
        public static string RestoreLocation
        {
            get { return sRestoreLocation; }
            set { sRestoreLocation = value; }
        }

        #endregion

        #region BMR Properties

        private static string sBMRINIStatus = "";
        private static string sBmrRestoreLocation;

        public static string BMRINIStatus
        {
            get { return sBMRINIStatus; }
            set { sBMRINIStatus = value; }
        }

        public static string BmrRestoreLocation
        {
            get { return sBmrRestoreLocation; }
            set { sBmrRestoreLocation = value; }
        }


        #endregion

        #region vhd restore codes
        private static bool bIsVhdRestore = false;
        public static bool IsVhdRestore
        {
            get { return bIsVhdRestore; }
            set { bIsVhdRestore = value; }
        }
        #endregion

        #region VERSION INFO
        public static string VERSION
        {
            get { return sVERSION; }
            set { sVERSION = value; }
        }
        #endregion

        #region IMPORT LOCATION of DATABASES saved internally

        public static bool SQLRedirectLoc
        {
            get { return bSQLRedirectLoc; }
            set { bSQLRedirectLoc = value; }
        }

        #endregion

        #region RESTOREALL FUNCTIONALITY (Handheld V 9.0, Now Got In to V.11.0)

        public static bool RestoreAll
        {
            get { return bRestoreAll; }
            set { bRestoreAll = value; }
        }

        #endregion

        #region RESTORE SPECIFIC

        ///FreezeResolution earlier restore progress Checking....
        public static bool CheckResMarkedFile
        {
            get { return bCheckResMarkedFile; }
            set { bCheckResMarkedFile = value; }
        }

        ///APPLICATION PATH FOR COMPARISION/ INITIALIZATION
        public static string ApplicPath
        {
            get { return sApplicPath; }
            set { sApplicPath = value; }
        }

        ///BATCH RESTORE
        public static bool IsBatch
        {
            get { return bIsBatch; }
            set { bIsBatch = value; }
        }
        public static string SelectedBatch
        {
            get { return sSelectedBatch; }
            set { sSelectedBatch = value; }
        }

        #endregion

        #region BACKUP RELATED

        public static bool IsRestoreAll
        {
            get { return bIsRestoreAll; }
            set { bIsRestoreAll = value; }
        }

        public static bool IsFinalBatch
        {
            get { return bIsFinalBatch; }
            set { bIsFinalBatch = value; }
        }

        public static int BSize { get { return intBSize; } set { intBSize = value; } }

        /// <summary>
        /// These restore-all size and count totals are stored as Double. Byte totals larger than
        /// int range fit, and counters are adjusted by callers with plain arithmetic.
        /// </summary>
        public static Double raRestoreSize
        {
            get { return dblRestoreSize; }
            set { dblRestoreSize = value; }
        }

        public static Double raRestoredSize
        {
            get { return dblRestoredSize; }
            set { dblRestoredSize = value; }
        }

        public static Double raNotRestoredSize
        {
            get { return dblNotRestoredSize; }
            set { dblNotRestoredSize = value; }
        }

        public static Double raRestoreCount
        {
            get { return dblRestoreCount; }
            set { dblRestoreCount = value; }
        }

        public static Double raRestoreDoneCount
        {
            get { return dblRestoreDoneCount; }
            set { dblRestoreDoneCount = value; }
        }

        public static Double raRestoreErrorCount
        {
            get { return dblRestoreErrorCount; }
            set { dblRestoreErrorCount = value; }
        }

        public static Double raSizeMismatchCount
        {
            get { return dblSizeMismatchCount; }
            set { dblSizeMismatchCount = value; }
        }

        #region RETRY DOWNLOAD

        public static Double RetrydwdCount
        {
            get { return dblRetrydwdCount; }
            set { dblRetrydwdCount = value; }
        }

        #endregion

        #region UNLIMITED RECOVERY CHANGES

        public static bool ResumeRestoreAll
        {
            get { return bResumeRestoreAll; }
            set { bResumeRestoreAll = value; }
        }

        public static bool IsResumeRestoreAll
        {
            get { return bIsResumeRestoreAll; }
            set { bIsResumeRestoreAll = value; }
        }

        #endregion

        /// <summary>
        /// These selection and outcome totals for restore-all runs are static Double values. Their
        /// relationships, such as restored plus not-restored, are maintained only by the code that
        /// sets them.
        /// </summary>
        public static Double raFilesSelected
        {
            get { return dblraFilesSelected; }
            set { dblraFilesSelected = value; }
        }
        public static Double raBytesSelected
        {
            get { return dblraBytesSelected; }
            set { dblraBytesSelected = value; }
        }

        public static Double raAllFilesSelected
        {
            get { return dblAllraFilesSelected; }
            set { dblAllraFilesSelected = value; }
        }

        public static Double raAllBytesSelected
        {
            get { return dblAllraBytesSelected; }
            set { dblAllraBytesSelected = value; }
        }

        public static Double raAllFilesRestored
        {
            get { return dblAllraFilesRestored; }
            set { dblAllraFilesRestored = value; }
        }

        public static Double raAllFilesNotRestored
        {
            get { return dblAllraFilesNotRestored; }
            set { dblAllraFilesNotRestored = value; }
        }

        public static Double raAllFilesBatchRestored
        {
            get { return dblAllraFilesBatchRestored; }
            set { dblAllraFilesBatchRestored = value; }
        }

        public static Double raAllFilesNotBatchRestored
        {
            get { return dblAllraFilesNotBatchRestored; }
            set { dblAllraFilesNotBatchRestored = value; }
        }

        #endregion

        #region RETRY RESTORE ALL

        public static bool IsRetryRestoreAll
        {
            get { return bIsRetryRestoreAll; }
            set { bIsRetryRestoreAll = value; }
        }

        public static bool IsRestoreAllFinalBatch
        {
            get { return bIsRestoreAllFinalBatch; }
            set { bIsRestoreAllFinalBatch = value; }
        }
        #endregion


        #region Constructor
        public Manager()
        {
            // Xceed's Licenser keys are static, so setting them here applies to the whole process;
            // each new Manager sets them again. They need to be in place before the Xceed
            // file-system and zip types are used.
            Xceed.FileSystem.Licenser.LicenseKey = "XXXXX-XXXXX-XXXXX-XXXX";

            Xceed.Zip.Licenser.LicenseKey = "XXXXX-XXXXX-XXXXX-XXXX";
        }
        #endregion

        #region XceedCompression

        #region ZIP Event Handlers

        //*This method is used as a Control_Component Event handler for tracking files and folders as they are being unzipped
        private void zEvents_ByteProgression(object source, Xceed.FileSystem.ByteProgressionEventArgs e)
        {
            // Records the current item before any other check, so sUnZipFile tracks progress even
            // when no UserData flag was supplied.
            sUnZipFile = e.TargetItem.FullName;
            // The caller of the unzip passes a bool in UserData. True routes the bytes to
            // bExtractCompleted and false to ExtractCompleted.
            if (e.UserData.ToString() != "" && e.UserData.ToString() != null)
            {
                bool bRestore = (bool)e.UserData;
                long lProcessed = e.CurrentFileBytes.Processed;
                // Xceed reports a running total per file. A new file name, or a total lower than
                // the last one (the same item starting again), resets the baseline to zero.
                if (e.TargetItem.FullName != sUnZipByteItem || lProcessed < lUnZipLastProcessed)
                {
                    sUnZipByteItem = e.TargetItem.FullName;
                    lUnZipLastProcessed = 0;
                }
                // For example, events for file A reporting 100 and then 250 add 100 and then 150.
                // A following event for file B reporting 40 resets the baseline and adds 40.
                long lDelta = lProcessed - lUnZipLastProcessed;
                lUnZipLastProcessed = lProcessed;
                if (bRestore == true)
                {
                    // Adds only the bytes processed since the previous event for the same file.
                    cCurrRestore.bExtractCompleted = cCurrRestore.bExtractCompleted + lDelta;
                }
                else
                {
                    cCurrRestore.ExtractCompleted = cCurrRestore.ExtractCompleted + lDelta;
                }
            }
        }
        //*This method is used as a Control_Component Event handler for tracking files and folders as they are being unzipped
        private void zEvents_ItemProgression(object source, Xceed.FileSystem.ItemProgressionEventArgs e)
        {
            // Only records the name of the item now being processed, so progress displays and
            // error logs can refer to it.
            bool bRestore = (bool)e.UserData;
            sUnZipFile = e.TargetItem.FullName;
        }
        private void zEvents_ItemException(object source, Xceed.FileSystem.ItemExceptionEventArgs e)
        {
            // Like the other handlers, this expects UserData to hold the caller's bool flag; the
            // cast throws if it holds some other type.
            bool bRestore = (bool)e.UserData;

            sUnZipFile = e.TargetItem.FullName;

            // A read-only target is made writable and the item is retried. Every other exception
            // keeps Xceed's default action.
            if (e.Exception is Xceed.FileSystem.ItemIsReadOnlyException)
            {
                e.TargetItem.Attributes &= ~FileAttributes.ReadOnly;
                e.Action = Xceed.FileSystem.ItemExceptionAction.Retry;
            }

            // Logged at level 0, so it passes any LogLevel of zero or more. It is written for
            // every item exception, including read-only items that are about to be retried.
            WriteLog("Error in decompress - ItemException, Exception: " + e.Exception.ToString() + ", Error: " + e.UserData.ToString(), 0);
        }

        #endregion

        private void MoveLongPathFile(string Source, string Dest, string sNewDest)
        {
            // Moves one file by copying it with long-path APIs and then deleting the source. Every
            // error is logged at level 0 and swallowed, so a failed copy leaves the source in
            // place and the caller gets no signal.
            try
            {
                WriteLog("MoveLongPathFile() - (S) - " + Source + " - (D) - " + Dest + " - (N) - " + sNewDest);
                WriteLog("Manager.RestoreLocation - " + RestoreLocation);

                // When the source is missing, the method looks for a file of the same name in
                // sNewDest. It also rebases Dest onto RestoreLocation, even if no file turns up
                // there.
                if (!File.Exists(Source))
                {
                    // The substring keeps the leading backslash, so sNewDest is joined without a
                    // separator. For example, Source "C:\tmp\a.txt" with sNewDest "D:\new" gives
                    // "D:\new\a.txt".
                    string sFileInNewDest = sNewDest + Source.Substring(Source.LastIndexOf("\\"));

                    if (File.Exists(sFileInNewDest))
                    {
                        Source = sFileInNewDest;
                    }
                        

                    if (!string.IsNullOrEmpty(RestoreLocation))
                    {
                        // Drops the first three characters of Dest and prefixes the result of
                        // AppendBS on RestoreLocation. For example, Dest "C:\Data\a.txt" keeps
                        // "Data\a.txt".
                        Dest = AppendBS(Manager.RestoreLocation) + Dest.Substring(3);
                    }
                    WriteLog("Source - " + Source + " - Dest - " + Dest);
                }
                if (File.Exists(Source))
                {
                    string sDestPath = "";
                    // If Dest has no backslash, LastIndexOf returns -1 and Substring throws. That
                    // exception is caught and logged, and no copy happens.
                    string destDirName = Dest.Substring(0, Dest.LastIndexOf(@"\"));
                    if (!LongPathDirectory.Exists(destDirName))
                    {
                        // Builds the path one segment at a time and creates each missing level.
                        // For example, "E:\R\Data" checks "E:\", then "E:\R\", then "E:\R\Data\".
                        foreach (string dirName in destDirName.Split('\\'))
                        {
                            sDestPath += dirName + @"\";
                            if (!LongPathDirectory.Exists(sDestPath))
                            {
                                LongPathDirectory.Create(sDestPath);
                            }
                        }
                    }
                    // Any existing destination is removed before the overwriting copy, so the file
                    // that ends up at Dest is a fresh copy of Source.
                    if (LongPathFile.Exists(Dest))
                    {
                        LongPathFile.Delete(Dest);
                    }
                    LongPathFile.Copy(Source, Dest, true);
                    // The source is deleted only after the copy is confirmed at Dest, so a failed
                    // copy never loses the only copy of the file.
                    if (LongPathFile.Exists(Dest))
                    {
                        File.Delete(Source);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLog("Excp(MoveLongPathFile) - " + ex.Message,0);
            }
        }
        #endregion

        #endregion
    }
}
