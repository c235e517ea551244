/*
 * Runs a restore window whose constructors copy client settings from the local-machine registry
 * into fields and into static Manager properties, which later code reads. In interactive mode the
 * form's load handler fills the backup-set list, opens the database and offers to resume files
 * already marked for restore. In silent mode the constructor itself connects and queues the marked
 * files. Events raised by the GarleVikUI control drive per-file lookups against Access or SQL
 * Server and the work after a restore, which moves virtual-machine files into a folder layout.
 * Translated text comes from INI files found through the registry's Culture value and read with
 * the Win32 profile API.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Restore.UIControls;
using Microsoft.Experimental.IO;

using System.Runtime.InteropServices;

namespace CalbeZo
{
    public partial class calbeZo : System.Windows.Forms.Form
    {
        /// <summary>
        /// Same settings path under Wow6432Node, the 32-bit registry view on 64-bit Windows; the
        /// load handler looks here first for DisAES256.
        /// </summary>
        private const string REG_CLIENT_SETTINGS_64 = "Software\\Wow6432Node\\FennoVik, Inc.\\QuadaVio\\Settings";
        private OleDbConnection oleDB;
        private SqlConnection sqlConn;
        private RestoreUIControl GarleVikUI;
        public string _DBPath;
        private string _ConnString;
        private System.ComponentModel.IContainer components;
        private string _sPatchRefPath = null;
        private string _sRefPath = null;
        private bool bResumeRestore = false;
        private bool bSilentInterface = false;
        private bool bRestoreFinished = false;
        /// <summary>
        /// Starts as the Access type, so a missing or unreadable DBType value leaves the Access
        /// path in effect.
        /// </summary>
        private int intDBType = Manager.eDataBaseType.MDB;
        private string sDBDatabase;
        private string sDBServer;
        private string sDBUser;
        private string sDBPass;
        string gCulture;
        string langfile;
        string sMsg1;
        string sMsg2 = "";
        private bool bLoadCustom = false;
        int intFleCNT = 0;
        static string strFName = null;
        private Dart.PowerTCP.Ftp.Ftp ftp1;

        /// <summary>
        /// Win32 call that stops Windows from replacing a window that has stopped responding with a
        /// frozen "ghost" copy.
        /// </summary>
        [DllImport("user32.dll", EntryPoint = "DisableProcessWindowsGhosting")]
        public static extern void DisableProcessWindowsGhosting();

        /// <summary>
        /// Win32 INI reader: fills lpReturnString with the value found, or with lpDefault if the
        /// section or key is absent, and returns the count of characters copied.
        /// </summary>
        [DllImport("KERNEL32.DLL", EntryPoint = "GetPrivateProfileStringW", ExactSpelling = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
        public static extern int GetPrivateProfileString(
            string lpAppName,
            string lpKeyName,
            string lpDefault,
            string lpReturnString,
            int nSize,
            string lpFilename);

        /// <summary>
        /// Win32 INI writer; it creates the file, section or key when they do not yet exist.
        /// </summary>
        [DllImport("KERNEL32.DLL", EntryPoint = "WritePrivateProfileStringW", ExactSpelling = true, CharSet = System.Runtime.InteropServices.CharSet.Unicode, SetLastError = true, CallingConvention = System.Runtime.InteropServices.CallingConvention.StdCall)]
        public static extern int WritePrivateProfileString(
            string lpAppName,
            string lpKeyName,
            string lpString,
            string lpFilename);

        /// <summary>
        /// Interactive constructor: builds the designer controls, then reads the settings. It never
        /// opens a database; that happens in the form's load handler.
        /// </summary>
        public calbeZo()
        {
            try
            {
                try
                {
                    InitializeComponent();
                }
                catch (Exception ex)
                {
                    throw ex;
                }
                // Centers the window until GarleVikUI_Load later resizes it to nearly the full
                // screen.
                this.StartPosition = FormStartPosition.CenterScreen;
                // Opens HKLM of the local machine. A missing settings key gives a null rk, and the
                // outer empty catch swallows the failure, leaving the form partly set up.
                RegistryKey adminBase = Registry.LocalMachine;
                RegistryKey rk = adminBase.OpenSubKey(REG_CLIENT_SETTINGS);
                string sClientDBPath = rk.GetValue("ClientDB").ToString();
                _DBPath = System.IO.Path.Combine(sClientDBPath, "backup.mdb");

                // The icon is optional and is used only if rbicon.ico sits in the client database
                // folder.
                if (System.IO.File.Exists(System.IO.Path.Combine(sClientDBPath, "rbicon.ico")))
                {
                    this.Icon = new Icon(System.IO.Path.Combine(sClientDBPath, "rbicon.ico"));
                }
                try
                {
                    // A missing DBType value reaches Convert.ToInt32 as null and gives 0. Only a
                    // value that cannot be converted falls into the catch.
                    intDBType = Convert.ToInt32(rk.GetValue("DBType"));
                }
                catch (Exception ex) { intDBType = Manager.eDataBaseType.MDB; }
                try
                {
                    // The four values are read as a group: if any one is missing, ToString on null
                    // throws and all four are reset to "", including any already read.
                    sDBDatabase = rk.GetValue("DBName").ToString();
                    sDBServer = rk.GetValue("DBServer").ToString();
                    sDBUser = rk.GetValue("DBUser").ToString();
                    sDBPass = rk.GetValue("DBPass").ToString();
                }
                catch
                {
                    sDBDatabase = "";
                    sDBServer = "";
                    sDBUser = "";
                    sDBPass = "";
                }
                // A missing Culture value throws here, so the Manager properties below are never
                // set and the failure is swallowed silently.
                gCulture = rk.GetValue("Culture").ToString();

                // Shares the settings through static Manager properties, so every later reader
                // sees the values of the form built last.
                Manager.DBServer = sDBServer;
                Manager.DBName = sDBDatabase;
                Manager.DBUser = sDBUser;
                Manager.DBPass = sDBPass;
                Manager.DBType = intDBType;
                Manager.DBPath = _DBPath;
                // For "English US", bLoadCustom keeps its false default and langfile stays null.
                if (gCulture != null && gCulture != "English US")
                {
                    langfile = GetLangFilePath(gCulture);
                    if (langfile != null && System.IO.File.Exists(langfile))
                        bLoadCustom = true;
                    else
                        bLoadCustom = false;
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Constructor for both modes. When bSilent is true it builds controls through
        /// InitializeControls with the redirect path instead of the designer layout, and it starts
        /// the connection and the marked-file queue itself.
        /// </summary>
        public calbeZo(bool bSilent, string strRedirectPath)
        {
            string sClientDBPath = null;
            try
            {
                bSilentInterface = bSilent;
                if (bSilent)
                {
                    InitializeControls(bSilent, strRedirectPath);
                }
                else
                    InitializeComponent();

                // A missing settings key makes rk null, and the inner catch then skips all culture
                // and database settings; the silent branch below still runs.
                RegistryKey adminBase = Registry.LocalMachine;
                RegistryKey rk = adminBase.OpenSubKey(REG_CLIENT_SETTINGS);
                // A failure reading ClientDB skips the rest of this block, so Manager keeps
                // whatever values it held before.
                try
                {
                    sClientDBPath = rk.GetValue("ClientDB").ToString();
                    _DBPath = System.IO.Path.Combine(sClientDBPath, "backup.mdb");
                    try
                    {
                        gCulture = rk.GetValue("Culture").ToString();
                        if (gCulture != null && gCulture != "English US")
                        {
                            langfile = GetLangFilePath(gCulture);
                            if (langfile != null && System.IO.File.Exists(langfile))
                                bLoadCustom = true;
                            else
                                bLoadCustom = false;
                        }
                        // Translated captions are applied here only when a language file exists.
                        // Interactive forms also call LoadCustomizedText from their Load event.
                        if (bLoadCustom)
                            LoadCustomizedText();
                    }
                    catch (Exception ex) { }
                    try
                    {
                        intDBType = Convert.ToInt32(rk.GetValue("DBType"));
                    }
                    catch (Exception ex) { intDBType = Manager.eDataBaseType.MDB; }
                    try
                    {
                        sDBDatabase = rk.GetValue("DBName").ToString();
                        sDBServer = rk.GetValue("DBServer").ToString();
                        sDBUser = rk.GetValue("DBUser").ToString();
                        sDBPass = rk.GetValue("DBPass").ToString();
                    }
                    catch
                    {
                        sDBDatabase = "";
                        sDBServer = "";
                        sDBUser = "";
                        sDBPass = "";
                    }

                    Manager.DBServer = sDBServer;
                    Manager.DBName = sDBDatabase;
                    Manager.DBUser = sDBUser;
                    Manager.DBPass = sDBPass;
                    Manager.DBType = intDBType;
                    Manager.DBPath = _DBPath;
                }
                catch (Exception ex) { }

                // Silent mode has no Load event to rely on, so it connects and queues the marked
                // files right away.
                if (bSilent)
                {
                    InitiateConnection();
                    AddMarkedFilestoRestore();
                }
                else
                {
                    // If ClientDB was never read, Path.Combine gets null and throws
                    // ArgumentNullException, which the outer catch logs.
                    if (System.IO.File.Exists(System.IO.Path.Combine(sClientDBPath, "rbicon.ico")))
                    {
                        this.Icon = new Icon(System.IO.Path.Combine(sClientDBPath, "rbicon.ico"));
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in calbeZo in calbeZo(), Error: " + ex.Message, 0);
            }
        }

        /// <summary>
        /// Reads and writes the same field the constructors fill with ClientDB plus backup.mdb.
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
        /// Backing field is rebuilt from the registry whenever InitiateConnection_OLD runs.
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
        /// Load handler for the interactive form. It resizes the window, rereads the culture and
        /// the DisAES256 setting, connects, lists the backup sets, then handles any pending resume
        /// before clearing the resume flags.
        /// </summary>
        private void GarleVikUI_Load(object sender, System.EventArgs e)
        {
            // Leaves a 10-pixel margin in width and 50 in height; for example, a 1920×1080 screen
            // gives a 1910×1030 window.
            this.Width = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - 10;
            this.Height = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - 50;
            Manager.WriteLog("CALLING GarleVikUI_Load()...");

            // The culture is read again here, so a change in the registry after construction takes
            // effect on load.
            RegistryKey adminBase = Registry.LocalMachine;
            RegistryKey rk = adminBase.OpenSubKey(REG_CLIENT_SETTINGS);
            gCulture = rk.GetValue("Culture").ToString();
            if (gCulture != null && gCulture != "English US")
            {
                langfile = GetLangFilePath(gCulture);
                if (langfile != null && System.IO.File.Exists(langfile))
                    bLoadCustom = true;
                else
                    bLoadCustom = false;
            }

            // "All" is added first so it comes before the sets loaded from the database.
            GarleVikUI.AddBackupset("All");

            //************ DIS 256 BIT CODE **********************//

            Manager.DisAES256 = "False"; // Set it to false all the time
            RegistryKey adminBase2 = Registry.LocalMachine;
            // Both keys are opened for writing, and GetValue falls back to "False" when the value
            // is missing.
            RegistryKey rkWow64 = adminBase2.OpenSubKey(REG_CLIENT_SETTINGS_64, true);
            if (rkWow64 != null)
            {
                Manager.DisAES256 = rkWow64.GetValue("DisAES256", "False").ToString();
            }
            else
            {
                // Used only when the 64-bit-view key does not exist.
                RegistryKey rkSettings = adminBase2.OpenSubKey(REG_CLIENT_SETTINGS, true);
                Manager.DisAES256 = rkSettings.GetValue("DisAES256", "False").ToString();
            }
            //************ DIS 256 BIT CODE --END- *************//

            InitiateConnection();

            // The connection has to be opened first, since the backup sets and marked files below
            // are read from the database.
            ArrayList arrBackupsets = getBackupsets();
            for (int i = 0; i < arrBackupsets.Count; i++)
            {
                GarleVikUI.AddBackupset(arrBackupsets[i].ToString());
            }

            // MarkedForRestore's result decides whether the resume prompt appears.
            Manager.ResumeRestore = MarkedForRestore();
            Manager.WriteLog("Resuming Restore :" + Manager.ResumeRestore.ToString());

            if (Manager.ResumeRestore)
            {
                if (bLoadCustom)
                {
                    sMsg1 = GetIniFileString(langfile, "restore", "Msg4", "You have some files marked for Restore, Do you want to load those files?");
                    sMsg2 = GetIniFileString(langfile, "restore", "Msg5", "Resume Restore");
                }
                else
                {
                    sMsg1 = "You have some files marked for Restore, Do you want to load those files?";
                    sMsg2 = "Resume Restore";
                }
                // On Yes, the loading window shows while the tree is bound, and closes once binding
                // returns.
                if (MessageBox.Show(sMsg1, sMsg2, MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    // The checked flag is set before binding so the tree loads with the marked
                    // files selected; it is cleared again once the prompt is handled.
                    colRestore.SChecked = true;
                    frmLoading loadingForm = new frmLoading();
                    loadingForm.Show();
                    GarleVikUI.Bind_Treeview(0, false, "", DateTime.Now, DateTime.Now, false, true, "", "", "-1");
                    loadingForm.Close();
                }
                else
                {
                    // Declining clears the resume mask and unmarks every file, so the prompt does
                    // not come back on the next start.
                    GarleVikUI.strResumeMask = string.Empty;
                    ResetMarkedFiles();
                }
            }
            // Runs whatever the answer, so the resume state only affects the single Bind_Treeview
            // call above.
            colRestore.SChecked = false;
            Manager.ResumeRestore = false;
            GarleVikUI.strResumeMask = string.Empty;
        }
        /// <summary>
        /// Shows the loading window modally; unlike the modeless use in the load handler, this call
        /// blocks until the window closes.
        /// </summary>
        public void StartFileLoading()
        {
            frmLoading loadingForm = new frmLoading();
            loadingForm.ShowDialog();
        }

        private void GarleVikUI_Cancel(object sender, System.EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Handles the control's request for details on one file: looks up the full record in the
        /// database of the configured type and hands it back to the control.
        /// </summary>
        private void GarleVikUI_FileInfoRequested(object sender, FileEventArgs e)
        {
            cRestore fullRestore = null;
            cRestore requestedFile = e.RestoreList;
            Manager.WriteLog("CALLING GarleVikUI_FileInfoRequested()...");
            if (requestedFile != null)
            {
                // DBType 0 means Access (OLE DB) and 1 means SQL Server. Any other value leaves
                // fullRestore null, and null is then passed on.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                    fullRestore = PopulateRestore(requestedFile);
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                    fullRestore = PopulateRestore_forSQLDB(requestedFile);

                // Silent mode passes the record straight to UpdateFileInformation; interactive
                // mode goes through UpdateFileDelegate.
                if (bSilentInterface)
                    GarleVikUI.UpdateFileInformation(fullRestore);
                else
                    GarleVikUI.UpdateFileDelegate(fullRestore);
            }
        }

        /// <summary>
        /// Applies the translated window title when the form loads.
        /// </summary>
        private void calbeZo_Load_1(object sender, System.EventArgs e)
        {
            LoadCustomizedText();
        }

        /// <summary>
        /// Clears the restore mark on one file as soon as it finishes, so an interrupted run can
        /// resume with only the files still pending.
        /// </summary>
        private void GarleVikUI_FileRestoreFinished(object sender, FileIDEventArgs e)
        {
            long lRestoreID = 0;
            try
            {
                lRestoreID = e.FileID;
                // Only positive IDs are cleared, and errors are swallowed so a failed reset does
                // not stop the restore.
                if (lRestoreID > 0)
                    ResetMarkedFile(lRestoreID);
            }
            catch (Exception ex) { }
        }

        /// <summary>
        /// Runs after a whole restore. Silent mode unmarks every file; VM backups then have their
        /// disk files moved into folders rebuilt from the stored paths. bRestoreFinished is set
        /// only if all of it completes without an exception.
        /// </summary>
        private void GarleVikUI_RestoreFinished(object sender, System.EventArgs e)
        {
            try
            {
                if (bSilentInterface)
                    ResetMarkedFiles();

                // Hands dsLPaths256 to Manager, where MoveFilesToOrgLocation_ChnLoc reads it as
                // objds256.
                Manager.objds256 = dsLPaths256;

                Manager.WriteLog("Redirect Restore - " + Manager.sDPathNew.ToString(), 3);
                if (Manager.bSIsVMBackup)
                {
                    if (Manager.strVMBackupPath != "")
                    {
                        DataTable vmFiles = new DataTable();
                        vmFiles = GetVMFiles(Manager.strLPBSID);
                        if (vmFiles != null && vmFiles.Rows.Count > 0)
                        {
                            // The first column of each row holds an original file path.
                            for (int i = 0; i < vmFiles.Rows.Count; i++)
                            {
                                string strVMFolder = "";
                                string strVMFilePath = "";
                                strVMFolder = vmFiles.Rows[i].ItemArray[0].ToString();
                                // Removes the drive root from the path, e.g.
                                // "C:\VMs\Group\Vm1\disk.vhd" becomes "VMs\Group\Vm1\disk.vhd".
                                strVMFolder = strVMFolder.Replace(Path.GetPathRoot(strVMFolder), "");
                                // Removes "\" plus the name GarleVikUI.FileNameOnly gives for the
                                // path, leaving the folder part, e.g. "VMs\Group\Vm1".
                                strVMFolder = strVMFolder.Replace("\\" + GarleVikUI.FileNameOnly(strVMFolder), "");
                                // Puts the folder under the VM backup path, e.g.
                                // "D:\VMBak\VMs\Group\Vm1".
                                strVMFolder = Manager.AppendBS(Manager.strVMBackupPath) + strVMFolder;
                                // Takes the last folder of strVMFolder by cutting the leaf name off a
                                // copy and slicing from the last backslash left. Example:
                                // "D:\VM\Disks\Vm1" gives "\Disks", so strVMFilePath becomes
                                // strVMBackupPath + "\Disks".
                                strVMFilePath = Manager.strVMBackupPath + (strVMFolder.Substring(strVMFolder.Replace("\\" + strVMFolder.Substring(strVMFolder.LastIndexOf("\\"), (strVMFolder.Length - strVMFolder.LastIndexOf("\\"))).Replace("\\", ""), "").LastIndexOf("\\"), strVMFolder.Replace("\\" + strVMFolder.Substring(strVMFolder.LastIndexOf("\\"), (strVMFolder.Length - strVMFolder.LastIndexOf("\\"))).Replace("\\", ""), "").Length - strVMFolder.Replace("\\" + strVMFolder.Substring(strVMFolder.LastIndexOf("\\"), (strVMFolder.Length - strVMFolder.LastIndexOf("\\"))).Replace("\\", ""), "").LastIndexOf("\\")));
                                // Adds the last folder name, so the target keeps only the final
                                // two folders: "D:\VMBak\VMs\Group\Vm1" gives
                                // "D:\VMBak\Group\Vm1".
                                strVMFilePath = strVMFilePath + (strVMFolder.Substring(strVMFolder.LastIndexOf("\\"), (strVMFolder.Length - strVMFolder.LastIndexOf("\\"))));

                                // Rows whose rebuilt folder does not exist are skipped.
                                if (Directory.Exists(strVMFolder))
                                {
                                    if (!Directory.Exists(strVMFilePath))
                                        Directory.CreateDirectory(strVMFilePath);
                                    // A file with the same name lying directly under the backup
                                    // path is moved into its rebuilt folder. File.Move throws if
                                    // the target already exists, and that ends the whole loop
                                    // through the outer catch.
                                    if (File.Exists(Manager.AppendBS(Manager.strVMBackupPath) + GarleVikUI.FileNameOnly(vmFiles.Rows[i].ItemArray[0].ToString())))
                                        File.Move(Manager.AppendBS(Manager.strVMBackupPath) + GarleVikUI.FileNameOnly(vmFiles.Rows[i].ItemArray[0].ToString()), Manager.AppendBS(strVMFolder) + GarleVikUI.FileNameOnly(vmFiles.Rows[i].ItemArray[0].ToString()));
                                    // This call moves files rather than copying them, so after it
                                    // strVMFolder's files are gone. Subfolders are left behind as
                                    // empty shells.
                                    if (Directory.Exists(strVMFilePath))
                                        DirectoryCopy(strVMFolder, strVMFilePath, true);
                                }
                            }
                            // The Temp folder is deleted with all its subfolders, but only when it
                            // holds no files at its top level.
                            if (Directory.Exists(Manager.AppendBS(Manager.strVMBackupPath) + "Temp"))
                            {
                                string[] files = Directory.GetFiles(Manager.AppendBS(Manager.strVMBackupPath) + "Temp");
                                if (files.Length <= 0)
                                    Directory.Delete(Manager.AppendBS(Manager.strVMBackupPath) + "Temp", true);
                            }
                        }
                    }
                }
                // Reached only when every step above succeeds.
                bRestoreFinished = true;
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in GarleVikUI_RestoreFinished() : " + ex.Message, 0);
            }
        }

        /// <summary>
        /// Reads the database type, log flag, server and name from the registry, builds a
        /// connection string for SQL Server or Access, and opens the matching connection into
        /// sqlConn or oleDB. Failures are logged, and interactive mode also shows them in a message
        /// box.
        /// </summary>
        private void InitiateConnection_OLD()
        {
            try
            {
                Manager.WriteLog("CALLING InitiateConnection(Ctrl)...");
                try
                {
                    RegistryKey adminBase = Registry.LocalMachine;
                    RegistryKey rk = adminBase.OpenSubKey(REG_CLIENT_SETTINGS);
                    string sSwitchSQL = rk.GetValue("SwitchSQL").ToString();
                    Manager.WriteLog("_DBPath - " + _DBPath.ToString());
                    Manager.WriteLog("intDBType - " + intDBType.ToString());
                    Manager.WriteLog("sDBServer - " + sDBServer.ToString());
                    Manager.WriteLog("sDBDatabase - " + sDBDatabase.ToString());
                    Manager.WriteLog("sDEVLOG - " + Manager.sDEVLOG.ToString());
                    // A missing DBType value throws on ToString and sends control to the inner
                    // catch, which leaves _ConnString as it was.
                    if (String.IsNullOrEmpty(rk.GetValue("DBType").ToString()))
                        intDBType = Manager.eDataBaseType.MDB;
                    else
                        intDBType = Convert.ToInt32(rk.GetValue("DBType").ToString());
                    Manager.DBType = intDBType;

                    // The log flag is stored upper-cased.
                    if (String.IsNullOrEmpty(rk.GetValue("DLog").ToString()))
                        Manager.sDEVLOG = "";
                    else
                        Manager.sDEVLOG = rk.GetValue("DLog").ToString().ToUpper();

                    // Server and name from the registry replace the constructor values only when
                    // they are not empty.
                    if (intDBType == Manager.eDataBaseType.MSSQL) //MSSQL
                    {
                        Manager.WriteLog("STEP 1");
                        if (!String.IsNullOrEmpty(rk.GetValue("DBServer").ToString()))
                            sDBServer = rk.GetValue("DBServer").ToString();
                        if (!String.IsNullOrEmpty(rk.GetValue("DBName").ToString()))
                            sDBDatabase = rk.GetValue("DBName").ToString();
                        // Uses Windows authentication, so the stored user and password are not
                        // part of this string. MultipleActiveResultSets lets several readers stay
                        // open on one connection, and a timeout of 0 makes the attempt wait
                        // without limit.
                        _ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase
                          + ";Integrated Security=SSPI;MultipleActiveResultSets=true;Connection Timeout=0;";
                    }
                    else //MSAccess
                    {
                        Manager.WriteLog("STEP 2");
                        Manager.WriteLog("_DBPath  - " + _DBPath.ToString());
                        // Falls back to a fixed install path when the constructors never set one.
                        if (_DBPath == null)
                            _DBPath = "C:\\Program Files\\QuadaVio\\backup.mdb";

                        if (intDBType == Manager.eDataBaseType.MDB)
                            _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    }
                }
                catch (Exception ex)
                {
                    Manager.WriteLog("ERROR STEP 3");
                    Manager.WriteLog("Error - " + ex.Message);
                }

                Manager.WriteLog("DBType - " + Manager.DBType.ToString());

                // Second fallback, for when the registry block failed before building a string:
                // the default is Access at _DBPath or the fixed path.
                if (_ConnString == null)
                {
                    if (_DBPath == null)
                        _DBPath = "C:\\Program Files\\QuadaVio\\backup.mdb";

                    if (intDBType == Manager.eDataBaseType.MDB)
                        _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                }
                Manager.WriteLog("InitiateConnection() _ConnString - " + _ConnString.ToString());
                // The connection chosen follows Manager.DBType, which was set above from the same
                // registry value.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    //Connect to the Database
                    oleDB = new OleDbConnection(_ConnString);
                    oleDB.Open();
                    Manager.WriteLog("oleDB opened.");
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    sqlConn = new SqlConnection(_ConnString);
                    sqlConn.Open();
                    Manager.WriteLog("sqlConn opened.");
                }
            }
            catch (Exception Exc)
            {
                Manager.WriteLog("Error --- " + Exc.Message);
                // Silent mode has no user to show a dialog to, so the error only goes to the log.
                if (bSilentInterface)
                    Manager.WriteLog("Error in establishing connection to the database " + Exc.Message, 0);
                else
                    MessageBox.Show("Error in establishing connection to the database " + Exc.Message);
            }
        }

        /// <summary>
        /// Starts the restore held by the GarleVikUI control.
        /// </summary>
        public void Start_Restore()
        {
            GarleVikUI.Restore_Start();
        }

        /// <summary>
        /// A non-empty path without a leading slash gets one added, e.g. "dir/a" gives "/dir/a". An
        /// empty string comes back unchanged.
        /// </summary>
        public string FirstSlash(string strPath)
        {
            string strResult = null;
            if (strPath != "")
            {
                if (strPath.StartsWith("/"))
                    strResult = strPath.Substring(0, strPath.Length - 2);
                else
                    strResult = '/' + strPath;
            }
            else
                strResult = strPath;
            return strResult;
        }

        /// <summary>
        /// Looks up key c in the "Culture Info" section of cinfo.ini in the client database folder.
        /// A missing key gives "", and so does any exception, such as a missing settings key.
        /// </summary>
        public string GetCultureCode(string c)
        {
            try
            {
                string sClientDBPath;
                string inifilepath;
                RegistryKey adminBase = Registry.LocalMachine;
                RegistryKey rk = adminBase.OpenSubKey(REG_CLIENT_SETTINGS);
                sClientDBPath = rk.GetValue("ClientDB").ToString();
                inifilepath = GarleVikUI.AppendBS(sClientDBPath) + "cinfo.ini";
                System.IO.FileInfo fileInf = new System.IO.FileInfo(inifilepath);
                // FileInfo.FullName turns the built path into an absolute one before it is handed
                // to the Win32 reader.
                return CalbeZo.calbeZo.GetIniFileString(fileInf.FullName, "Culture Info", c, "");
            }
            catch (Exception e)
            {
                return "";
            }
        }

        /// <summary>
        /// Reads one INI value through GetPrivateProfileString and keeps the text before the first
        /// null character of the 1024-character buffer. Any exception gives "".
        /// </summary>
        private static string GetIniFileString(string iniFile, string category, string key, string defaultValue)
        {
            try
            {
                string s = new string(' ', 1024);
                GetPrivateProfileString(category, key, defaultValue, s, 1024, iniFile);
                return s.Split(new[] { '\0' })[0];
            }
            catch (Exception e)
            {
                return "";
            }
        }

        /// <summary>
        /// Builds ClientDB\Culture\&lt;lang&gt;\&lt;lang&gt;.ini using AppendBS. It returns that
        /// path only when the file exists, null when it does not, and "" on an exception; callers
        /// check both null and File.Exists, so either outcome means no translation.
        /// </summary>
        public string GetLangFilePath(string lang)
        {
            string inifilepath = null;
            try
            {
                RegistryKey adminBase = Registry.LocalMachine;
                RegistryKey rk = adminBase.OpenSubKey(REG_CLIENT_SETTINGS);
                string sClientDBPath = rk.GetValue("ClientDB").ToString();
                string sLangPath = GarleVikUI.AppendBS(GarleVikUI.AppendBS(sClientDBPath) + "Culture\\" + lang) + lang + ".ini";

                if (File.Exists(sLangPath))
                    inifilepath = sLangPath;
            }
            catch (Exception e)
            {
                return "";
            }
            return inifilepath;
        }

        /// <summary>
        /// Rereads the culture, updates langfile and bLoadCustom, and sets the window title from
        /// the [restore] Title key, with "Select Files To Restore" as the default. It returns false
        /// when the registry read or the lookup throws.
        /// </summary>
        public bool LoadCustomizedText()
        {
            try
            {
                RegistryKey adminBase = Registry.LocalMachine;
                RegistryKey rk = adminBase.OpenSubKey(REG_CLIENT_SETTINGS);
                gCulture = rk.GetValue("Culture").ToString();
                if (gCulture != null && gCulture != "English US")
                {
                    langfile = GetLangFilePath(gCulture);
                    if (langfile != null && System.IO.File.Exists(langfile))
                        bLoadCustom = true;
                    else
                        bLoadCustom = false;
                }
                // Called even for "English US", in which case langfile may still be null when it
                // is passed to the reader.
                this.Text = GetIniFileString(langfile, "restore", "Title", "Select Files To Restore");
                return true;
            }
            catch (Exception e)
            {
                return false;
            }

        }

        /// <summary>
        /// Moves files rather than copying them: source files go to the destination, and with
        /// copySubDirs each subfolder is handled by a recursive call into a folder of the same name
        /// under the destination. FileInfo.MoveTo throws if a file with that name is already at the
        /// destination, and the rest of the move is then abandoned.
        /// </summary>
        private static void DirectoryCopy(string sourceDirName, string destDirName, bool copySubDirs)
        {
            // Get the subdirectories for the specified directory.
            DirectoryInfo dir = new DirectoryInfo(sourceDirName);
            // GetDirectories runs before the existence check, so a missing source throws from this
            // call.
            DirectoryInfo[] dirs = dir.GetDirectories();

            if (!dir.Exists)
            {
                throw new DirectoryNotFoundException(
                    "Source directory does not exist or could not be found: "
                    + sourceDirName);
            }

            // If the destination directory doesn't exist, create it.
            if (!Directory.Exists(destDirName))
            {
                Directory.CreateDirectory(destDirName);
            }

            // Get the files in the directory and move them to the new location.
            FileInfo[] files = dir.GetFiles();
            foreach (FileInfo file in files)
            {
                string temppath = Path.Combine(destDirName, file.Name);
                file.MoveTo(temppath);
            }

            // If copying subdirectories, move their contents to the new location.
            if (copySubDirs)
            {
                foreach (DirectoryInfo subdir in dirs)
                {
                    string temppath = Path.Combine(destDirName, subdir.Name);
                    DirectoryCopy(subdir.FullName, temppath, copySubDirs);
                }
            }
        }

        /// <summary>
        /// For each row of Manager.objds256, takes the temp file named in column 4 and copies it to
        /// the new root plus the original folder (column 1, without its root) plus the file name in
        /// column 2, then deletes the temp copy. Afterwards it deletes the temp root found from the
        /// stored TempPath.
        /// </summary>
        private void MoveFilesToOrgLocation_ChnLoc()
        {
            try
            {
                //RestoreRPF - Exclude C:\\ fromm path name
                Manager.WriteLog("CALLING MoveFilesToOrgLocation_ChnLoc()..." );
                // Both the temp and the new destination roots come from Manager.
                string sDPathTmp = Manager.sDPathTemps;
                string sDPathNew = Manager.sDPathNew;
                string strPath = "";

                // Only the first row's TempPath is used.
                Manager.objdsTempPath = GetTempPath();

                if (Manager.objdsTempPath != null && Manager.objdsTempPath.Rows.Count > 0)
                    strPath = Convert.ToString(Manager.objdsTempPath.Rows[0]["TempPath"]);

                Manager.WriteLog("MF-STEP 1 - " + strPath);

                if (Manager.objds256 != null && Manager.objds256.Rows.Count > 0)
                {
                    for (int intLoop1 = 0; intLoop1 < Manager.objds256.Rows.Count; intLoop1++)
                    {
                        Manager.WriteLog("MF-STEP 2");

                        string sPat = Manager.objds256.Rows[intLoop1].ItemArray[1].ToString();
                        // E.g. the original path "C:\Data\Docs" under the new root "E:\Out" gives
                        // "E:\Out\Data\Docs".
                        string strDestFolder = Manager.AppendBS(sDPathNew) + GetFolderNamewithoutRootName(sPat);
                        string strTempFile = Manager.AppendBS(sDPathTmp) + Manager.objds256.Rows[intLoop1].ItemArray[4].ToString();

                        string destinationPath = Manager.AppendBS(strDestFolder) + Manager.objds256.Rows[intLoop1].ItemArray[2].ToString();


                        Manager.WriteLog("sPat : " + sPat);
                        Manager.WriteLog("str1 : " + strDestFolder);
                        Manager.WriteLog("str2 : " + strTempFile);
                        Manager.WriteLog("sDpathTemps : " + sDPathTmp);
                        Manager.WriteLog("sDpathNew : " + sDPathNew);
                        Manager.WriteLog("destinationPath : " + destinationPath);
                        // Rows whose temp file is missing are skipped without logging.
                        if (LongPathFile.Exists(strTempFile) && destinationPath != "")
                        {
                            // CreateNewDir is tried only when the folder is missing; if it returns
                            // false, the file stays in the temp area.
                            if (LongPathDirectory.Exists(strDestFolder))
                            {
                                LongPathFile.Copy(strTempFile, destinationPath, true);
                                Manager.WriteLog("File copied(1).");

                                // The temp file is deleted only after the copy returns, so a
                                // failed copy leaves it in place for a later attempt.
                                LongPathFile.Delete(strTempFile);
                                Manager.WriteLog("File deleted(1) - " + strTempFile);
                            }
                            else if (CreateNewDir(strDestFolder))
                            {
                                LongPathFile.Copy(strTempFile, destinationPath, true);
                                Manager.WriteLog("File copied(2).");

                                LongPathFile.Delete(strTempFile);
                                Manager.WriteLog("File deleted(2) - " + strTempFile);
                            }
                        }
                    }
                    // Cleanup runs only after all rows have been processed and only when a
                    // TempPath was found.
                    if (!string.IsNullOrEmpty(strPath))
                    {
                        string sTempFolderName = "";
                        string sTempRoot = "";

                        // The second segment of TempPath names the temp folder, e.g.
                        // "C:\RBackup\Files" gives "RBackup"; a path with no separator falls back
                        // to "RBackup".
                        string[] sArr = strPath.Split('\\');

                        if (sArr.Length > 1)
                        {
                            sTempFolderName = sArr[1];
                        }
                        else
                        {
                            sTempFolderName = "RBackup";
                        }
                        // Trims the temp path down to and including the first folder named sTempFolderName.
                        // Example: sDPathTmp "D:\x\RBackup\a\", sTempFolderName "RBackup" gives
                        // "D:\x\RBackup". If that folder is not in the path, the root stays "" and
                        // nothing is deleted.
                        int iTempFolder = sDPathTmp.IndexOf("\\" + sTempFolderName + "\\");
                        if (iTempFolder >= 0)
                            sTempRoot = sDPathTmp.Substring(0, (iTempFolder + sTempFolderName.Length + 1));

                        Manager.WriteLog("sVal2 - " + sTempRoot);
                        // A recursive delete removes the temp root and everything still inside it,
                        // including files whose copy did not succeed.
                        if (Directory.Exists(sTempRoot))
                            Directory.Delete(sTempRoot, true);
                    }

                }
            }
            catch (Exception ex) { Manager.WriteLog("Error in MoveFilesToOrgLocation_ChnLoc() - " + ex.Message); }
        }

        /// <summary>
        /// Returns sPat without its first segment, with empty segments dropped, e.g.
        /// "C:\Data\\Docs" gives "Data" and "Docs" joined through Manager.AppendBS. A path without
        /// a separator, or any exception, gives "".
        /// </summary>
        private string GetFolderNamewithoutRootName(string sPat)
        {
            string strPath;
            string[] arrPath;
            int intPath;
            try
            {
                strPath = "";
                // Splits on the platform separator, which is "\" on Windows.
                arrPath = sPat.Split(Path.DirectorySeparatorChar);

                if (arrPath == null || arrPath.Length <= 0 || arrPath.Length == 1)
                    return strPath;

                for (intPath = 0; intPath < arrPath.Length; intPath++)
                {
                    // Index 0 is the drive or root segment and is always dropped; empty segments
                    // from doubled or trailing separators are skipped.
                    if (arrPath[intPath] != "" && intPath != 0)
                    {
                        strPath = strPath != "" ? Manager.AppendBS(strPath) + arrPath[intPath].ToString() : arrPath[intPath].ToString();
                    }
                }

                return strPath;
            }
            catch (Exception ex) { return ""; }
        }
    }
}
