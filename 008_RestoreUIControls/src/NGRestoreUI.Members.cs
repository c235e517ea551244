/*
 * Holds the delegate types, events and fields that every partial piece of NGRestoreUI reads and
 * writes as one shared state. The batched restore-all path passes iBatchSize into Start_ENH_Batch,
 * and RestoreQuery_OPTIMIZED_VIEWS logs sFunction on its first batch.
 */
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.Windows.Forms;

namespace Restore.UIControls
{
    // The members of NGRestoreUI that its pieces use and none of them declares: the delegates, events and the
    // state of the batched grid and tree. NGRestoreUI has no host, so they are only what its pieces need to compile.
    public partial class NGRestoreUI : UserControl
    {
        public delegate void UpdateFileInfo(cRestore cRest);
        public delegate void DelSearchFinished();
        public delegate void FileFinishRestore(long lngFileID);
        public delegate void UpdateStatus(string strMessage);
        public delegate void AddItemDelegate(string strRootNode, string strNode, cRestore cRest);
        public delegate void IdleDelegate();

        public event System.EventHandler evNGRestoreLoaded;
        public event CheckEventHandler evNGSelectFile;
        public event FileRestoreDoneEventHandler evNGRestoreFinish;
        public event RestoreDoneEventHandler NGRestoreError;
        public event SearchEventHandler evNGSelectItems;
        public event System.EventHandler NGCancelled;
        public event FileInfoEventHandler evNGFileInfoRequested;

        /// <summary>
        /// These three fields are static, so every NGRestoreUI instance in the process shares one
        /// value of each.
        /// </summary>
        static DataTable dtNTFSPermission;
        static string sClientTempPath;
        static bool bFirstRun;
        private colRestore cTmpColRest;
        private frmLoading fLoading;
        private CultureInfo cEnglishCulture;
        private DataTable dtFiles, dtFolders, dtLPFolder, dtBackupSets;
        /// <summary>
        /// RestoreQuery_OPTIMIZED_VIEWS has parameters with these names that hide the fields, so
        /// its "On Date" reassignment of dtTo changes only the parameter and never this field.
        /// </summary>
        private System.DateTime dtFrom, dtTo;
        private string sBackupLoc, strResumeMask, sPlugInCheck, sQuery_BindTree, sQuery_Filters, sWhereClause, sOrderByClause,
            sGroupByClause, sFunction, ACTION, sGridSearch_NoData_Msg, productname;
        private CheckBox checkboxHeader;
        private List<Folders> lstFolders;
        private List<string> lstPlugIns_Exist;
        private List<int> lstCatIDs_In_Grid;
        private TreeNode tnCurrentNode;
        private Stopwatch swElapsed;
        /// <summary>
        /// iBatchSize is the batch size UpdateDB_For_RestoreAll gives Start_ENH_Batch once at least
        /// one file is marked.
        /// </summary>
        private int iSelectedNode_ChildCount, iUpdated_ChildCount, iGridBatch_Counter, iBatchSize;
        private long lngMinCatID, lngMaxCatID;
        private bool bUpdating_ChildNodes, bGridSearchEvent, bOTHER_EVENT_IN_PROGRESS, bPrevClick, bNextClick, bMailbox_SubItems,
            bWildCardSearch, GridView_DoubleClick;
    }
}
