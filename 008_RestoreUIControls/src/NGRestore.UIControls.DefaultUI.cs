/*
 * Part of the NGRestoreUI user control that connects the restore engine to the selection tree and
 * to local settings. Callbacks from worker threads go through DelegateFileFinishRestore, which
 * moves them to the UI thread before the file-finished event is raised. Restore entries are added
 * to the shared cRestoreList and later updated in place, matched by StoreName. FindByText and
 * FindByTag walk tvwSelection along backslash-separated paths, using GetChild to split each
 * segment, and CustomIcon chooses a node's image index. Flags are read from local-machine registry
 * values, and ExchangeRestore queues RestoreExch on the thread pool, which picks a restore routine
 * from the Manager version flags.
 */
using System;
using System.Drawing;
using System.Data;
using System.Windows.Forms;
using System.IO;
using System.Security;
using System.Threading;
using Exchange = ExchangeBackup;
using ExchRemote = RemoteExchClient;
using exch2010if = ExchangeBackup;
using System.Security.Principal;
using System.ServiceProcess;
using Microsoft.Win32;
using ADODB;
using System.Linq;
using System.Data.SqlClient;

namespace Restore.UIControls
{
    public partial class NGRestoreUI : System.Windows.Forms.UserControl
    {
        public void DelegateFileFinishRestore(long lngFileID)
        {
            // Control.Invoke runs MarkFileRestored on the thread that owns the control and blocks
            // the caller until it returns, so event handlers can touch UI controls even when a
            // restore worker thread reports completion.
            this.Invoke(new FileFinishRestore(MarkFileRestored), lngFileID);
        }

        public void MarkFileRestored(long lngFileID)
        {
            // Packs the finished file's id into event args and raises the file-restore-finished
            // event through OnFileRestoreFinished.
            FileIDEventArgs e = new FileIDEventArgs();
            e.FileID = lngFileID;
            OnFileRestoreFinished(e);
        }

        public void UpdateFileInformation(cRestore cRest)
        {
            // Copies the detail fields of cRest into the entry already in cRestoreList that has
            // the same StoreName, so AddItemToRestore must have added that entry first. If no
            // entry matches, the call does nothing.
            cRestore tmprst = null;

            //Look up the Restore Entry
            tmprst = cRestoreList.EntryByStoreName(cRest.StoreName);

            if (tmprst != null)
            {
                // The list entry is updated in place rather than replaced, so every other holder
                // of that entry sees the new base, SQL and dependent-file details.
                tmprst.HasFullInformation = cRest.HasFullInformation;
                tmprst.BasePatchName = cRest.BasePatchName;
                tmprst.SQLInstance = cRest.SQLInstance;
                tmprst.SQLUser = cRest.SQLUser;
                tmprst.SQLPass = cRest.SQLPass;
                tmprst.AddBaseInfo(cRest.bRcdID, cRest.bFileName,
                                cRest.bExt, cRest.bSubFolder,
                                cRest.bSNID, cRest.bDateStamp,
                                cRest.bAttrib, cRest.bFileName,
                                cRest.bStoreMethod, cRest.bStoreName,
                                cRest.bEncryptMethod,
                                cRest.bOrigSize, cRest.bPrepSize, cRest.bBaseExists);
                tmprst.HasDependentFile = cRest.HasDependentFile;
                tmprst.DependentFolder = cRest.DependentFolder;

            }


        }

        /// <summary>
        /// Gets the Icon Image index for a Treeview Node
        /// </summary>
        /// <param name="strRootNode">Text Value from First Level TreeView Object</param>
        /// <param name="strNodeText">Text Value from Current Node Text Object</param>
        /// <param name="strFullText">Full Text Path from Node to Root</param>
        private int CustomIcon(string strRootNode, string strNodeText, string strFullText)
        {
            // Maps a node to an image index from a fixed table, using case-sensitive exact
            // comparisons. Most roots get one index each, roots not in the table get 1, and 0 is
            // returned only when an exception is swallowed, for example when strFullText is null.
            int intNodeNumber = 0;

            try
            {

                if (strRootNode == "System State")
                {
                    intNodeNumber = 3;
                }
                else if (strRootNode == "Active Directory")
                {
                    intNodeNumber = 4;
                }
                else if (strRootNode == "SQL Server")
                {
                    intNodeNumber = 5;
                }
                else if (strRootNode == "SharePoint")
                {
                    intNodeNumber = 14;
                }
                else if (strRootNode == "Exchange Server")
                {
                    // Under this root, the node's own text is tested first, so the subtree heads
                    // get their own icons before the full-path tests below decide the icon for
                    // deeper nodes.
                    if (strNodeText == "Exchange Server")
                    {
                        intNodeNumber = 6;
                    }
                    else if (strNodeText == "Public Folders")
                    {
                        intNodeNumber = 7;
                    }
                    else if (strNodeText == "Address Lists")
                    {
                        intNodeNumber = 9;
                    }
                    else if (strNodeText == "MailBoxes")
                    {
                        intNodeNumber = 10;
                    }
                    else if (strFullText.IndexOf("Public Folders") > 0)
                    {
                        intNodeNumber = 8;
                    }
                    else if (strFullText.IndexOf("Address Lists") > 0)
                    {
                        intNodeNumber = 9;
                    }
                    else if (strFullText.IndexOf("MailBoxes") > 0)
                    {
                        intNodeNumber = 11;
                    }
                    else
                    {
                        // Nodes under this root that match no subtree label fall back to index 2.
                        intNodeNumber = 2;
                    }
                }
                else
                {
                    intNodeNumber = 1;
                }

            }
            catch (Exception ex)
            {
            }
            return intNodeNumber;
        }

        private string GetChild(string sText, int intStartIndex)
        {
            // Returns the path segment that follows the first backslash at or after intStartIndex,
            // ending at the next backslash or at the end of the string. For "A\B\C", start 1 gives
            // "B" and start 3 gives "C". For "A\B\", start 3 gives an empty substring, which
            // becomes null.
            int intIndexFirst = 0;
            int intIndexLast = 0;
            string strChild = null;

            intIndexFirst = sText.IndexOf("\\", intStartIndex);
            // A backslash found at position 0 counts as not found, so the result stays null.
            if (intIndexFirst > 0)
            {
                intIndexLast = sText.IndexOf("\\", intIndexFirst + 1);
            }
            // When there is no later backslash, the segment runs to the end of the string.
            if (intIndexLast <= 0)
            {
                intIndexLast = sText.Length;
            }
            if (intIndexFirst > 0)
            {
                strChild = sText.Substring(intIndexFirst + 1, intIndexLast - intIndexFirst - 1);
            }

            if (strChild == "")
            {
                strChild = null;
            }

            return strChild;
        }

        public void AddItemToRestore(cRestore cRest)
        {
            // Entries must be added here before UpdateFileInformation can find them by StoreName.
            cRestoreList.Add(cRest);
        }

        private TreeNode FindByText(String sNodeName, String sNodeTag, bool bRoot, TreeNode cNode)
        {
            // Finds a tree node by matching node Text along the backslash path in sNodeTag.
            // Without cNode, the search starts at the top-level node whose text equals the first
            // segment. With bRoot set, that node, or cNode, is returned as is.
            TreeNode cSelection = null;
            TreeNode cFound = null;
            TreeNodeCollection cTVNodes = this.tvwSelection.Nodes;
            int intIndex = 0;
            string strChild = sNodeTag;

            // strChild keeps the whole tag when the tag has no backslash, so a single-segment tag
            // matches a top-level node directly.
            intIndex = sNodeTag.IndexOf("\\");
            if (intIndex > 0)
            {
                strChild = sNodeTag.Substring(0, intIndex);
            }
            if (cNode == null)
            {
                foreach (TreeNode cTVNode in cTVNodes)
                {
                    if (cTVNode.Text == strChild)
                    {
                        cSelection = cTVNode;
                        break;
                    }
                }
            }
            else
            {
                cSelection = cNode;
            }

            // With cNode given, only its direct children are searched, and they are matched
            // against sNodeName rather than against the path.
            if (!bRoot)
            {
                if (cNode == null)
                {
                    // Walks each later segment. For "Root\Mid\Leaf" the index starts at 4,
                    // GetChild gives "Mid", the next index is 8, GetChild gives "Leaf", and then
                    // IndexOf returns -1 and the loop ends.
                    intIndex = sNodeTag.IndexOf("\\", intIndex);
                    while (intIndex > 0)
                    {
                        strChild = GetChild(sNodeTag, intIndex);

                        if (strChild != null)
                        {
                            cFound = null;
                            foreach (TreeNode cTVNode in cSelection.Nodes)
                            {
                                if (cTVNode.Text == strChild)
                                {
                                    cFound = cTVNode;
                                    break;
                                }
                            }
                            // If a segment has no matching child, the selection stays at the
                            // deepest node matched so far, so a partly unknown path returns its
                            // nearest known ancestor.
                            if (cFound != null)
                            {
                                cSelection = cFound;
                            }
                        }

                        intIndex = sNodeTag.IndexOf("\\", intIndex + 1);
                    }
                }
                else
                {
                    foreach (TreeNode cTVNode in cSelection.Nodes)
                    {
                        if (cTVNode.Text == sNodeName)
                        {
                            cFound = cTVNode;
                            break;
                        }
                    }
                    if (cFound != null)
                        cSelection = cFound;
                }
            }

            return cSelection;
        }

        private TreeNode FindByTag(String sNodeName, String sNodeTag, bool bRoot, TreeNode cNode)
        {
            // Works like FindByText but compares node Tag strings. Top-level tags are expected to
            // end with a backslash, while deeper tags are compared with the bare segment, or with
            // the full sNodeTag when cNode is given.
            TreeNode cSelection = null;
            TreeNode cFound = null;
            TreeNode cTest = null;
            TreeNodeCollection cTVNodes = this.tvwSelection.Nodes;
            int intIndex = 0;
            string strChild = sNodeTag;

            intIndex = sNodeTag.IndexOf("\\");
            if (intIndex > 0)
            {
                strChild = sNodeTag.Substring(0, intIndex);
            }
            // For the tag "Root\Mid" the root is looked up as "Root\", so top-level nodes must
            // carry tags with a trailing backslash to be found.
            if (!strChild.EndsWith("\\"))
            {
                strChild = strChild + "\\";
            }
            if (cNode == null)
            {
                foreach (TreeNode cTVNode in cTVNodes)
                {
                    if (cTVNode.Tag.ToString() == strChild)
                    {
                        cSelection = cTVNode;
                        break;
                    }
                }
            }
            else
            {
                cSelection = cNode;
            }

            if (!bRoot)
            {
                if (cNode == null)
                {
                    // The search starts at the first backslash, because the root segment has
                    // already been consumed.
                    intIndex = sNodeTag.IndexOf("\\", Math.Max(intIndex, 0));
                    // When the tag has no backslash, IndexOf returns -1 and the loop is skipped,
                    // so only the root match is returned.
                    while (intIndex > 0)
                    {
                        strChild = GetChild(sNodeTag, intIndex);

                        if (strChild != null)
                        {
                            // Sibling traversal through FirstNode and NextNode checks the same
                            // direct children that the Nodes collection would.
                            cTest = cSelection.FirstNode;
                            while (cTest != null)
                            {
                                if (cTest.Tag.ToString() == strChild)
                                {
                                    cFound = cTest;
                                    break;
                                }
                                cTest = cTest.NextNode;
                            }
                            if (cFound != null)
                            {
                                cSelection = cFound;
                            }
                        }

                        intIndex = sNodeTag.IndexOf("\\", intIndex + 1);
                    }
                }
                else
                {
                    foreach (TreeNode cTVNode in cSelection.Nodes)
                    {
                        // Here the child's Tag must equal the whole sNodeTag, not a single
                        // segment.
                        if (cTVNode.Tag.ToString() == sNodeTag)
                        {
                            cFound = cTVNode;
                            break;
                        }
                    }
                    if (cFound != null)
                        cSelection = cFound;
                }
            }

            return cSelection;
        }

        public bool hasActDir(string sServer)
        {
            // Public wrapper that delegates to hasActiveDirectory with the same server name.
            return hasActiveDirectory(sServer);
        }

        private bool GetLocalBackupPath(ref String strPath, String strKey)
        {
            // Returns true only when the strKey value reads "true" in any letter case, and then
            // fills strPath from the value named strKey plus "Path". For strKey "X", the values
            // "True" under X and a path under XPath give true plus that path.
            bool blnRetVal = false;

            string val = null;

            try
            {
                RegistryKey lmKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, "");
                RegistryKey swKey = lmKey.OpenSubKey("Software\\Quantum Tech, Inc.\\QuadaVio\\Settings");
                try
                {
                    // A missing key or value makes GetValue or ToString throw. The inner catch
                    // turns that into false and an empty path, including when the flag is true but
                    // the Path value is absent.
                    val = swKey.GetValue(strKey).ToString();
                    if (val.ToLower() == "true")
                    {
                        blnRetVal = true;
                    }
                    else
                    {
                        blnRetVal = false;
                    }
                    strPath = swKey.GetValue(strKey + "Path").ToString();
                }
                catch (Exception e)
                {
                    blnRetVal = false;
                    strPath = "";
                }

            }
            catch (System.Exception ex)
            {
            }
            // If opening the base key throws, the outer catch keeps the defaults, so the result is
            // false and strPath is left unchanged.
            return blnRetVal;
        }

        /// <summary>
        /// Read the Restore Override Status
        /// </summary>
        private string GetRestoreOverrideStatus(String strKey)
        {
            // Returns the stored string for strKey, with "0" when the value is empty, missing or
            // the key cannot be opened. The result is null only if opening the local base key
            // itself throws.
            string val = null;

            try
            {
                RegistryKey lmKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, "");
                RegistryKey swKey = lmKey.OpenSubKey("Software\\Quantum Tech, Inc.\\QuadaVio\\Settings");
                try
                {
                    val = swKey.GetValue(strKey).ToString();
                    if (val == "")
                    {
                        val = "0";
                    }
                }
                catch (Exception e)
                {
                    val = "0";
                }
            }
            catch (System.Exception ex)
            {
            }
            return val;
        }

        public void setTempPathParams(string sRefpath, string sPatchRefPath)
        {
            // The same two paths are pushed into cRestoreList, this control's fields and Manager.
            // Setting only one of them would leave the others with stale paths.
            cRestoreList.RefPath = sRefpath;
            cRestoreList.PatchRefPath = sPatchRefPath;

            strRefpath = sRefpath;
            strPatchRefPath = sPatchRefPath;
            Manager.RefPath = sRefpath;
            Manager.PatchRefPath = sPatchRefPath;

        }

        public bool isExch2007()
        {
            try
            {

                // An empty machine name makes OpenRemoteBaseKey open the local registry. Any
                // failure along the way, such as a missing key or value, is caught and returns
                // false.
                RegistryKey lmKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, "");
                RegistryKey swKey = lmKey.OpenSubKey("Software\\Quantum Tech, Inc.\\QuadaVio\\Plugins\\Exchange Server");
                // True only when the 64Bit value equals "true" in any letter case.
                string exch64Bit = swKey.GetValue("64Bit").ToString();

                if (exch64Bit.ToLower() == "true")
                {
                    return true;
                }
                else
                {
                    return false;
                }

            }
            catch (Exception ex)
            {
                return false;
            }
        }

        public bool isExch2010()
        {
            try
            {

                RegistryKey lmKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, "");
                RegistryKey swKey = lmKey.OpenSubKey("Software\\Quantum Tech, Inc.\\QuadaVio\\Plugins\\Exchange Server");
                // Any non-empty string counts as true; the value's content is not parsed. The same
                // test is used in isExch2013 and isExch2016.
                string exch2010 = swKey.GetValue("exch2010").ToString();
                if (exch2010 != "")
                {
                    return true;
                }
                else
                {
                    return false;
                }

            }
            catch (Exception ex)
            {
                return false;
            }
        }

        public bool isExch2013()
        {
            try
            {

                RegistryKey lmKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, "");
                RegistryKey swKey = lmKey.OpenSubKey("Software\\Quantum Tech, Inc.\\QuadaVio\\Plugins\\Exchange Server");
                string exch2013 = swKey.GetValue("exch2013").ToString();
                if (exch2013 != "")
                {
                    return true;
                }
                else
                {
                    return false;
                }

            }
            catch (Exception ex)
            {
                return false;
            }
        }

        public bool isExch2016()
        {
            try
            {
                RegistryKey lmKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, "");
                RegistryKey swKey = lmKey.OpenSubKey("Software\\Quantum Tech, Inc.\\QuadaVio\\Plugins\\Exchange Server");
                string exch2016 = swKey.GetValue("exch2016").ToString();
                if (exch2016 != "")
                {
                    return true;
                }
                else
                {
                    return false;
                }

            }
            catch (Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// Restores Exchange Database
        /// </summary>
        /// <remarks>Marks the Exchange restore as in progress and queues it on a separate thread</remarks>
        private void ExchangeRestore()
        {
            // The flag is set before the work item is queued, so it is already true when
            // RestoreExch starts. QueueUserWorkItem returns at once, so this method does not wait
            // for the restore.
            Object state = null;

            bExchRestoreinProgress = true;
            ThreadPool.QueueUserWorkItem(new WaitCallback(RestoreExch), state); //Restore the exchange in seperate thread     
        }
        /// <summary>
        /// Restores Exchange Database
        /// </summary>
        /// <param name="state"></param>
        /// <remarks>Exchange 2010, 2013 and 2016 use the Exchange 2010 restore routine, Exchange 2007 uses the remote
        /// library, and older versions use the local Exchange API Routines
        /// </remarks>
        private void RestoreExch(Object state)
        {
            // Runs on a thread-pool thread and does nothing unless cRestoreList holds at least one
            // entry for this restore type.
            Manager.WriteLog("CALLING RestoreExch()..");
            Boolean EF2007 = false;
            bool bExch2010 = false;
            bool bExch2013 = false;
            bool bExch2016 = false;

            if (cRestoreList.ExchRestoreCount() > 0)
            {
                try
                {
                    // The version flags come from Manager, not from the isExch registry methods in
                    // this file. They are tested newest-first, so if several are set, 2016 wins.
                    // The 2010, 2013 and 2016 cases share RestoreExch2010 and differ only in the
                    // version string passed.
                    bExch2016 = Manager.Exch2016;
                    bExch2013 = Manager.Exch2013;
                    bExch2010 = Manager.Exch2010;
                    EF2007 = Manager.Exch2007;
                    if (bExch2016)
                    {
                        Manager.WriteLog("Exchange 2016 detected", 0);
                        RestoreExch2010("2016");
                    }
                    else if (bExch2013)
                    {
                        Manager.WriteLog("Exchange 2013 detected", 0);
                        RestoreExch2010("2013");
                    }
                    else if (bExch2010)
                    {
                        Manager.WriteLog("Exchange 2010 detected", 0);
                        RestoreExch2010("2010");
                    }
                    else if (EF2007)
                    {
                        Manager.WriteLog("Exchange 2007 detected", 0);
                        //Use Remote Library
                        ExchRemote.ExchangeClient ExchRemoteClient = new ExchRemote.ExchangeClient();
                        RestoreExchange(ExchRemoteClient);
                    }
                    else
                    {
                        //Use Local Library for Legacy
                        Exchange.Session ExchLocalClient = new Exchange.Session();
                        RestoreExchange(ExchLocalClient);
                    }
                }
                catch (Exception ex)
                {
                   // Failures are logged by message only and not rethrown, because an exception
                   // escaping a thread-pool callback would end the process.
                   Manager.WriteLog("Error in Exchange Restore: " + ex.Message, 0);
                }
            }
        }

        /// <summary>
        /// Generate username in following formate domainname\username 
        /// </summary>
        /// <param name="UserName"></param>
        /// <returns></returns>
        public string GetUSerNameforExch2010(String UserName)
        {
            Manager.WriteLog("calling GetUSerNameforExch2010()");
            Manager.WriteLog("calling GetUSerNameforExch2010() => UserName : " + UserName);
            String retusername = null;
            retusername = UserName;
            string[] Usern = null;
            Usern = retusername.Split('\\');
            int lngCtr = 0;
            string strDomain = null;
            string strUser = null;
            for (lngCtr = Usern.GetLowerBound(0); lngCtr <= Usern.GetUpperBound(0); lngCtr++)
            {
                if (lngCtr == 0)
                {
                    strDomain = Usern[0];
                    strDomain = strDomain.ToLower().Replace(".local", "");
                    if ((strDomain.IndexOf(".local", 0) + 1) != 0)
                    {
                        strDomain = strDomain.ToLower().Replace(".local", "");
                        strDomain = strDomain + ".local";
                    }
                    else if ((strDomain.IndexOf(".com", 0) + 1) == 0 && (strDomain.IndexOf(".co.", 0) + 1) == 0 && (strDomain.IndexOf(".se", 0) + 1) == 0 && (strDomain.IndexOf(".net", 0) + 1) == 0 && (strDomain.IndexOf(".au", 0) + 1) == 0 && (strDomain.IndexOf(".ca", 0) + 1) == 0)
                    {
                        strDomain = strDomain.ToLower().Replace(".local", "");
                        strDomain = strDomain + ".local";
                    }
                }
                if (lngCtr == 1)
                {
                    strUser = Usern[1];
                }
            }
            Manager.WriteLog("RestoreExch2010() => strDomain : " + strDomain);
            Manager.WriteLog("RestoreExch2010() => strUser : " + strUser);
            // If the input has no backslash, strUser stays null and concatenation treats it as
            // empty, so the result ends with a bare backslash.
            retusername = strDomain + "\\" + strUser;
            return retusername;
        }

        public static String GetFilePath(String sFilePath)
        {
            // Returns the directory part of the path, for example "C:\dir" for "C:\dir\f.txt". A
            // null or empty input, or an exception from Path.GetDirectoryName, is logged and
            // returns an empty string.
            String fileDir = "";
            try
            {
                if (!String.IsNullOrEmpty(sFilePath))
                {
                    fileDir = Path.GetDirectoryName(sFilePath);
                }
                else
                {
                    Manager.WriteLog("GetFilePath() => FilePath is empty or null");
                }
            }
            catch (Exception e)
            {
                Manager.WriteLog("Excp(GetFilePath()) - Ex : " + e.Message);
                Manager.WriteLog("GetFilePath() => sFilePath : " + sFilePath.ToString());
            }
            return fileDir;
        }
    }
}
