/*
 * Hosts a file-selection control in a Windows form and feeds it backup-catalog data, with database
 * and culture settings taken from the product's Settings key under HKEY_LOCAL_MACHINE. The
 * constructors copy those settings into instance fields and then into the static Manager that the
 * control library reads. InitiateConnection later copies them back, builds _ConnString and opens
 * the OLE DB or SQL Server connection field. The interactive form waits for the control's Load
 * event to connect, fill the backup-set list and date bounds, and offer to resume files already
 * marked in the catalog. The silent constructor connects and calls AddMarkedFilestoRestore at
 * once. Titles and prompts come from a per-culture INI file through the Win32 profile-string API,
 * with English defaults when no file is found.
 */
using System.Drawing;
using System.Windows.Forms;
using Microsoft.Win32;
using System.IO;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Collections;

using System;
using System.Data;

using System.Data.OleDb;
using System.Data.SqlClient;
using Restore.UIControls;


namespace JalriLin
{
    #region Class jalriLin
    public partial class jalriLin : System.Windows.Forms.Form
    {
        #region Class Data

        /// <summary>
        /// Standard Win32 values: WH_CBT selects the computer-based-training hook type, and
        /// HCBT_ACTIVATE is the code a CBT hook receives just before a window is activated.
        /// </summary>
        private const long WH_CBT = 5;
        private const long HCBT_ACTIVATE = 5;
        /// <summary>
        /// These match the standard Win32 dialog button IDs (IDOK through IDNO), which
        /// DialogHookProc uses to find each button in a message box.
        /// </summary>
        private const int ID_BUT_OK = 1;
        private const int ID_BUT_CANCEL = 2;
        private const int ID_BUT_ABORT = 3;
        private const int ID_BUT_RETRY = 4;
        private const int ID_BUT_IGNORE = 5;
        private const int ID_BUT_YES = 6;
        private const int ID_BUT_NO = 7;

        /// <summary>
        /// GetPrivateProfileString is declared with a string as its output buffer. GetIniFileString
        /// passes a preallocated 1024-character string and reads the text up to the first NUL.
        /// </summary>
        [DllImport("KERNEL32.DLL", EntryPoint = "GetPrivateProfileStringW", SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, ExactSpelling = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
        public static extern int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, string lpReturnString, int nSize, string lpFilename);

        [DllImport("KERNEL32.DLL", EntryPoint = "WritePrivateProfileStringW", SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, ExactSpelling = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
        public static extern int WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFilename);

        [DllImport("kernel32.dll")]
        private static extern uint GetCurrentThreadId();

        [DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        private static extern int CallNextHookEx(int idHook, int nCode, System.IntPtr wParam, System.IntPtr lParam);

        [DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        private static extern bool UnhookWindowsHookEx(int idHook);

        /// <summary>
        /// The HookProc delegate passed here must stay referenced for as long as the hook is
        /// installed, or native code could call into a collected delegate.
        /// </summary>
        [DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        private static extern int SetWindowsHookEx(int idHook, HookProc lpfn, IntPtr hInstance, int threadId);

        [DllImport("user32.dll")]
        private static extern bool SetDlgItemText(IntPtr hWnd, int nIDDlgItem, string lpString);

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// Per-instance connection state: InitiateConnection fills oleDB for MDB catalogs and
        /// sqlConn for SQL Server catalogs, so at most one of them is opened by a given call.
        /// </summary>
        private Dart.PowerTCP.Ftp.Ftp ftp1;

        private Restore.UIControls.RestoreUIControl GarleVikUI;

        private SqlConnection sqlConn;
        private OleDbConnection oleDB;
        /// <summary>
        /// _DBPath becomes ClientDB\backup.mdb when the registry read succeeds. InitiateConnection
        /// replaces it with Manager.DBPath and falls back to a fixed Program Files path when that
        /// is null.
        /// </summary>
        public string _DBPath = null;
        /// <summary>
        /// _ConnString stays null until InitiateConnection or getConnection builds it, or a caller
        /// sets ConnectionString. getBackupSetNameWhileResume opens its own connections from this
        /// value, so it must be set first.
        /// </summary>
        private string _ConnString = null;
        private string _sPatchRefPath = null;
        private string _sRefPath = null;
        private bool bResumeRestore = false;

        private bool bSilentInterface = false;
        private bool bRestoreFinished = false;

        public string defBackupSet = "0";

        private long lngFileIndexCatID = 0;

        /// <summary>
        /// Starts as MDB, is overwritten from the registry DBType value (or reset to MDB if that
        /// read fails), and is replaced again by Manager.DBType inside InitiateConnection.
        /// </summary>
        private int intDBType = Manager.eDataBaseType.MDB;
        private string sDBDatabase = "";
        private string sDBServer = "";
        private string sDBUser = "";
        private string sDBPass = "";
        private string gCulture = null;
        private string langfile = null;

        /// <summary>
        /// Resume-prompt caption and text plus the button captions that DialogHookProc writes into
        /// a message box. Any BUT_ value left as "" would blank the matching button if the hook
        /// ran.
        /// </summary>
        private string sMsg1;
        private string sMsg2 = "";
        private string BUT_OK = "";
        private string BUT_CANCEL = "";
        private string BUT_ABORT = "";
        private string BUT_RETRY = "";
        private string BUT_IGNORE = "";
        private string BUT_YES = "";
        private string BUT_NO = "";

        /// <summary>
        /// A static HookProc field can keep the hook delegate reachable across calls, which
        /// SetWindowsHookEx requires.
        /// </summary>
        private static HookProc dlgHookProc;

        /// <summary>
        /// Every constructor and GarleVikUI_Load set this to true, so the "delete" texts and titles
        /// are the ones chosen on these paths.
        /// </summary>
        private bool bSwitchDelete = true;
        #endregion

        /// <summary>
        /// Any exception raised while disposing components or the base form is caught and
        /// discarded, so Dispose never throws to its caller.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing)
                {
                    if (components != null)
                    {
                        components.Dispose();
                    }
                }
                base.Dispose(disposing);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Designer setup: creates the control, applies resources and wires all eight control
        /// events plus the form's Load and FormClosing handlers before layout resumes.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(jalriLin));
            this.GarleVikUI = new Restore.UIControls.RestoreUIControl();
            this.SuspendLayout();
            //
            // GarleVikUI
            //
            this.GarleVikUI.BackColor = System.Drawing.SystemColors.Window;
            this.GarleVikUI.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.GarleVikUI, "GarleVikUI");
            this.GarleVikUI.Name = "GarleVikUI";
            this.GarleVikUI.DeleteMode = true;
            this.GarleVikUI.Load += new System.EventHandler(this.GarleVikUI_Load);
            this.GarleVikUI.Cancelled += new System.EventHandler(this.GarleVikUI_Cancel);
            this.GarleVikUI.RestoreFinished += new Restore.UIControls.RestoreDoneEventHandler(this.GarleVikUI_RestoreFinished);
            this.GarleVikUI.RestoreStarted += new Restore.UIControls.RestoreEventHandler(this.GarleVikUI_RestoreStarted);
            this.GarleVikUI.FileInfoRequested += new Restore.UIControls.FileInfoEventHandler(this.GarleVikUI_FileInfoRequested);
            this.GarleVikUI.SearchStarted += new Restore.UIControls.SearchEventHandler(this.GarleVikUI_SearchStarted);
            this.GarleVikUI.Checked += new Restore.UIControls.CheckEventHandler(this.GarleVikUI_Checked);
            this.GarleVikUI.FileRestoreFinished += new Restore.UIControls.FileRestoreDoneEventHandler(this.GarleVikUI_FileRestoreFinished);
            //
            // jalriLin
            //
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.GarleVikUI);
            this.Name = "jalriLin";
            this.Load += new System.EventHandler(this.jalriLin_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.jalriLin_FormClosing);
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Silent counterpart of InitializeComponent. It builds the control with the silent flag
        /// and redirect path and wires six handlers, without SearchStarted or Checked. It does not
        /// add the control to the form's Controls or apply resources.
        /// </summary>
        private void InitializeControls(bool bSilent, string strRedirectPath)
        {
            this.GarleVikUI = new Restore.UIControls.RestoreUIControl(bSilent, strRedirectPath);
            this.GarleVikUI.Load += new System.EventHandler(this.GarleVikUI_Load);
            this.GarleVikUI.Cancelled += new System.EventHandler(this.GarleVikUI_Cancel);
            this.GarleVikUI.RestoreFinished += new Restore.UIControls.RestoreDoneEventHandler(this.GarleVikUI_RestoreFinished);
            this.GarleVikUI.RestoreStarted += new Restore.UIControls.RestoreEventHandler(this.GarleVikUI_RestoreStarted);
            this.GarleVikUI.FileInfoRequested += new Restore.UIControls.FileInfoEventHandler(this.GarleVikUI_FileInfoRequested);
            this.GarleVikUI.FileRestoreFinished += new Restore.UIControls.FileRestoreDoneEventHandler(this.GarleVikUI_FileRestoreFinished);
        }

        public jalriLin()
        {
            InitializeComponent();
            // If the Settings key is missing, SettingsKey is null and every read below throws into
            // the catches.
            RegistryKey LocalKey = Registry.LocalMachine;
            // The same Settings subkey is reopened by most methods in this class, each with its
            // own try/catch, so a missing key degrades to defaults rather than an exception.
            RegistryKey SettingsKey = LocalKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
            try
            {
                try
                {
                    // DLog is read and upper-cased before the first WriteLog call below. A missing
                    // value or key falls back to "FALSE".
                    Restore.UIControls.Manager.sDEVLOG = Convert.ToString(SettingsKey.GetValue("DLog"));
                    Restore.UIControls.Manager.sDEVLOG = Restore.UIControls.Manager.sDEVLOG.ToUpper();
                }
                catch (Exception)
                {
                    Restore.UIControls.Manager.sDEVLOG = "FALSE";
                }
                Restore.UIControls.Manager.WriteLog("calling - jalriLin()...", 3);

                bSwitchDelete = true;

                // ClientDB is the folder for both the MDB catalog and the optional rbicon.ico. If
                // it is missing, the outer catch skips every remaining setting and only the title
                // below runs.
                string ClientDB = SettingsKey.GetValue("ClientDB").ToString();
                _DBPath = Path.Combine(ClientDB, @"backup.mdb");
                if (File.Exists(Path.Combine(ClientDB, @"rbicon.ico")))
                {
                    this.Icon = new Icon(Path.Combine(ClientDB, @"rbicon.ico"));
                }

                try
                {
                    // A non-numeric or missing DBType makes Convert.ToInt32 throw, and the catch
                    // resets the type to MDB. Convert.ToInt32(null) yields 0, so whether an absent
                    // value equals MDB depends on that enum's value.
                    intDBType = Convert.ToInt32(SettingsKey.GetValue("DBType"));
                }
                catch (Exception)
                {
                    intDBType = Manager.eDataBaseType.MDB;
                }
                // Convert.ToString turns a missing value into an empty string, so these four
                // fields are "" rather than null when the values are absent.
                sDBDatabase = Convert.ToString(SettingsKey.GetValue("DBName"));
                sDBServer = Convert.ToString(SettingsKey.GetValue("DBServer"));
                sDBUser = Convert.ToString(SettingsKey.GetValue("DBUser"));
                sDBPass = Convert.ToString(SettingsKey.GetValue("DBPass"));

                gCulture = Convert.ToString(SettingsKey.GetValue("Culture"));

                // Publishing the settings to the static Manager is what lets InitiateConnection
                // pick them up later, because it reads Manager, not these fields.
                Restore.UIControls.Manager.DBPath = _DBPath;
                Restore.UIControls.Manager.DBName = sDBDatabase;
                Restore.UIControls.Manager.DBServer = sDBServer;
                Restore.UIControls.Manager.DBUser = sDBUser;
                Restore.UIControls.Manager.DBPass = sDBPass;

                if (gCulture != null)
                {
                    // "English US" is the built-in language: no INI lookup happens and bLoadCustom
                    // keeps its current value (false on a new instance).
                    if (gCulture != "English US")
                    {
                        langfile = GetLangFilePath(gCulture);
                        if ((langfile != null) && (System.IO.File.Exists(langfile)))
                        {
                            bLoadCustom = true;
                        }
                        else
                        {
                            bLoadCustom = false;
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            // langfile is null unless a culture INI was found. GetIniFileString then returns its
            // default text, or "" if the call throws.
            if (bSwitchDelete)
            {
                this.Text = GetIniFileString(langfile, "delete", "Title", "Select Files To Delete");
            }
            else
            {
                this.Text = GetIniFileString(langfile, "restore", "Title", "Select Files To Restore");
            }
        }
            
        

        /// <summary>
        /// The silent constructor builds the control in non-interactive form through
        /// InitializeControls, and connects and queues marked files immediately. The interactive
        /// path waits for GarleVikUI_Load instead.
        /// </summary>
        public jalriLin(bool bSilent, string strRedirectPath)
        {
            // ClientDB stays null if the registry read fails, which matters for the icon check in
            // the interactive branch below.
            string ClientDB = null;
            try
            {
                bSwitchDelete = true;
                bSilentInterface = bSilent;
                // Silent mode builds the control with InitializeControls and skips the designer.
                // Interactive mode uses the full designer setup and event wiring.
                if (bSilent == true)
                {
                    this.InitializeControls(bSilent, strRedirectPath);
                }
                else
                {
                    this.InitializeComponent();
                }

                RegistryKey LocalKey = Registry.LocalMachine;
                RegistryKey SettingsKey = LocalKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                try
                {
                    ClientDB = SettingsKey.GetValue("ClientDB").ToString();
                    _DBPath = Path.Combine(ClientDB, @"backup.mdb");

                    try
                    {
                        // ToString on a missing Culture value throws, which skips language
                        // detection and LoadCustomizedText together.
                        gCulture = SettingsKey.GetValue("Culture").ToString();
                        if (gCulture != null)
                        {
                            if (gCulture != "English US")
                            {
                                langfile = GetLangFilePath(gCulture);
                                if ((langfile != null) && (System.IO.File.Exists(langfile)))
                                {
                                    bLoadCustom = true;
                                }
                                else
                                {
                                    bLoadCustom = false;
                                }
                            }
                        }
                        // Unlike the default constructor, this one loads customized text
                        // immediately when a language file exists, instead of relying only on the
                        // form's Load event.
                        if (bLoadCustom)
                        {
                            LoadCustomizedText();
                        }
                    }
                    catch (Exception)
                    {
                    }

                    try
                    {
                        intDBType = Convert.ToInt32(SettingsKey.GetValue("DBType"));
                    }
                    catch (Exception)
                    {
                        intDBType = Manager.eDataBaseType.MDB;
                    }
                    // These use ToString, not Convert.ToString. A missing DBName, DBServer, DBUser
                    // or DBPass throws here, and the Manager statics below are then left unset for
                    // this run.
                    sDBDatabase = SettingsKey.GetValue("DBName").ToString();
                    sDBServer = SettingsKey.GetValue("DBServer").ToString();
                    sDBUser = SettingsKey.GetValue("DBUser").ToString();
                    sDBPass = SettingsKey.GetValue("DBPass").ToString();

                    Restore.UIControls.Manager.DBPath = _DBPath;
                    Restore.UIControls.Manager.DBName = sDBDatabase;
                    Restore.UIControls.Manager.DBServer = sDBServer;
                    Restore.UIControls.Manager.DBUser = sDBUser;
                    Restore.UIControls.Manager.DBPass = sDBPass;
                }
                catch (Exception)
                {
                }                
                try
                {
                    // If SettingsKey is null, the NullReferenceException is caught and logging
                    // falls back to "FALSE".
                    Restore.UIControls.Manager.sDEVLOG = Convert.ToString(SettingsKey.GetValue("DLog"));
                    Restore.UIControls.Manager.sDEVLOG = Restore.UIControls.Manager.sDEVLOG.ToUpper();
                }
                catch (Exception)
                {
                    Restore.UIControls.Manager.sDEVLOG = "FALSE";
                }
                // Silent mode has no Load-driven setup, so it connects and calls
                // AddMarkedFilestoRestore directly. InitiateConnection must run first so a
                // connection string exists.
                if (bSilent == true)
                {
                    InitiateConnection();
                    AddMarkedFilestoRestore();
                }
                else
                {
                    // If ClientDB is still null, Path.Combine throws ArgumentNullException, which
                    // the outer catch logs as an error in jalriLin().
                    if (File.Exists(Path.Combine(ClientDB, @"rbicon.ico")))
                    {
                        this.Icon = new Icon(Path.Combine(ClientDB, @"rbicon.ico"));
                    }
                }
            }
            catch (Exception ex)
            {
                Restore.UIControls.Manager.WriteLog("ERROR in jalriLin(): " + ex.Message, 3);
            }
        }

        /// <summary>
        /// Plain accessor over _DBPath. Setting it after InitiateConnection has run has no effect
        /// on the already-built _ConnString.
        /// </summary>
        public string DBPath
        {
            get
            {
                return _DBPath;
            }
            set
            {
                _DBPath = value;
            }
        }

        /// <summary>
        /// Setting this before getConnection runs makes getConnection use the given string instead
        /// of building one. InitiateConnection rebuilds it from the Manager settings for MSSQL or
        /// MDB types.
        /// </summary>
        public string ConnectionString
        {
            get
            {
                return _ConnString;
            }

            set
            {
                _ConnString = value;
            }
        }

        /// <summary>
        /// On form load, recomputes the culture file and title through LoadCustomizedText. Its
        /// true/false result is ignored here.
        /// </summary>
        private void jalriLin_Load(object sender, System.EventArgs e)
        {
            LoadCustomizedText();
        }
        
        /// <summary>
        /// Handles the control's request for file details: a null RestoreList is ignored. Otherwise
        /// the list is filled by the MDB or SQL routine, chosen by Manager.DBType, and handed back
        /// to the control.
        /// </summary>
        private void GarleVikUI_FileInfoRequested(object sender, Restore.UIControls.FileEventArgs e)
        {
            Restore.UIControls.Manager.WriteLog("CALLING - GarleVikUI_FileInfoRequested()...", 3);
            Restore.UIControls.cRestore selRestore = null;
            Restore.UIControls.cRestore newRestore = e.RestoreList;
            if (newRestore != null)
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    selRestore = PopulateRestore(newRestore);
                }
                else
                {
                    selRestore = PopulateRestore_SQLDB(newRestore);
                }
                // Silent mode hands the result straight to UpdateFileInformation. The interactive
                // form goes through UpdateFileDelegate instead.
                if (bSilentInterface == true)
                {
                    GarleVikUI.UpdateFileInformation(selRestore);
                }
                else
                {
                    GarleVikUI.UpdateFileDelegate(selRestore);
                }
            }
        }

        /// <summary>
        /// Interactive setup, run when the control loads. It connects, lists backup sets, sets date
        /// bounds, then checks for files marked by an earlier run and either resumes them or clears
        /// the marks.
        /// </summary>
        private void GarleVikUI_Load(object sender, System.EventArgs e)
        {
            ArrayList arrList;
            int i;
            DateTime minDate = new DateTime();
            DateTime maxDate = new DateTime();
            Restore.UIControls.Manager.WriteLog("Calling - GarleVikUI_Load()...", 3);
            bSwitchDelete = true;
            // "All" is added before the catalog's set names so it is the first entry in the list.
            GarleVikUI.AddBackupset("All");

            // Must come before getBackupsets, getBackupDate and MarkedForRestore, which query the
            // catalog through the connection state set up here.
            InitiateConnection();

            arrList = getBackupsets();
            for (i = 0; i < arrList.Count; i++)
            {
                GarleVikUI.AddBackupset(arrList[i].ToString());
            }
            // The two getBackupDate results are passed to both FromDate and ToDate, each with the
            // same boolean flag that produced it.
            minDate = getBackupDate(true);
            maxDate = getBackupDate(false);

            GarleVikUI.FromDate(minDate, true);
            GarleVikUI.FromDate(maxDate, false);
            GarleVikUI.ToDate(minDate, true);
            GarleVikUI.ToDate(maxDate, false);

            // Manager.ResumeRestore is only true during the prompt and resumed search below. It is
            // cleared at the end whatever the user answers.
            Restore.UIControls.Manager.ResumeRestore = MarkedForRestore();
            Restore.UIControls.Manager.WriteLog("Resuming Delete :" + Restore.UIControls.Manager.ResumeRestore.ToString());
            if (Restore.UIControls.Manager.ResumeRestore)
            {
                // With a language file, the prompt and Yes/No captions come from the INI "delete"
                // or "restore" and "progress" sections, with English defaults. Without one, the
                // same English strings are used directly.
                if (bLoadCustom)
                {
                    if (bSwitchDelete)
                    {
                        sMsg1 = GetIniFileString(langfile, "delete", "Msg4", "You have some files marked for Delete, Do you want to load those files?");
                        sMsg2 = GetIniFileString(langfile, "delete", "Msg5", "Resume Delete");
                    }
                    else
                    {
                        sMsg1 = GetIniFileString(langfile, "restore", "Msg4", "You have some files marked for Restore, Do you want to load those files?");
                        sMsg2 = GetIniFileString(langfile, "restore", "Msg5", "Resume Restore");
                    }
                    BUT_YES = GetIniFileString(langfile, "progress", "btnYes", "Yes");
                    BUT_NO = GetIniFileString(langfile, "progress", "btnNo", "No");
                }
                else
                {
                    if (bSwitchDelete)
                    {
                        sMsg1 = "You have some files marked for Delete, Do you want to load those files?";
                        sMsg2 = "Resume Delete";
                    }
                    else
                    {
                        sMsg1 = "You have some files marked for Restore, Do you want to load those files?";
                        sMsg2 = "Resume Restore";
                    }
                    BUT_YES = "Yes";
                    BUT_NO = "No";
                }

                // The BUT_YES and BUT_NO captions are only applied to this box if DialogHookProc
                // is installed as a CBT hook when it opens.
                System.Windows.Forms.DialogResult ret = System.Windows.Forms.MessageBox.Show(sMsg1, sMsg2, System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button3);
                if (ret == System.Windows.Forms.DialogResult.Yes)
                {
                    // SChecked is raised only while the resumed search runs and is cleared again
                    // after the if/else.
                    Restore.UIControls.colRestore.SChecked = true;
                    Restore.UIControls.Manager.WriteLog("Resuming Delete Operation.....", 3);
                    // Preselects the backup set when all marked rows belong to a single set,
                    // before searching.
                    getBackupSetNameWhileResume();
                    if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                    {
                        // The MDB search passes "-1" and the SQL Server search passes "1". These
                        // are the two Delete-column values the query in
                        // getBackupSetNameWhileResume treats as marked. A DBType that is neither
                        // starts no search.
                        GarleVikUI.SearchFiles("-1", 0);
                        Restore.UIControls.Manager.WriteLog("Resuming Delete Operation(1).....", 3);
                    }
                    else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                    {
                        GarleVikUI.SearchFiles("1", 0);
                        Restore.UIControls.Manager.WriteLog("Resuming Delete Operation(2).....", 3);

                    }
                }
                else
                {
                    // Choosing No clears the existing marks instead of loading them.
                    ResetMarkedFiles();
                }
                Restore.UIControls.colRestore.SChecked = false;
                Restore.UIControls.Manager.ResumeRestore = false;
            }
            // bSwitchDelete was set true above, so this always sets the fixed English delete
            // title, replacing any localized title set earlier.
            if (bSwitchDelete)
            {
                this.Text = "Select Files to Delete";
            }
            else
            {
                this.Text = "Select Files to Restore";
            }

        }

        /// <summary>
        /// Finds the backup set of files already marked in the catalog and, when there is exactly
        /// one, selects it in the control. Query failures are logged, not thrown.
        /// </summary>
        private void getBackupSetNameWhileResume()
        {
            DataSet BackupSetDS = new DataSet();
            string sBackupSetName = "";
            try
            {
                Restore.UIControls.Manager.WriteLog("CALLING getBackupSetNameWhileResume()...");
                // Distinct set names among rows whose Delete column is -1 or 1, covering both
                // marker values used by the two search calls in GarleVikUI_Load.
                string cmdText = "SELECT Distinct(SetName) FROM FullCatalog WHERE [Delete] = -1 OR [Delete]=1";
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        // Each provider branch opens a fresh connection from _ConnString, so
                        // InitiateConnection must already have built it. The using block disposes
                        // the connection even if Fill throws.
                        using (OleDbConnection objConn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand objCommand = new OleDbCommand(cmdText, objConn);
                            objConn.Open();
                            OleDbDataAdapter da = new OleDbDataAdapter();
                            da.SelectCommand = objCommand;
                            da.Fill(BackupSetDS);
                            objConn.Close();
                            objCommand = null;
                        }
                    }
                    catch (Exception exc)
                    {
                        Manager.WriteLog("Excp(getBackupSetNameWhileResume) - " + exc.Message);
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection objConn = new SqlConnection(_ConnString))
                        {
                            SqlCommand objCommand = new SqlCommand(cmdText, objConn);
                            objConn.Open();
                            SqlDataAdapter da = new SqlDataAdapter();
                            da.SelectCommand = objCommand;
                            da.Fill(BackupSetDS);
                            objConn.Close();
                            objCommand = null;
                        }
                    }
                    catch (Exception exc)
                    {
                        Manager.WriteLog("Excp(getBackupSetNameWhileResume) - " + exc.Message);
                    }

                }
            }
            catch (Exception exc)
            {
                Manager.WriteLog("Excp(getBackupSetNameWhileResume) - " + exc.Message);
            }
            try
            {
                if (BackupSetDS != null)
                {
                    // Exactly one row means one backup set. Zero or several rows leave the
                    // control's set selection untouched. If the query failed, the DataSet has no
                    // table, and Tables[0] throws into the catch below.
                    if (BackupSetDS.Tables[0].Rows.Count == 1)
                    {
                        sBackupSetName = Convert.ToString(BackupSetDS.Tables[0].Rows[0]["SetName"]);
                        if (!string.IsNullOrEmpty(sBackupSetName))
                        {
                            GarleVikUI.setBackupSet(sBackupSetName);
                        }
                    }
                }
                BackupSetDS = null;
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(getBackupSetNameWhileResume) - " + ex.Message);
            }
        }
        

        /// <summary>
        /// The control's Cancelled event closes the whole form.
        /// </summary>
        private void GarleVikUI_Cancel(object sender, System.EventArgs e)
        {
            Restore.UIControls.Manager.WriteLog("Calling - GarleVikUI_Cancel()...", 3);
            this.Close();
        }

        /// <summary>
        /// CBT hook procedure that renames message-box buttons as the box activates. wParam is the
        /// handle of the window being activated.
        /// </summary>
        public int DialogHookProc(int nCode, System.IntPtr wParam, System.IntPtr lParam)
        {
            // The hook contract requires a negative code to be passed on unprocessed.
            if (nCode < 0)     // do not process message 
                return CallNextHookEx(_hook, nCode, wParam, lParam);
            switch (nCode)
            {
                case (int)HCBT_ACTIVATE:   // change button names 
                    {
                        // Each standard button ID is renamed. IDs not present in the dialog make
                        // SetDlgItemText fail without effect, so one pass covers every button
                        // layout.
                        SetDlgItemText(wParam, ID_BUT_OK, BUT_OK);
                        SetDlgItemText(wParam, ID_BUT_CANCEL, BUT_CANCEL);
                        SetDlgItemText(wParam, ID_BUT_ABORT, BUT_ABORT);
                        SetDlgItemText(wParam, ID_BUT_RETRY, BUT_RETRY);
                        SetDlgItemText(wParam, ID_BUT_IGNORE, BUT_IGNORE);
                        SetDlgItemText(wParam, ID_BUT_YES, BUT_YES);
                        SetDlgItemText(wParam, ID_BUT_NO, BUT_NO);
                        break;
                    }
                default:
                    break;
            }
            // Every handled code is still forwarded so other hooks in the chain run.
            return CallNextHookEx(_hook, nCode, wParam, lParam);
        }

        /// <summary>
        /// Returns an opened OLE DB connection, or null on any failure. The failure is logged and,
        /// in interactive mode, also shown in a message box. The caller owns and must close the
        /// returned connection.
        /// </summary>
        private OleDbConnection getConnection()
        {
            Restore.UIControls.Manager.WriteLog("Calling - GetConnection()...", 3);
            OleDbConnection cnn;
            try
            {
                // The string is built only when none exists, so a value set through
                // ConnectionString or by InitiateConnection is reused as is.
                if (_ConnString == null)
                {
                    if (_DBPath == null)
                        _DBPath = @"C:\Program Files\QuadaVio\backup.mdb";
                    if (intDBType == Manager.eDataBaseType.MDB)
                    {
                        _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    }
                    else if (intDBType == Manager.eDataBaseType.MSSQL)
                    {
                        // SQL Server is reached through the SQLOLEDB provider here. With a user
                        // name, the stored user and password are placed in the string; otherwise
                        // Windows integrated security is used.
                        if (!string.IsNullOrEmpty(sDBUser))
                        {
                            _ConnString = "Provider=SQLOLEDB;Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";UserId=" + sDBUser + ";Password=" + sDBPass + ";";
                        }
                        else
                        {
                            _ConnString = "Provider=SQLOLEDB;Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;";
                        }
                    }
                }
                cnn = new OleDbConnection(_ConnString);
                cnn.Open();
            }
            catch (Exception excp)
            {
                Restore.UIControls.Manager.WriteLog("Error in GetConnection():" + excp.Message, 0);
                if (bSilentInterface == true)
                {
                    Restore.UIControls.Manager.WriteLog("ERROR in establishing connection to the database " + excp.Message, 0);
                }
                else
                {
                    MessageBox.Show("ERROR in establishing connection to the database " + excp.Message);
                }
                cnn = null;
            }
            return cnn;
        }

        /// <summary>
        /// Starts the control's delete operation through Delete_Start.
        /// </summary>
        public void Start_Restore()
        {
            Restore.UIControls.Manager.WriteLog("Calling - Start_Restore()...", 3);
            this.GarleVikUI.Delete_Start();
        }

        /// <summary>
        /// Reads a flag and its path from the Settings key. Example: strKey "X" reads value "X" and
        /// value "XPath", and returns true only if "X" is "true" in any letter case.
        /// </summary>
        private bool GetLocalBackupPath(ref string strPath, string strKey)
        {
            bool bLocalized = false;
            string localVal = null;
            try
            {
                RegistryKey LocalKey = Registry.LocalMachine;
                RegistryKey SettingsKey = LocalKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                try
                {
                    localVal = SettingsKey.GetValue(strKey).ToString();
                    if (localVal.ToLower() == "true")
                    {
                        bLocalized = true;
                    }
                    else
                    {
                        bLocalized = false;
                    }
                    strPath = SettingsKey.GetValue(strKey + "Path").ToString();
                }
                catch (Exception)
                {
                    // Any missing value or key lands here, clearing strPath to "" and returning
                    // false.
                    bLocalized = false;
                    strPath = "";
                }
            }
            catch (Exception)
            {
            }
            return bLocalized;
        }
        
        /// <summary>
        /// Returns the raw registry string for strKey, mapping an empty or missing value to "0".
        /// </summary>
        private string GetRestoreOverrideStatus(string strKey)
        {
            string strVal = null;
            try
            {
                RegistryKey LocalKey = Registry.LocalMachine;
                RegistryKey SettingsKey = LocalKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                try
                {
                    strVal = SettingsKey.GetValue(strKey).ToString();
                    if (strVal == "")
                    {
                        strVal = "0";
                    }
                }
                catch (Exception)
                {
                    strVal = "0";
                }
            }
            catch (Exception)
            {
            }
            return strVal;
        }

        /// <summary>
        /// Prefixes a leading slash to a relative path, for example "data" becomes "/data". An
        /// empty string is returned unchanged.
        /// </summary>
        public string FirstSlash(string strPath)
        {
            string strRet = null;
            if (strPath != "")
            {
                if (strPath.StartsWith("/"))
                {
                    strRet = strPath.Substring(0, strPath.Length - 2);
                }
                else
                {
                    strRet = "/" + strPath;
                }
            }
            else
            {
                strRet = strPath;
            }
            return strRet;
        }

        /// <summary>
        /// Looks up key c in the "Culture Info" section of cinfo.ini in the ClientDB folder.
        /// Returns "" on a missing registry value or any other exception.
        /// </summary>
        public string GetCultureCode(string c)
        {
            try
            {
                RegistryKey LocalKey = Registry.LocalMachine;
                RegistryKey SettingsKey = LocalKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                string ClientDB = SettingsKey.GetValue("ClientDB").ToString();
                string inifilepath = GarleVikUI.AppendBS(ClientDB) + "cinfo.ini";
                FileInfo fileInf = new FileInfo(inifilepath);
                return GetIniFileString(fileInf.FullName, "Culture Info", c, "");
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Reads one INI value into a 1024-character buffer and keeps the text before the first
        /// NUL. If the call throws, for example during marshaling, "" is returned instead of
        /// defaultValue.
        /// </summary>
        private static string GetIniFileString(string iniFile, string category, string key, string defaultValue)
        {
            string ret = null;
            try
            {
                ret = new string(' ', 1024);
                GetPrivateProfileString(category, key, defaultValue, ret, 1024, iniFile);
                return ret.Split('\0')[0];
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Builds ClientDB\Culture\&lt;lang&gt;\&lt;lang&gt;.ini. For lang "French" that is
        /// ...\Culture\French\French.ini. Returns null when the file does not exist and "" on a
        /// registry error. Callers test both null and File.Exists, so both cases mean no language
        /// file.
        /// </summary>
        public string GetLangFilePath(string lang)
        {
            string inifilepath = null;
            try
            {
                RegistryKey LocalKey = Registry.LocalMachine;
                RegistryKey SettingsKey = LocalKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                string ClientDB = SettingsKey.GetValue("ClientDB").ToString();
                string sLangPath = GarleVikUI.AppendBS(GarleVikUI.AppendBS(ClientDB) + "Culture\\" + lang) + lang + ".ini";
                if (System.IO.File.Exists(sLangPath))
                {
                    inifilepath = sLangPath;
                }
            }
            catch (Exception)
            {
                return "";
            }
            return inifilepath;
        }

        /// <summary>
        /// Set by the constructors and LoadCustomizedText when a culture INI exists. Left unchanged
        /// for "English US", so it stays false on a new instance in that case.
        /// </summary>
        bool bLoadCustom = false;
        /// <summary>
        /// Re-detects the language file and sets the form title from it, returning false if
        /// anything throws, for example a missing Culture value.
        /// </summary>
        public bool LoadCustomizedText()
        {
            try
            {
                Restore.UIControls.Manager.WriteLog("Calling - LoadCustomizedText()...", 3);
                RegistryKey LocalKey = Registry.LocalMachine;
                RegistryKey SettingsKey = LocalKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                gCulture = SettingsKey.GetValue("Culture").ToString();
                if (gCulture != null)
                {
                    if (gCulture != "English US")
                    {
                        langfile = GetLangFilePath(gCulture);
                        if ((langfile != null) && (System.IO.File.Exists(langfile)))
                        {
                            bLoadCustom = true;
                        }
                        else
                        {
                            bLoadCustom = false;
                        }
                    }
                }

                // bSwitchDelete is true on every path shown, so the "delete" title is chosen, with
                // the English default when langfile is null.
                if (bSwitchDelete)
                {
                    this.Text = GetIniFileString(langfile, "delete", "Title", "Select Files To Delete");
                }
                else
                {
                    this.Text = GetIniFileString(langfile, "restore", "Title", "Select Files To Restore");
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns true only when the registry value is "true" ignoring case. A missing value,
        /// missing key or any other text gives false.
        /// </summary>
        public bool GetSwitchDeleteStatus(string strKey)
        {
            string localVal = null;
            try
            {
                RegistryKey LocalKey = Registry.LocalMachine;
                RegistryKey SettingsKey = LocalKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                try
                {
                    localVal = SettingsKey.GetValue(strKey).ToString();
                    if (localVal.ToLower() == "true")
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                catch (Exception)
                {
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Computed once, from getBRefPath plus "BitBackup", then cached. Later calls return the
        /// cached path even if the base path would now differ.
        /// </summary>
        private string getPatchRefPath()
        {
            if (_sPatchRefPath == null)
            {
                _sPatchRefPath = Path.Combine(getBRefPath(), "BitBackup");
            }
            return _sPatchRefPath;
        }

        /// <summary>
        /// Rebuilds _ConnString from the Manager statics and opens oleDB for MDB or sqlConn for
        /// MSSQL. Errors are only logged, so callers continue with an unopened connection field.
        /// </summary>
        private void InitiateConnection()
        {
            try
            {
                Restore.UIControls.Manager.WriteLog("CALLING InitiateConnection(Ctrl)...");
                try
                {
                    // The fields are refreshed from Manager, so values published by the
                    // constructors, or set on Manager elsewhere, decide the connection.
                    intDBType = Restore.UIControls.Manager.DBType;
                    sDBServer = Restore.UIControls.Manager.DBServer;
                    sDBDatabase = Restore.UIControls.Manager.DBName;
                    sDBUser = Restore.UIControls.Manager.DBUser;
                    sDBPass = Restore.UIControls.Manager.DBPass;
                    _DBPath = Restore.UIControls.Manager.DBPath;
                    Restore.UIControls.Manager.WriteLog("intDBType - " + intDBType.ToString());
                    Restore.UIControls.Manager.WriteLog("sDBServer - " + sDBServer);
                    Restore.UIControls.Manager.WriteLog("sDBDatabase - " + sDBDatabase);
                    Restore.UIControls.Manager.WriteLog("sDBUser - " + sDBUser);
                    Restore.UIControls.Manager.WriteLog("sDBPass - " + (string.IsNullOrEmpty(sDBPass) ? "" : "****"));
                    Restore.UIControls.Manager.WriteLog("_DBPath - " + _DBPath);
                    if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                    {
                        // SqlClient format, not OLE DB. Integrated security with MARS is the
                        // default, and it is replaced by a user/password string whenever DBUser is
                        // non-empty.
                        _ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI; MultipleActiveResultSets=true;";
                        if (!string.IsNullOrEmpty(sDBUser))
                        {
                            _ConnString = "Data Source=" + sDBServer + ";user id=" + sDBUser + ";password=" + sDBPass + ";Initial Catalog=" + sDBDatabase + ";";
                        }
                    }
                    else
                    {
                        if (_DBPath == null)
                            _DBPath = @"C:\Program Files\QuadaVio\backup.mdb";
                        if (intDBType == Manager.eDataBaseType.MDB)
                        {
                            _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                        }


                    }
                }
                catch (Exception exc)
                {
                    Restore.UIControls.Manager.WriteLog("Error - " + exc.Message);
                }
                Restore.UIControls.Manager.WriteLog("DBType - " + Restore.UIControls.Manager.DBType.ToString());

                // Fallback for when the block above threw before building a string. If intDBType
                // is not MDB either, _ConnString stays null and ToString below throws into the
                // outer catch.
                if (_ConnString == null)
                {
                    if (_DBPath == null)
                        _DBPath = @"C:\Program Files\QuadaVio\backup.mdb";
                    if (intDBType == Manager.eDataBaseType.MDB)
                    {
                        _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    }
                }
                string sLogConnString = _ConnString.ToString();
                // Every occurrence of the password text is masked before logging. For example,
                // with DBPass "abc", "password=abc;" is logged as "password=****;".
                if (!string.IsNullOrEmpty(sDBPass))
                {
                    sLogConnString = sLogConnString.Replace(sDBPass, "****");
                }
                Restore.UIControls.Manager.WriteLog("ConnString - " + sLogConnString);
                // The connection is picked by Manager.DBType, not intDBType. Any other type opens
                // neither field.
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    oleDB = new OleDbConnection(_ConnString);
                    oleDB.Open();
                    Restore.UIControls.Manager.WriteLog("oleDB opened.");
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    sqlConn = new SqlConnection(_ConnString);
                    sqlConn.Open();
                    Restore.UIControls.Manager.WriteLog("sqlConn opened.");
                }
            }
            catch (Exception excp)
            {
                Restore.UIControls.Manager.WriteLog("ERROR in InitiateConnection(Ctrl) - " + excp.Message);
            }
        }

    }
    #endregion
}
