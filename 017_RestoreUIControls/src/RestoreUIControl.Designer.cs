using System;
using System.ComponentModel;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Dart.PowerTCP.Ftp;
using GlacialComponents.Controls;

namespace Restore.UIControls
{
	public partial class RestoreUIControl : UserControl
	{
		[DllImport("ADDLL.dll")]
		public static extern bool hasActiveDirectory(string ServerName);

		[DllImport("ADDLL.dll")]
		public static extern bool ADRestore(string ServerName, string BackupPath);

		[DllImport("rdll.dll")]
		public static extern bool Restore(string BackupPath);

		[DllImport("PWCE2A.DLL")]
		public static extern void PwaEnableThreadMode(long bEnable);

		[DllImport("PWCE2A.DLL")]
		public static extern long PwaSetThreadPriority(long nPriority);

		[DllImport("PWCE2A.DLL")]
		public static extern long PwaApplyPatch(string pszPatchFilePath, string pszOriginalFilePath, string pszOutputFilePath);

		[DllImport("PWCE2A.DLL")]
		public static extern long PwaGetRunningStatus();

		[DllImport("KERNEL32", CharSet = CharSet.Unicode, EntryPoint = "GetPrivateProfileStringW", ExactSpelling = true, SetLastError = true)]
		public static extern int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, string lpReturnString, int nSize, string lpFilename);

		[DllImport("KERNEL32", CharSet = CharSet.Unicode, EntryPoint = "WritePrivateProfileStringW", ExactSpelling = true, SetLastError = true)]
		public static extern int WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFilename);

		protected override void Dispose(bool disposing)
		{
			try
			{
				if (disposing && this.components != null)
				{
					this.components.Dispose();
				}
				base.Dispose(disposing);
			}
			catch (Exception)
			{
			}
		}

		private IContainer components;

		private SplitContainer HorzsplitContainer;

		private SplitContainer VersplitContainer;

		private StatusStrip statusStrip1;

		private ToolStripStatusLabel lblStatus;

		private TableLayoutPanel tableLayoutLeft;

		private ImageList imlList;

		private TableLayoutPanel tableLayoutRight;

		private TableLayoutPanel tableLayoutRightBottom;

		private Label lblDFilesSelected;

		private Label lblFilesSelected;

		private Label lblDBytesSelected;

		private TreeView tvwSelection;

		private TableLayoutPanel tableLayoutLeftBottom;

		private Label lblSearch;

		private Label lblbackupset;

		private Label lblDate;

		private Label lblDtFrom;

		private Label lblDtTo;

		private TextBox txtSearchString;

		private ComboBox cmbBackupset;

		private ComboBox cmbDate;

		private DateTimePicker dtpFrom;

		private DateTimePicker dtpTo;

		private Timer tmrRestore;

		private ToolStripStatusLabel lblRedirect;

		private FolderBrowserDialog fldrRestore;

		private ToolStripStatusLabel lblRedirectAction;

		private Button btnRestore;

		private Label lblDBytesSelected2;

		private TabControl tabProgress;

		private TabPage tabFileProgress;

		private TabPage tabRestoreProgress;

		private TabPage tabErrorProgress;

		private GlacialList ProgressGLList;

		private CheckBox chkLatest;

		private GlacialList RProgressGLList;

		private GlacialList EProgressGLList;

		private Button btnAdd;

		private Label lblBytesSelected;

		private Button btnList;

		private Label lblBytesSelected2;

		private Button btnSearch;

		private ToolTip toolTip1;

		private Label label1;

		private Label txtRedirectLocation;

		private Label label2;

		private Ftp ftp1;

		private ComboBox cmbBackupLocation;

		private Label lblBackupLocation;

		private CheckBox chkRestorePermissionFile;

		private CheckBox chkShowPermission;

		private Label txtHaveDiskLocation;

		private Label lblHaveDiskLocation;

		private Button btnChange;

		private CheckBox chkRestoreAll;

		private Timer tmrRetryRestore;

		private CheckEventHandler onCheck;

		private SearchEventHandler onSearch;

		private RestoreEventHandler onRestore;

		private EventHandler onEvent;

		private FileInfoEventHandler onFileInfo;

		private FileRestoreDoneEventHandler onFileRestoreDone;

		private RestoreDoneEventHandler onRestoreDone;

		public bool bLoginStatus;

		public bool bLoading;

		public bool hasExchangeRestoreErrors;

		private string strFTPURL;

		private string strFTPPort;

		private int miFailsafeIX;

		private int miFailsafeCount;

		private string[] mIPArray = null;

		private string strRefpath;

		private string strPatchRefPath;

		private string sMsg1 = "";

		private bool bExchRestoreinProgress;

		private SelectInfoEventArgs cSelect = new SelectInfoEventArgs(0L, 0L, 0L, 0L);

		private bool bSilentInterface;

		private RBExch2010.session rExch2010 = new RBExch2010.session();

		private bool gExch2010Connected;

		private bool bExch2010Redirect;

		private string Exch2010RedirectLocation;

		private bool bExchItemSelected;

		private cRestore cRestItem = new cRestore();

		private object state = null;

		private FileEventArgs fArgs = null;

		private bool bOperationinProgress;

		private EventArgs eTemp = new EventArgs();

		private int intDownloadRetryCount;

		private bool bBMRItemSelected;

		public cRestore cRest = new cRestore();

		public cRestore cNTFSRest = new cRestore();

		private bool bUpdateAllItemRunning;

		private int intPluginFiles;

		private bool sVM;

		private bool sHV;

		private string gCulture = "en-US";

		private string langfile;

		private bool bLoadCustom;

		private int intDBType;

		private string sDBDatabase;

		private string sDBServer;

		private string sDBUser;

		private string sDBPass;

		private string _DBPath = "";

		private string _ConnString = "";

		private OleDbConnection oleDB;

		private SqlConnection sqlConn = null;
	}
}
