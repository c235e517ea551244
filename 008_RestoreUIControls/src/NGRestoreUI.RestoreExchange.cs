/*
 * Restores queued Exchange items from folders under Manager.RefPath, reports progress through the
 * control's status display and records each item's outcome in cRestoreList. Both RestoreExchange
 * overloads read the connection settings and decrypted credentials from one registry key and open
 * the session if it is not already open. They then keep taking the first entry of
 * cRestoreList.ExchangeList, restore it and remove it, re-reading the list after every item. Items
 * under the Public Folders path use a call that returns its result directly; all others are
 * started and then polled until the session stops reporting them as running. Folders of successful
 * items are collected and deleted at the end, and hasExchangeRestoreErrors and
 * bExchRestoreinProgress are set last for other code to read.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Data;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Security.Principal;
using System.Net.Sockets;
using System.Security.AccessControl;
using System.Data.SqlClient;

// Reference Exchange
using Restore;
using GlacialComponents.Controls;
using System.Runtime.InteropServices.Expando;

namespace Restore.UIControls
{
    public partial class NGRestoreUI : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Builds its own ExchangeBackup.Session, so each call connects anew, unlike the overload
        /// that receives a session from its caller. Every status line reaches AddThreadStatus
        /// through this.Invoke, which runs it on the control's thread and waits for it to finish.
        /// </summary>
        private void RestoreExchange(object state)
        {
            ArrayList aList;
            // Collects folder paths to delete once all items are done; duplicates are kept out
            // with Contains checks.
            ArrayList sessFolder = new ArrayList();
            String sDomain = null;
            String sFQDN = null;
            String sUser = null;
            String sPass = null;
            String sEnc = "1";
            String sOverwrite = "false";
            // Stays false unless RestoreOverwrite reads as "true" in any letter case, or if an
            // earlier registry read fails and skips that line.
            bool boolOwrite = false;
            // bErrorFail builds up across all items and sets the final flag; bRestoreFail is reset
            // for each item and only stops the post-poll check from reporting an item a second
            // time.
            bool bErrorFail = false;
            bool bRestoreFail = false;
            // Set only from the optional "64Bit" registry value; when true, the recoverable-error
            // check is skipped and such items count as successful.
            bool b64Bit = false;

            Manager.WriteLog("CALLING RestoreExchange()..");

            ExchangeBackup.Session exchBackup = new ExchangeBackup.Session();
            // Seeds a single-space placeholder entry that the delete loop at the end skips by
            // comparing against " ".
            sessFolder.Add(" ");
            // With no pending items the whole block is skipped, bErrorFail stays false and the
            // error flag below is cleared.
            if (cRestoreList.ExchRestoreCount() > 0)
            {
                RegistryKey HKLM = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                // If this key is missing, OpenSubKey returns null and the first GetValue below
                // throws, which the empty catch swallows, leaving every setting at its default.
                RegistryKey SubKey = HKLM.OpenSubKey(@"Software\Quantum Tech, Inc.\QuadaVio\Plugins\Exchange Server");
                try
                {
                    // Reads run in order inside one try, so a missing value stops all later reads;
                    // for example, no "Domain" value leaves sFQDN, sUser and sPass null and
                    // boolOwrite false.
                    sDomain = SubKey.GetValue("Domain").ToString();
                    sFQDN = SubKey.GetValue("FQDN").ToString();
                    sEnc = SubKey.GetValue("EncryptionMethod").ToString();
                    // An EncryptionMethod of "1" selects StringDecrypt for both credentials; any
                    // other value selects DecryptString.
                    if (sEnc == "1")
                    {
                        sUser = StringDecrypt(SubKey.GetValue("Username").ToString());
                        sPass = StringDecrypt(SubKey.GetValue("Password").ToString());
                    }
                    else
                    {
                        sUser = DecryptString(SubKey.GetValue("Username").ToString());
                        sPass = DecryptString(SubKey.GetValue("Password").ToString());
                    }
                    // Kept in its own try so a missing "64Bit" value leaves b64Bit false without
                    // skipping the RestoreOverwrite read that follows.
                    try
                    {
                        String b64Test = SubKey.GetValue("64Bit").ToString();
                        if (b64Test.ToLower() == "true")
                            b64Bit = true;
                    }
                    catch (Exception e)
                    {

                    }
                    // A missing RestoreOverwrite value throws here and leaves boolOwrite false.
                    sOverwrite = SubKey.GetValue("RestoreOverwrite").ToString();
                    if (sOverwrite.ToLower() == "true")
                    {
                        boolOwrite = true;
                    }
                }
                catch (Exception exErrRegistry)
                {

                }
                // Open Session
                try
                {
                    // Open runs only when the session is not already open, passing whatever
                    // credentials were read, including nulls after a failed registry read.
                    if (!exchBackup.IsOpened)
                    {
                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg47", "Connecting to Exchange Server") });
                        exchBackup.Open(sFQDN, sDomain, sUser, sPass);
                    }
                }
                catch (Exception e)
                {
                    // An exception here is recorded, but the IsOpened test below still decides
                    // which branch runs next.
                    Manager.WriteLog("\n Error: " + e.Message, 0);
                    this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error: " + e.Message });
                    hasExchangeRestoreErrors = true;
                    bErrorFail = true;
                }

                if (exchBackup.IsOpened)
                {
                        // Takes the current pending list; the list and its enumerator are fetched
                        // again after each item because items are removed as they are handled.
                        aList = cRestoreList.ExchangeList;
                        IEnumerator itemEnum = aList.GetEnumerator();
                        while (itemEnum.MoveNext())
                        {
                            string item = (string)itemEnum.Current;
                            Manager.WriteLog("Restore Exchange Item " + item, 0);
                            // Cleared for every item so a failure reported while polling the
                            // previous item cannot suppress the report for this one.
                            bRestoreFail = false;
                            string itempath;
                            // For example, if AppendBS(RefPath) gives "D:\Ref\" and item is
                            // "Public Folders\Sales", itempath is "D:\Ref\Exchange Server\Public
                            // Folders\Sales"; Path.Combine returns item unchanged if item is
                            // itself rooted.
                            itempath = Path.Combine(Manager.AppendBS(Manager.RefPath) + "Exchange Server", item);

                            Manager.WriteLog("Restoring Exchange Objects: " + item, 0);
                            this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg51", "Updating") + " " + item });

                            try
                            {
                                // Any path containing the Public Folders segment takes the
                                // blocking startRestore call; every other item is started and
                                // polled below.
                                if (itempath.Contains("Exchange Server\\Public Folders"))
                                {
                                    // startRestore returns false when the restore could not run; a
                                    // true result can still carry errors in hasRestoreErrors or
                                    // RestoreRecoverableError, checked next.
                                    bool runRestore = exchBackup.startRestore(itempath, boolOwrite);
                                    if (!runRestore)
                                    {
                                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });
                                        cRestoreList.RemoveExchangeItem(item);
                                        Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                        bErrorFail = true;
                                        hasExchangeRestoreErrors = true;
                                    }
                                    else
                                    {
                                        // Errors raised during a completed public-folder restore
                                        // are reported with the value 5 passed to UpdateExchItems,
                                        // the same value used with every failure message here.
                                        if (exchBackup.hasRestoreErrors)
                                        {

                                            this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });
                                            cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 5);

                                            cRestoreList.RemoveExchangeItem(item);
                                            Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                            bErrorFail = true;
                                            // Clears the session's error state so the next item,
                                            // which uses the same session, does not inherit this
                                            // item's error.
                                            exchBackup.RestoreErrorMessage = "";
                                            exchBackup.hasRestoreErrors = false;
                                            hasExchangeRestoreErrors = true;
                                        }
                                        else
                                        {
                                            // The recoverable-error check runs only when b64Bit is
                                            // false; with b64Bit true the else branch reports
                                            // success directly.
                                            if (!b64Bit)
                                            {
                                                // A non-empty RestoreRecoverableError turns an
                                                // otherwise clean run into a failure, and it is
                                                // reset to null afterwards so it does not carry over
                                                // to the next item.
                                                if (exchBackup.RestoreRecoverableError != null && exchBackup.RestoreRecoverableError != "")
                                                {
                                                    this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });

                                                    cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 5);

                                                    cRestoreList.RemoveExchangeItem(item);
                                                    Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                                    bErrorFail = true;
                                                    exchBackup.RestoreErrorMessage = "";
                                                    exchBackup.hasRestoreErrors = false;
                                                    exchBackup.RestoreRecoverableError = null;
                                                    hasExchangeRestoreErrors = true;
                                                }
                                                else
                                                {
                                                    // Success pairs the value 4 with the success message
                                                    // in UpdateExchItems.
                                                    this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg54", "Update Successful, ") + item });

                                                    cRestoreList.RemoveExchangeItem(item);
                                                    cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Finished Successfully.", 4);
                                                    try
                                                    {
                                                        // Queues this item's folder for deletion once, even
                                                        // if the same path comes up again later.
                                                        if (sessFolder.Count > 0)
                                                        {
                                                            if (!sessFolder.Contains(itempath))
                                                            {
                                                                sessFolder.Add(itempath);
                                                            }
                                                        }
                                                        else
                                                            sessFolder.Add(itempath);
                                                    }
                                                    catch (Exception e) { }
                                                }
                                            }
                                            else
                                            {
                                                // With b64Bit set, success is reported without
                                                // looking at RestoreRecoverableError.
                                                this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg54", "Update Successful, ") + item });

                                                cRestoreList.RemoveExchangeItem(item);
                                                cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Finished Successfully.", 4);
                                                try
                                                {
                                                    if (sessFolder.Count > 0)
                                                    {
                                                        if (!sessFolder.Contains(itempath))
                                                        {
                                                            sessFolder.Add(itempath);
                                                        }
                                                    }
                                                    else
                                                        sessFolder.Add(itempath);
                                                }
                                                catch (Exception e) { }
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Starts the restore and returns before it ends; completion is
                                    // read from isRestoreRunning and isRestoreSuccess below.
                                    exchBackup.initiateRestore(itempath, boolOwrite);
                                    
                                    // Polls continuously with no wait between checks until the
                                    // session reports the restore has stopped.
                                    while (exchBackup.isRestoreRunning)
                                    {
                                        // Cancellation is checked on every poll pass.
                                        if (Manager.ProcessCancelled == true)
                                        {
                                            this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg52", "Restore Cancelled") });
                                            bExchRestoreinProgress = false;
                                            // Returning here skips the folder deletion and the
                                            // final error-flag update; only bExchRestoreinProgress
                                            // is cleared.
                                            return;
                                        }
                                        // An error raised while running is reported at once and
                                        // the item removed, and polling continues until
                                        // isRestoreRunning turns false.
                                        if (exchBackup.hasRestoreErrors)
                                        {
                                            cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 5);

                                            this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });
                                            cRestoreList.RemoveExchangeItem(item);
                                            Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                            bErrorFail = true;
                                            // Resetting the error fields stops the next poll pass
                                            // from reporting the same error again.
                                            exchBackup.RestoreErrorMessage = "";
                                            exchBackup.hasRestoreErrors = false;
                                            // Marks the item as already reported so the failure
                                            // branch after the loop stays silent.
                                            bRestoreFail = true;
                                            hasExchangeRestoreErrors = true;
                                        }
                                    }
                                    // isRestoreSuccess is read only once polling has ended, so it
                                    // reflects the finished run.
                                    if (exchBackup.isRestoreSuccess)
                                    {
                                        if (!b64Bit)
                                        {
                                            if (exchBackup.RestoreRecoverableError != null && exchBackup.RestoreRecoverableError != "")
                                            {
                                                // This message uses the recoverable-error text and
                                                // is worded as a partial failure, but it is still
                                                // recorded with 5 and counted in bErrorFail.
                                                cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Partially Failed, Path(" + item + ") Reason: " + exchBackup.RestoreRecoverableError, 5);

                                                this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });
                                                cRestoreList.RemoveExchangeItem(item);
                                                Manager.WriteLog("Exchange Server Folder Restore Partially Failed, Path(" + item + ") Reason: " + exchBackup.RestoreRecoverableError, 0);
                                                bErrorFail = true;
                                                exchBackup.RestoreErrorMessage = "";
                                                exchBackup.hasRestoreErrors = false;
                                                exchBackup.RestoreRecoverableError = null;
                                                // Also marks the item as reported, matching the
                                                // in-loop error path.
                                                bRestoreFail = true;
                                                hasExchangeRestoreErrors = true;
                                            }
                                            else
                                            {
                                                // No recoverable error on a successful run, so the
                                                // item is recorded as finished and its folder queued
                                                // for deletion.
                                                this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg54", "Update Successful, ") + item });

                                                cRestoreList.RemoveExchangeItem(item);
                                                cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Finished Successfully.", 4);
                                                try
                                                {
                                                    if (sessFolder.Count > 0)
                                                    {
                                                        if (!sessFolder.Contains(itempath))
                                                        {
                                                            sessFolder.Add(itempath);
                                                        }
                                                    }
                                                    else
                                                        sessFolder.Add(itempath);
                                                }
                                                catch (Exception e) { }
                                            }
                                        }
                                        else
                                        {
                                            // With b64Bit set, a successful run is always reported
                                            // as finished, whatever RestoreRecoverableError holds.
                                            this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg54", "Update Successful, ") + item });

                                            cRestoreList.RemoveExchangeItem(item);
                                            cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Finished Successfully.", 4);
                                            try
                                            {
                                                if (sessFolder.Count > 0)
                                                {
                                                    if (!sessFolder.Contains(itempath))
                                                    {
                                                        sessFolder.Add(itempath);
                                                    }
                                                }
                                                else
                                                    sessFolder.Add(itempath);
                                            }
                                            catch (Exception e) { }
                                        }
                                        
                                    }
                                    else
                                    {
                                        // Reports a run that ended unsuccessfully without raising
                                        // hasRestoreErrors; for example, an error already reported
                                        // in the loop sets bRestoreFail to true and this block is
                                        // skipped.
                                        if (!bRestoreFail)
                                        {
                                            cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 5);

                                            this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });
                                            cRestoreList.RemoveExchangeItem(item);
                                            // "Not Reported" in the log marks failures that the
                                            // session never flagged while running.
                                            Manager.WriteLog("Exchange Server Folder Restore Failed(Not Reported), Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                            bErrorFail = true;
                                            exchBackup.RestoreErrorMessage = "";
                                            exchBackup.hasRestoreErrors = false;
                                            hasExchangeRestoreErrors = true;
                                        }
                                    }
                                }
                            }
                            catch (Exception e)
                            {
                                // Any exception from the restore calls still removes the item so
                                // the loop moves on rather than retrying it.
                                cRestoreList.RemoveExchangeItem(item);
                                // bLoadCustom selects the text looked up through getcultureText;
                                // otherwise a fixed English message is shown.
                                if (bLoadCustom)
                                {
                                    this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg55", "Error in Updating Exchange Objects,Error:") + " " + e.Message });
                                }
                                else
                                {
                                    this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error in Updating Exchange Objects,Error: " + e.Message});
                                }
                                hasExchangeRestoreErrors = true;
                                bErrorFail = true;
                            }
                            // Re-reads the list and restarts the enumerator; since each branch
                            // above removes the handled item, MoveNext next yields the first item
                            // still pending.
                            aList = cRestoreList.ExchangeList;
                            itemEnum = aList.GetEnumerator();
                        }
                    
                }
                else
                {
                    // Reached when Open threw or left the session closed; the session's own
                    // SessionError text is reported.
                    Manager.WriteLog("\n Error: " + exchBackup.SessionError, 0);
                    this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error: " + exchBackup.SessionError });
                    bErrorFail = true;
                    aList = cRestoreList.ExchangeList;
                    // Every pending item is marked with the login-failure message and removed
                    // without any restore attempt.
                    foreach (string item in aList)
                    {
                        cRestoreList.UpdateExchItems(item, "Exchange Server Login Failed", 5);
                        cRestoreList.RemoveExchangeItem(item);
                        if (sessFolder.Count > 0)
                        {
                            if (!sessFolder.Contains(item))
                            {
                                // Here the bare item names, not full itempath values, are queued
                                // for deletion.
                                sessFolder.Add(item);
                            }
                        }
                        else
                            sessFolder.Add(item);
                    }
                    // Blocks this thread for 10000 ms, which is 10 seconds, before the delete
                    // step.
                    Manager.WriteLog("Delay 10");
                    System.Threading.Thread.Sleep(10000);
                }
                // Runs after both the success and login-failure branches, so collected folders are
                // removed either way.
                foreach (string sfmd in sessFolder)
                {
                    try
                    {
                        Manager.WriteLog("Delete Item: " + sfmd, 0);
                        // Skips the placeholder seeded at the start.
                        if (sfmd != " ")
                        {
                            // Directory.Delete without the recursive flag removes only an empty
                            // directory and throws otherwise; the empty catch lets the remaining
                            // entries still be tried.
                            Directory.Delete(sfmd);
                        }
                    }
                    catch (Exception e) { }
                }
            }
            // The final flag follows bErrorFail alone; an exception caught inside the item loop
            // also sets bErrorFail, so it is kept here.
            if (bErrorFail)
            {
                // With bErrorFail false the flag is cleared, so a true value left by an earlier
                // run does not persist.
                hasExchangeRestoreErrors = true;
            }
            else
                hasExchangeRestoreErrors = false;

            // Cleared after the error flag so the outcome is already set when progress is marked
            // finished.
            bExchRestoreinProgress = false;
        }
        /// <summary>
        /// Takes a session from its caller, which may already be open so Open is skipped, though
        /// the registry credentials are still read. Differs from the other overload by never
        /// reading "64Bit" and by clearing RestoreRecoverableError in every failure path.
        /// </summary>
        private void RestoreExchange(ExchangeBackup.Session exchBackup)
        {
            ArrayList aList;
            ArrayList sessFolder = new ArrayList();
            String sDomain = null;
            String sFQDN = null;
            String sUser = null;
            String sPass = null;
            String sEnc = "1";
            String sOverwrite = "false";
            bool boolOwrite = false;
            bool bErrorFail = false;
            bool bRestoreFail = false;

            // Single-space placeholder; the delete loop skips it.
            sessFolder.Add(" ");

            Manager.WriteLog("CALLING RestoreExchange(Session)..");

            // With nothing pending, bErrorFail stays false and the flag below is cleared.
            if (cRestoreList.ExchRestoreCount() > 0)
            {
                RegistryKey HKLM = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                // A missing key or value makes a later GetValue or ToString throw into the empty
                // catch, leaving every setting that comes after it at its default.
                RegistryKey SubKey = HKLM.OpenSubKey(@"Software\Quantum Tech, Inc.\QuadaVio\Plugins\Exchange Server");
                try
                {
                    sDomain = SubKey.GetValue("Domain").ToString();
                    sFQDN = SubKey.GetValue("FQDN").ToString();
                    sEnc = SubKey.GetValue("EncryptionMethod").ToString();
                    // An EncryptionMethod of "1" uses StringDecrypt; anything else uses
                    // DecryptString.
                    if (sEnc == "1")
                    {
                        sUser = StringDecrypt(SubKey.GetValue("Username").ToString());
                        sPass = StringDecrypt(SubKey.GetValue("Password").ToString());
                    }
                    else
                    {
                        sUser = DecryptString(SubKey.GetValue("Username").ToString());
                        sPass = DecryptString(SubKey.GetValue("Password").ToString());
                    }
                    // No "64Bit" value is read in this overload, so the recoverable-error check
                    // below always applies.
                    sOverwrite = SubKey.GetValue("RestoreOverwrite").ToString();
                    if (sOverwrite.ToLower() == "true")
                    {
                        boolOwrite = true;
                    }
                }
                catch (Exception exErrRegistry)
                {

                }
                try
                {
                    // Open runs only if the caller's session is not already open.
                    if (!exchBackup.IsOpened)
                    {
                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg47", "Connecting to Exchange Server") });
                        exchBackup.Open(sFQDN, sDomain, sUser, sPass);
                    }
                }
                catch (Exception e)
                {
                    Manager.WriteLog("\n Error: " + e.Message, 0);
                    this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error: " + e.Message });
                    hasExchangeRestoreErrors = true;
                    bErrorFail = true;
                }

                // Any exception from Open is already recorded above; this check picks between
                // restoring and the login-failure path.
                if (exchBackup.IsOpened)
                {
                    aList = cRestoreList.ExchangeList;
                    IEnumerator itemEnum = aList.GetEnumerator();
                    // The enumerator is rebuilt after each item, so each pass takes whatever item
                    // is first in the current list.
                    while (itemEnum.MoveNext())
                    {
                        string item = (string)itemEnum.Current;
                        Manager.WriteLog("Restore Exchange Item " + item, 0);
                        bRestoreFail = false;
                        string itempath;
                        // Items are resolved under the "Exchange Server" folder below
                        // Manager.RefPath.
                        itempath = Path.Combine(Manager.AppendBS(Manager.RefPath) + "Exchange Server", item);

                        Manager.WriteLog("Restoring Exchange Objects: " + item, 0);
                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg51", "Updating") + " " + item });

                        try
                        {
                            // Public Folders items use the blocking startRestore; the rest are
                            // started and polled.
                            if (itempath.Contains("Exchange Server\\Public Folders"))
                            {
                                // A false result means the restore did not run; a true result can
                                // still carry errors, checked in order: hasRestoreErrors first,
                                // then RestoreRecoverableError.
                                bool runRestore = exchBackup.startRestore(itempath, boolOwrite);
                                if (!runRestore)
                                {
                                    this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });
                                    cRestoreList.RemoveExchangeItem(item);
                                    Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                    bErrorFail = true;
                                    hasExchangeRestoreErrors = true;
                                }
                                else
                                {
                                    if (exchBackup.hasRestoreErrors)
                                    {

                                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });
                                        cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 5);

                                        cRestoreList.RemoveExchangeItem(item);
                                        Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                        bErrorFail = true;
                                        exchBackup.RestoreErrorMessage = "";
                                        exchBackup.hasRestoreErrors = false;
                                        // Also clears the recoverable error, since the caller's
                                        // session may be reused for later items or later calls.
                                        exchBackup.RestoreRecoverableError = null;
                                        hasExchangeRestoreErrors = true;
                                    }
                                    else if (exchBackup.RestoreRecoverableError != null && exchBackup.RestoreRecoverableError != "")
                                    {
                                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });

                                        cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 5);

                                        cRestoreList.RemoveExchangeItem(item);
                                        Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                        bErrorFail = true;
                                        exchBackup.RestoreErrorMessage = "";
                                        exchBackup.hasRestoreErrors = false;
                                        exchBackup.RestoreRecoverableError = null;
                                        hasExchangeRestoreErrors = true;
                                    }
                                    else
                                    {
                                        // Clean result: the item is recorded with 4 and its folder
                                        // queued once for deletion.
                                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg54", "Update Successful, ") + item });

                                        cRestoreList.RemoveExchangeItem(item);
                                        cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Finished Successfully.", 4);
                                        try
                                        {
                                            if (sessFolder.Count > 0)
                                            {
                                                if (!sessFolder.Contains(itempath))
                                                {
                                                    sessFolder.Add(itempath);
                                                }
                                            }
                                            else
                                                sessFolder.Add(itempath);
                                        }
                                        catch (Exception e) { }
                                    }
                                }
                            }
                            else
                            {
                                // Starts the restore and returns right away; the loop below polls
                                // the session until it stops.
                                exchBackup.initiateRestore(itempath, boolOwrite);
                                while (exchBackup.isRestoreRunning)
                                {
                                    // Cancellation returns at once, skipping the folder deletion
                                    // and the final error-flag update.
                                    if (Manager.ProcessCancelled == true)
                                    {
                                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg52", "Restore Cancelled") });
                                        bExchRestoreinProgress = false;
                                        return;
                                    }
                                    // A running error is reported immediately and cleared, and
                                    // polling goes on until the restore stops.
                                    if (exchBackup.hasRestoreErrors)
                                    {

                                        cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 5);

                                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });
                                        cRestoreList.RemoveExchangeItem(item);
                                        Manager.WriteLog("Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                        bErrorFail = true;
                                        exchBackup.RestoreErrorMessage = "";
                                        exchBackup.hasRestoreErrors = false;
                                        exchBackup.RestoreRecoverableError = null;
                                        // Keeps the post-loop failure branch from reporting this
                                        // item again.
                                        bRestoreFail = true;
                                        hasExchangeRestoreErrors = true;
                                    }
                                }
                                // Evaluated only after isRestoreRunning turns false.
                                if (exchBackup.isRestoreSuccess)
                                {
                                    // A successful run with recoverable-error text is recorded as
                                    // a partial failure, using 5, and counts toward bErrorFail.
                                    if (exchBackup.RestoreRecoverableError != null && exchBackup.RestoreRecoverableError != "")
                                    {
                                        cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Partially Failed, Path(" + item + ") Reason: " + exchBackup.RestoreRecoverableError, 5);

                                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });
                                        cRestoreList.RemoveExchangeItem(item);
                                        Manager.WriteLog("Exchange Server Folder Restore Partially Failed, Path(" + item + ") Reason: " + exchBackup.RestoreRecoverableError, 0);
                                        bErrorFail = true;
                                        exchBackup.RestoreErrorMessage = "";
                                        exchBackup.hasRestoreErrors = false;
                                        exchBackup.RestoreRecoverableError = null;
                                        bRestoreFail = true;
                                        hasExchangeRestoreErrors = true;
                                    }
                                    else
                                    {
                                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg54", "Update Successful, ") + item });

                                        cRestoreList.RemoveExchangeItem(item);
                                        cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Finished Successfully.", 4);
                                        try
                                        {
                                            if (sessFolder.Count > 0)
                                            {
                                                if (!sessFolder.Contains(itempath))
                                                {
                                                    sessFolder.Add(itempath);
                                                }
                                            }
                                            else
                                                sessFolder.Add(itempath);
                                        }
                                        catch (Exception e) { }
                                    }
                                }
                                else
                                {
                                    // Reports failures the session never flagged during polling;
                                    // items already reported in the loop skip this.
                                    if (!bRestoreFail)
                                    {
                                        cRestoreList.UpdateExchItems(item, "Exchange Server Folder Restore Failed, Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 5);

                                        this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "lblHeader", "Update Failed,") + " " + item });
                                        cRestoreList.RemoveExchangeItem(item);
                                        Manager.WriteLog("Exchange Server Folder Restore Failed(Not Reported), Path(" + item + ") Reason: " + exchBackup.RestoreErrorMessage, 0);
                                        bErrorFail = true;
                                        exchBackup.RestoreErrorMessage = "";
                                        exchBackup.hasRestoreErrors = false;
                                        exchBackup.RestoreRecoverableError = null;
                                        hasExchangeRestoreErrors = true;
                                    }
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // The item is removed before the message is shown, so the loop does
                            // not retry it.
                            cRestoreList.RemoveExchangeItem(item);
                            if (bLoadCustom)
                            {
                                this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { getcultureText(langfile, "NGRestore", "sMsg55", "Error in Updating Exchange Objects,Error:") + " " + e.Message });
                            }
                            else
                            {
                                this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error in Updating Exchange Objects,Error: " + e.Message });
                            }
                            hasExchangeRestoreErrors = true;
                            bErrorFail = true;
                        }
                        // Fetches the list and enumerator again after the removal so iteration
                        // resumes at the first item still pending.
                        aList = cRestoreList.ExchangeList;
                        itemEnum = aList.GetEnumerator();
                    }


                }
                else
                {
                    // The session did not open; no item is restored in this branch.
                    Manager.WriteLog("\n Error: " + exchBackup.SessionError, 0);
                    this.Invoke(new UpdateStatus(AddThreadStatus), new object[] { "Error: " + exchBackup.SessionError });
                    bErrorFail = true;

                    aList = cRestoreList.ExchangeList;

                    // sessFolder now refers to the list object returned by ExchangeList, replacing
                    // the placeholder list, so its entries are what the delete loop works through.
                    sessFolder = aList;

                    // All pending items are marked with the login-failure message in one call and
                    // then removed together.
                    cRestoreList.UpdateAllExchItems("Exchange Server Login Failed", 5);

                    cRestoreList.RemoveAllExchangeItems();
                }
                // Deletes each collected entry, whichever branch ran above.
                foreach (string sfmd in sessFolder)
                {
                    try
                    {
                        Manager.WriteLog("Delete Item: " + sfmd, 0);
                        if (sfmd != " ")
                        {
                            // Deletes only empty directories; any failure is swallowed so the
                            // remaining entries are still tried.
                            Directory.Delete(sfmd);
                        }
                    }
                    catch (Exception e) { }
                }
            }
            // Overwrites the flag from bErrorFail, which the item catch block also sets, so
            // errors caught there survive past this point.
            if (bErrorFail)
            {
                // A false bErrorFail clears the flag, replacing any value left by an earlier run.
                hasExchangeRestoreErrors = true;
            }
            else
                hasExchangeRestoreErrors = false;

            // Set last so the error flag is already final when progress is marked finished.
            bExchRestoreinProgress = false;
        }
    }
}
