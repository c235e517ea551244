using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.Windows.Forms;

namespace Restore.UIControls
{
	// The members of NGRestoreUI that its pieces use and none of them declares: the delegates, events and the
	// state of the batched grid and tree.
	public partial class NGRestoreUI : UserControl
	{
		public delegate void UpdateFileInfo(cRestore cRest);

		public delegate void DelSearchFinished();

		public delegate void FileFinishRestore(long lngFileID);

		public delegate void UpdateStatus(string strMessage);

		public delegate void AddItemDelegate(string strRootNode, string strNode, cRestore cRest);

		public delegate void IdleDelegate();

		public event EventHandler evNGRestoreLoaded;
		public event CheckEventHandler evNGSelectFile;
		public event FileRestoreDoneEventHandler evNGRestoreFinish;
		public event RestoreDoneEventHandler NGRestoreError;
		public event SearchEventHandler evNGSelectItems;
		public event EventHandler NGCancelled;
		public event FileInfoEventHandler evNGFileInfoRequested;

		public colRestore cTmpColRest = new colRestore();
		static public DataTable dtNTFSPermission = new DataTable();
		static public string sClientTempPath = "";
		static bool bFirstRun = true;
		private frmLoading fLoading;

		private readonly CultureInfo cEnglishCulture = new CultureInfo("en-US");
		private DataTable dtFiles;
		private DataTable dtFolders;
		private DataTable dtLPFolder;
		public DataTable dtBackupSets;
		public DateTime dtFrom;
		public DateTime dtTo;
		private string sBackupLoc = "";
		public string strResumeMask = "";
		public string sPlugInCheck = "";
		private CheckBox checkboxHeader = new CheckBox();
		private List<Folders> lstFolders = new List<Folders>();
		private readonly List<string> lstPlugIns_Exist = new List<string>();
		private readonly List<int> lstCatIDs_In_Grid = new List<int>();
		private TreeNode tnCurrentNode;
		private readonly Stopwatch swElapsed = new Stopwatch();

		private string sQuery_BindTree = "";
		private string sQuery_Filters = "";
		private string sWhereClause = "";
		private string sOrderByClause = "";
		private string sGroupByClause = "";
		private string sFunction = "";
		private string ACTION = "";
		private string sGridSearch_NoData_Msg = "No files found.";
		private string productname = "";

		private int iSelectedNode_ChildCount;
		private int iUpdated_ChildCount;
		private int iGridBatch_Counter;
		private int iBatchSize = 1000;
		private long lngMinCatID;
		private long lngMaxCatID;

		private bool bUpdating_ChildNodes;
		private bool bGridSearchEvent;
		private bool bOTHER_EVENT_IN_PROGRESS;
		private bool bPrevClick;
		private bool bNextClick;
		private bool bMailbox_SubItems;
		private bool bWildCardSearch;
		private bool GridView_DoubleClick;
	}
}
