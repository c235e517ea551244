/*
 * Restores the Exchange items queued in cRestoreList in one of two modes, chosen by
 * bExch2010Redirect. Without redirection, it opens an RBExch2010 session with the stored server
 * credentials. For each queued entry it then builds the entry's extracted folder under
 * Manager.RefPath, hands each file in it to the session's StartRestore, and polls until the
 * session stops. With redirection, it instead copies each extracted file into
 * Exch2010RedirectLocation as a .pst file. Both modes record each entry's outcome with
 * UpdateExchItems, remove the entry from the queue, post status lines through Invoke, and at the
 * end delete the folders collected in arr_TMP_Items.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.IO;
using System.Collections;
using System.Xml.XPath;
using System.Threading;
using Microsoft.Win32;
using RBExch2010;


namespace Restore.UIControls
{
    public partial class NGRestoreUI : System.Windows.Forms.UserControl
    {

        /// <summary>
        /// Runs one Exchange restore pass and leaves its result in the hasExchangeRestoreErrors and
        /// bExchRestoreinProgress fields. strExch is used only in log text and in the connection
        /// error message. Status text reaches the UI through this.Invoke with the UpdateStatus
        /// delegate, so AddThreadStatus runs on the thread that owns the control.
        /// </summary>
        private void RestoreExch2010(String strExch)
        {
            String strDisplayMsg = "";

            ArrayList arrExch;
            // Collects the folders to delete recursively once all entries are processed. It is
            // seeded with a single space placeholder, which the delete loops skip.
            ArrayList arr_TMP_Items = new ArrayList();

            String sServer = null;
            String sUserName = null;
            String sPassword = null;

            // When false, the stored user name is passed through GetUSerNameforExch2010 before it
            // is used.
            bool RBS_ExchangeDN = false;

            // Marks whether any step of this pass failed. Only this flag decides the final value
            // of hasExchangeRestoreErrors at the end of the method.
            bool bIsexpetionoccured = false;

            Manager.WriteLog("CALLING RestoreExch2010().." + strExch);

            Manager.WriteLog("Exch2010Redirect - " + bExch2010Redirect);

            if (!bExch2010Redirect)
            {
                try
                {
                    // Clearing the connected flag together with creating a new session makes the
                    // connection block below configure and connect this session.
                    gExch2010Connected = false;
                    rExch2010 = new session();
                    rExch2010.IsRestore = true;
                    rExch2010.RestoreLog = Manager.LogFile;

                }
                catch (Exception excep)
                {
                    // A failure to create the session is logged and flagged, but execution still
                    // continues into the connection step below.
                    Manager.WriteLog("Error in creating Exchange Session: " + excep.Message, 0);
                    NGRestoreUI.UpdateStatus UpdateDelegate = new NGRestoreUI.UpdateStatus(AddThreadStatus);
                    this.Invoke(UpdateDelegate, new object[] { "Error: " + excep.Message });
                    hasExchangeRestoreErrors = true;
                    bIsexpetionoccured = true;
                }

                // Because the list now holds one entry, every later add goes through the Contains
                // check, so each folder is recorded at most once.
                arr_TMP_Items.Add(" ");
                if (cRestoreList.ExchRestoreCount() > 0)
                {
                    RegistryKey m_registry = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                    m_registry.OpenSubKey("Software\\Quantum Tech, Inc.\\QuadaVio\\Plugins\\Exchange Server");

                    try
                    {
                        // Server, user and password come from Manager. The user name may be
                        // rewritten by GetUSerNameforExch2010 and then loses one trailing
                        // backslash.
                        sServer = Manager.ExchangeServerName;
                        sUserName = Manager.ExchangeUsername;
                        sPassword = Manager.ExchangePassword;
                        RBS_ExchangeDN = Manager.ExchangeExchDn;
                        if (!RBS_ExchangeDN)
                        {
                            sUserName = GetUSerNameforExch2010(sUserName);
                        }
                        Manager.WriteLog("RestoreExch2010() => : bsExchDn : " + RBS_ExchangeDN.ToString(), 0);
                        Manager.WriteLog("RestoreExch2010() => : strUser : " + sUserName.ToString(), 0);

                        // An empty user name makes this Substring call throw. The catch below only
                        // logs the error, and the connection step still runs with whatever values
                        // were read before the failure.
                        if (sUserName.Substring((sUserName.Length - 1), 1) == "\\")
                        {
                            sUserName = sUserName.Substring(0, (sUserName.Length - 1));
                            Manager.WriteLog("RestoreExch2010() => : strUser(1) : " + sUserName, 0);
                        }
                    }
                    catch (Exception excep)
                    {
                        Manager.WriteLog("Error in reading Exchange Server Connection parameters: " + excep.Message, 0);
                    }

                    try
                    {
                        // gExch2010Connected is a field. It is reset when a new session is
                        // created, so each new session is set up and connected here.
                        if (!gExch2010Connected)
                        {
                            // Sets the connection parameters on the session, including a temp
                            // folder named Exchange Server under strRefpath. GetExchangeServers is
                            // then used as the connection test.
                            this.Invoke(new NGRestoreUI.UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg47", "Connecting to Exchange Server") });
                            rExch2010.ExchServerName = sServer;
                            rExch2010.ExchUsername = sUserName;
                            rExch2010.ExchPassword = sPassword;
                            string ExchTemp = AppendBS(strRefpath) + "Exchange Server";
                            rExch2010.ExchTemp = AppendBS(ExchTemp);
                            rExch2010.LogLevel = 2;
                            rExch2010.Version = "V11.3.0";
                            string sExchangeServers = rExch2010.GetExchangeServers();

                            // A non-empty server list counts as a successful connection. An empty
                            // string leaves gExch2010Connected false and logs the session's
                            // Messages() text.
                            if (sExchangeServers != "")
                            {
                                gExch2010Connected = true;

                            }
                            else
                            {
                                gExch2010Connected = false;
                                Manager.WriteLog("\n Error connecting to Exchange " + strExch + ": " + rExch2010.Messages(), 0);
                                // bLoadCustom chooses between localized text from langfile through
                                // getcultureText and the fixed English string. The same pattern
                                // repeats throughout the method.
                                if (bLoadCustom)
                                {
                                    strDisplayMsg = getcultureText(langfile, "NGRestore", "sMsg48", "Error connecting to Exchange Server");
                                }
                                else
                                {
                                    strDisplayMsg = "Error connecting to Exchange Server";
                                }
                                this.Invoke(new NGRestoreUI.UpdateStatus(AddThreadStatus), new object[] { strDisplayMsg });
                                hasExchangeRestoreErrors = true;
                                bIsexpetionoccured = true;
                            }
                        }

                    }
                    catch (Exception excep)
                    {
                        Manager.WriteLog("\n Error: " + excep.Message, 0);
                        this.Invoke(new NGRestoreUI.UpdateStatus(AddThreadStatus), new object[] { "Error: " + excep.Message });
                        hasExchangeRestoreErrors = true;
                        bIsexpetionoccured = true;
                    }
                    // With no connection, the else branch below marks every queued entry "Exchange
                    // Server Login Failed", removes it from the queue and waits ten seconds before
                    // cleanup.
                    if (gExch2010Connected)
                    {
                        arrExch = cRestoreList.ExchangeList;
                        IEnumerator enumExch = arrExch.GetEnumerator();
                        string sCurItem = string.Empty;

                        // After each entry, the enumerator is rebuilt from the current
                        // cRestoreList.ExchangeList, so every pass starts again at the head of the
                        // list. This works because each handled entry is removed below; an entry
                        // left in the list would be taken again.
                        while (enumExch.MoveNext())
                        {
                            String sSourceExch = (String)enumExch.Current;

                            Manager.WriteLog("Restore Exchange Item : " + sSourceExch, 0);
                            // Keeps the entry as queued, because the name may be rewritten below
                            // and both forms are removed from the queue.
                            String strOrignalExC2010 = sSourceExch;

                            try
                            {
                                // Trims the path from GetFilePath to the part after the first
                                // Exchange Server\MailBoxes separator. For example, ...\Exchange
                                // Server\MailBoxes\User1\Inbox becomes Exchange
                                // Server\MailBoxes\User1\Inbox. With no separator, Split returns
                                // one element and the entry keeps its queued form. Any exception
                                // here is ignored.
                                string sourcePath = GetFilePath(sSourceExch);
                                string[] Splitpath = sourcePath.Split(new string[] { "\\Exchange Server\\MailBoxes\\" }, StringSplitOptions.None);


                                if (Splitpath != null)
                                {
                                    if (Splitpath.Length > 0)
                                    {
                                        if (Splitpath.Length > 1)
                                        {
                                            string Dirctory = Splitpath[1].ToString();
                                            Dirctory = "Exchange Server\\MailBoxes\\" + Dirctory;
                                            sSourceExch = Dirctory;
                                            Manager.WriteLog("Restore Exchange Item(updated) : " + sSourceExch, 0);
                                        }
                                    }
                                }

                            }
                            catch (Exception)
                            {
                            }

                            Manager.WriteLog("Manager.RefPath(1) : " + Manager.RefPath.ToString(), 0);
                            Manager.WriteLog("sExchItem : " + sSourceExch.ToString(), 0);
                            Manager.WriteLog("sCurItem : " + sCurItem.ToString(), 0);

                            // An entry that already begins with Exchange Server gets a second
                            // Exchange Server from the else branch, and the Replace below
                            // collapses the doubled segment. For Exchange Server\MailBoxes\User1,
                            // the folder becomes the reference folder's Exchange
                            // Server\MailBoxes\User1.
                            if (sSourceExch.Contains("Exchange Server\\Exchange Server"))
                            {
                                sCurItem = System.IO.Path.Combine(Manager.AppendBS(Manager.RefPath), sSourceExch);
                            }
                            else
                            {
                                sCurItem = System.IO.Path.Combine((Manager.AppendBS(Manager.RefPath) + "Exchange Server"), sSourceExch);
                            }
                            sCurItem = sCurItem.Replace("Exchange Server\\Exchange Server", "Exchange Server");
                            Manager.WriteLog("Item path(2) : " + sCurItem, 0);

                            this.Invoke(new NGRestoreUI.UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg51", "Updating") + " " + sSourceExch });
                            try
                            {
                                // Every file in the extracted folder is restored in turn. Each
                                // StartRestore is polled to completion before the next file
                                // starts.
                                string[] ExchFiles = System.IO.Directory.GetFiles(sCurItem);
                                foreach (string filename in ExchFiles)
                                {
                                    Manager.WriteLog("Filename - " + filename);
                                    Manager.WriteLog("[DEBUG] Restoring file: " + filename, 0);
                                    rExch2010.StartRestore(sSourceExch, sCurItem, this.FileNameOnly(filename));
                                    Manager.WriteLog("FileNameOnly(filename) : " + FileNameOnly(filename).ToString(), 0);
                                    Manager.WriteLog("Phase - 1");
                                    // Polls the session until it stops running, checking for
                                    // cancellation and errors on each pass.
                                    while (rExch2010.isRestoreRunning())
                                    {
                                        // Cancellation returns at once. This clears
                                        // bExchRestoreinProgress but skips the temp-folder cleanup
                                        // and the final error-flag assignment at the end of the
                                        // method.
                                        if (Manager.ProcessCancelled)
                                        {
                                            Manager.WriteLog("Phase - 3");
                                            this.Invoke(new NGRestoreUI.UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg52", "Restore Cancelled") });
                                            bExchRestoreinProgress = false;
                                            return;
                                        }
                                        // An error reported while running marks the entry failed
                                        // and removes it from the queue. Resetting the session's
                                        // hasRestoreErrors stops the same error from being
                                        // reported again on the next poll, while the loop keeps
                                        // waiting for the restore to stop.
                                        if (rExch2010.hasRestoreErrors)
                                        {
                                            Manager.WriteLog("Phase - 4");
                                            cRestoreList.UpdateExchItems(sSourceExch, "Exchange Server Folder Restore Failed, Path(" + sSourceExch + ") Reason: " + rExch2010.sessionerror(), 5);
                                            this.Invoke(new NGRestoreUI.UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + sSourceExch });
                                            cRestoreList.RemoveExchangeItem(sSourceExch);
                                            cRestoreList.RemoveExchangeItem(strOrignalExC2010);
                                            Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + sSourceExch + ") Reason: " + rExch2010.sessionerror(), 0);
                                            bIsexpetionoccured = true;
                                            rExch2010.hasRestoreErrors = false;
                                            hasExchangeRestoreErrors = true;
                                        }
                                    }
                                }
                                Manager.WriteLog("Phase - 5");
                                // The session's success state is read once after all files in the
                                // folder, not after each file. The folder is recorded for deletion
                                // only on success.
                                if (rExch2010.isRestoreSucessful())
                                {
                                    Manager.WriteLog("Phase - 6");
                                    cRestoreList.UpdateExchItems(sSourceExch, "Exchange Server Folder Restore Finished Successfully.", 4);
                                    this.Invoke(new NGRestoreUI.UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg54", "Update Successful, ") + sSourceExch });
                                    cRestoreList.RemoveExchangeItem(sSourceExch);
                                    cRestoreList.RemoveExchangeItem(strOrignalExC2010);
                                    rExch2010.hasRestoreErrors = false;
                                    hasExchangeRestoreErrors = true;
                                    try
                                    {
                                        if (arr_TMP_Items.Count > 0)
                                        {
                                            if (!arr_TMP_Items.Contains(sCurItem))
                                            {
                                                arr_TMP_Items.Add(sCurItem);
                                            }
                                        }
                                        else
                                        {
                                            arr_TMP_Items.Add(sCurItem);
                                        }
                                    }
                                    catch (Exception)
                                    {

                                    }
                                }
                                else
                                {
                                    // A failed restore marks the entry with status 5, while
                                    // success uses 4, and removes both forms of the name from the
                                    // queue.
                                    cRestoreList.UpdateExchItems(sSourceExch, "Exchange Server Folder Restore Failed, Path(" + sSourceExch + ") Reason: " + rExch2010.sessionerror(), 5);
                                    this.Invoke(new NGRestoreUI.UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + sSourceExch });
                                    cRestoreList.RemoveExchangeItem(sSourceExch);
                                    cRestoreList.RemoveExchangeItem(strOrignalExC2010);
                                    Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + sSourceExch + ") Reason: " + rExch2010.sessionerror(), 0);
                                    bIsexpetionoccured = true;
                                    rExch2010.hasRestoreErrors = false;
                                    hasExchangeRestoreErrors = true;
                                }



                            }
                            catch (Exception excep)
                            {
                                // Any exception while listing or restoring files removes the entry
                                // from the queue so the rebuilt enumerator moves on. It does not
                                // set bIsexpetionoccured.
                                cRestoreList.RemoveExchangeItem(sSourceExch);
                                cRestoreList.RemoveExchangeItem(strOrignalExC2010);
                                if (bLoadCustom)
                                {
                                    this.Invoke(new NGRestoreUI.UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg55", "Error in Updating Exchange Objects,Error:") + " " + excep.Message });
                                }
                                else
                                {
                                    this.Invoke(new NGRestoreUI.UpdateStatus(AddThreadStatus), new object[] { "Error in Updating Exchange Objects,Error: " + excep.Message });
                                }
                                hasExchangeRestoreErrors = true;

                            }

                            arrExch = cRestoreList.ExchangeList;
                            enumExch = arrExch.GetEnumerator();
                        }

                    }
                    else
                    {
                        Manager.WriteLog("\n Error: Error connecting to Exchange Server", 0);
                        this.Invoke(new NGRestoreUI.UpdateStatus(AddThreadStatus), new object[] { "Error: Error connecting to Exchange Server" });
                        bIsexpetionoccured = true;
                        arrExch = cRestoreList.ExchangeList;
                        // Adds each entry name, not a folder path, to the delete list used by the
                        // cleanup loop below.
                        foreach (string sSourceExch in arrExch)
                        {
                            cRestoreList.UpdateExchItems(sSourceExch, "Exchange Server Login Failed", 5);
                            cRestoreList.RemoveExchangeItem(sSourceExch);
                            if (arr_TMP_Items.Count > 0)
                            {
                                if (!arr_TMP_Items.Contains(sSourceExch))
                                {
                                    arr_TMP_Items.Add(sSourceExch);
                                }
                            }
                            else
                            {
                                arr_TMP_Items.Add(sSourceExch);
                            }
                        }
                        Manager.WriteLog("Delay 10");
                        // Blocks the calling thread for ten seconds before the cleanup runs.
                        System.Threading.Thread.Sleep(10 * 1000);
                    }
                    // Deletes each recorded folder with its contents. The space placeholder is
                    // skipped, and any deletion failure is ignored.
                    foreach (string sItemPath in arr_TMP_Items)
                    {
                        try
                        {
                            Manager.WriteLog("Delete Item: " + sItemPath, 0);
                            if (sItemPath != " ")
                            {
                                System.IO.Directory.Delete(sItemPath, true);
                            }
                        }
                        catch (Exception)
                        {

                        }
                    }
                }
            }
            else
            {
                // Seeds the delete list the same way as the direct-restore branch.
                arr_TMP_Items.Add(" ");
                if (cRestoreList.ExchRestoreCount() > 0)
                {
                    // An exception escaping the per-item handling ends the loop without a message,
                    // and the cleanup below still runs.
                    try
                    {
                        if (bLoadCustom)
                        {
                            strDisplayMsg = getcultureText(langfile, "NGRestore", "sMsg56", "Restoring Exchange data to PST format");
                        }
                        else
                        {
                            strDisplayMsg = "Restoring Exchange data to PST format";
                        }
                        NGRestoreUI.UpdateStatus UpdateDelegate = new NGRestoreUI.UpdateStatus(AddThreadStatus);
                        this.Invoke(UpdateDelegate, new object[] { strDisplayMsg });
                        arrExch = cRestoreList.ExchangeList;

                        foreach (String sExchEntry in arrExch)
                        {
                            // sSourceExch may be trimmed below, while strOrignalExC2010 keeps the
                            // queued name so both can be removed from the queue.
                            String sSourceExch = sExchEntry;
                            Manager.WriteLog("arrExch.Count : " + arrExch.Count, 0);
                            Manager.WriteLog("ExchangeList.Count : " + cRestoreList.ExchangeList.Count, 0);
                            Manager.WriteLog("Restore Exchange Item : " + sSourceExch, 0);
                            String strOrignalExC2010 = sSourceExch;

                            try
                            {
                                // Uses the same MailBoxes trimming as the direct-restore branch.
                                // Any exception leaves the queued name unchanged.
                                string sourcePath = GetFilePath(sSourceExch);
                                string[] Splitpath = sourcePath.Split(new string[] { "\\Exchange Server\\MailBoxes\\" }, StringSplitOptions.None);


                                if (Splitpath != null)
                                {
                                    if (Splitpath.Length > 0)
                                    {
                                        if (Splitpath.Length > 1)
                                        {
                                            string Dirctory = Splitpath[1].ToString();
                                            Dirctory = "Exchange Server\\MailBoxes\\" + Dirctory;
                                            sSourceExch = Dirctory;
                                            Manager.WriteLog("Restore Exchange Item(updated) : " + sSourceExch, 0);
                                        }
                                    }
                                }

                            }
                            catch (Exception)
                            {
                            }

                            // Unlike the direct branch, no Replace follows here, so a trimmed
                            // entry yields a path with Exchange Server twice in a row under the
                            // reference folder.
                            string sCurItem = System.IO.Path.Combine((Manager.AppendBS(Manager.RefPath) + "Exchange Server"), sSourceExch);

                            try
                            {
                                Manager.WriteLog("sCurItem(1) : " + sCurItem);
                                Manager.WriteLog("Exch2010RedirectLocation : " + Exch2010RedirectLocation);
                                // When a redirect location is set, the item folder always ends up
                                // as that location, then Manager.RefPath without its first three
                                // characters, then the entry. For a reference path D:\Ref, the
                                // middle part is Ref. A reference path shorter than three
                                // characters throws, and the empty catch keeps the earlier value.
                                if (!Directory.Exists(sCurItem))
                                {
                                    if (!string.IsNullOrEmpty(Exch2010RedirectLocation))
                                    {
                                        sCurItem = AppendBS(Exch2010RedirectLocation) + AppendBS(Manager.RefPath.Substring(3)) + sSourceExch;
                                    }
                                    Manager.WriteLog("sCurItem(2) : " + sCurItem);
                                }
                                if (!string.IsNullOrEmpty(Exch2010RedirectLocation))
                                {
                                    sCurItem = AppendBS(Exch2010RedirectLocation) + AppendBS(Manager.RefPath.Substring(3)) + sSourceExch;
                                }
                                Manager.WriteLog("sCurItem(3) : " + sCurItem);
                            }
                            catch 
                            { }

                            Manager.WriteLog("Item path(2) : " + sCurItem, 0);

                            try
                            {
                                Manager.WriteLog("Phase 0 ");
                                // Per-item failure flag. It is set by any failed copy, a missing
                                // redirect location or a missing source folder.
                                bool bItemFailed = false;
                                // A missing source folder copies nothing and marks the item as
                                // failed.
                                if (Directory.Exists(sCurItem))
                                {
                                    string[] ExchFiles = Directory.GetFiles(sCurItem);
                                    Manager.WriteLog("Phase 1 ");

                                    // Each file is handled on its own. A failure on one file marks
                                    // the item failed but does not stop the remaining files of the
                                    // same item.
                                    foreach (string filename in ExchFiles)
                                    {
                                        Manager.WriteLog("Phase 2  - " + filename);
                                        string sFileNameOnly = FileNameOnly(filename);
                                        // Splits the file name on every dot, with limit -1 and
                                        // case-insensitive text compare. For example, Inbox.rbexag
                                        // gives Inbox and rbexag. A name without a dot yields one
                                        // element, so delimstr[1] throws and the outer catch
                                        // records the item as failed.
                                        string[] delimstr = Microsoft.VisualBasic.Strings.Split(sFileNameOnly, ".", -1, Microsoft.VisualBasic.CompareMethod.Text);
                                        Manager.WriteLog("Phase 3 - " + sFileNameOnly);

                                        string sCompletePath = System.IO.Path.Combine((Manager.AppendBS(sCurItem)), sFileNameOnly);
                                        string sDestPath = AppendBS(System.IO.Path.Combine(AppendBS(Exch2010RedirectLocation), sSourceExch)) + delimstr[0] + ".pst";
                                        // Builds the target from both parts of the name.
                                        // Inbox.rbexag becomes Inbox_rbexag.pst inside the
                                        // redirect folder's subfolder for the entry. The Replace
                                        // of .rbexag has no effect, because the split already
                                        // removed the dot.
                                        String pstfilename = delimstr[1].ToString();
                                        Manager.WriteLog("Phase 4 - " + sCompletePath);
                                        pstfilename = pstfilename.Replace(".rbexag", ".pst");
                                        pstfilename = delimstr[0] + "_" + pstfilename;
                                        pstfilename = AppendBS(System.IO.Path.Combine(AppendBS(Exch2010RedirectLocation), sSourceExch)) + pstfilename + ".pst";

                                        Manager.WriteLog("str: " + pstfilename, 0);
                                        try
                                        {
                                            // A name such as Mail#.rbexag first becomes
                                            // Mail#_rbexag, and removing #_rbexag leaves Mail.pst.
                                            // Any other # anywhere in the full path, including
                                            // folder parts, then becomes an underscore.
                                            if (pstfilename.Contains("#_rbexag"))
                                            {
                                                pstfilename = pstfilename.Replace("#_rbexag", "");

                                            }
                                            if (pstfilename.Contains("#"))
                                            {
                                                pstfilename = pstfilename.Replace("#", "_");

                                            }
                                        }
                                        catch
                                        {
                                        }
                                        // The copy target is the name built from both parts of the
                                        // file name.
                                        sDestPath = pstfilename;
                                        Manager.WriteLog("                                                                                        ", 0);
                                        Manager.WriteLog("Complete path: " + sCompletePath, 0);
                                        Manager.WriteLog("Destination path: " + sDestPath, 0);


                                        NGRestoreUI.UpdateStatus UpdateDelegate1 = new NGRestoreUI.UpdateStatus(AddThreadStatus);
                                        this.Invoke(UpdateDelegate1, new object[] { getcultureText(langfile, "NGRestore", "sMsg51", "Updating") + " " + sSourceExch });
                                        // The redirect location must already exist. Only the
                                        // per-entry subfolder is created here, and File.Copy
                                        // overwrites an existing target.
                                        if (Directory.Exists(Exch2010RedirectLocation))
                                        {
                                            if (!Directory.Exists(System.IO.Path.Combine(AppendBS(Exch2010RedirectLocation), sSourceExch)))
                                            {
                                                Directory.CreateDirectory(System.IO.Path.Combine(AppendBS(Exch2010RedirectLocation), sSourceExch));
                                            }
                                            File.Copy(sCompletePath, sDestPath, true);
                                            // A target file that exists after the copy counts as
                                            // success. The source folder is then recorded, so the
                                            // cleanup at the end deletes the extracted data that
                                            // was copied.
                                            if (File.Exists(sDestPath))
                                            {
                                                try
                                                {
                                                    if (arr_TMP_Items.Count > 0)
                                                    {
                                                        if (!arr_TMP_Items.Contains(sCurItem))
                                                        {
                                                            arr_TMP_Items.Add(sCurItem);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        arr_TMP_Items.Add(sCurItem);
                                                    }
                                                }
                                                catch (Exception)
                                                {

                                                }
                                            }
                                            else
                                            {
                                                // If the target is missing after the copy, the item
                                                // is marked "Exchange Item Copy Failed." and removed
                                                // from the queue. Later files of the same item are
                                                // still processed.
                                                if (bLoadCustom)
                                                {
                                                    strDisplayMsg = getcultureText(langfile, "NGRestore", "sMsg57", "Copy Failed,") + " ";
                                                }
                                                else
                                                {
                                                    strDisplayMsg = "Copy Failed, ";
                                                }
                                                NGRestoreUI.UpdateStatus UpdateDelegate2 = new NGRestoreUI.UpdateStatus(AddThreadStatus);
                                                this.Invoke(UpdateDelegate2, new object[] { strDisplayMsg + sSourceExch });
                                                cRestoreList.UpdateExchItems(sSourceExch, "Exchange Item Copy Failed.", 5);
                                                Manager.WriteLog("Removing ExchangeItem - " + sSourceExch, 0);
                                                cRestoreList.RemoveExchangeItem(sSourceExch);
                                                cRestoreList.RemoveExchangeItem(strOrignalExC2010);
                                                bItemFailed = true;
                                                bIsexpetionoccured = true;
                                                hasExchangeRestoreErrors = true;
                                            }
                                        }
                                        else
                                        {
                                            // A missing redirect location fails the item for each
                                            // of its files, without a UI status line.
                                            cRestoreList.UpdateExchItems(sSourceExch, "Exchange Item restore failed. Redirected path does not exist.", 5);
                                            Manager.WriteLog("Exchange Redirected path does not exist.", 0);
                                            Manager.WriteLog("Removing ExchangeItem - " + sSourceExch, 0);
                                            cRestoreList.RemoveExchangeItem(sSourceExch);
                                            cRestoreList.RemoveExchangeItem(strOrignalExC2010);
                                            bItemFailed = true;
                                            bIsexpetionoccured = true;
                                            hasExchangeRestoreErrors = true;
                                        }

                                    }
                                }
                                else
                                {
                                    // This branch does not set hasExchangeRestoreErrors itself.
                                    // The final assignment from bIsexpetionoccured still reports
                                    // the error.
                                    Manager.WriteLog("Path not exists - " + sCurItem, 0);
                                    cRestoreList.UpdateExchItems(sSourceExch, "Exchange Item restore failed. Source path does not exist.", 5);
                                    cRestoreList.RemoveExchangeItem(sSourceExch);
                                    cRestoreList.RemoveExchangeItem(strOrignalExC2010);
                                    bItemFailed = true;
                                    bIsexpetionoccured = true;
                                }
                                Manager.WriteLog("Phase 5 ");
                                // This reads the per-item flag, so an earlier failure in this run
                                // does not stop the success message for later items.
                                if (!bItemFailed)
                                {
                                    cRestoreList.UpdateExchItems(sSourceExch, "Exchange Server Folder Restore Finished Successfully.", 4);
                                    NGRestoreUI.UpdateStatus UpdateDelegate3 = new NGRestoreUI.UpdateStatus(AddThreadStatus);
                                    this.Invoke(UpdateDelegate3, new object[] { "Copy Successful, " + sSourceExch });
                                    Manager.WriteLog("Removing ExchangeItem - " + sSourceExch, 0);
                                    RemoveExchangeItem(sSourceExch);
                                    cRestoreList.RemoveExchangeItem(strOrignalExC2010);
                                }

                            }
                            catch (Exception excep)
                            {
                                // Any exception during the copy steps, including a file name
                                // without a dot, marks the item failed with the exception text and
                                // removes it from the queue.
                                cRestoreList.UpdateExchItems(sSourceExch, "Exchange Item Restore Failed, Path(" + sSourceExch + ") Reason: " + excep.Message, 5);
                                cRestoreList.RemoveExchangeItem(sSourceExch);
                                cRestoreList.RemoveExchangeItem(strOrignalExC2010);
                                Manager.WriteLog("Error in Restoring Exchange Objects,Error: " + excep.Message, 0);
                                if (bLoadCustom)
                                {
                                    strDisplayMsg = getcultureText(langfile, "NGRestore", "lblHeader", "Error in Restoring Exchange Objects,Error:") + " ";
                                }
                                else
                                {
                                    strDisplayMsg = "Error in Restoring Exchange Objects,Error: ";
                                }
                                NGRestoreUI.UpdateStatus UpdateDelegate4 = new NGRestoreUI.UpdateStatus(AddThreadStatus);
                                this.Invoke(UpdateDelegate4, new object[] { strDisplayMsg + excep.Message });
                                hasExchangeRestoreErrors = true;
                            }
                        }
                        Manager.WriteLog("Phase 6 ");
                        arrExch = cRestoreList.ExchangeList;


                    }
                    catch (Exception)
                    {
                    }
                    // Same cleanup as the direct branch: recursive deletes of the recorded
                    // folders, skipping the placeholder and ignoring failures.
                    foreach (string sItemPath in arr_TMP_Items)
                    {
                        try
                        {
                            Manager.WriteLog("Delete Item: " + sItemPath, 0);
                            if (sItemPath != " ")
                            {
                                System.IO.Directory.Delete(sItemPath, true);
                            }
                        }
                        catch (Exception)
                        {

                        }
                    }
                }
            }

            // The final value is taken only from bIsexpetionoccured. Any earlier assignment to
            // hasExchangeRestoreErrors in this pass is overwritten here; for example, the direct
            // branch's per-item catch sets it true without setting the flag, so a pass whose only
            // problem came through that catch ends with false.
            if (bIsexpetionoccured)
            {
                hasExchangeRestoreErrors = true;
            }
            else
            {
                hasExchangeRestoreErrors = false;
            }
            // Marks the restore as no longer running on every path that reaches the end. The
            // cancel path clears the same flag before it returns.
            bExchRestoreinProgress = false;
        }
    }
}
