/*
 * Holds the run state of the backup progress form and the small helpers its other parts call. The
 * helpers format byte counts and digit groups, read drive space into two fields, read the
 * Preferences row, and count BackupAudit rows for a set. The Cancel and Pause handlers write the
 * same status word to sBackupProgressStatus and to objPrepSet and objTransfer when those exist, so
 * every part reads one shared state. A timer refreshes IsBackupThresoldExceed only while
 * preparation is running.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace ZalroVel
{
    /// <summary>
    /// The form's run state (counters, flags, audit values) and the small helpers that its pieces
    /// call.
    /// </summary>
    public partial class frmBackupProgress : Form
    {
        #region Run state
        private Thread th_Main;
        private Thread SR_TransferThread;
        private int lengthcmdArgs;
        private string dtSessionStart = "";
        private string strIsScheduleBackup = "";
        private string strIsBackupWindow = "";
        private string strFullPFolder = "Full";
        private string VssTempFolder = "";

        private bool bPrepTmr = true;
        private bool bMillion;
        private bool bCatalogTemp;
        private bool bSetAudit;
        private bool bMDBC2D;
        private bool bSQLC2D;
        private bool bPauseMode;
        private bool bCanceled;
        private bool bResetQLimit;
        private bool bOverrideTransfer;
        private bool bOpenFilesBackupInProgress;
        private bool IsServerBackup = true;
        private bool IsC2D;
        private bool IsLocalBackup;
        private bool IsCloudBackup;
        private bool IsDirExist;
        private bool IsBatchCompleted;
        private bool IsFinalBatch;
        private bool IsExceedBackupThresold;
        private bool IsBackupThresoldExceed;
        private bool isTransCompleted;
        private bool ST_TransCompleted;
        private bool isFBChecked;
        private bool isPrep_Resume;
        private bool isFailedBackup;
        private bool SkipASInclusions;

        private int intIncCount;
        private int intScanSize = 6000;
        private int iTrans_DB_Count;
        private int transTMR;
        private int intFTPFileRetry = 1;
        private int intFTPFileRetryTimeout = 30;
        private int intIntegrityMaxRetry;
        private int intMaxTSThresholdTimeOut = 10;
        private int intWarningCount;
        private int intExceptionCount;
        private int intRCDID;

        private long intTotalFilesTransferred;
        private long intErrorCount;
        private long lngTraOrigSize;
        private long lngTraTotOrigSize;
        private long lngTraTotPrepSize;
        private long lngTraErrOrigSize;
        private long lngTempDirectorySize;
        private long lngBackupThresoldExceed;
        private long lngMAXFreeSpaceThreshold;
        private long lngMAXMDBFileSize = 1879048192;
        private long PreBatchFileSize;
        private ulong TotalNumberOfBytes;
        private ulong TotalNumberOfFreeBytes;

        private string[] lpTop;
        private string[] lpSub;
        private ArrayList arrVssCompItems = new ArrayList();
        private RemoteExchClient.VssClient vssLib;
        private RemoteExchClient.VssClient vssLib64;
        #endregion

        #region BackupAudit values
        private int BA_Status;
        private bool BA_Permanent;
        private int BA_ExchBackupType;
        private long BA_HostRcdID;
        private long BA_Selected;
        private double BA_SelectedBytes;
        private long BA_Prepared;
        private long BA_PreparedBytes;
        private long BA_Transferred;
        private long BA_TransferredBytes;
        private long BA_Skipped;
        private long BA_SkippedBytes;
        private long BA_NotStored;
        private long BA_NotStoredBytes;
        private long BA_Warnings;
        #endregion

        #region Native entry points
        /// <summary>Active Directory backup of the AD plug-in (ADDLL.dll); '1' for success.</summary>
        [DllImport("ADDLL.dll")]
        private static extern bool ADBackup(string strServerName, string strFilePath);

        /// <summary>The binary patch generator of BitBackup: base file, new file, patch file.</summary>
        [DllImport("rbsPatch.dll")]
        private static extern int PwgGeneratePatch(string sBaseFile, string sNewFile, string sPatchFile);

        [DllImport("rbsPatch.dll")]
        private static extern int PwgGetRunningStatus();
        #endregion

        /// <summary>Shows a byte count with its unit, e.g. 1536 gives "1.5 KB".</summary>
        private static string SizeSuffix(long value)
        {
            if (value < 0) return "-" + SizeSuffix(-value);
            int i = 0;
            decimal d = value;
            // Divides by 1024 while the rounded quotient is at least 1, and the length check keeps
            // i inside SizeSuffixes. For example, 1536 gives 1.5, which rounds to 2, so d becomes
            // 1.5 and i becomes 1; then 1.5 / 1024 rounds to 0 and the loop stops. Because the
            // test rounds, 513 bytes (0.501, rounding to 1) already moves up a unit and shows as
            // 0.5.
            while (Math.Round(d / 1024) >= 1 && i < SizeSuffixes.Length - 1)
            {
                d /= 1024;
                i++;
            }
            // n1 keeps one decimal and uses the current culture's separators.
            return string.Format("{0:n1} {1}", d, SizeSuffixes[i]);
        }

        /// <summary>Groups a count's digits by thousands, e.g. "1234567" gives "1,234,567".</summary>
        private static string ToFormattedThousands(string value)
        {
            long n;
            // Text that does not parse as a long is returned unchanged. The invariant culture
            // always groups with commas, whatever the user's locale is.
            return long.TryParse(value, out n) ? n.ToString("#,0", CultureInfo.InvariantCulture) : value;
        }

        /// <summary>The run's controls are enabled together once the scan has ended.</summary>
        private void EnableControls(bool bEnable)
        {
            // All three controls take the same state, so none can be enabled without the others.
            btnCancel.Enabled = bEnable;
            btnPause.Enabled = bEnable;
            chkCloseBackupFinish.Enabled = bEnable;
        }

        private void BackupProgressToolTip()
        {
            toolTip1.SetToolTip(btnCancel, "Cancel");
            toolTip1.SetToolTip(btnPause, "Pause");
            toolTip1.SetToolTip(chkCloseBackupFinish, "Close this window when the backup finishes");
        }

        private static bool IsProcessOpen(string name)
        {
            try
            {
                // Any failure while listing processes is reported as "not running" instead of
                // being thrown.
                return Process.GetProcessesByName(name).Length > 0;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>Fills TotalNumberOfBytes and TotalNumberOfFreeBytes for the volume that holds sPath.</summary>
        private void GetFreeSpaceThresholdKernal(string sPath)
        {
            try
            {
                // GetFullPath resolves a relative path against the current directory, and
                // GetPathRoot reduces it to the volume root, so "C:\Temp\x" is measured as "C:\".
                System.IO.DriveInfo drive = new System.IO.DriveInfo(System.IO.Path.GetPathRoot(System.IO.Path.GetFullPath(sPath)));
                TotalNumberOfBytes = (ulong)drive.TotalSize;
                TotalNumberOfFreeBytes = (ulong)drive.TotalFreeSpace;
            }
            catch (Exception ex)
            {
                // Both totals are set to zero on failure, so a caller sees zero space instead of
                // values left from an earlier call.
                TotalNumberOfBytes = 0;
                TotalNumberOfFreeBytes = 0;
                log.WriteLog("Error(GetFreeSpaceThresholdKernal) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Reads the Preferences row: the temp path, the encryption password and method, the
        /// BitBackup reference path and the backup server login.
        /// </summary>
        private void getpreftabdatils()
        {
            try
            {
                System.Data.DataTable dt = TeldeLioDAL.get_Data("SELECT * FROM Preferences", "Preferences");
                // With no Preferences row, the Preferences values stay as they were before this
                // call.
                if (dt == null || dt.Rows.Count == 0) return;
                System.Data.DataRow r = dt.Rows[0];
                Preferences.TempPath = Column(r, "TempPath");
                Preferences.EncryptPW = Column(r, "EncryptPW");
                Preferences.PatchRefPath = Column(r, "PatchRefPath");
                Preferences.FtpUserName = Column(r, "FTPUserName");
                int method;
                // A missing, empty or non-numeric EncryptMethod becomes 0.
                Preferences.EncryptMethod = int.TryParse(Column(r, "EncryptMethod"), out method) ? method : 0;
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(getpreftabdatils) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        private static string Column(System.Data.DataRow r, string name)
        {
            // A missing column and a DBNull value both become "", so an older table layout does
            // not throw here.
            return r.Table.Columns.Contains(name) && r[name] != DBNull.Value ? Convert.ToString(r[name]) : "";
        }

        /// <summary>
        /// True when the set has no completed BackupAudit session yet, so the first backup of the
        /// set is a full one.
        /// </summary>
        private bool getBackupauditdtls(int iSetNameID)
        {
            try
            {
                // Counts every BackupAudit row for the set; the query has no filter on status.
                System.Data.DataTable dt = TeldeLioDAL.get_Data("SELECT COUNT(*) FROM BackupAudit WHERE SetNameID = @Value", "BackupAudit", iSetNameID);
                // A null table, an empty result or a count of zero all return true.
                return dt == null || dt.Rows.Count == 0 || Convert.ToInt64(dt.Rows[0][0]) == 0;
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(getBackupauditdtls) - " + ex.Message, LOG3, SESSION_LOG, "S");
                // A failed query also returns true, so an error is treated the same as a set with
                // no audit rows.
                return true;
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // The same button acts as Close once its text reads "Close", and in that case nothing
            // is cancelled.
            if (btnCancel.Text == "Close")
            {
                Close();
                return;
            }
            // The cancel state is set on the form and on both workers before CancelBackup runs.
            // Disabling both buttons stops a second click from repeating the cancel or toggling
            // pause.
            bCanceled = true;
            sBackupProgressStatus = "Cancel";
            if (objPrepSet != null) objPrepSet.BackupProgressStatus = "Cancel";
            if (objTransfer != null) objTransfer.BackupProgressStatus = "Cancel";
            toolStripStatuslblBackup.Text = "Cancelling backup.";
            btnCancel.Enabled = false;
            btnPause.Enabled = false;
            CancelBackup();
        }

        private void btnPause_Click(object sender, EventArgs e)
        {
            // The button text decides the direction: "Pause" pauses, and any other text resumes.
            bool pause = btnPause.Text == "Pause";
            // On resume the form and objPrepSet get "", while objTransfer gets "Running", so the
            // two workers hold different status words.
            sBackupProgressStatus = pause ? "Pause" : "";
            if (objPrepSet != null) objPrepSet.BackupProgressStatus = sBackupProgressStatus;
            if (objTransfer != null) objTransfer.BackupProgressStatus = pause ? "Pause" : "Running";
            btnPause.Text = pause ? "Resume" : "Pause";
            toolTip1.SetToolTip(btnPause, btnPause.Text);
        }

        /// <summary>Pauses preparation while prepared data waiting for transfer exceeds the temp space threshold.</summary>
        private void tmrCheckTempDirectory_Tick(object sender, EventArgs e)
        {
            // Once objPrepSet is null or preparation has completed, the flag keeps its last value.
            if (objPrepSet == null || IsPrepCompleted) return;
            IsBackupThresoldExceed = IsExceedBackupThresolds();
        }
    }
}
