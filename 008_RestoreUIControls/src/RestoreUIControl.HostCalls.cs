/*
 * Holds the methods the host calls, and the marshalling helpers, for a restore user control.
 * Connection and reference-path settings flow into the shared restore list and into static Manager
 * settings. Search results arrive through AddItem and build a checkable tree of backup entries.
 * Checked entries are gathered into cRestoreList, which Restore_Start and StartRestore consume by
 * queuing extraction work on the thread pool. Methods named Delegate… or ending in Delegate use
 * Control.Invoke so that worker threads can update the tree, the file information and the restore
 * events on the UI thread.
 */
using System;
using System.Threading;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Globalization;
using GlacialComponents.Controls;
using Restore.UIControls;

namespace Restore.UIControls
{
    public partial class RestoreUIControl : UserControl
    {
        /// <summary>
        /// Credentials go onto the restore list, while URL and port stay in fields; the reference
        /// paths are written to the list, the fields and Manager so all three agree. The incoming
        /// bLocalTransfer and sLocalTransferPath values are replaced by what GetLocalBackupPath
        /// reports for "LocalTransfer".
        /// </summary>
        public void FTPParameters(string sUser, string sPass, string sURL, string sPort, string sAccount, string sRefpath, string sPatchRefPath, bool bLocalTransfer, String sLocalTransferPath)
        {
            cRestoreList.FTPUser = sUser;
            cRestoreList.FTPPass = sPass;
            cRestoreList.FTPAccount = sAccount;
            strFTPURL = sURL;
            strFTPPort = sPort;
            strRefpath = sRefpath;
            strPatchRefPath = sPatchRefPath;
            cRestoreList.RefPath = sRefpath;
            cRestoreList.PatchRefPath = sPatchRefPath;
           
            bool bCS = false;
            string strcsPath = "";
            
            bLocalTransfer = GetLocalBackupPath(ref sLocalTransferPath, "LocalTransfer");
            bCS = GetLocalBackupPath(ref strcsPath, "CS");

            // Manager's paths are set on the type itself, so every Manager created later, such as
            // the one built per entry in StartRestore, sees these values.
            cRestoreList.LocalBackup = bLocalTransfer;
            cRestoreList.LocalBackupDir = sLocalTransferPath;
            Manager.RefPath = sRefpath;
            Manager.PatchRefPath = sPatchRefPath;
            Manager.CSBackup = bCS;
            Manager.CSBackupDir = strcsPath;
        }
        public void SearchStart()
        {
            // Every action button is disabled while a search runs, so no second search, list or
            // restore can start on top of it.
            btnAdd.Enabled = false;
            btnList.Enabled = false;
            btnSearch.Enabled = false;
            btnRestore.Enabled = false;
        }
        public void Restore_Start()
        {
            Manager.WriteLog("Restore_Start()",0);
            bool bStart = true;
            System.EventArgs e = new System.EventArgs();
            try
            {
                // An empty restore list only writes a log line; no RestoreStarted event is raised
                // and no tick runs.
                if (cRestoreList.Count > 0)
                {
                    OnRestoreStarted(e);
                    // The retry count is copied onto the list before the first tick so downloads
                    // started by Restore_Tick use it.
                    cRestoreList.DownloadRetryCount = intDownloadRetryCount;
                    bStart = true;
                    if (bStart == true)
                    {
                        // The Exchange error flag is reset for each new run so errors from an
                        // earlier restore do not carry over.
                        hasExchangeRestoreErrors = false;

                        Restore_Tick();
                    }
                }
                else
                {
                    Manager.WriteLog("No files marked for restore, Please mark the files in the database and try the restore again",0);
                }
            }
            catch (System.Exception err)
            {
                Manager.WriteLog("Error in Restore_Start, Error:" + err.Message,0);
            }
        }
       
        public void SearchFinishedDelegate()
        {
            // Invoke blocks the calling worker thread until SearchFinished has run on the UI
            // thread.
            this.Invoke(new DelSearchFinished(SearchFinished));
        }
        /// <summary>
        /// Walks the subtree depth first and appends each checked node's cRestore to cRestoreList
        /// when it is a real restore with a file name. The recursion also runs under unchecked
        /// nodes, so checked descendants of an unchecked folder are still collected.
        /// </summary>
        private void SelectedNodes(System.Windows.Forms.TreeNode tNode)
        {
            cRestore cTmpRest;
            foreach (System.Windows.Forms.TreeNode cNode in tNode.Nodes)
            {
                if (cNode.Checked == true)
                {
                    cTmpRest = (cRestore)cNode.Tag;
                    if (cTmpRest.RealRestore == true && cTmpRest.FileName != null)
                    {
                        cRestoreList.Add(cTmpRest);
                    }
                }
                SelectedNodes(cNode);
            }
        }
        public void SearchFiles(string strMask, int intFast)
        {
            // Each picker date is formatted and parsed back with en-US rules, which leaves only
            // the calendar date at midnight in dtFrom and dtTo.
            CultureInfo provider = new CultureInfo("en-US");
            string strFrom = dtpFrom.Value.Date.ToString(provider);
            string strTo = dtpTo.Value.Date.ToString(provider);           
            DateTime dtFrom = Convert.ToDateTime(strFrom, provider.DateTimeFormat);
            DateTime dtTo = Convert.ToDateTime(strTo, provider.DateTimeFormat);
            SelectInfoEventArgs ev = new SelectInfoEventArgs(strMask, cmbBackupset.Text, cmbDate.Text, dtFrom, dtTo, chkLatest.Checked, cmbBackupLocation.Text, chkRestorePermissionFile.Checked, chkShowPermission.Checked);
            // A zero intFast runs the search asynchronously while the modal loading dialog blocks
            // the UI; any other value runs it synchronously on the caller's thread.
            if (intFast == 0)
            {
                RestoreUIControl.IdleDelegate dIdle = new RestoreUIControl.IdleDelegate(StartSearch);
                object[] args = null;
                SearchStart();
                // cSelect has to be assigned before the delegate starts, because StartSearch reads
                // it from the worker thread.
                cSelect = ev;
                // BeginInvoke runs StartSearch on a thread-pool thread, and ShowDialog below then
                // holds the UI until that dialog is closed.
                dIdle.BeginInvoke(new AsyncCallback(DoNothingCallBack), args);
                fLoading.ShowDialog();
            }
            else
            {
                Manager.WriteLog("intFast - 1");
                SearchStart();
                cSelect = ev;
                StartSearch();
            }
        }
        private void StartSearch()
        {
            // Raises the search-started event with the criteria stored in cSelect by SearchFiles.
            onSearchStarted(cSelect);
        }
        /// <summary>
        /// Takes one pending entry from the list, if there is one, and hands it to a new Manager on
        /// the thread pool. A null from getNextExtract means nothing is waiting, so the method just
        /// returns.
        /// </summary>
        private void StartRestore()
        {
            try
            {
                Manager.WriteLog("CALLING StartRestore()...");
                object state = null;
                cRestore cTmpRest = cRestoreList.getNextExtract();
                if (cTmpRest != null)
                {
                    Manager mg = new Restore.UIControls.Manager();
                    mg.cRestoreList = cRestoreList;
                    mg.CRestoreClass = cTmpRest;
                    mg.DestPath = strRedirect;
                    // Status and the in-progress flag are set before the work item is queued, so
                    // the progress row drawn by UpdateProgressItem already shows extraction.
                    cTmpRest.Status = (int)Manager.RestoreStatus.RS_EXTRACTING;
                    cTmpRest.ExtractinProgress = true;
                    System.Threading.ThreadPool.QueueUserWorkItem(new WaitCallback(mg.ProcessRestore), state);
                    UpdateProgressItem(cTmpRest);
                }
            }
            catch (System.Exception err)
            {
                Manager.WriteLog("Error in StartRestore() - " + err.Message);
            }
        }
        private void BindDateSearch()
        {
            // These texts reach the search handler as cmbDate.Text in SearchFiles, so the search
            // side depends on their exact wording.
            cmbDate.Items.Clear();
            cmbDate.Items.Add("All");
            cmbDate.Items.Add("On Date");
            cmbDate.Items.Add("Before Date");
            cmbDate.Items.Add("After Date");
            cmbDate.Items.Add("Between Dates");
        }
        private void BindBackupLocation()
        {
            // As with the date choices, the selected text is passed on unchanged as
            // cmbBackupLocation.Text in the search criteria.
            cmbBackupLocation.Items.Clear();
            cmbBackupLocation.Items.Add("All");
            cmbBackupLocation.Items.Add("Cloud");
            cmbBackupLocation.Items.Add("Have a Disk");
            cmbBackupLocation.Items.Add("Local");
            cmbBackupLocation.Items.Add("Server");
        }
        /// <summary>
        /// A true bLeast sets the lower bound of the From picker and false sets its upper bound;
        /// DateTimePicker throws if the new bound crosses the opposite one.
        /// </summary>
        public void FromDate(DateTime dtFrom, bool bLeast)
        {
            if (bLeast == true)
            {   
                dtpFrom.MinDate = dtFrom;
            }
            else
            {
                dtpFrom.MaxDate = dtFrom;
            }
        }

        /// <summary>
        /// Same rule as FromDate, applied to the To picker.
        /// </summary>
        public void ToDate(DateTime dtTo, bool bLeast)
        {
            if (bLeast == true)
            {
                dtpTo.MinDate = dtTo;
            }
            else
            {
                dtpTo.MaxDate = dtTo;
            }
        }

        public void AddStatus(string strStatus)
        {
            // In silent mode status text is dropped entirely.
            if (bSilentInterface == false)
            {
                string strLabel;
                // Long text is cut for the label and kept whole in the tooltip: a 75-character
                // message shows its first 60 characters, with all 75 in the tooltip. Short
                // messages leave the tooltip as it was.
                if (strStatus.Length > 60)
                {
                    strLabel = strStatus.Substring(0, 60);
                    lblStatus.ToolTipText = strStatus;
                }
                else
                {
                    strLabel = strStatus;
                }
                lblStatus.Text = strLabel;
            }
        }

        public void AddThreadStatus(string strStatus)
        {
            // Forwards to AddStatus without any marshalling.
            AddStatus(strStatus);
        }


        public void DelegateAddItem(string strRootNode, string strNode, cRestore cRest)
        {
            // Marshals AddItem onto the UI thread and waits for it to finish, since the tree may
            // only be touched there.
            this.Invoke(new AddItemDelegate(AddItem), new object[] { strRootNode, strNode, cRest });
        }
        /// <summary>
        /// Adds one search result to the tree: it finds or creates the root node, walks or creates
        /// one node per path segment, and attaches cRest to the final node. Node keys are the
        /// accumulated path with a trailing backslash, which FindByText uses to reuse existing
        /// nodes across calls.
        /// </summary>
        public void AddItem(string strRootNode, string strNode, cRestore cRest)
        {
            string strTNode, strNode1, sChild, sPath;
            TreeNode childNode = null;
            System.Windows.Forms.TreeNode node;
            int pos, pos2;
            int i = 0;
            cRestore tmpRestore = new cRestore(false);
            colRestore tmpColRestore = new colRestore();

            try
            {
                // Permission-file entries are shown only when the user asks for them; otherwise
                // they may still be collected through the branch at the end.
                if (!strNode.Contains(@"Permission Files:\p@") || chkShowPermission.Checked)
                {

                    // A trailing backslash is dropped from both names so that segment splitting
                    // and node text do not produce an empty last part.
                    if (strRootNode.EndsWith(@"\"))
                    {
                        strTNode = strRootNode.Substring(0, strRootNode.Length - 1);
                    }
                    else
                    {
                        strTNode = strRootNode;
                    }
                    if (strNode.EndsWith(@"\"))
                    {
                        strNode1 = strNode.Substring(0, strNode.Length - 1);
                    }
                    else
                    {
                        strNode1 = strNode;
                    }

                    node = FindByText(strTNode, strRootNode, true, null);
                    sPath = strTNode + "\\";

                    // A new root gets a fixed image per known root name and an empty placeholder
                    // tag, a collection for Exchange Server and a non-real cRestore otherwise.
                    if (node == null)
                    {
                        if (strTNode == "System State")
                        {
                            node = tvwSelection.Nodes.Add(sPath, strTNode, 3, 3);
                        }
                        else if (strTNode == "Active Directory")
                        {
                            node = tvwSelection.Nodes.Add(sPath, strTNode, 4, 4);
                        }
                        else if (strTNode == "SQL Server")
                        {
                            node = tvwSelection.Nodes.Add(sPath, strTNode, 5, 5);
                        }
                        else if (strTNode == "SharePoint")
                        {
                            node = tvwSelection.Nodes.Add(sPath, strTNode, 14, 14);                            
                        }
                        else if (strTNode == "Exchange Server")
                        {
                            node = tvwSelection.Nodes.Add(sPath, strTNode, 6, 6);
                        }
                        else
                        {
                            node = tvwSelection.Nodes.Add(sPath, strTNode);
                        }
                        if (strTNode == "Exchange Server")
                        {
                            node.Tag = tmpColRestore;
                        }
                        else
                            node.Tag = tmpRestore;
                    }
                    node.Expand();
                    // VMware and Hyper-V roots are collapsed again right after being expanded, so
                    // those trees start closed.
                    if (strTNode.Contains("VMware") == true)
                    {                        
                        node.Collapse();
                    }
                    else if(strTNode.Contains("Hyper-V") == true)
                    {
                        node.Collapse();
                    }

                    pos2 = strTNode.Length;

                    sChild = strNode1;
                    // A leading backslash (position 0) fails the pos > 0 test and sends the whole
                    // name down the single-segment branch.
                    pos = sChild.IndexOf("\\");

                    if (pos > 0)
                    {
                        // The loop runs once per backslash in strNode1. For "Users\Docs\a.txt" the
                        // backslashes are at 5 and 10, so it runs with pos 5 and then pos 10; the
                        // next search starts at 11, finds none and ends the loop.
                        while (pos > 0)
                        {
                            pos2 = pos;
                            // GetChild is given the index just before the backslash and returns
                            // the segment that is appended to the key path.
                            strNode1 = GetChild(sChild, (pos - 1));

                            if (strNode1 != null)
                            {
                                // sPath grows one segment at a time; with root "C:" it becomes
                                // "C:\Users\" and then "C:\Users\Docs\", and that key identifies
                                // the node.
                                sPath = sPath + strNode1 + "\\";
                                childNode = FindByText(strNode1, sPath, false, node);
                                if (childNode == null)
                                {
                                    i = CustomIcon(strTNode, strNode1, sPath);
                                    // CustomIcon's value picks the images: 1 uses images 1 and 2
                                    // for unselected and selected, 12 uses the "ini" image key,
                                    // and anything else is used as a plain index.
                                    if (i == 1)
                                    {
                                        childNode = node.Nodes.Add(sPath, strNode1, 1, 2);
                                    }
                                    else if (i == 12)
                                        childNode = node.Nodes.Add(sPath, strNode1, "ini");
                                    else
                                    {
                                        childNode = node.Nodes.Add(sPath, strNode1, i, i);
                                    }
                                    // Icons 7 to 11 mark nodes whose tag is a collection of
                                    // entries; all others hold a single placeholder cRestore until
                                    // the final entry is attached.
                                    if (i > 6 && i < 12)
                                    {
                                        node.Tag = tmpColRestore;
                                        childNode.Tag = tmpColRestore;
                                    }
                                    else
                                    {
                                        node.Tag = tmpRestore;
                                        childNode.Tag = tmpRestore;
                                    }
                                    
                                    node = childNode;
                                }
                                else
                                {
                                    // A node found by FindByText is reused only when its full tree
                                    // path matches the key without the trailing backslash;
                                    // otherwise a new node with the same text is added under the
                                    // current node.
                                    if (childNode.FullPath == Manager.UnAppendBS(sPath))
                                    {
                                        node = childNode;                                    
                                    }
                                    else
                                    {
                                        i = CustomIcon(strTNode, strNode1, sPath);
                                        if (i == 1)
                                        {
                                            node = node.Nodes.Add(sPath, strNode1, 1, 2);
                                        }
                                        else if (i == 12)
                                            node = node.Nodes.Add(sPath, strNode1, "ini");
                                        else
                                        {
                                            node = node.Nodes.Add(sPath, strNode1, i, i);
                                        }

                                        if (i > 6 && i < 12)
                                        {
                                            node.Tag = tmpColRestore;                                        
                                        }
                                        else
                                        {
                                            node.Tag = tmpRestore;                                       
                                        }
                                    }
                                }
                            }
                            // The search resumes just after the last backslash found, so each
                            // separator is visited only once.
                            pos = sChild.IndexOf("\\", pos2 + 1);
                        }
                    }
                    else
                    {
                        // A name with no inner backslash is a single child directly under the
                        // root.
                        strNode1 = strNode;
                        sPath = sPath + strNode1 + "\\";
                        childNode = FindByText(strNode1, sPath, false, node);
                        if (childNode == null)
                        {
                            i = CustomIcon(strTNode, strNode1, sPath);

                            if (i == 1)
                            {
                                childNode = node.Nodes.Add(sPath, strNode1, 1, 2);
                            }
                            else if (i == 12)
                                childNode = node.Nodes.Add(sPath, strNode1, "ini");
                            else
                            {
                                childNode = node.Nodes.Add(sPath, strNode1, i, i);
                            }
                            if (i > 6 && i < 12)
                            {
                                childNode.Tag = tmpColRestore;
                            }
                            else
                            {
                                childNode.Tag = tmpRestore;
                            }
                            node = childNode;
                        }
                        else
                        {
                            // Even when FindByText finds a match, this branch adds another node
                            // with the same key; its tag is the key string unless the icon is 7 to
                            // 11, and the step below replaces it.
                            i = CustomIcon(strTNode, strNode1, sPath);
                            if (i == 1)
                            {
                                node = node.Nodes.Add(sPath, strNode1, 1, 2);
                            }
                            else if (i == 12)
                                node = node.Nodes.Add(sPath, strNode1, "ini");
                            else
                            {
                                node = node.Nodes.Add(sPath, strNode1, i, i);
                            }
                            if (i > 6 && i < 12)
                            {                             
                                node.Tag = tmpColRestore;
                            }
                            else
                            {
                                node.Tag = sPath;
                            }
                        }
                    }
                    // The node reached last is the one that represents cRest.
                    if (node != null)
                    {
                        i = CustomIcon(strTNode, node.Text, sPath);

                        // Folder-type leaves are switched to image 12 in both states.
                        if (i == 1)
                        {
                            node.ImageIndex = 12;
                            node.SelectedImageIndex = 12;
                        }



                        // This range starts at 6, one lower than the tagging checks above. A tag
                        // that is not a colRestore is replaced by a new collection.
                        if (i >= 6 && i < 12)
                        {
                            try
                            {
                                tmpColRestore = node.Tag as colRestore;
                                if (tmpColRestore == null)
                                {
                                    tmpColRestore = new colRestore();
                                }
                                tmpColRestore.Add(cRest);
                                node.Tag = tmpColRestore;
                            }
                            catch (System.Exception err)
                            {
                                Manager.WriteLog("Exchange Entry couldn't be added to the TreeView List, Item: " + strNode + " Error: " + err.Message, 0);
                            }
                        }
                        else
                        {
                            // Outside the collection range the node's tag is replaced by the entry
                            // itself, overwriting any placeholder or key string set above.
                            node.Tag = cRest;
                        }
                    }

                    


                    // colRestore.SChecked is read from the type, so while it is set every added
                    // node arrives checked and the selected-file count is refreshed.
                    if (colRestore.SChecked == true)
                    {
                        node.Checked = true;
                    }

                    if (colRestore.SChecked == true)
                    {
                        lblFilesSelected.Text = cRestoreList.FileCount.ToString();
                    }
                }
                else if (chkRestorePermissionFile.Checked)
                {
                    // Hidden permission files are still gathered into cTmpColRest when the user
                    // wants them restored; the logged count shows how many are collected so far.
                    if (tmpColRestore == null)
                    {
                        tmpColRestore = new colRestore();
                    }
                    tmpColRestore.Add(cRest);
                    cTmpColRest.Add(cRest);
                    Manager.WriteLog("Search Query - " + cRest.FileName + ", cTmpColRest count - " + cTmpColRest.Count, 3);
                }
            }
            catch (System.Exception err)
            {
                // Any failure while building the tree is shown to the user in a message box
                // instead of being passed back to the worker that called DelegateAddItem.
                System.Windows.Forms.MessageBox.Show(err.Message + "in loading items");
            }
        }



        public void UpdateFileDelegate(cRestore cRest)
        {
            // Lets a worker thread pass refreshed details for an entry to the UI thread and wait
            // until they are applied.
            this.Invoke(new UpdateFileInfo(UpdateFileInformation), new object[] { cRest });
        }

        public void DelegateFileFinishRestore(long lngFileID)
        {
            // Marshals the completion of one file onto the UI thread, where MarkFileRestored
            // raises the finish event.
            this.Invoke(new FileFinishRestore(MarkFileRestored), new object[] { lngFileID });
        }

        private void MarkFileRestored(long lngFileID)
        {
            // The event carries only the file's ID; handlers must look up anything else
            // themselves.
            FileIDEventArgs ev = new FileIDEventArgs();
            ev.FileID = lngFileID;
            OnFileRestoreFinished(ev);
        }
        public void UpdateFileInformation(cRestore cRest)
        {
            cRestore tmpRest = null;
            // The matching list entry is found by store name; if none matches, the update is
            // ignored.
            tmpRest = cRestoreList.EntryByStoreName(cRest.StoreName);
            if (tmpRest != null)
            {
                tmpRest.HasFullInformation = cRest.HasFullInformation;
                tmpRest.BasePatchName = cRest.BasePatchName;
                tmpRest.SQLInstance = cRest.SQLInstance;
                tmpRest.SQLUser = cRest.SQLUser;
                tmpRest.SQLPass = cRest.SQLPass;
                // Base-version details are copied through AddBaseInfo instead of being assigned
                // field by field.
                tmpRest.AddBaseInfo(cRest.bRcdID, cRest.bFileName, cRest.bExt, cRest.bSubFolder, cRest.bSNID, cRest.bDateStamp, cRest.bAttrib, cRest.bFileName, cRest.bStoreMethod, cRest.bStoreName, cRest.bEncryptMethod, cRest.bOrigSize, cRest.bPrepSize, cRest.bBaseExists);
                tmpRest.HasDependentFile = cRest.HasDependentFile;
                tmpRest.DependentFolder = cRest.DependentFolder;
            }
        }
        public void AddItemToRestore(cRestore cRest)
        {
            cRestoreList.Add(cRest);
        }

        /// <summary>
        /// Brings ancestors' check states in line after nodeSource changes, walking up one level
        /// per recursive call and stopping below the root. A root node passed in returns at once.
        /// </summary>
        private void CheckParent(System.Windows.Forms.TreeNode nodeSource)
        {
            System.Windows.Forms.TreeNode cNode;
            int cnt;
            bool bBreak = false;
            System.Windows.Forms.TreeNodeCollection rNode = tvwSelection.Nodes;
            try
            {

                foreach (System.Windows.Forms.TreeNode Node in rNode)
                {
                    if (Node == nodeSource)
                    {
                        return;
                    }
                }

                if (nodeSource.Parent != null)
                {
                    cnt = 0;
                    // For a checked node that has children, the parent follows whether any of this
                    // node's own children are checked.
                    if (nodeSource.Checked == true)
                    {
                        cNode = nodeSource.FirstNode;

                        if (cNode != null)
                        {
                            while (cNode != null)
                            {

                                if (cNode.Checked == true)
                                {
                                    cnt = cnt + 1;
                                }
                                cNode = cNode.NextNode;
                            }
                            if (cnt > 0)
                            {
                                nodeSource.Parent.Checked = true;
                            }
                            else
                            {
                                nodeSource.Parent.Checked = false;
                            }
                        }
                        else
                        {
                            // A checked leaf checks its parent unless the parent is a "MailBoxes"
                            // node, so mailbox containers are not checked by one item.
                            if(nodeSource.Checked == true && nodeSource.Parent.Text != "MailBoxes")
                            nodeSource.Parent.Checked = true;
                        }
                    }
                    else
                    {
                        // When nodeSource is unchecked, the parent stays checked only if some
                        // sibling is still checked.
                        cnt = 0;
                        foreach (System.Windows.Forms.TreeNode tnode in nodeSource.Parent.Nodes)
                        {
                            if (tnode.Checked == true)
                            {
                                cnt = cnt + 1;
                            }
                        }
                        if (cnt > 0)
                        {
                            nodeSource.Parent.Checked = true;
                        }
                        else
                        {
                            nodeSource.Parent.Checked = false;
                        }

                    }

                    // The recursion stops once the parent is a root node, so roots are set here
                    // but never evaluated as nodeSource.
                    foreach (System.Windows.Forms.TreeNode Node in rNode)
                    {
                        if (nodeSource.Parent == Node)
                        {
                            bBreak = true;
                        }

                    }
                    if (!bBreak)
                    {
                        CheckParent(nodeSource.Parent);
                    }

                }
            }
            catch (System.Exception err)
            {
                System.Windows.Forms.MessageBox.Show("Error in making selection (parent node), Error Information: " + err.Message);
            }
        }

        /// <summary>
        /// Copies nodeSource's checked state to its whole subtree depth first, then collapses it.
        /// </summary>
        private void CheckChildren(System.Windows.Forms.TreeNode nodeSource)
        {
            try
            {

                foreach (System.Windows.Forms.TreeNode Node in nodeSource.Nodes)
                {
                    // DoEvents runs once per node so the UI keeps repainting while large subtrees
                    // are changed.
                    System.Windows.Forms.Application.DoEvents();
                    Node.Checked = nodeSource.Checked;
                    CheckChildren(Node);
                }
                nodeSource.Collapse();
            }
            catch (System.Exception err)
            {
                System.Windows.Forms.MessageBox.Show("Error in making selection (child nodes), Error Information: " + err.Message);
            }
        }

        private void InitializeProgress()
        {
            int intWdth;
            // Rows are cleared on every call, but columns are added only while the list has none,
            // so repeated calls do not duplicate headers.
            this.ProgressGLList.Items.Clear();
            if (this.ProgressGLList.Columns.Count <= 0)
            {
                // The path column gets half of the primary screen's width; on a 1920-pixel screen
                // it is 960 wide.
                intWdth = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width / 2;
                if (bLoadCustom == true)
                {
                    // With custom loading, headers come from the language file through
                    // GetIniFileString, with the built-in English text passed as its last
                    // argument.
                    ProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "FileName", "FileName"), 100);
                    ProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Path", "Path"), intWdth);
                    ProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Size", "Size"), 80);
                    ProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Process", "Process"), 80);
                    ProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Status", "Status"), 100);
                }
                else
                {
                    ProgressGLList.Columns.Add("FileName", 100);
                    ProgressGLList.Columns.Add("Path", intWdth);
                    ProgressGLList.Columns.Add("Size", 80);
                    ProgressGLList.Columns.Add("Process", 80);
                    ProgressGLList.Columns.Add("Status", 100);
                }
                
            }

            this.RProgressGLList.Items.Clear();
            if (this.RProgressGLList.Columns.Count <= 0)
            {
                if (bLoadCustom == true)
                {
                    // The first summary column has no header text.
                    RProgressGLList.Columns.Add("", 100);
                    RProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Selected", "Selected"), 100);
                    RProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Restored", "Restored"), 100);
                    RProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "NotRestored", "Not Restored"), 100);
                }
                else
                {
                    RProgressGLList.Columns.Add("", 100);
                    RProgressGLList.Columns.Add("Selected", 100);
                    RProgressGLList.Columns.Add("Restored", 100);
                    RProgressGLList.Columns.Add("Not Restored", 100);
                }
                
            }

            // Unlike the two lists above, the error list's rows are not cleared here.
            if (this.EProgressGLList.Columns.Count <= 0)
            {
                if (bLoadCustom == true)
                {
                    EProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "FileName", "Filename"), 100);
                    EProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Path", "Path"), 100);
                    EProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Size", "Size"), 80);
                    EProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Process", "Process"), 80);
                    EProgressGLList.Columns.Add(GetIniFileString(langfile, "restore", "Error", "Error"), 100);
                }
                else
                {
                    EProgressGLList.Columns.Add("FileName", 100);
                    EProgressGLList.Columns.Add("Path", 100);
                    EProgressGLList.Columns.Add("Size", 80);
                    EProgressGLList.Columns.Add("Process", 80);
                    EProgressGLList.Columns.Add("Error", 100);
                }
                
            }
        }

        /// <summary>
        /// Updates the reference paths in the same three places as FTPParameters so the list, this
        /// control and Manager stay consistent.
        /// </summary>
        public void setTempPathParams(string sRefpath, string sPatchRefPath)
        {
            cRestoreList.RefPath = sRefpath;
            cRestoreList.PatchRefPath = sPatchRefPath;
            strRefpath = sRefpath;
            strPatchRefPath = sPatchRefPath;
            Manager.RefPath = sRefpath;
            Manager.PatchRefPath = sPatchRefPath;

        }

        private void ExchangeRestore()
        {
            object state = null;
            // The in-progress flag is set before queuing, so it is already true by the time
            // RestoreExch starts on the pool thread.
            bExchRestoreinProgress = true;
            System.Threading.ThreadPool.QueueUserWorkItem(new WaitCallback(RestoreExch), state);
        }

    }
}
