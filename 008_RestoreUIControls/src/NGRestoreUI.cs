/*
 * Declares the state of a Windows Forms user control for restoring backed-up data. It holds native
 * entry points from Win32 and several native libraries, flags and counters that follow restore
 * progress, database connection settings, and stored event handler delegates. It also holds the
 * controls that make up the form. Apart from a few flags, the counters and two tree view
 * references, the fields start at their type defaults. The only method is the Dispose override,
 * which releases the component container before the base class disposes the rest.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Data;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using RBExch2010;
using Xceed.FileSystem;
using Xceed.Zip;
using XceedFileSystem = Xceed.FileSystem;
using System.Threading;
using SpecialFolder = System.Environment.SpecialFolder;
using RBSysLibNet82;
using System.Linq.Expressions;
using Microsoft.Experimental.IO;
using System.ServiceProcess;
using System.Data.SqlClient;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using Microsoft.VisualBasic.MyServices.Internal;
using ADODB;
using Dart.PowerTCP.Ftp;



namespace Restore.UIControls
{
    public partial class NGRestoreUI : System.Windows.Forms.UserControl
    {
        #region
        #region DLLImports
        /// <summary>
        /// The lParam is marshalled as a wide string pointer, so this signature only suits messages
        /// whose lParam points to a Unicode string.
        /// </summary>
        [DllImport("user32.dll")]
        private static extern IntPtr SendMessage(IntPtr hWnd, int Msg, int wParam,
            [MarshalAs(UnmanagedType.LPWStr)] string lParam);
        
        /// <summary>
        /// 0x0010 is the Win32 access right for reading another process's memory, the right that
        /// ReadProcessMemory needs on the handle OpenProcess returns.
        /// </summary>
        private const int PROCESS_WM_READ = 0x0010;
        
        /// <summary>
        /// Returns a process handle, or zero when the process cannot be opened with the requested
        /// access.
        /// </summary>
        [DllImport("kernel32.dll")]
        public static extern IntPtr OpenProcess(int dwDesiredAccess, bool bInheritHandle, int dwProcessId);
        
        /// <summary>
        /// Copies up to dwSize bytes from lpBaseAddress in the target process into lpBuffer, so the
        /// buffer must hold at least dwSize bytes. lpNumberOfBytesRead receives the count actually
        /// copied.
        /// </summary>
        [DllImport("kernel32.dll")]
        public static extern bool ReadProcessMemory(
        int hProcess,
        int lpBaseAddress,
        byte[] lpBuffer,
        int dwSize,
        ref int lpNumberOfBytesRead
        );

        /// <summary>
        /// Changes the visual style of the one window given by hwnd. Unicode strings with
        /// ExactSpelling bind straight to the export without trying name suffixes.
        /// </summary>
        [DllImport("uxtheme.dll", CharSet = CharSet.Unicode, ExactSpelling = true)]
        static extern int SetWindowTheme(IntPtr hwnd, string pszSubAppName, string pszSubIdList);
        /// <summary>
        /// Stops Windows from swapping an unresponsive window of this process for a ghost window,
        /// and this lasts for the rest of the process lifetime.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern void DisableProcessWindowsGhosting();

        /// <summary>
        /// Both imports from this library take a server name and return a bool, which is marshalled
        /// by default as a four-byte Win32 BOOL.
        /// </summary>
        [DllImport("ADDLL.dll")]
        public static extern bool hasActiveDirectory(string ServerName);

        [DllImport("ADDLL.dll")]
        public static extern bool ADRestore(string ServerName, string BackupPath);

        /// <summary>
        /// Takes only the backup path; the result is a success flag marshalled the same way as the
        /// imports above.
        /// </summary>
        [DllImport("rdll.dll")]
        public static extern bool Restore(string BackupPath);

        [DllImport("PWCE2A.DLL")]
        public static extern void PwaEnableThreadMode(long bEnable);

        [DllImport("PWCE2A.DLL")]
        public static extern long PwaSetThreadPriority(long nPriority);

        [DllImport("PWCE2A.DLL")]
        public static extern long PwaApplyPatch(string pszPatchFilePath, string pszOriginalFilePath, string pszOutputFilePath);
        // pszPatchFilePath= patch file, pszOriginalFilePath= source, pszOutputFilePath= destination

        [DllImport("PWCE2A.DLL")]
        public static extern long PwaGetRunningStatus();
        
        
        /// <summary>
        /// Returns the number of characters copied into lpReturnString, not counting the
        /// terminating null. lpDefault is copied instead when the section or key is missing.
        /// SetLastError lets Marshal.GetLastWin32Error report the cause of a failure.
        /// </summary>
        [DllImport("KERNEL32.DLL", EntryPoint = "GetPrivateProfileStringW", SetLastError = true, 
            CharSet = CharSet.Unicode, ExactSpelling = true, 
            CallingConvention = CallingConvention.StdCall)]
        public static extern int GetPrivateProfileString(string lpAppName, 
            string lpKeyName, string lpDefault, string lpReturnString, 
            int nSize, string lpFilename); 
         
        
        /// <summary>
        /// Returns zero on failure, and the cause is then available through
        /// Marshal.GetLastWin32Error because SetLastError is set. A null key removes the whole
        /// section.
        /// </summary>
        [DllImport("KERNEL32.DLL", EntryPoint = "WritePrivateProfileStringW", 
            SetLastError = true, CharSet = CharSet.Unicode,
            ExactSpelling = true, CallingConvention = CallingConvention.StdCall)]
        public static extern int WritePrivateProfileString(string lpAppName, 
                string lpKeyName, string lpString, string lpFilename);
        #endregion
#endregion
        private const string strTopNode = "Data Files";
        public bool bLoginStatus;
        public bool bLoading;
        long iCustom_GridCounter = 0;
        long Updated_ListCount = 0;
        /// <summary>
        /// These thread references are static, so all instances of the control share them rather
        /// than each having its own.
        /// </summary>
        static Thread thMain, thSub, thShrink;
        public bool hasExchangeRestoreErrors = false;
        int iFR_RestoredCount;
        double iFR_RestoredSize;
        cRestore cRestCurrentItem;
        bool bRestoreinProgress;
        bool bRestoreAll;
        public long lng_LoadingFilesCount;
        Thread t;
        Thread th_BindTreeView;
        bool bSilentInterface;
        SelectInfoEventArgs cSelect;
        session rExch2010;
        bool bExchRestoreinProgress = false;
        cRestore cRestItem;
        object state;
        bool gExch2010Connected = false;
        bool bExch2010Redirect;
        String strFTPURL;
        String strFTPPort;
        String[] mIPArray;
        String strRefpath;
        String strPatchRefPath;
        String sMsg1;
        String Exch2010RedirectLocation;
        bool bOperationinProgress;
        bool bExchItemSelected;
        FileEventArgs fArgs;
        bool bBMRItemSelected;
        bool bUpdateAllItemRunning;
        long lngFileIndexCatID;
        long lngSetID;
        long lngFilesSelected;
        double dblBytesSelected;
        String gCulture;
        String langfile;
        /// <summary>
        /// Keeping each delegate in a field lets the same instance be passed to both += and -=,
        /// since -= only removes a delegate equal to one that was added.
        /// </summary>
        CheckEventHandler checkBoxChangedHandler;
        SearchEventHandler searchHandler;
        RestoreEventHandler restoreClickHandler;
        EventHandler plainEventHandler;
        FileInfoEventHandler fileInfoHandler;
        FileRestoreDoneEventHandler fileRestoreDoneHandler;
        RestoreDoneEventHandler restoreDoneHandler;
        EventArgs eTemp;
        bool bVM;
        bool bHV;
        string sDBDatabase;
        string sDBServer;
        string sDBUser;
        string sDBPass;
        string _DBPath;
        string _ConnString;
        int intDBType;
        public bool bLoadCustom;

        public cRestore cRest;
        public cRestore cNTFSRest;
        int miFailsafeIX;
        int miFailsafeCount;
        int intDownloadRetryCount;
        /// <summary>
        /// Both an OLE DB and a SQL Server connection are declared, so either provider can back the
        /// database that the settings fields above describe.
        /// </summary>
        OleDbConnection oleDB;
        SqlConnection sqlConn;
        DataTable dsLPaths256;
        int intPluginFiles;
        bool bAllDate;
        bool bAllSets;


        /// <summary>
        /// lastNode and tView start as null, so code reading them has to allow for no node or tree
        /// view having been stored yet.
        /// </summary>
        bool bIsAutoCheckNode;
        TreeNode lastNode = null;
        TreeView tView = null;

        /// <summary>
        /// The container for non-control components such as the timers and tooltip. Disposing it
        /// disposes every component that was added to it.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.ComboBox cmbBatch;
        private System.Windows.Forms.Label lblStatus;
        private System.Windows.Forms.LinkLabel lbtnBytesNotRestored;
        private System.Windows.Forms.Label lblSearch;
        private System.Windows.Forms.TreeView tvwSelection;
        private System.Windows.Forms.ImageList imlList;
        private System.Windows.Forms.LinkLabel lblFilesnotRestored;
        private System.Windows.Forms.Panel pnlLeftControls;
        private System.Windows.Forms.Label lblDate;
        private System.Windows.Forms.ComboBox cmbDate;
        private System.Windows.Forms.Label lblBytesRestored;
        /// <summary>
        /// The Windows Forms timers raise Tick on the UI thread, so their handlers can touch
        /// controls directly but block the form while they run.
        /// </summary>
        private System.Windows.Forms.Timer tmrRestore;
        private System.Windows.Forms.DateTimePicker dtpFrom;
        private System.Windows.Forms.Label lblBytesSelected;
        private SuperGrid sgFiles;
        private System.Windows.Forms.Label lblBackupLocation;
        private System.Windows.Forms.ToolStripTextBox bindingNavigatorPositionItem;
        private System.Windows.Forms.Label lblDtFrom;
        private System.Windows.Forms.ToolStripSeparator bindingNavigatorSeparator2;
        private System.Windows.Forms.ToolStripButton bindingNavigatorMoveLastItem;
        private System.Windows.Forms.ToolStripButton bindingNavigatorMoveNextItem;
        private System.Windows.Forms.ToolStripSeparator bindingNavigatorSeparator1;
        private System.Windows.Forms.CheckBox chkLatest;
        private System.Windows.Forms.ComboBox cmbBackupLocation;
        private System.Windows.Forms.Label lblSize;
        private System.Windows.Forms.FolderBrowserDialog fldrRestore;
        private System.Windows.Forms.CheckBox chkRestorePermissionFile;
        private System.Windows.Forms.Label lblFiles;
        private System.Windows.Forms.Label lblbackupset;
        private System.Windows.Forms.Label lblFileProgress;
        private System.Windows.Forms.Label lblDtTo;
        private System.Windows.Forms.Label txtRedirectLocation;
        private System.Windows.Forms.Timer tmrRetryRestore;
        private System.Windows.Forms.DateTimePicker dtpTo;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Label lblrestoreall;
        private System.Windows.Forms.ComboBox cmbBackupset;
        private System.Windows.Forms.Label txtHaveDiskLocation;
        private System.Windows.Forms.Label lblHaveDiskLocation;
        private System.Windows.Forms.TextBox txtSearchString;
        private System.Windows.Forms.ToolStripSeparator bindingNavigatorSeparator;
        internal System.Windows.Forms.Button btnSearch;
        private System.Windows.Forms.Label lblFilesRestored;
        internal System.Windows.Forms.Button btnAdd;
        private System.Windows.Forms.Label lblFilesSelected;
        private System.Windows.Forms.ToolStripButton bindingNavigatorMovePreviousItem;
        internal System.Windows.Forms.Button btnRestoreAll;
        private System.Windows.Forms.Panel panel4;
        private System.Windows.Forms.Panel panel3;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.Label lblNotRestored;
        private System.Windows.Forms.Label lblRestored;
        private System.Windows.Forms.Panel pnlImageMain;
        private System.Windows.Forms.Panel pnlInputControls;
        private System.Windows.Forms.CheckBox chkShowPermission;
        private System.Windows.Forms.CheckBox chkOnlyPlugin;
        private System.Windows.Forms.Label lblSelected;
        internal System.Windows.Forms.Button btnChange;
        private System.Windows.Forms.TextBox txtSearchFile;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.BindingNavigator bindingNavigator1;
        private System.Windows.Forms.ToolStripLabel bindingNavigatorCountItem;
        private System.Windows.Forms.ToolStripButton bindingNavigatorMoveFirstItem;
        internal System.Windows.Forms.Button btnRestore;
        internal System.Windows.Forms.Button btnFileSearch;
        private System.Windows.Forms.Label lblSearchFile;
        private System.Windows.Forms.Timer tmrProgress;
        private System.Windows.Forms.Label lblGridPage;
        internal System.Windows.Forms.Button btnNextBatch;
        internal System.Windows.Forms.Button btnPrevBatch;
       

        /// <summary>
        /// disposing is true when Dispose() is called and false from the finalizer. Managed objects
        /// such as the container must only be touched in the first case. components stays null when
        /// nothing was added, hence the check. base.Dispose then disposes the child controls and
        /// releases the window handle.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
