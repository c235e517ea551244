/*
 * Marks and unmarks catalog rows for restore and saves restore progress ahead of a forced restart,
 * all through shared state on Manager (filters, DBType, counters, status strings) plus the
 * control's own lngSetID, strTopNode and chkLatest. UpdateFiles turns the selected tree node into
 * a path list and passes it to MarkFilesForRestore. That method builds one UPDATE [CATALOG]
 * statement from the node, the plugin and every active filter, runs it through set_Data, and then
 * calls update_LongPaths so that rows reached through the LONGPATHS256 table get the same flag.
 * Separately, Prepare_For_ForceRestart stops the restore timers, writes the current selections and
 * totals to BackupSetUp.ini and restarts the SQL Server service.
 */
using System;
using System.IO;
using System.ServiceProcess;
using System.Windows.Forms;
using System.Data;
using Microsoft.Win32;
using System.Threading;

namespace Restore.UIControls
{
	public partial class NGRestoreUI : UserControl
	{

        /// <summary>
        /// Points Manager.CollRestore at cRestoreList.GetList and drops every entry whose Status is
        /// RS_EXTRACTED, adding one to Manager.Counter_colRemoved per removal. Nothing is scanned
        /// unless the list has items and at least one restore has finished. A failure on one item
        /// is logged and the loop goes on with the next index; any other failure is logged by the
        /// outer catch.
        /// </summary>
        private void Remove_RestoredFiles_From_Coll()
        {
            Manager.WriteLog("CALLING Remove_RestoredFiles_From_Coll()...");
            try
            {
                cRestore cItem = null;
                Manager.CollRestore = cRestoreList.GetList;
                
                if ((cRestoreList.Count > 0) && (cRestoreList.RestoreDoneCount > 0))
                {
                    Manager.WriteLog("START : " + cRestoreList.Count, 4);
                    // The loop walks from the last index down to 0, so a removal only shifts
                    // elements that were already visited. For example, with 3 items i runs 2, 1,
                    // 0, and removing item 1 moves only the former item 2.
                    for (int i = Manager.CollRestore.Count -1; i > -1; i--)
                    {
                        cItem = (cRestore)Manager.CollRestore[i];

                        if(cItem.Status == (int)Manager.RestoreStatus.RS_EXTRACTED)
                        {
                            try
                            {
                                // The removal is by item reference, not by the index i.
                                Manager.CollRestore.Remove(cItem);
                                Manager.Counter_colRemoved++;
                                Manager.WriteLog("Counter_colRemoved => " +  Manager.Counter_colRemoved, 4);
                            }
                            catch (Exception ex)
                            {
                                Manager.WriteLog("Excp(1) - " + ex.Message, 0);
                            }
                        }
                    }
                    Manager.WriteLog("END   : " + cRestoreList.Count, 4);
                }
            }
            catch (Exception excp)
            {
                Manager.WriteLog("Excp(Remove_RestoredFiles_From_Coll) - " + excp.Message, 0);
            }
        }

        /// <summary>
        /// Writes nothing unless Manager.DEVLog is true. The list and total counters use the
        /// caller's logLevel, while the Manager-side counters are written at level 4 and only when
        /// they are non-zero.
        /// </summary>
        private void log_Counters_Info(int logLevel)
        {
            if (Manager.DEVLog == true)
            {
                Manager.WriteLog("TotalFilesCount    => " + Manager.ENH_Total_Files_Count, logLevel);
                Manager.WriteLog("RestoreListCount   => " + cRestoreList.Count, logLevel);
                Manager.WriteLog("Counter_colRemoved => " + Manager.Counter_colRemoved, logLevel);
                Manager.WriteLog("RestoreDoneCount   => " + cRestoreList.RestoreDoneCount, logLevel);
                Manager.WriteLog("RestoreErrorCount  => " + cRestoreList.RestoreErrorCount, logLevel);
                Manager.WriteLog("DownloadDoneCount  => " + cRestoreList.DownloadDoneCount, logLevel);
                Manager.WriteLog("DownloadErrorCount => " + cRestoreList.DownloadErrorCount, logLevel);

                if(Manager.Restored_DB_UpdateCount > 0)
                {
                    Manager.WriteLog("Restored_DB_UpdateCount - " + Manager.Restored_DB_UpdateCount, 4);
                }
                if (Manager.RStatusUpdateCount > 0)
                {
                    Manager.WriteLog("RStatusUpdateCount - " + Manager.RStatusUpdateCount, 4);
                }
                if (Manager.RES_Restore_Done_Count > 0)
                {
                    Manager.WriteLog("RES_Restore_Done_Count - " + Manager.RES_Restore_Done_Count, 4);
                }
                if (Manager.RES_Restore_Error_Count > 0)
                {
                    Manager.WriteLog("RES_Restore_Error_Count - " + Manager.RES_Restore_Error_Count, 4);
                }
                // Each total adds the list's count to the matching Manager RES_ count, the same
                // sums Prepare_For_ForceRestart saves. For example, RestoreDoneCount 40 plus
                // RES_Restore_Done_Count 60 logs 100.
                Manager.WriteLog("TOTAL_RestoreDoneCount   => " + (cRestoreList.RestoreDoneCount + Manager.RES_Restore_Done_Count), logLevel);
                Manager.WriteLog("TOTAL_RestoreErrorCount  => " + (cRestoreList.RestoreErrorCount + Manager.RES_Restore_Error_Count), logLevel);
                if (cRestoreList.SizeMismatchCount > 0)
                {
                    Manager.WriteLog("SizeMismatchCount  => " + cRestoreList.SizeMismatchCount, logLevel);
                }
                
                Manager.WriteLog("DownloadinProgress => " + cRestoreList.DownloadinProgress, logLevel);
            }
        }

        /// <summary>
        /// Copies Manager.Restore_Complete_Status into both status labels. Because it sets WinForms
        /// control text, it has to run on the control's UI thread.
        /// </summary>
        public void Update_Complete_Status()
        {
            Manager.WriteLog("CALLING Update_Complete_Status()..." + Manager.Restore_Complete_Status, 4);
            lblStatus.Text = Manager.Restore_Complete_Status;
            lblFileProgress.Text = Manager.Restore_Complete_Status;
        }

        /// <summary>
        /// Prepares the INI state for a forced restart in a fixed order: it disables both timers so
        /// no restore tick runs during the save, locates the INI file, writes the flag, the
        /// selections and the totals, restarts SQL Server and finally sets ENH_Status. Any
        /// exception is logged and skips every later step, so ENH_Status is left unchanged.
        /// </summary>
        private void Prepare_For_ForceRestart()
        {
            Manager.WriteLog("CALLING UpdateINI_ForResume()...");
            try
            {
                tmrRestore.Enabled = false;
                tmrRetryRestore.Enabled = false;
                string strTempVal = "";

                // The INI path is looked up only once and then cached in
                // Manager.BkupSetUp_INI_Path. OpenRemoteBaseKey with an empty machine name opens
                // the local HKLM hive. If the key or the ClientDB value is missing, the resulting
                // null access throws, the outer catch logs it and nothing is written.
                if (string.IsNullOrEmpty(Manager.BkupSetUp_INI_Path))
                {
                    RegistryKey remoteBaseKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
                    RegistryKey oKey = remoteBaseKey.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
                    string app_path = oKey.GetValue("ClientDB").ToString();
                    Manager.BkupSetUp_INI_Path = Path.Combine(app_path, "BackupSetUp.ini");
                }
                
                IniFile IniFile_BackupSetUp = new IniFile(Manager.BkupSetUp_INI_Path);
                
                // The ForceRestart flag goes into the fixed "NGRestore" section, while every other
                // value goes into Manager.ForceRestart_SectionName.
                IniFile_BackupSetUp.IniWriteValue("NGRestore", "ForceRestart", "True");

                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RRestoreAll", Manager.ENH_RestoreAll.ToString());

                // Filter keys are written only when they restrict something: the search text when
                // it is non-empty, and each combo only when it isn't "All". A key skipped here
                // keeps whatever value the file already holds.
                strTempVal = txtSearchString.Text.Trim();
                
                if (!string.IsNullOrEmpty(strTempVal))
                {
                    IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RFileSearch", strTempVal);
                }

                strTempVal = cmbBackupset.Text.Trim();
                if (strTempVal != "All")
                {
                    IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RSetName", strTempVal);
                    IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RSetNameID", lngSetID.ToString());
                }

                strTempVal = cmbBackupLocation.Text.Trim();
                if (strTempVal != "All")
                {
                    IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RBkupLoc", strTempVal);
                    IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RBkupLocPath", txtHaveDiskLocation.Text.Trim());
                }

                strTempVal = cmbDate.Text.Trim();
                if (strTempVal != "All")
                {
                    IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RDtSearch", strTempVal);
                    // Only the date part is stored, formatted with cEnglishCulture, so the written
                    // text does not depend on the user's regional settings. RDtTo is added only in
                    // "Between Dates" mode.
                    IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RDtFrom", dtpFrom.Value.Date.ToString(cEnglishCulture));
                    if (strTempVal == "Between Dates")
                    {
                        IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RDtTo", dtpTo.Value.Date.ToString(cEnglishCulture));
                    }
                }

                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "ROMRV", chkLatest.Checked.ToString());

                strTempVal = txtRedirectLocation.Text.Trim();

                if (!string.IsNullOrEmpty(strTempVal))
                {
                    IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RRestorePath", strTempVal);
                }

                // RTotalFilesCount and RTotalFilesSize record the full selection, not the part
                // still left to restore.
                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RTotalFilesCount", Manager.ENH_Total_Files_Count.ToString());
                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RTotalFilesSize", Manager.RES_Total_Bytes_Selected.ToString());

                // Each done or error figure is the current list's value plus the matching RES_
                // value held by Manager. For example, RestoredSize 1000 plus
                // RES_Restore_Done_Bytes 4000 writes 5000.
                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RRestoreDoneCount", (cRestoreList.RestoreDoneCount + Manager.RES_Restore_Done_Count).ToString());
                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RRestoredBytes", (cRestoreList.RestoredSize + Manager.RES_Restore_Done_Bytes).ToString());

                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RRestoreErrorCount", (cRestoreList.RestoreErrorCount + Manager.RES_Restore_Error_Count).ToString());
                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RNotRestoredBytes", (cRestoreList.NotRestoredSize + Manager.RES_Not_Restored_Bytes).ToString());

                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RCollRemovedCount", Manager.Counter_colRemoved.ToString());
                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RCollRemovedBytes", (Manager.Counter_colRemoved + Manager.RES_Coll_Removed_Bytes).ToString());

                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RElapsedTime", Manager.RES_ElapsedTime.ToString());
                // The log file name is stored with the totals.
                IniFile_BackupSetUp.IniWriteValue(Manager.ForceRestart_SectionName, "RLogFileName", Manager.LogFile);

                //To Turnoff the ForceRestart Option
                IniFile_BackupSetUp.IniWriteValue("NGRestore", "FRestart", null);

                //Restart the SQL Server service
                if (!string.IsNullOrEmpty(Manager.SQLServiceName))
                {
                    // RestartWindowsService returns only after the service reports Running or
                    // after it has logged a failure. The one-second sleep that follows then delays
                    // the status change.
                    RestartWindowsService(Manager.SQLServiceName);
                    Thread.Sleep(1000);
                }
                
                // ENH_Status is set only after every write above has succeeded. A failed service
                // restart does not prevent it, because that method catches its own errors.
                Manager.ENH_Status = "Force Restart";
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(UpdateINI_ForResume) - " + ex.Message, 0);
            }
        }

        /// <summary>
        /// Stops the service only when it is Running or StartPending, then waits for Stopped
        /// whatever its state was, then starts it and waits for Running. WaitForStatus without a
        /// timeout blocks until the state is reached. Errors such as an unknown service name are
        /// logged and not rethrown.
        /// </summary>
        private void RestartWindowsService(string serviceName)
        {
            Manager.WriteLog("CALLING RestartWindowsService()... " + serviceName);
            if (!string.IsNullOrEmpty(serviceName))
            {
                ServiceController service = new ServiceController(serviceName);
                try
                {
                    if (service.Status.Equals(ServiceControllerStatus.Running) || service.Status.Equals(ServiceControllerStatus.StartPending))
                    {
                        service.Stop();
                    }
                    
                    service.WaitForStatus(ServiceControllerStatus.Stopped);
                    
                    // now that the service has stopped, Start it again
                    service.Start();
                    service.WaitForStatus(ServiceControllerStatus.Running);
                }
                catch (Exception ex)
                {
                    Manager.WriteLog("Excp(RestartWindowsService) - " + ex.Message, 0);
                }

            }
        }

        /// <summary>
        /// Sets Manager.UpdateInProgress, which is cleared only inside MarkFilesForRestore on its
        /// non-resume path. With no search text (or "*.*"), the children of tn are turned into a
        /// ';'-joined list, but only when tn is the top node; for any other node the list stays
        /// empty. With a search text, an empty path is passed, so only the filters and the plugin
        /// restrict the update.
        /// </summary>
        public void UpdateFiles(TreeNode tn, bool bStatus, string sPlugIn)
		{
            try
            {
                Manager.WriteLog("Calling UpdateFiles()..");
                string strSearch = txtSearchString.Text.Trim();
                Manager.UpdateInProgress = true;
                if (string.IsNullOrEmpty(strSearch) || strSearch == "*.*")
                {
                    string strFilePath = "";
                    string strTemp = "";
                    foreach (TreeNode node in tn.Nodes)
                    {
                        try
                        {
                            // DoEvents keeps the form responsive while it walks through many child
                            // nodes.
                            Application.DoEvents();

                            strFilePath = node.Text;
                            // Node texts prefixed "TreeNode: " become "Data Files\"-prefixed. For
                            // example, "TreeNode: C:" becomes "Data Files\C:", and two such
                            // children join into "Data Files\C:;Data Files\D:".
                            strFilePath = strFilePath.Replace("TreeNode: ", @"Data Files\");

                            if (tn.Text == strTopNode)
                            {
                                strTemp = strTemp + strFilePath + ";";
                            }
                        }
                        catch (Exception ex)
                        {
                            Manager.WriteLog("Excp(UpdateFiles) - " + ex.Message);
                        }
                    }

                    strTemp = strTemp.TrimEnd(';');
                    MarkFilesForRestore(strTemp, bStatus, sPlugIn);
                }
                else
                {
                    try
                    {
                        Manager.WriteLog("SearchString is not empty - " + strSearch);
                        MarkFilesForRestore("", bStatus, sPlugIn);
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(UpdateFiles) - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(UpdateFiles) - " + ex.Message);
            }
		}

        /// <summary>
        /// Builds a WHERE clause in stages and then one UPDATE on [CATALOG]. The stages are the
        /// node or plugin condition, then the filename, set ID, date and backup-location filters
        /// each ANDed in (or starting the WHERE when none exists yet), and then an optional
        /// latest-version subquery. The query runs through set_Data only when Manager.ResumeRestore
        /// is false. Errors are logged and UpdateInProgress then stays set.
        /// </summary>
        private void MarkFilesForRestore(string sPath, bool bStatus, string sPlugIn)
        {
            string strQuery = "";
            string sPathWithoutPlugIn = "";

            // This is the GROUP BY column for the latest-version subquery; Exchange file-level
            // selections switch it to [File].
            string sFilename_ColName = "[Filename]";

            try
            {
                Manager.WriteLog("Calling MarkFilesForRestore()..");

                AddStatus("Updating Files, Please wait...");
                sPathWithoutPlugIn = "";
                
                // "SQL Server" matches any plugin name starting with that text, while "Full Image
                // Backup" has to match exactly.
                if (sPath == "SQL Server")
                {
                    sPath = " WHERE [Plugin] LIKE '" + sPath + "%'";
                }
                else if (sPath == "Full Image Backup")
                {
                    sPath = " WHERE [Plugin] LIKE '" + sPath + "'";
                }
                else if (sPath.Contains("Hyper-V - "))
                {
                    // Hyper-V and VMware nodes drop their display prefix and match the remaining
                    // name anywhere in [File], restricted to their own plugin prefix.
                    string strTemp = sPath.Replace("Hyper-V - ", "").Trim();
                    sPath = " WHERE [Plugin] LIKE 'Hyperv%' AND [File] Like '%" + strTemp.Replace("'", "''") + "%'";
                }
                else if (sPath.Contains("System State"))
                {
                    sPath = " WHERE [Plugin] LIKE '" + sPath.Replace("'", "''") + "%'";
                }
                else if (sPath.Contains("Exchange Server-Database Level"))
                {
                    sPath = " WHERE [Plugin] LIKE '" + sPath.Replace("'", "''") + "%'";
                }
                else if (sPath.Contains("VMware - "))
                {
                    string strTemp = sPath.Replace("VMware - ", "").Trim();
                    sPath = " WHERE [Plugin] LIKE 'VMBackup%' AND [File] Like '%" + strTemp.Replace("'", "''") + "%'";
                }
                else if (sPath.Contains("Exchange Server")) //for file level selection
                {
                    sFilename_ColName = "[File]";
                    
                    Manager.WriteLog("EX-sPlugIn - " + sPlugIn);
                    Manager.WriteLog("EX-sPath - " + sPath);
                    
                    // When the plugin is "Exchange Server", the root node matches the name
                    // anywhere in [File] and a deeper node is matched as a prefix. Any other
                    // plugin value adds "\%", so only entries below that folder match, for example
                    // 'Exchange Server\DB1\%'.
                    if (sPlugIn == "Exchange Server")
                    {
                        if (sPath == "Exchange Server")
                        {
                            sPath = " WHERE [Plugin] LIKE 'Exchange Server' AND [File] Like '%" + sPath + "%'";
                        }
                        else
                        {
                            sPath = " WHERE [Plugin] LIKE 'Exchange Server' AND [File] Like '" + sPath.Replace("'", "''") + "%'";
                        }
                    }
                    else
                    {
                        sPath = " WHERE [Plugin] LIKE 'Exchange Server' AND [File] Like '" + sPath.Replace("'", "''") + @"\%'";
                    }
                }
                else if (sPath.Contains("Active Directory(VSS)"))
                {
                    sPath = " WHERE [Plugin] LIKE '" + sPath.Replace("'", "''") + "%'";
                }
                else
                {
                    // In the plain-file branch, Replace removes every "Data Files\", so "Data
                    // Files\C:;Data Files\D:" becomes "C:;D:". The top node clears the path, which
                    // means no path restriction.
                    if (sPath.StartsWith("Data Files\\"))
                    {
                        sPath = sPath.Replace("Data Files\\", "");
                    }
                    else if (sPath == strTopNode)
                    {
                        sPath = "";
                    }

                    // An empty plugin or the top node selects only rows with no plugin. Any other
                    // sPlugIn text is appended unchanged, so it must already be an SQL fragment.
                    if (sPlugIn == "" || sPlugIn == strTopNode)
                    {
                        sPlugIn = " AND (([Plugin] = '') Or ([Plugin] IS NULL))";
                    }

                    if (!string.IsNullOrEmpty(sPath))
                    {
                        //handling drives, which is shown as a folder
                        if (sPath.Contains(";"))
                        {
                            string strTemp = "";
                            string[] sPathList = sPath.Split(';');
                            foreach (string s in sPathList)
                            {
                                string sFolder = s;
                                if (s.EndsWith("\\") == false)
                                {
                                    sFolder = s + "\\";
                                }
                                // The Access (MDB) database takes plain literals, while the other
                                // database type gets the N prefix for Unicode. Single quotes are
                                // doubled in both.
                                if (Manager.DBType == Manager.eDataBaseType.MDB)
                                {
                                    strTemp = strTemp + "([FileName] LIKE '" + sFolder.Replace("'", "''") + "%') OR ";
                                }
                                else
                                {
                                    strTemp = strTemp + "([FileName] LIKE N'" + sFolder.Replace("'", "''") + "%') OR ";
                                }
                            }
                            strTemp = strTemp.Trim();
                            // This cuts the last "OR" left by the loop. The Trim calls before and
                            // after remove the spaces around it.
                            if (strTemp.EndsWith("OR"))
                            {
                                strTemp = strTemp.Substring(0, strTemp.Length - 2);
                            }
                            strTemp = strTemp.Trim();
                            sPath = " WHERE (" + strTemp + ") ";
                        }
                        else
                        {
                            // A trailing backslash is added so the prefix match stays inside the
                            // folder. For example, "C:\Data" matches "C:\Data\..." but not
                            // "C:\Data2".
                            if (sPath.EndsWith("\\") == false)
                            {
                                sPath = sPath + "\\";
                            }
                            if (Manager.DBType == Manager.eDataBaseType.MDB)
                            {
                                sPath = " WHERE ([FileName] LIKE '" + sPath.Replace("'", "''") + "%') ";
                            }
                            else
                            {
                                sPath = " WHERE ([FileName] LIKE N'" + sPath.Replace("'", "''") + "%') ";
                            }
                        }
                    }

                    // update_LongPaths receives the path clause without the plugin condition. For
                    // the plugin branches above it stays empty, so no path restriction is passed
                    // on.
                    sPathWithoutPlugIn = sPath;
                    sPath = sPath + sPlugIn;
                }

                // The check looks for " WHERE " with spaces on both sides, which every clause
                // built above contains. This decides whether each filter is ANDed on or starts the
                // clause.
                if (!string.IsNullOrEmpty(Manager.Filters_Filename))
                {
                    if(sPath.Contains(" WHERE "))
                    {
                        sPath = sPath + " AND " + Manager.Filters_Filename;
                    }
                    else
                    {
                        sPath = " WHERE " + Manager.Filters_Filename;
                    }
                }

                if (lngSetID != 0)
                {
                    if(sPath.Contains(" WHERE "))
                    {
                        sPath = sPath + " AND " + "SetNameID = " + lngSetID;
                    }
                    else
                    {
                        sPath = " WHERE " + "SetNameID = " + lngSetID;
                    }
                }

                if (!string.IsNullOrEmpty(Manager.Filters_Date))
                {
                    if (sPath.Contains(" WHERE "))
                    {
                        sPath = sPath + " AND " + Manager.Filters_Date;
                    }
                    else
                    {
                        sPath = " WHERE " + Manager.Filters_Date;
                    }
                }

                if (!string.IsNullOrEmpty(Manager.Filters_BkupLoc))
                {
                    if (sPath.Contains(" WHERE "))
                    {
                        sPath = sPath + " AND " + Manager.Filters_BkupLoc;
                    }
                    else
                    {
                        sPath = " WHERE " + Manager.Filters_BkupLoc;
                    }
                }

                // The marking value is -1 for Access (its boolean True) and 1 for SQL Server; 0
                // unmarks.
                string strTempRestore = "[RESTORE] = 0";

                if (bStatus)
                {
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        strTempRestore = "[RESTORE] = -1";
                    }
                    else
                    {
                        strTempRestore = "[RESTORE] = 1";
                    }
                }

                // In latest-version mode the clause is padded so that the LPathID condition can
                // follow directly: " WHERE " when it is empty, otherwise a trailing " AND ".
                if (chkLatest.Checked)
                {
                    if (string.IsNullOrEmpty(sPath))
                    {
                        sPath = " WHERE ";
                    }
                    else if (sPath.Trim().EndsWith(" AND") == false)
                    {
                        sPath = sPath + " AND ";
                    }
                }

                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    if (chkLatest.Checked == false)
                    {
                        strQuery = "UPDATE [CATALOG] SET " + strTempRestore + sPath;
                    }
                    else
                    {
                        // The subquery keeps one ID per file name, taken only from rows with no
                        // long-path link, and the outer UPDATE flags only those IDs. Access uses
                        // Last.
                        strQuery = "UPDATE [CATALOG] SET " + strTempRestore + " WHERE [ID] IN " + " (SELECT Last([ID]) AS ID FROM [CATALOG] " + sPath + @" (LPathID = 0 OR LPathID IS NULL) " + " GROUP BY " + sFilename_ColName + ")";
                    }
                }
                else
                {
                    if (chkLatest.Checked == false)
                    {
                        strQuery = "UPDATE [CATALOG] SET " + strTempRestore + sPath;
                    }
                    else
                    {
                        // SQL Server takes MAX([ID]), so if rows 5, 9 and 12 share a file name,
                        // only row 12 is flagged.
                        strQuery = "UPDATE [CATALOG] SET " + strTempRestore + " WHERE [ID] IN " + " (SELECT MAX([ID]) AS ID FROM [CATALOG] " + sPath + @" (LPathID = 0 OR LPathID IS NULL) " + " GROUP BY " + sFilename_ColName + ")";
                    }
                }

                // In resume mode nothing is executed, UpdateInProgress stays true and no grid
                // refresh is requested.
                if (Manager.ResumeRestore == false)
                {
                    Application.DoEvents();

                    int iCount = set_Data(strQuery);

                    //To set RESTORE for catalog entries that are kept in the LONGPATHS table
                    update_LongPaths(bStatus, sPathWithoutPlugIn);

                    if (iCount > 0)
                    {
                        if (bStatus)
                        {
                            Manager.WriteLog("Files marked - " + iCount);
                        }
                        else
                        {
                            Manager.WriteLog("Files unmarked - " + iCount);
                        }
                    }

                    Manager.UpdateInProgress = false;

                    // After a half-second pause, "BindGrid" is placed in ENH_SubStatus unless an
                    // ENH resume is in progress.
                    if (Manager.ENH_ResumeRestore == false)
                    {
                        Thread.Sleep(500);
                        Manager.ENH_SubStatus = "BindGrid";
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(MarkFilesForRestore) - " + ex.Message);
            }
        }

        /// <summary>
        /// Applies the same RESTORE value to [CATALOG] rows whose LPathID points into LONGPATHS256,
        /// filtering the long-path rows by set ID and by name. The name test uses SourceFolder +
        /// '\' + SourceFile in place of [FileName]. The date and location filters then apply to the
        /// CATALOG rows. Errors are logged and not rethrown.
        /// </summary>
        private void update_LongPaths(bool bStatus, string sLPFilename)
        {
            Manager.WriteLog("CALLING update_LongPaths()..." + sLPFilename);

            try
            {
                string strQuery = "";

                string sSetFilter = "";
                // The set filter applies only to positive IDs, whereas MarkFilesForRestore uses
                // any non-zero ID.
                if (lngSetID > 0)
                {
                    sSetFilter = " SetNameID = " + lngSetID;
                }

                string sNameFilter = "";
                if (!string.IsNullOrEmpty(sLPFilename))
                {
                    sLPFilename = sLPFilename.Trim();
                    // Reuses the clause built for CATALOG. For example, " WHERE ([FileName] LIKE
                    // N'C:\%') " becomes " ((SourceFolder + '\' + SourceFile) LIKE N'C:\%')".
                    // Replace removes every occurrence of "WHERE", not only the leading one.
                    if (sLPFilename.StartsWith("WHERE"))
                    {
                        sLPFilename = sLPFilename.Replace("WHERE", "");
                    }
                    sLPFilename = sLPFilename.Replace("[FileName]", @"(SourceFolder + '\' + SourceFile)");
                    sNameFilter = sLPFilename;
                }

                if (!string.IsNullOrEmpty(Manager.Filters_Filename))
                {
                    if (!string.IsNullOrEmpty(sNameFilter))
                    {
                        // The filename filter is ORed with the path test. It is lowercased so that
                        // "[filename]" is found whatever its case, and that lowering applies to
                        // the whole filter text.
                        sNameFilter = "(" + sNameFilter + " OR (" + Manager.Filters_Filename.ToLower().Replace("[filename]", @"([SourceFolder] + '\' + [SourceFile])") + "))";
                    }
                    else
                    {
                        sNameFilter = "(" + Manager.Filters_Filename.ToLower().Replace("[filename]", @"([SourceFolder] + '\' + [SourceFile])") + ")";
                    }
                }

                try
                {
                    // This restores the upper-case Unicode prefix that ToLower turned into " like
                    // n'".
                    sNameFilter = sNameFilter.Replace(" like n'", " LIKE N'");
                }
                catch
                {
                }

                // An AND joins the set and name filters only when both exist, so sWhere never ends
                // with a dangling AND.
                if ((!string.IsNullOrEmpty(sNameFilter)) && (!string.IsNullOrEmpty(sSetFilter)))
                {
                    sSetFilter = sSetFilter + " AND ";
                }

                string sDateLocationFilter = "";
                if (!string.IsNullOrEmpty(Manager.Filters_Date))
                {
                    sDateLocationFilter = Manager.Filters_Date;
                }

                if (!string.IsNullOrEmpty(Manager.Filters_BkupLoc))
                {
                    if (!string.IsNullOrEmpty(sDateLocationFilter))
                    {
                        sDateLocationFilter = sDateLocationFilter + " AND " + Manager.Filters_BkupLoc;
                    }
                    else
                    {
                        sDateLocationFilter = Manager.Filters_BkupLoc;
                    }
                }

                // These filters are placed after the subquery's closing parenthesis, so they
                // restrict the CATALOG rows rather than the LONGPATHS256 rows.
                if (!string.IsNullOrEmpty(sDateLocationFilter))
                {
                    sDateLocationFilter = " AND " + sDateLocationFilter;
                }

                string strTempRestore = "[RESTORE] = 0";

                if (bStatus)
                {
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        strTempRestore = "[RESTORE] = -1";
                    }
                    else
                    {
                        strTempRestore = "[RESTORE] = 1";
                    }
                }

                string sWhere = "";
                if (!string.IsNullOrEmpty(sSetFilter) || !string.IsNullOrEmpty(sNameFilter))
                {
                    sWhere = " WHERE " + sSetFilter + sNameFilter;
                }

                // Only MSSQL takes the MAX form; every other DBType uses Access's Last. In
                // latest-version mode one LPathID is kept per full path.
                if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    if (chkLatest.Checked)
                    {
                        strQuery = "UPDATE [CATALOG] SET " + strTempRestore + " WHERE LPathID IN ( SELECT MAX(LPathID) FROM LONGPATHS256 " + sWhere + " GROUP BY (SourceFolder + '\\' + SourceFile)) " + sDateLocationFilter;
                    }
                    else
                    {
                        strQuery = "UPDATE [CATALOG] SET " + strTempRestore + " WHERE LPathID IN ( SELECT LPathID FROM LONGPATHS256 " + sWhere + ") " + sDateLocationFilter;
                    }
                }
                else
                {
                    if (chkLatest.Checked)
                    {
                        strQuery = "UPDATE [CATALOG] SET " + strTempRestore + " WHERE LPathID IN ( SELECT Last(LPathID) FROM LONGPATHS256 " + sWhere + " GROUP BY (SourceFolder + '\\' + SourceFile)) " + sDateLocationFilter;
                    }
                    else
                    {
                        strQuery = "UPDATE [CATALOG] SET " + strTempRestore + " WHERE LPathID IN ( SELECT LPathID FROM LONGPATHS256 " + sWhere + ") " + sDateLocationFilter;
                    }    
                }

                // The affected-row count is logged only when it is positive.
                int iCount = set_Data(strQuery);

                if (iCount > 0)
                {
                    if (bStatus)
                    {
                        Manager.WriteLog("LPFiles marked - " + iCount);
                    }
                    else
                    {
                        Manager.WriteLog("LPFiles unmarked - " + iCount);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(update_LongPaths) - " + ex.Message);
            }
        }
    }
}
