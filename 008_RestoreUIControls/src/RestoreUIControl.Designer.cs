using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace Restore.UIControls
{
    public partial class RestoreUIControl : UserControl
    {
        private const string strTopNode = "Data Files";

        private System.ComponentModel.IContainer components;
        private ImageList imlList;
        private Timer tmrRestore;
        private FolderBrowserDialog fldrRestore;
        private ToolTip toolTip1;
        private Dart.PowerTCP.Ftp.Ftp ftp1;
        private StatusStrip statusStrip1;
        private ToolStripStatusLabel lblStatus;
        private ToolStripStatusLabel lblRedirect;
        private ToolStripStatusLabel lblRedirectAction;
        private TabControl tabProgress;
        private TabPage tabFileProgress;
        private GlacialComponents.Controls.GlacialList ProgressGLList;
        private TabPage tabRestoreProgress;
        private GlacialComponents.Controls.GlacialList RProgressGLList;
        private TabPage tabErrorProgress;
        private GlacialComponents.Controls.GlacialList EProgressGLList;
        private SplitContainer HorzsplitContainer;
        private TreeView tvwSelection;
        private Label label2;
        private Label lblSearch;
        private Label lblDtTo;
        private Label lblDtFrom;
        private Label lblDate;
        private CheckBox chkRestoreAll;
        private CheckBox chkShowPermission;
        private CheckBox chkRestorePermissionFile;
        private CheckBox chkLatest;
        private Button btnSearch;
        private Button btnAdd;
        private Button btnChange;
        private Button btnList;
        private Label label1;
        private Label lblBackupLocation;
        private ComboBox cmbBackupset;
        private ComboBox cmbDate;
        private ComboBox cmbBackupLocation;
        private TextBox txtSearchString;
        private Label lblbackupset;
        private DateTimePicker dtpFrom;
        private DateTimePicker dtpTo;
        private Label lblDFilesSelected;
        private Label lblDBytesSelected;
        private Label lblFilesSelected;
        private Label lblBytesSelected;
        private Label lblHaveDiskLocation;
        private TextBox txtHaveDiskLocation;
        private TextBox txtRedirectLocation;
        private Button btnRestore;
        private BindingNavigator bindingNavigator1;
        private ToolStripLabel bindingNavigatorCountItem;
        private ToolStripButton bindingNavigatorMoveFirstItem;
        private ToolStripButton bindingNavigatorMovePreviousItem;
        private ToolStripSeparator bindingNavigatorSeparator;
        private ToolStripTextBox bindingNavigatorPositionItem;
        private ToolStripSeparator bindingNavigatorSeparator1;
        private ToolStripButton bindingNavigatorMoveNextItem;
        private ToolStripButton bindingNavigatorMoveLastItem;
        private SuperGrid sgFiles;
        private Label lblSearchFile;
        private TextBox txtSearchFile;
        private Timer tmrRetryRestore;
        private System.ComponentModel.BackgroundWorker UICrashHandler;
        private Label lblStatusMessage;

        private System.Threading.Thread t;
        private System.Threading.Thread th_BindTreeView;
        private SelectInfoEventArgs cSelect;
        private RBExch2010.session rExch2010;
        private cRestore cRestItem;
        private object state;
        private FileEventArgs fArgs;
        private EventArgs eTemp;
        public cRestore cRest;
        public cRestore cNTFSRest;
        private System.Data.OleDb.OleDbConnection oleDB;
        private System.Data.SqlClient.SqlConnection sqlConn;
        private System.Data.DataTable dsLPaths256;
        private TreeNode lastNode;
        private TreeView tView;
        private string strFTPURL;
        private string strFTPPort;
        private string[] mIPArray;
        private string strRefpath;
        private string strPatchRefPath;
        private string sMsg1;
        private string Exch2010RedirectLocation;
        private string gCulture;
        private string langfile;
        private string sDBDatabase;
        private string sDBServer;
        private string sDBUser;
        private string sDBPass;
        private string _DBPath;
        private string _ConnString;
        private long lngFileIndexCatID;
        private long lngSetID;
        private long lngFilesSelected;
        private bool bIsAutoCheckNode;
        private bool bAllDate;
        private bool bAllSets;
        public bool bLoginStatus;
        public bool bLoading;
        public bool hasExchangeRestoreErrors;
        private bool bSilentInterface;
        private bool bExchRestoreinProgress;
        private bool gExch2010Connected;
        private bool bExch2010Redirect;
        private bool bOperationinProgress;
        private bool bExchItemSelected;
        private bool bBMRItemSelected;
        private bool bUpdateAllItemRunning;
        private bool bVM;
        private bool bHV;
        private bool bLoadCustom;
        private double dblBytesSelected;
        private int intDBType;
        private int miFailsafeIX;
        private int miFailsafeCount;
        private int intDownloadRetryCount;
        private int intPluginFiles;

        private CheckEventHandler checkEventHandler;
        private SearchEventHandler searchEventHandler;
        private RestoreEventHandler restoreEventHandler;
        private EventHandler eventHandler;
        private FileInfoEventHandler fileInfoEventHandler;
        private FileRestoreDoneEventHandler fileRestoreDoneEventHandler;
        private RestoreDoneEventHandler restoreDoneEventHandler;

        [DllImport("uxtheme.dll", EntryPoint = "SetWindowTheme", ExactSpelling = true, CharSet = CharSet.Unicode)]
        private static extern int SetWindowTheme(IntPtr hwnd, string pszSubAppName, string pszSubIdList);

        [DllImport("user32.dll", EntryPoint = "DisableProcessWindowsGhosting")]
        public static extern void DisableProcessWindowsGhosting();

        [DllImport("ADDLL.dll", EntryPoint = "hasActiveDirectory")]
        public static extern bool hasActiveDirectory(string ServerName);

        [DllImport("ADDLL.dll", EntryPoint = "ADRestore")]
        public static extern bool ADRestore(string ServerName, string BackupPath);

        [DllImport("rdll.dll", EntryPoint = "Restore")]
        public static extern bool Restore(string BackupPath);

        [DllImport("PWCE2A.DLL", EntryPoint = "PwaEnableThreadMode")]
        public static extern void PwaEnableThreadMode(int bEnable);

        [DllImport("PWCE2A.DLL", EntryPoint = "PwaSetThreadPriority")]
        public static extern int PwaSetThreadPriority(int nPriority);

        [DllImport("PWCE2A.DLL", EntryPoint = "PwaApplyPatch")]
        public static extern int PwaApplyPatch(string pszPatchFilePath, string pszOriginalFilePath, string pszOutputFilePath);

        [DllImport("PWCE2A.DLL", EntryPoint = "PwaGetRunningStatus")]
        public static extern int PwaGetRunningStatus();

        [DllImport("KERNEL32.DLL", EntryPoint = "GetPrivateProfileStringW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true, CallingConvention = CallingConvention.StdCall)]
        public static extern int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, string lpReturnString, int nSize, string lpFilename);

        [DllImport("KERNEL32.DLL", EntryPoint = "WritePrivateProfileStringW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true, CallingConvention = CallingConvention.StdCall)]
        public static extern int WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFilename);

        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && (components != null))
                {
                    components.Dispose();
                }
                base.Dispose(disposing);
            }
            catch (Exception)
            {
            }
        }
    }
}
