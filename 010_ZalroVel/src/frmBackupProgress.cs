/*
 * Runs the backup progress window. On load it reads the registry and settings, takes the backup
 * set from the command line, zeros the counters and starts the timers. tmrStartScan launches a
 * background scan or resume thread on its first tick. On later ticks it connects to the server and
 * turns on the transfer timer, retrying while the connection fails. tmr_Progress polls the shared
 * counters in Counter, the scan engine and the transfer totals to redraw the selected, prepared
 * and transferred rows, and copies them into the BA_ fields; BMR volume backups instead drive all
 * three bars from one percentage string.
 */
using System;
using System.Collections.Generic;
using Microsoft.Win32;
using System.Collections;
using System.Data;
using VelreVel;
using System.Windows.Forms;
using System.IO;
using System.Diagnostics;
using System.Drawing;
using System.Threading;
using GetDirectorySize;
using System.Data.SqlClient;
using System.Data.OleDb;
using VssLibrary;
using rbsBMR;
using Microsoft.VisualBasic.Devices;
using ScanLibrary;
using System.ServiceProcess;
using Microsoft.Experimental.IO;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        #region Variable Declaration
        List<string> lpAllDirs = new List<string>();
        private DateTime dateMax = DateTime.Parse("01/01/2108");
        List<cFile> lstVSSCompletedFiles = new List<cFile>();
        cPrepSet mcPrepSet = new cPrepSet();
        string isVssBackupRunning = string.Empty;
        string isVssBackupSuccess = string.Empty;
        List<string> lstVSSFiles = new List<string>();
        DataTable dtPlugins = new DataTable();
        ToolTip toolTip1 = new ToolTip();
        string sT_TempDBName = "";
        string ST_PrepStatus = "0";

        Stopwatch swThreshold = new Stopwatch(); //if sTransferSelection has some value then this 'swThreshold' stopwatch is used
        Stopwatch sw1 = new Stopwatch();    //stopwatch based timer to display in form
        BitBackup objBitBkup = new BitBackup();
        GetDirectorySize.GetDirectorySize objDirSize = new GetDirectorySize.GetDirectorySize();

        int iScan_Rec_Per_Batch = 100;
        int iTrans_DB_Rec_Count = 40000;
        string sTrans_DB_Path = "";
        /// <summary>
        /// Folder under DBConn.DB_Path that holds the transfer temp database; the load handler
        /// builds the default sTrans_DB_Path from it and points DBConn.DBTempPath at it.
        /// </summary>
        string sTrans_DB_Folder = "TempDB";

        ArrayList arrWildCards = new ArrayList();
        string sFileInclusions = "";
        string sFileExclusions = "";
        string sWILDCARD_FILE = "";
        string sWILDCARD_FOLDER = "";
        string sWILDCARD_VIRTUAL = "";

        /// <summary>
        /// Scan engine whose FilesPrepared, BA_BytesPrepared, BA_SkippedBytes, FilesNotPrepared,
        /// schFilesToProcess and PrepareProgress the progress tick reads on each tick.
        /// </summary>
        ScanEngine objPrepSet = new ScanEngine();

        string sTempDBName = "";
        string sPrepTempDBName = "";
        long intBatchCount = 10000;
        bool bTransBatchCompleted = true;
        string sBatchConnStringMDB = "";
        long intTotalDBFiles = -1;

        /// <summary>
        /// Read by the progress tick for ST_ServerStatus and ST_TransferProgress; that tick
        /// recreates it if it is null.
        /// </summary>
        TransferLibrary objTransfer = new TransferLibrary();
        DataTable objFTPDetails = new DataTable();
        DataTable objDTtransfer = new DataTable();
        private string sTransferSelection = "1000";
        /// <summary>
        /// Converted with Convert.ToInt32 into tmrTransfer.Interval whenever a start-scan tick
        /// switches the transfer timer on, so it must stay numeric text or that conversion throws.
        /// </summary>
        private string sTransferInterval = "60";
        private string sThrottle = "26214400";
        private string sTimeout = "30000";
        string gsVersion = "11.15.000";
        /// <summary>
        /// Only when true do the start-scan tick handlers enable tmrTransfer; when false the scan
        /// thread still starts but no transfer timer is switched on here.
        /// </summary>
        bool IsTransStart = true;
        string sAltSerialNo = "";
        string sLoginRcdID = "";
        string sSourcePath = "";
        string sDestFileName = "";
        string gsClientPath = "";
        string gsTemPath = "";
        string gsLevel = "0";
        string sorgFilePath = "";
        string sTfrSubFolder = "";
        string gsSQLServerName = "";
        string gsSQLDBName = "";
        string gsSQLUserName = "";
        string gsSQLPassword = "";
        string sC2DPath = "";
        string sCloudPath = "";
        string sLocalPath = "";
        string strTableName = "[Catalog]";
        string strNpLog = "";
        string sOverrideHS = "";
        /// <summary>
        /// The BMR branch of the progress tick matches "CANCEL" in any casing through ToUpper,
        /// while the file-backup branch matches the exact text "Cancel", so another casing changes
        /// only the BMR display.
        /// </summary>
        string sBackupProgressStatus = "";
        private string bUsePassive = "True";
        private string bForcePassive = "False";
        bool UsePassive = true;
        string BA_Plugins = "";
        #endregion

        #region --> Class Inheritance
        Schedule Sch_Prop = new Schedule();
        BackupSet_Info setName = new BackupSet_Info();
        TeldeLioDAL RBS_DAL = new TeldeLioDAL();
        Stopwatch sw = new Stopwatch();
        DataTable dtSQLInstance = new DataTable();
        DataSet dsBackupSet = new DataSet();
        private List<Included_Files> lstIncludedFiles = new List<Included_Files>();
        private List<Included_Files> lstLongPathFiles = new List<Included_Files>();
        private List<Excluded_Files> lstExcludedFiles = new List<Excluded_Files>();
        private List<Included_Files> lstModifiedDate = new List<Included_Files>();
        private List<Included_Files> lstFinalList = new List<Included_Files>();
        private List<Included_Files> lstMainArray = new List<Included_Files>();
        private List<string> lstExcludedFolders = new List<string>();
        private List<string> lstFileInclusions = new List<string>();
        private List<string> lstFileExclusions = new List<string>();
        private List<string> lstWILDCARD_FILE = new List<string>();
        private List<string> lstWILDCARD_FOLDER = new List<string>();
        private List<string> lstWILDCARD_VIRTUAL = new List<string>();
        string sTemp = "";
        string sQuery = "";
        public string strThreadStatus = "BBReady";
        private string strPrepareProgress = string.Empty;
        int numThreads = 3;
        /// <summary>
        /// Supplies BMR_INIProgress, BMR_INIStatus and BMR_SourceVolume, which the progress tick
        /// reads whenever BackupSet_Info.BMR is set.
        /// </summary>
        BMR_Info BMR_Prop = new BMR_Info();
        #endregion

        #region --> Constructor
        public frmBackupProgress()
        {
            InitializeComponent();
        }
        #endregion

        #region --> Event Control : frmBackupProgress_Load
        /// <summary>
        /// Order matters here: Load_Registry is called before any path is built from
        /// DBConn.DB_Path, and SetNameID is fixed from the command line before the get_ calls read
        /// that set's details. Any exception is logged and the remaining setup is skipped,
        /// including the final step that switches the timers on.
        /// </summary>
        private void frmBackupProgress_Load(object sender, EventArgs e)
        {
            try
            {
                BackupProgressToolTip();
                lblProgress.ForeColor = ColorTranslator.FromHtml("#008000");
                Load_Registry();

                // The icon is optional; without RBIcon.ico in the DB_Path folder the form keeps
                // its current icon.
                if (File.Exists(DBConn.DB_Path + "/RBIcon.ico"))
                    Icon = new Icon(DBConn.DB_Path + "/RBIcon.ico");

                // Old debug and scan logs are removed so this session writes new ones; a failed
                // delete is ignored and loading continues.
                try
                {
                    if (File.Exists(LogWriter.DEBUG_LOG_PATH))
                        File.Delete(LogWriter.DEBUG_LOG_PATH);
                    if (File.Exists(LogWriter.SCAN_LOG_PATH))
                        File.Delete(LogWriter.SCAN_LOG_PATH);
                }
                catch
                {
                }

                // Created after the deletes above; every later log.WriteLog call in this form uses
                // this instance.
                log = new LogWriter();

                // Defaults keep the INI lookup working when nothing was set: the name
                // BackupSetUp.ini inside the DBConn.DB_Path folder.
                if (string.IsNullOrEmpty(BackupSetUp_INI_Info.BackupSetUpINI_Name))
                    BackupSetUp_INI_Info.BackupSetUpINI_Name = "BackupSetUp.ini";
                if (string.IsNullOrEmpty(BackupSetUp_INI_Info.BackupSetUpINI_Path))
                    BackupSetUp_INI_Info.BackupSetUpINI_Path = DBConn.DB_Path;

                // The scan-failure list is reset per session: its path defaults to
                // RBScanFailed.txt under DB_Path, and any copy left from an earlier run is
                // deleted.
                if (string.IsNullOrEmpty(RBScanFailed))
                    RBScanFailed = AppendBS(DBConn.DB_Path) + "RBScanFailed.txt";
                if (File.Exists(RBScanFailed))
                    File.Delete(RBScanFailed);

                log.WriteLog("Initialize Scanning()...", LOG3, SESSION_LOG, "S");

                // The temp database path is built only if none was set, as DB_Path, then the
                // TempDB folder, then tempDB.mdb, each joined through AppendBS; DBTempPath is
                // reset to the folder on every load.
                if (string.IsNullOrEmpty(sTrans_DB_Path))
                    sTrans_DB_Path = AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + "tempDB.mdb";
                DBConn.DBTempPath = AppendBS(DBConn.DB_Path) + sTrans_DB_Folder;

                // The Pause button is shown only when bPauseMode is set.
                btnPause.Visible = bPauseMode;

                if (!string.IsNullOrEmpty(DBConn.NP_Ext))
                    log.WriteLog("Load_Registry()... DBConn.NP_Ext : " + DBConn.NP_Ext, LOG0, SESSION_LOG, "S");

                // GetCommandLineArgs returns the executable path first, so a length of 3 means
                // exactly two arguments: the backup set ID and a mode flag where "R" asks to
                // resume the last backup. For example, args 42 R give SetNameID 42 with
                // IsResumeLast true.
                string[] cmdArgs = Environment.GetCommandLineArgs();
                lengthcmdArgs = cmdArgs.Length;
                if (lengthcmdArgs == 3)
                {
                    try
                    {
                        if (cmdArgs[2] == "R")
                            IsResumeLast = true;
                        BackupSet_Info.SetNameID = Convert.ToInt32(cmdArgs[1]);
                    }
                    catch
                    {
                        // A non-numeric ID falls back to BakupSetID; IsResumeLast keeps whatever
                        // the "R" check already set, because that check runs before the parse.
                        BackupSet_Info.SetNameID = BakupSetID;
                    }
                }
                else
                {
                    // With any other argument count the set ID falls back to BakupSetID and the
                    // form is asked to close.
                    BackupSet_Info.SetNameID = BakupSetID;
                    this.Close();
                }

                try
                {
                    // Session start text is built by hand as month/day/year followed by the
                    // 12-hour time with AM or PM, each part zero-padded (month 3 gives "03"), so
                    // the order does not follow the current culture.
                    DateTime dtNow = DateTime.Now;
                    dtSessionStart = dtNow.Month.ToString("00") + "/" + dtNow.Day.ToString("00") + "/" + dtNow.Year.ToString("0000") + " " + dtNow.ToString("hh:mm:ss tt");
                }
                catch (Exception)
                {
                }

                // On resume the bPrepTmr flag is cleared.
                if (IsResumeLast == true)
                    bPrepTmr = false;

                // The elapsed-time stopwatch starts before the connection and set details load, so
                // that setup time is included in what it measures.
                sw1.Start();
                Initiate_Connection();
                add_ProcessStage();
                get_BackupSet_Info();
                get_BackupSetUpINI_Info();
                getpreftabdatils();
                // Transfer details are loaded only when bMillion is false.
                if (bMillion == false)
                    LoadTransferDetails();
                getBackupauditdtls(BackupSet_Info.SetNameID);

                // The set name shown here is read from BackupSet_Info after the calls above have
                // run.
                lblBackupSetName.Text = BackupSet_Info.BackupSetName;
                lblFileSelected.Text = "0";
                lblBytesSelected.Text = "0.0 bytes";
                lblFileTransferred.Text = "0";
                lblBytesTransferred.Text = "0.0 bytes";
                lblFilePrepared.Text = "0";
                lblBytesPrepared.Text = "0.0 bytes";
                this.Refresh();

                // Controls stay disabled until the progress tick enables them, which happens on
                // the first tick for BMR and otherwise once the scan thread has stopped.
                EnableControls(false);
                // tmrStartScan launches the scan and later the transfer, and tmr_Progress redraws
                // the counters and bars.
                tmrStartScan.Enabled = true;
                tmr_Progress.Enabled = true;
                tmrExeExists.Enabled = true;
                check_64Bit();
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(frmBackupProgress_Load) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }
        #endregion

        #region --> Event Control : frmBackupProgress_FormClosing
        /// <summary>
        /// Every running process named rbsTransfer is killed before the application exits, so none
        /// is left running by this path; failures while killing are ignored and Application.Exit
        /// still runs.
        /// </summary>
        private void frmBackupProgress_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                foreach (Process proc in Process.GetProcessesByName("rbsTransfer"))
                {
                    proc.Kill();
                }
            }
            catch (Exception)
            {
            }
            Application.Exit();
        }
        #endregion

        #region --> Event Control : tmr_Progress_Tick
        /// <summary>
        /// Polls shared counters on every tick and redraws the three progress rows. BMR volume
        /// backups drive all three bars from one percentage string. File backups compute separate
        /// selected, prepared and transferred figures and copy them into the BA_ fields; once the
        /// scan thread has stopped, they also fill the bars and choose a status message.
        /// </summary>
        private void tmr_Progress_Tick(object sender, EventArgs e)
        {
            if (BackupSet_Info.BMR == true)
            {
                try
                {
                    EnableControls(true);
                    string sPercent = "";
                    // BMR bars use a 0 to 10000 scale so that a percentage with two decimals fits
                    // as a whole number.
                    pgBarScanning.Minimum = 0;
                    pgBarScanning.Maximum = 10000;
                    pgBarPrepared.Minimum = 0;
                    pgBarPrepared.Maximum = 10000;
                    pgBarTransferred.Minimum = 0;
                    pgBarTransferred.Maximum = 10000;

                    if (BMR_Prop.BMR_INIProgress != "")
                    {
                        // The percentage text loses its % sign and decimal point, so "45.67%"
                        // becomes 4567, which is 45.67 percent on the 0 to 10000 scale; text that
                        // does not parse leaves the bars and labels unchanged for this tick.
                        sPercent = BMR_Prop.BMR_INIProgress.Replace("%", "").Replace(".", "");
                        string sStatus = BMR_Prop.BMR_INIStatus;
                        int procPercent;
                        if (Int32.TryParse(sPercent, out procPercent))
                        {
                            #region Update Progress Bar
                            // While the status is "Preparing backup container.." only the status
                            // text changes and the bars keep their values.
                            if (BMR_Prop.BMR_INIStatus != "Preparing backup container..")
                            {
                                // Exactly "100.00%" marks completion: all three bars are filled,
                                // and every row shows the Counter inserted totals.
                                if (BMR_Prop.BMR_INIProgress == "100.00%")
                                {
                                    pgBarScanning.Value = 10000;
                                    lblFileSelectedPerct.Text = "100%";

                                    pgBarPrepared.Value = 10000;
                                    lblFilePreparedPerct.Text = "100%";

                                    pgBarTransferred.Value = 10000;
                                    lblFileTransferredPerct.Text = "100%";

                                    lblFileSelected.Text = ToFormattedThousands(Counter.Files_Inserted.ToString());
                                    lblBytesSelected.Text = SizeSuffix(Convert.ToInt64(Counter.Bytes_Inserted));

                                    lblFileTransferred.Text = ToFormattedThousands(Counter.Files_Inserted.ToString());
                                    lblBytesTransferred.Text = SizeSuffix(Convert.ToInt64(Counter.Bytes_Inserted));

                                    lblFilePrepared.Text = ToFormattedThousands(Counter.Files_Inserted.ToString());
                                    lblBytesPrepared.Text = SizeSuffix(Convert.ToInt64(Counter.Bytes_Inserted));
                                    toolStripStatuslblBackup.Text = "Please wait...";
                                }
                                else
                                {
                                    pgBarScanning.Value = procPercent;
                                    lblFileSelectedPerct.Text = BMR_Prop.BMR_INIProgress.ToString();

                                    pgBarPrepared.Value = procPercent;
                                    lblFilePreparedPerct.Text = BMR_Prop.BMR_INIProgress.ToString();

                                    pgBarTransferred.Value = procPercent;
                                    lblFileTransferredPerct.Text = BMR_Prop.BMR_INIProgress.ToString();

                                    // A pending cancel replaces the per-volume progress message.
                                    if (sBackupProgressStatus.ToUpper() == "CANCEL")
                                        UpdateToolStripStatus("Cancelling backup...");
                                    else
                                        toolStripStatuslblBackup.Text = BMR_Prop.BMR_SourceVolume + " Volume Backup is in progress...";
                                }
                            }
                            else { UpdateToolStripStatus("Preparing backup container.."); }
                            #endregion
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            else
            {
                // File backups: the selected row always shows the Counter totals directly.
                lblFileSelected.Text = ToFormattedThousands(Counter.Files_Inserted.ToString());
                lblBytesSelected.Text = SizeSuffix(Convert.ToInt64(Counter.Bytes_Inserted));

                //Use CONDITION DUE to FTP approach
                if (Convert.ToInt64(objPrepSet.schFilesToProcess) > Counter.Files_Inserted)
                    lblFilePrepared.Text = ToFormattedThousands(Counter.Files_Inserted.ToString());
                else
                    lblFilePrepared.Text = ToFormattedThousands(objPrepSet.FilesPrepared.ToString());

                // Displayed prepared bytes never exceed the selected bytes: if the engine reports
                // more prepared than inserted, the inserted total is shown, so 1200 prepared
                // against 1000 selected shows 1000.
                if (Convert.ToInt64(objPrepSet.BA_BytesPrepared) > Counter.Bytes_Inserted)
                    lblBytesPrepared.Text = SizeSuffix(Convert.ToInt64(Counter.Bytes_Inserted));
                else
                    lblBytesPrepared.Text = SizeSuffix(Convert.ToInt64(objPrepSet.BA_BytesPrepared));
 
                this.Refresh();

                // Without a server backup, and likewise when bMDBC2D is set, the transferred
                // totals and labels are copied from the prepared ones.
                if (IsServerBackup == false)
                {
                    intTotalFilesTransferred = objPrepSet.FilesPrepared;
                    lngTraTotOrigSize = objPrepSet.BA_BytesPrepared;
                    lblFileTransferred.Text = lblFilePrepared.Text;
                    lblBytesTransferred.Text = lblBytesPrepared.Text;
                }
                if (bMDBC2D == true)
                {
                    intTotalFilesTransferred = objPrepSet.FilesPrepared;
                    lngTraTotOrigSize = objPrepSet.BA_BytesPrepared;
                    lblFileTransferred.Text = lblFilePrepared.Text;
                    lblBytesTransferred.Text = lblBytesPrepared.Text;
                }
                int tfp_percent;
                // For server backups the transferred percentage counts bytes finished in any way
                // (transferred, failed and skipped) against the selected bytes, rounded half up by
                // adding 0.5 before the cast to int.
                if (Counter.Files_Inserted > 0 && IsServerBackup == true)
                {
                    lblFileTransferred.Text = ToFormattedThousands(intTotalFilesTransferred.ToString());
                    lblBytesTransferred.Text = SizeSuffix(lngTraTotOrigSize);

                    // For example, 600 transferred, 100 failed and 50 skipped bytes over 1000
                    // selected give 0.5 + 75 = 75.5, which is cast to 75; the arithmetic runs in
                    // float.
                    tfp_percent = (int)(0.5f + ((100f) * ((lngTraTotOrigSize + lngTraErrOrigSize) + Convert.ToInt64(objPrepSet.BA_SkippedBytes)) / Convert.ToInt64(Counter.Bytes_Inserted)));
                    if (tfp_percent >= 0)
                    {
                        pgBarTransferred.Minimum = 0;
                        pgBarTransferred.Maximum = pgBarScanning.Maximum;
                        // Results above 100 are clamped for both the bar and the label, so failed
                        // and skipped bytes that push the sum past the selected total still read
                        // 100%.
                        if (tfp_percent >= 100)
                            pgBarTransferred.Value = 100;
                        else
                            pgBarTransferred.Value = tfp_percent;

                        if (tfp_percent > 100)
                            lblFileTransferredPerct.Text = "100%";
                        else
                            lblFileTransferredPerct.Text = tfp_percent.ToString() + "%";
                    }
                    else if (Counter.Files_Inserted == 0 && lblFileSelectedPerct.Text == "100%")
                        lblFileTransferredPerct.Text = "100%";

                    // The transferred count turns green once the transferred file total equals the
                    // selected file total.
                    if (Convert.ToInt32(intTotalFilesTransferred) == Counter.Files_Inserted)
                    {
                        lblFileTransferred.ForeColor = ColorTranslator.FromHtml("#008000");
                    }
                }

                // The BA_ fields get the current totals on every tick, whether or not the bars
                // below are updated.
                BA_Skipped = Counter.Files_Inserted_Excp;
                BA_Selected = Counter.Files_Inserted;
                BA_SelectedBytes = Counter.Bytes_Inserted;
                BA_Prepared = Convert.ToInt64(objPrepSet.FilesPrepared);
                BA_PreparedBytes = objPrepSet.BA_BytesPrepared;
                BA_Warnings = objPrepSet.FilesNotPrepared;
                BA_SkippedBytes = objPrepSet.BA_SkippedBytes;
                BA_Transferred = intTotalFilesTransferred;
                BA_TransferredBytes = lngTraTotOrigSize;
                BA_NotStored = intErrorCount;
                BA_NotStoredBytes = lngTraErrOrigSize;

                #region Update Progress Bar
                // The scanning and prepared bars are filled only once th_Main has stopped; until
                // then only a status text animates. If th_Main has not been created yet, the
                // exception is swallowed and the whole block is skipped for this tick.
                try
                {
                    // The first tmrStartScan tick creates th_Main.
                    if (th_Main.ThreadState == (System.Threading.ThreadState.Stopped))
                    {
                        EnableControls(true);
                        // Selected bytes divided by themselves give 100 whenever any bytes were
                        // selected, and the scanning bar's Maximum is set to that result, which
                        // the prepared and transferred bars then copy as their own Maximum.
                        tfp_percent = (int)(0.5f + ((100f) * Convert.ToInt64(Counter.Bytes_Inserted) / Convert.ToInt64(Counter.Bytes_Inserted)));
                        if (tfp_percent >= 0)
                        {
                            pgBarScanning.Minimum = 0;
                            pgBarScanning.Maximum = tfp_percent;
                            if (tfp_percent >= 100)
                                pgBarScanning.Value = 100;
                            else
                                pgBarScanning.Value = tfp_percent;

                            lblFileSelectedPerct.Text = tfp_percent.ToString() + "%";
                        }
                        else if (Counter.Files_Inserted == 0)
                            lblFileSelectedPerct.Text = "100%";

                        lblFileSelected.ForeColor = ColorTranslator.FromHtml("#008000");

                        // Prepared percentage counts prepared plus skipped bytes against selected
                        // bytes and rounds the same way, so 700 prepared and 50 skipped out of
                        // 1000 give 75%.
                        tfp_percent = (int)(0.5f + ((100f) * (Convert.ToInt64(objPrepSet.BA_BytesPrepared) + Convert.ToInt64(objPrepSet.BA_SkippedBytes)) / Convert.ToInt64(Counter.Bytes_Inserted)));
                        if (tfp_percent >= 0)
                        {
                            pgBarPrepared.Minimum = 0;
                            pgBarPrepared.Maximum = pgBarScanning.Maximum;
                            if (tfp_percent >= 100)
                                pgBarPrepared.Value = 100;
                            else
                                pgBarPrepared.Value = tfp_percent;

                            if (tfp_percent > 100)
                                lblFilePreparedPerct.Text = "100%";
                            else
                                lblFilePreparedPerct.Text = tfp_percent.ToString() + "%";
                        }
                        else if (Counter.Files_Inserted == 0)
                            lblFilePreparedPerct.Text = "100%";

                        // The prepared count turns green once the prepared file total equals the
                        // selected file total.
                        if (Convert.ToInt32(objPrepSet.FilesPrepared) == Counter.Files_Inserted)
                        {
                            lblFilePrepared.ForeColor = ColorTranslator.FromHtml("#008000");
                        }

                        lblFileTransferred.Text = ToFormattedThousands(intTotalFilesTransferred.ToString());
                        lblBytesTransferred.Text = SizeSuffix(lngTraTotOrigSize);

                        tfp_percent = (int)(0.5f + ((100f) * ((lngTraTotOrigSize + lngTraErrOrigSize) + Convert.ToInt64(objPrepSet.BA_SkippedBytes)) / Convert.ToInt64(Counter.Bytes_Inserted)));
                        if (tfp_percent >= 0)
                        {
                            pgBarTransferred.Minimum = 0;
                            pgBarTransferred.Maximum = pgBarScanning.Maximum;
                            if (tfp_percent >= 100)
                                pgBarTransferred.Value = 100;
                            else
                                pgBarTransferred.Value = tfp_percent;

                            if (tfp_percent > 100)
                                lblFileTransferredPerct.Text = "100%";
                            else
                                lblFileTransferredPerct.Text = tfp_percent.ToString() + "%";
                        }
                        else if (Counter.Files_Inserted == 0)
                            lblFileTransferredPerct.Text = "100%";

                        if (Convert.ToInt32(intTotalFilesTransferred) == Counter.Files_Inserted)
                        {
                            lblFileTransferred.ForeColor = ColorTranslator.FromHtml("#008000");
                        }
                        // In bMillion mode the prepared row repeats the transferred row's count,
                        // bytes and percentage.
                        if (bMillion)
                        {
                            lblFilePrepared.Text = lblFileTransferred.Text;
                            lblBytesPrepared.Text = lblBytesTransferred.Text;
                            lblFilePreparedPerct.Text = lblFileTransferredPerct.Text;
                        }
                        if (Convert.ToInt32(intTotalFilesTransferred) == Counter.Files_Inserted)
                        {
                            lblFileTransferred.ForeColor = ColorTranslator.FromHtml("#008000");
                        }
                        // The transfer object is recreated if it is null, so the status checks
                        // below can read it.
                        if (objTransfer == null)
                        {
                            objTransfer = new TransferLibrary();
                        }
                        // Status text priority: a cancel request first, then a server status from
                        // the transfer library, then the scan engine's prepare message, then the
                        // transfer message, and last a message chosen from how far preparation and
                        // transfer have got.
                        if (sBackupProgressStatus == "Cancel")
                        {
                            toolStripStatuslblBackup.Text = "Cancelling backup";
                            if (toolStripStatuslblBackup.Text == "Cancelling backup")
                                toolStripStatuslblBackup.Text = "Cancelling backup.";
                            else if (toolStripStatuslblBackup.Text == "Cancelling backup.")
                                toolStripStatuslblBackup.Text = "Cancelling backup..";
                            else if (toolStripStatuslblBackup.Text == "Cancelling backup..")
                                toolStripStatuslblBackup.Text = "Cancelling backup...";
                            else if (toolStripStatuslblBackup.Text == "Cancelling backup...")
                                toolStripStatuslblBackup.Text = "Cancelling backup";
                        }
                        else if (string.IsNullOrEmpty(objTransfer.ST_ServerStatus) == false)
                        {
                            // Only this exact server status changes the text, using the product
                            // name from RKey; any non-empty server status still makes lblProgress
                            // alternate between green and red on each tick.
                            if (objTransfer.ST_ServerStatus == "Connecting to server...")
                            {
                                lblProgress.Text = "Connecting to " + RKey.ProductName.ToString().Trim() + " Server...";
                                UpdateToolStripStatus("Connecting to " + RKey.ProductName.ToString().Trim() + " Server...");
                            }
                            if (lblProgress.ForeColor == ColorTranslator.FromHtml("#008000"))
                                lblProgress.ForeColor = ColorTranslator.FromHtml("#FF0000");
                            else
                                lblProgress.ForeColor = ColorTranslator.FromHtml("#008000");
                        }
                        else if (string.IsNullOrEmpty(objPrepSet.PrepareProgress) == false)
                        {
                            // A non-empty prepare message from the scan engine is shown as is and
                            // takes priority over the transfer message.
                            UpdateToolStripStatus(objPrepSet.PrepareProgress);
                        }
                        else if (string.IsNullOrEmpty(objTransfer.ST_TransferProgress) == false)
                        {
                            UpdateToolStripStatus(objTransfer.ST_TransferProgress);
                        }
                        else if (intTotalFilesTransferred != Counter.Files_Inserted)
                        {
                            // If every selected file is prepared but not all are transferred, only
                            // the transfer is reported as running; if nothing has been transferred
                            // yet, preparation alone is reported; otherwise both are.
                            if (Counter.Files_Inserted == objPrepSet.FilesPrepared)
                            {
                                toolStripStatuslblBackup.Text = "Transfer in progress";
                                if (toolStripStatuslblBackup.Text == "Transfer in progress")
                                    toolStripStatuslblBackup.Text = "Transfer in progress.";
                                else if (toolStripStatuslblBackup.Text == "Transfer in progress.")
                                    toolStripStatuslblBackup.Text = "Transfer in progress..";
                                else if (toolStripStatuslblBackup.Text == "Transfer in progress..")
                                    toolStripStatuslblBackup.Text = "Transfer in progress...";
                                else if (toolStripStatuslblBackup.Text == "Transfer in progress...")
                                    toolStripStatuslblBackup.Text = "Transfer in progress";
                            }
                            else if (intTotalFilesTransferred == 0)
                            {
                                toolStripStatuslblBackup.Text = "Preparation in progress";
                                if (toolStripStatuslblBackup.Text == "Preparation in progress")
                                    toolStripStatuslblBackup.Text = "Preparation in progress.";
                                else if (toolStripStatuslblBackup.Text == "Preparation in progress.")
                                    toolStripStatuslblBackup.Text = "Preparation in progress..";
                                else if (toolStripStatuslblBackup.Text == "Preparation in progress..")
                                    toolStripStatuslblBackup.Text = "Preparation in progress...";
                                else if (toolStripStatuslblBackup.Text == "Preparation in progress...")
                                    toolStripStatuslblBackup.Text = "Preparation in progress";
                            }
                            else
                            {
                                toolStripStatuslblBackup.Text = "Preparation && transfer in progress";
                                if (toolStripStatuslblBackup.Text == "Preparation && transfer in progress")
                                    toolStripStatuslblBackup.Text = "Preparation && transfer in progress.";
                                else if (toolStripStatuslblBackup.Text == "Preparation && transfer in progress.")
                                    toolStripStatuslblBackup.Text = "Preparation && transfer in progress..";
                                else if (toolStripStatuslblBackup.Text == "Preparation && transfer in progress..")
                                    toolStripStatuslblBackup.Text = "Preparation && transfer in progress...";
                                else if (toolStripStatuslblBackup.Text == "Preparation && transfer in progress...")
                                    toolStripStatuslblBackup.Text = "Preparation && transfer in progress";
                            }
                        }
                    }
                    else if (IsPluginBackup == true)
                    {
                        // Plugin backups step their own message through zero to three trailing
                        // dots on each tick, starting from the plain scanning text; text matching
                        // none of these forms is left unchanged.
                        if (toolStripStatuslblBackup.Text == "Scanning in progress")
                            UpdateToolStripStatus(StatusMessage_For_PluginBackup);
                        else if (toolStripStatuslblBackup.Text == StatusMessage_For_PluginBackup)
                            UpdateToolStripStatus(StatusMessage_For_PluginBackup + ".");
                        else if (toolStripStatuslblBackup.Text == StatusMessage_For_PluginBackup + ".")
                            UpdateToolStripStatus(StatusMessage_For_PluginBackup + "..");
                        else if (toolStripStatuslblBackup.Text == StatusMessage_For_PluginBackup + "..")
                            UpdateToolStripStatus(StatusMessage_For_PluginBackup + "...");
                        else if (toolStripStatuslblBackup.Text == StatusMessage_For_PluginBackup + "...")
                            UpdateToolStripStatus(StatusMessage_For_PluginBackup);
                    }
                    else
                    {
                        // Each tick moves the scanning text one step through zero, one, two and
                        // three dots and back to none; text matching none of these forms is left
                        // unchanged.
                        if (toolStripStatuslblBackup.Text == "Scanning in progress")
                            toolStripStatuslblBackup.Text = "Scanning in progress.";
                        else if (toolStripStatuslblBackup.Text == "Scanning in progress.")
                            toolStripStatuslblBackup.Text = "Scanning in progress..";
                        else if (toolStripStatuslblBackup.Text == "Scanning in progress..")
                            toolStripStatuslblBackup.Text = "Scanning in progress...";
                        else if (toolStripStatuslblBackup.Text == "Scanning in progress...")
                            toolStripStatuslblBackup.Text = "Scanning in progress";
                    }
                }
                catch (Exception)
                {
                }
                #endregion

                // When every row reads 100% and no file was selected, the bars are forced full on
                // a 0 to 100 scale and this timer stops, so later ticks no longer touch the form.
                if (lblFileSelectedPerct.Text == "100%" && lblFilePreparedPerct.Text == "100%" && lblFileTransferredPerct.Text == "100%" && Counter.Files_Inserted == 0)
                {
                    pgBarScanning.Maximum = 100;
                    pgBarScanning.Value = 100;
                    pgBarPrepared.Maximum = 100;
                    pgBarPrepared.Value = 100;
                    pgBarTransferred.Maximum = 100;
                    pgBarTransferred.Value = 100;

                    if (Counter.Files_Inserted > 0)
                    {
                        isTransCompleted = true;
                    }
                    log.WriteLog("tmr_Progress Disabled...", LOG0, SESSION_LOG, "");
                    tmr_Progress.Enabled = false;
                }

                // While a login record ID is known, AppendFileSizetoIni is called with it on every
                // tick.
                if (!string.IsNullOrEmpty(sLoginRcdID))
                {
                    AppendFileSizetoIni(sLoginRcdID);
                }
            }
        }
        #endregion

        #region tmrStartScan_Tick Old
        /// <summary>
        /// Starts the transfer timer and the scan or resume thread in a single tick, with no server
        /// connection step, then disables itself so the thread starts once; nothing happens unless
        /// SetNameID is positive.
        /// </summary>
        private void tmrStartScan_Tick_Old(object sender, EventArgs e)
        {
            log.WriteLog("Calling tmrStartScan_Tick()...", LOG3, SESSION_LOG, "S");
            if (BackupSet_Info.SetNameID > 0)		//Backupset level and not job level.
            {
                if (IsTransStart == true)
                {
                    tmrTransfer.Enabled = true;        //Start Transfer parallely
                    tmrTransfer.Interval = Convert.ToInt32(sTransferInterval);
                }
                if (IsResumeLast == true)
                {
                    sw1.Start();
                    th_Main = new Thread(() => ResumeLast());//Start scan thread
                    th_Main.Start();
                    tmrStartScan.Enabled = false;           //Disable the Timer to start the scan thread once.
                }
                else
                {
                    sw1.Start();
                    th_Main = new Thread(() => Start_Scan());//Start scan thread
                    th_Main.Start();
                    tmrStartScan.Enabled = false;           //Disable the Timer to start the scan thread once.
                }
            }
        }
        #endregion
        /// <summary>
        /// Separates the first start tick, which launches the scan thread, from later ticks, which
        /// connect to the server and start the transfer.
        /// </summary>
        bool bIsScanStarted = false;
        #region tmrStartScan_Tick
        /// <summary>
        /// Two-phase start. The first tick launches ResumeLast or Start_Scan on th_Main and
        /// returns. Each later tick tries to start the transfer; for a fresh backup it keeps the
        /// timer running until ConnectServerFTP succeeds. Nothing happens while SetNameID is zero
        /// or below.
        /// </summary>
        private void tmrStartScan_Tick(object sender, EventArgs e)
        {
            log.WriteLog("Calling tmrStartScan_Tick()...", LOG3, SESSION_LOG, "S");
            if (BackupSet_Info.SetNameID > 0)       //Backupset level and not job level.
            {
                log.WriteLog("tmrStartScan_Tick() --> bIsScanStarted : " + bIsScanStarted, LOG3, SESSION_LOG, "");
                log.WriteLog("tmrStartScan_Tick() --> IsResumeLast : " + IsResumeLast, LOG3, SESSION_LOG, "");
                log.WriteLog("tmrStartScan_Tick() --> IsTransStart : " + IsTransStart, LOG3, SESSION_LOG, "");

                if (!bIsScanStarted)
                {
                    // The timer is turned off while the thread starts and back on afterwards, so
                    // the next tick reaches the connect step below.
                    tmrStartScan.Enabled = false;
                    if (IsResumeLast == true)
                    {
                        // A resumed run sets bSetAudit before ResumeLast starts.
                        bSetAudit = true;
                        th_Main = new Thread(() => ResumeLast()); //Start scan thread
                        th_Main.Start();
                    }
                    else
                    {
                        th_Main = new Thread(() => Start_Scan()); //Start scan thread
                        th_Main.Start();
                    }
                    tmrStartScan.Enabled = true;
                    bIsScanStarted = true;
                    return;
                }
                log.WriteLog("tmrStartScan_Tick() --> Ftp connected : True", LOG3, SESSION_LOG, "");

                // Disabled first; only a failed server connection below turns it back on.
                tmrStartScan.Enabled = false;
                if (IsResumeLast == true)
                {
                    log.WriteLog("tmrStartScan_Tick() --> Step 1", LOG3, SESSION_LOG, "");
                    log.WriteLog("tmrStartScan_Tick() --> IsTransStart. : " + IsTransStart, LOG3, SESSION_LOG, "");
                    if (IsTransStart == true)
                    {
                        tmrTransfer.Enabled = true;        //Start Transfer parallely
                        tmrTransfer.Interval = Convert.ToInt32(sTransferInterval);
                    }
                    // If the scan thread has already finished, the status goes straight to
                    // preparation.
                    if (th_Main.ThreadState == System.Threading.ThreadState.Stopped)
                        toolStripStatuslblBackup.Text = "Preparation in progress.";
                    else
                        toolStripStatuslblBackup.Text = "Scanning in progress.";
                    lblProgress.Text = "Please wait while backup is processing...";
                    tmrStartScan.Enabled = false;       //Disable the Timer to start the scan thread once.
                }
                else 
                {
                    // A fresh backup needs a server connection before the transfer timer starts;
                    // on failure the timer is re-enabled and the connection is retried on the next
                    // tick, with no limit on attempts.
                    if (ConnectServerFTP())
                    {
                        log.WriteLog("tmrStartScan_Tick() --> Step 2", LOG3, SESSION_LOG, "");
                        log.WriteLog("tmrStartScan_Tick() --> IsTransStart.. : " + IsTransStart, LOG3, SESSION_LOG, "");
                        if (IsTransStart == true)
                        {
                            tmrTransfer.Enabled = true;        //Start Transfer parallely
                            tmrTransfer.Interval = Convert.ToInt32(sTransferInterval);
                        }

                        if (th_Main.ThreadState == System.Threading.ThreadState.Stopped)
                            toolStripStatuslblBackup.Text = "Preparation in progress.";
                        else
                            toolStripStatuslblBackup.Text = "Scanning in progress.";
                        lblProgress.Text = "Please wait while backup is processing...";
                        tmrStartScan.Enabled = false;       //Disable the Timer to start the scan thread once.
                    }
                    else
                    {
                        tmrStartScan.Enabled = true;
                    }
                }
            }
        }
        #endregion
    }
}
