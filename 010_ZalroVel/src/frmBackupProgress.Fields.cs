/*
 * Holds the static state shared by the backup progress form, plus a throttle check on data that is
 * prepared but not yet sent, and a status-bar helper. Because the fields are static, every
 * instance of the form reads and writes the same flags, paths and lists, so values left by one run
 * stay in place until something resets them. The constants pair up in log calls: LOG0 to LOG3 fill
 * the level argument, and SESSION_LOG, BACKUP_LOG or DEBUG_LOG fill the target argument.
 * IsExceedBackupThresolds reads the prepared and transferred byte totals kept elsewhere in the
 * class and returns the shared IsExceedBackupThresold flag.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Data.Linq;
using System.Data.OleDb;
using Microsoft.VisualBasic;

using System.ServiceProcess;
using GetDirectorySize;
using System.Data.SqlClient;
using VelreVel;
using System.Drawing.Drawing2D;
using ScanLibrary;
using RBSysLibNet82;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        #region "Variable Declaration"
        private static int BakupSetID = 0;
        static long mStat = 0;
        /// <summary>
        /// Holds a file path that get_IncludedFiles tests with File.Exists. When that file is
        /// present, its failed files are written into a new transaction database.
        /// </summary>
        private static string RBScanFailed = "";
        /// <summary>
        /// Set true by get_IncludedFiles just before those failed files are appended to the
        /// catalog.
        /// </summary>
        private static bool bRBScanFailed = false;
        private static string sBBSkipFiles = "";
        /// <summary>
        /// Created once and shared by all instances, so its entries remain until something clears
        /// the list.
        /// </summary>
        private static List<string> lstIncSQLPFiles = new List<string>();
        private static bool IsSQLPluginFileExists = false;
        private static bool bIsVSSFile = false;
        /// <summary>
        /// When true, Process_Data writes nothing and enum_Dirs_Delimon stops walking at the next
        /// folder it checks.
        /// </summary>
        private static bool bSessionQuotaLimitReached = false;
        private static double SessionQuotaLimit_99Percent = 0;
        private static bool bBackupWindowExcedded = false;
        private static string strSettinginiPath = "";
        private static string SettingsINI = "settings.ini";
        private static string strMdbPath = "";
        private static bool isSkipFreeSpaceThreshold = false;
        private static bool isRecRCDID = false;
        private static bool bVerifyEach = false;
        private static bool bVerifyBaseFileinServer = false;
        private static bool bVerifyFileinServer = false;
        private static string PRE_BACKUP_BATCH_FILE = "pre-rbs.bat";
        private static string POST_BACKUP_BATCH_FILE = "post-rbs.bat";
        private static int intScanWarningCount = 0;
        private static bool bTraceLog = false;
        /// <summary>
        /// The only flag in this list that starts out true.
        /// </summary>
        private static bool bNewExt = true;
        private static bool IsPluginBackup = false;
        private static string StatusMessage_For_PluginBackup = "";
        private static string NewStatusMessage = "";
        private static string strAutoUpdate = "";
        private static string strUpdateInfo = "";
        private static string strSessionStart = "";

        private static int SESSION_LOG = 0;
        private static int BACKUP_LOG = 1;
        private static int DEBUG_LOG = 2;
        private static int BOTH_LOG = 3;

        private static int LOG0 = 0;
        private static int LOG1 = 1;
        private static int LOG2 = 2;
        private static int LOG3 = 3;

        private static string strWindowsUserName = "";
        private static string Dff_INIPath = "";
        /// <summary>
        /// Differs from SettingsINI only in letter case.
        /// </summary>
        private static string Dff_Filename = "Settings.ini";

        private static int THREAD_BASE_PRIORITY_IDLE = -15;
        private static int THREAD_BASE_PRIORITY_LOWRT = 15;
        private static int THREAD_BASE_PRIORITY_MIN = -2;
        private static int THREAD_BASE_PRIORITY_MAX = 2;
        /// <summary>
        /// The derived values are lowest -2, below normal -1, normal 0, above normal 1, highest 2,
        /// idle -15 and time critical 15.
        /// </summary>
        private static int THREAD_PRIORITY_LOWEST = THREAD_BASE_PRIORITY_MIN;
        private static int THREAD_PRIORITY_HIGHEST = THREAD_BASE_PRIORITY_MAX;
        private static int THREAD_PRIORITY_BELOW_NORMAL = THREAD_PRIORITY_LOWEST + 1;
        private static int THREAD_PRIORITY_ABOVE_NORMAL = THREAD_PRIORITY_HIGHEST - 1;
        private static int THREAD_PRIORITY_IDLE = THREAD_BASE_PRIORITY_IDLE;
        private static int THREAD_PRIORITY_NORMAL = 0;
        private static int THREAD_PRIORITY_TIME_CRITICAL = THREAD_BASE_PRIORITY_LOWRT;

        private static string BITBACKUP_TEMPPATH = "";
        /// <summary>
        /// readonly fixes only the array reference, so its nine elements can still be assigned.
        /// </summary>
        private static readonly string[] SizeSuffixes = { "bytes", "KB", "MB", "GB", "TB", "PB", "EB", "ZB", "YB" };
        private static int iEncryptionMethod = 0;
        private static string sBackupLocation = "";
        private static string sConnString_AccessDB = "";
        private static string sConnString_SQLDB = "";
        #endregion

        /// <summary>
        /// Decides whether file preparation should pause because prepared data not yet transferred
        /// has piled up in the temporary folder. The flag is sticky: once set it stays set until
        /// the backlog falls to half of the size that tripped it, so preparation does not flip on
        /// and off around the limit.
        /// </summary>
        public bool IsExceedBackupThresolds()
        {
            try
            {
                // A threshold of zero turns the check off and always reports not exceeded.
                if (BackupSetUp_INI_Info.TempSpaceThreshold_Bytes != 0.0)
                {
                    try
                    {
                        // Backlog is prepared bytes minus bytes already sent, not a measured
                        // folder size. For example 900 MB prepared and 600 MB sent gives a backlog
                        // of 300 MB.
                        lngTempDirectorySize = objPrepSet.BA_CBytesPrepared - lngTraTotPrepSize;
                        // Each value is logged twice, once with an empty fourth argument and once
                        // with TC.
                        log.WriteLog("IsExceedBackupThresolds() : Temp Directory Path : " + Preferences.TempPath.ToString(), LOG3, SESSION_LOG, "");
                        log.WriteLog("IsExceedBackupThresolds() : Total Bytes Prepared: " + objPrepSet.BA_CBytesPrepared.ToString(), LOG3, SESSION_LOG, "");
                        log.WriteLog("IsExceedBackupThresolds() : Total Bytes Transferred: " + lngTraTotPrepSize.ToString(), LOG3, SESSION_LOG, "");
                        log.WriteLog("IsExceedBackupThresolds() : Current Temp Directory Size: " + lngTempDirectorySize.ToString(), LOG3, SESSION_LOG, "");
                        log.WriteLog("IsExceedBackupThresolds() : Max Temp Directory Size  : " + BackupSetUp_INI_Info.TempSpaceThreshold_Bytes.ToString(), LOG3, SESSION_LOG, "");
                        log.WriteLog("IsExceedBackupThresolds() : Temp Directory Path : " + Preferences.TempPath.ToString(), LOG3, SESSION_LOG, "TC");
                        log.WriteLog("IsExceedBackupThresolds() : Total Bytes Transferred: " + lngTraTotPrepSize.ToString(), LOG3, SESSION_LOG, "TC");
                        log.WriteLog("IsExceedBackupThresolds() : Total Bytes Prepared: " + objPrepSet.BA_CBytesPrepared.ToString(), LOG3, SESSION_LOG, "TC");
                        log.WriteLog("IsExceedBackupThresolds() : Current Temp Directory Size: " + lngTempDirectorySize.ToString(), LOG3, SESSION_LOG, "TC");
                        log.WriteLog("IsExceedBackupThresolds() : Max Temp Directory Size  : " + BackupSetUp_INI_Info.TempSpaceThreshold_Bytes.ToString(), LOG3, SESSION_LOG, "TC");                        
                        // Reaching the limit exactly counts as exceeded. The backlog at that
                        // moment is stored as the reference for the release point below.
                        if (lngTempDirectorySize >= (BackupSetUp_INI_Info.TempSpaceThreshold_Bytes))
                        {
                            // For example, with a 500 MB threshold and a 520 MB backlog, 520 MB is
                            // stored here. The flag then stays set until the backlog drops to 260
                            // MB or less.
                            lngBackupThresoldExceed = lngTempDirectorySize;
                            IsExceedBackupThresold = true;
                            log.WriteLog("IsExceedBackupThresolds() : Exceeded - True", LOG3, SESSION_LOG, "");
                            log.WriteLog("IsExceedBackupThresolds() : Exceeded - True", LOG3, SESSION_LOG, "TC");
                        }
                        else if (lngTempDirectorySize <= (lngBackupThresoldExceed / 2))
                        {
                            IsExceedBackupThresold = false;
                            // With the reference reset to 0, the release branch fires only for a
                            // backlog of 0 or less until the next trip. Any backlog between that
                            // and the threshold leaves the flag unchanged.
                            lngBackupThresoldExceed = 0;
                            log.WriteLog("IsExceedBackupThresolds() : Exceeded - False", LOG3, SESSION_LOG, "");
                            log.WriteLog("IsExceedBackupThresolds() : Exceeded - False", LOG3, SESSION_LOG, "TC");
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure in the calculation or logging clears the flag, so an error
                        // lets preparation carry on rather than stall.
                        IsExceedBackupThresold = false;
                        lngBackupThresoldExceed = 0;
                        log.WriteLog("Excp(IsExceedBackupThresolds()) : Exceeded - False", LOG0, SESSION_LOG, "");
                    }
                }
                else
                {
                    // The stored reference is left as it was on this path.
                    IsExceedBackupThresold = false;
                }
            }
            catch (Exception ex)
            {
                // Reached only when something outside the inner try fails, such as reading the
                // threshold. The backlog figure is zeroed here as well.
                log.WriteLog("Excp(IsExceedBackupThresolds()) => " + ex.Message, LOG0, BACKUP_LOG, "");
                IsExceedBackupThresold = false;
                lngTempDirectorySize = 0;
            }
            // Returns the field itself, so the result matches the flag that other code reads.
            return IsExceedBackupThresold;
        }
        /// <summary>
        /// Shows a message in the status bar. An empty or null message leaves the current text in
        /// place instead of blanking it.
        /// </summary>
        private void UpdateToolStripStatus(string sMsg)
        {
            try
            {
                // The message is logged before the empty check, so even an empty call leaves a
                // debug entry.
                log.WriteLog("UpdateToolStripStatus - " + sMsg, LOG3, DEBUG_LOG, "S");
                if (!string.IsNullOrEmpty(sMsg))
                {
                    toolStripStatuslblBackup.Text = sMsg;
                }
            }
            catch
            {
                // If logging or setting the text throws, the label is blanked instead.
                toolStripStatuslblBackup.Text = "";
            }
        }
    }
}
