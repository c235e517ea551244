/*
 * Picks and prepares the Access (Jet 4.0) databases that hold file catalog batches for a backup
 * set, and moves batches of catalog rows between a database's [Catalog] and [Catalog_Temp] tables.
 * BatchPrepration walks the DBNames table to choose the next database to prepare, moving each
 * one's Status from '0' to '1' and from '1' to '2'. BatchPrepration_Backup_Before_DBTemp settles
 * the batch database file and its connection string. The catalog helpers read through
 * getDataforBatch_OLDB or run single OleDb commands, and they share form fields such as
 * sTempDBName, sQuery, intBatchCount and BackupSet_Info. A batch has to be copied into
 * [Catalog_Temp] before [Catalog] is cleared by ID, because that delete takes its IDs from
 * [Catalog_Temp].
 */
#region

using Microsoft.Win32;
using VelreVel;
using ScanLibrary;
using System;
using System.Data;
using System.Data.OleDb;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Security;
using System.ServiceProcess;
using System.Windows.Forms;
using VssLibrary;
using GetDirectorySize;

#endregion
namespace ZalroVel
{
        public partial class frmBackupProgress : Form
        {
            /// <summary>
            /// Set to true only by BatchPrepration, when DBNames has no rows left with Status '0'
            /// or '1' and IsScanCompleted is already true; none of the methods here set it back to
            /// false.
            /// </summary>
            private bool IsPrepCompleted = false;
            /// <summary>
            /// When this is true and sTempDBName is empty, BatchPrepration rebuilds the temp
            /// database name from the set ID and extension and points DBConn.ConnString_DBTemp at
            /// that file.
            /// </summary>
            private bool IsResumeLast = false;
            /// <summary>
            /// BatchPrepration reads this to decide whether an empty DBNames result means
            /// preparation is complete. GetCatalogRecordsforBatch reads it to decide whether the
            /// active transfer database file may be deleted once its [Catalog] is empty.
            /// </summary>
            private bool IsScanCompleted = false;
            /// <summary>
            /// Reset to 0 each time BatchPrepration_Backup_Before_DBTemp builds sBatchConnStringMDB
            /// for a batch database.
            /// </summary>
            private int intBatchDBType = 0;
            /// <summary>
            /// While this is false, BatchPrepration_Backup_Before_DBTemp tries
            /// objTransfer.ConnectFTP() after choosing a batch database and calls
            /// RCDProcess_LoadEvent() when that connect returns false. When it is true the FTP step
            /// is skipped.
            /// </summary>
            private bool isSendSessionInfo = false;

            /// <summary>
            /// Native entry point exported by rdll.dll that takes a path string. Its bool return
            /// uses default interop marshalling, which is a 4-byte Win32 BOOL.
            /// </summary>
            [DllImport("rdll.dll")]
            public static extern bool Restore(string BackupPath);





            //----------------------------------------Added for Backup Before DBTemp  --- Start

            private bool BatchPrepration(int iSetID, string sExt, string sDirName)
            {
                // Chooses the next database to prepare for set iSetID and extension sExt, stores
                // its file name in sPrepTempDBName and returns true when one is found. DBNames
                // rows with Status '1' are tried before rows with '0'. A '1' database is kept if
                // it still has [Catalog] rows or [Catalog_Temp] rows at ProcessStage '0';
                // otherwise it is marked '2' and the loop moves on. The first '0' database reached
                // is claimed by setting it to '1'. Any exception, including a null sDirName or
                // sTempDBName in the first log lines, is logged and gives false.
                try
                {
                    log.WriteLog("BatchPrepration-sDirName = " + sDirName.ToString(), LOG3, SESSION_LOG, "P");
                    log.WriteLog("BatchPrepration-sTempDBName = " + sTempDBName.ToString(), LOG3, SESSION_LOG, "P");

                    // On a resumed run the temp database name is rebuilt; for example, iSetID 12
                    // and sExt "doc" give DBTemp_12_doc.mdb under DBConn.DBTempPath. If that file
                    // is missing, ConnString_DBTemp is set to an empty string instead of naming a
                    // file that is not there.
                    if (IsResumeLast && string.IsNullOrEmpty(sTempDBName))
                    {
                        sTempDBName = "DBTemp_" + iSetID.ToString() + "_" + sExt + ".mdb";
                        if (File.Exists(AppendBS(DBConn.DBTempPath) + sTempDBName))
                        {
                            // Mode=16 is the OLE DB share-deny-none mode, so other connections can
                            // open the same .mdb file at the same time.
                            DBConn.ConnString_DBTemp = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(DBConn.DBTempPath) + sTempDBName + "; Mode=16";
                        }
                        else
                        {
                            log.WriteLog("DBTemp file not exists - " + AppendBS(DBConn.DBTempPath) + sTempDBName, LOG3, SESSION_LOG, "");
                            DBConn.ConnString_DBTemp = "";
                        }
                    }

                    string strSelQry = string.Empty;
                    // Status is a text column, so sorting it descending puts '1' rows before '0'
                    // rows and a database already in progress is finished before a new one is
                    // started. Single quotes in sExt are doubled so the value stays inside its SQL
                    // literal, and a null sExt becomes an empty string.
                    strSelQry = "Select DBName,Status From DBNames Where SetNameID=" + iSetID + " And Extension='" + (sExt ?? "").Replace("'", "''") + "' And Status In('1','0') Order By Status Desc";

                    DataTable dtDBNames = new DataTable();
                    string tmpStatus = string.Empty;
                    string tmpDBName = string.Empty;

                    log.WriteLog("BatchPrepration-strSelQry = " + strSelQry, LOG3, SESSION_LOG, "P");
                    log.WriteLog("BatchPrepration-Invoke Select querying...", LOG3, SESSION_LOG, "P");
                    // Select_DBTemp returns the DBNames rows. A null or empty table sends control
                    // to the final else branch, which returns false.
                    dtDBNames = Select_DBTemp(strSelQry);
                    if (dtDBNames != null && dtDBNames.Rows.Count > 0)
                    {
                        log.WriteLog("BatchPrepration-Found records", LOG3, SESSION_LOG, "P");
                        for (int cntTbl = 0; cntTbl < dtDBNames.Rows.Count; cntTbl++)
                        {
                            // An empty Status is treated as '0', so such a row would be claimed as
                            // a new database.
                            if (dtDBNames.Rows[cntTbl]["Status"].ToString() == "")
                            {
                                tmpStatus = "0";
                            }
                            else
                            {
                                tmpStatus = dtDBNames.Rows[cntTbl]["Status"].ToString();
                            }

                            if (dtDBNames.Rows[cntTbl]["DBName"].ToString() == "")
                            {
                                tmpDBName = "";
                            }
                            else
                            {
                                tmpDBName = dtDBNames.Rows[cntTbl]["DBName"].ToString();
                            }

                            log.WriteLog("BatchPrepration-tmpStatus : " + tmpStatus, LOG3, SESSION_LOG, "P");
                            log.WriteLog("BatchPrepration-tmpDBName : " + tmpDBName, LOG3, SESSION_LOG, "P");

                            // A row with no DBName stops the search at once and returns false,
                            // without looking at any later rows.
                            if (!string.IsNullOrEmpty(tmpDBName))
                            {
                                // The prep connection string is rebuilt for every candidate row.
                                // When the file is missing, the string is emptied and the method
                                // returns false further down, again without trying later rows.
                                if (File.Exists(AppendBS(DBConn.DBTempPath) + tmpDBName))
                                {
                                    DBConn.ConnString_PrepDB = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(DBConn.DBTempPath) + tmpDBName + "; Mode=16";
                                }
                                else
                                {
                                    log.WriteLog("DBTemp file not exists - " + AppendBS(DBConn.DBTempPath) + tmpDBName, LOG3, SESSION_LOG, "");
                                    DBConn.ConnString_PrepDB = "";
                                }
                                log.WriteLog("BatchPrepration-ConnString_PrepDB : " + DBConn.ConnString_PrepDB.ToString(), LOG3, SESSION_LOG, "P");

                                if (!string.IsNullOrEmpty(DBConn.ConnString_PrepDB))
                                {
                                    string strSelQry1 = string.Empty;
                                    string strSelQry2 = string.Empty;
                                    string strUpdQry = string.Empty;
                                    DataTable dtCatalogRecords = new DataTable();
                                    DataTable dtCatTempRecords = new DataTable();

                                    log.WriteLog("BatchPrepration-tmpStatus : " + tmpStatus, LOG3, SESSION_LOG, "P");
                                    // Status '1' means the database was started earlier. It is
                                    // kept only while it still has work, which is checked in two
                                    // steps.
                                    if (tmpStatus == "1")
                                    {
                                        strSelQry1 = "Select * From [Catalog] ";
                                        log.WriteLog("BatchPrepration-Query1 : " + strSelQry1, LOG3, SESSION_LOG, "P");
                                        // Select_DBTemp_Prep runs after ConnString_PrepDB was set
                                        // to this candidate file above. Any row left in [Catalog]
                                        // counts as remaining work, so this database is selected.
                                        dtCatalogRecords = Select_DBTemp_Prep(strSelQry1);
                                        if (dtCatalogRecords != null && dtCatalogRecords.Rows.Count > 0)
                                        {
                                            sPrepTempDBName = tmpDBName;
                                            log.WriteLog("BatchPrepration-Found DBName[1] : " + sPrepTempDBName, LOG3, SESSION_LOG, "P");
                                            try
                                            {
                                                // Any failure from Dispose is swallowed, so the
                                                // break and the chosen name are kept either way.
                                                dtCatalogRecords.Dispose();
                                            }
                                            catch (Exception ex1) { }
                                            break;
                                        }
                                        else
                                        {
                                            // With [Catalog] empty, rows in [Catalog_Temp] still
                                            // at ProcessStage '0' also count as unfinished work.
                                            strSelQry2 = "Select * From [Catalog_Temp] Where ProcessStage='0' ";
                                            log.WriteLog("BatchPrepration-Query2 : " + strSelQry2, LOG3, SESSION_LOG, "P");
                                            dtCatTempRecords = Select_DBTemp_Prep(strSelQry2);
                                            if (dtCatTempRecords != null && dtCatTempRecords.Rows.Count > 0)
                                            {
                                                sPrepTempDBName = tmpDBName;
                                                log.WriteLog("BatchPrepration-Found DBName[2] : " + sPrepTempDBName, LOG3, SESSION_LOG, "P");
                                                try
                                                {
                                                    dtCatTempRecords.Dispose();
                                                }
                                                catch (Exception ex1) { }
                                                break;
                                            }
                                            else
                                            {

                                                // No work is left, so the database is marked '2' and
                                                // the loop goes on to the next row. Because of the
                                                // RecordsCount>0 condition, a database with no
                                                // recorded records keeps Status '1' and is queried
                                                // again on the next call. Quotes in the file name
                                                // are doubled for the literal.
                                                strUpdQry = "Update DBNames Set Status='2' Where SetNameID=" + iSetID + " And DBName='" + tmpDBName.Replace("'", "''") + "' And RecordsCount>0";
                                                log.WriteLog("BatchPrepration-Upd  Query : " + strUpdQry, LOG3, SESSION_LOG, "P");
                                                Updates_DBTemp(strUpdQry);
                                                log.WriteLog("BatchPrepration-DB Process Completed for " + tmpDBName, LOG3, SESSION_LOG, "P");
                                            }
                                        }
                                    }
                                    else if (tmpStatus == "0")
                                    {
                                        // A '0' database is claimed: its name is taken and its
                                        // status is set to '1' before the loop breaks, so the next
                                        // call treats it as in progress. For example, take row
                                        // (A,'1') with an empty [Catalog], no stage-0
                                        // [Catalog_Temp] rows and RecordsCount above 0, followed
                                        // by row (B,'0'). The call ends with A at '2', B at '1'
                                        // and sPrepTempDBName = B.
                                        sPrepTempDBName = tmpDBName;
                                        log.WriteLog("BatchPrepration-Found DBName[3] : " + sPrepTempDBName, LOG3, SESSION_LOG, "P");
                                        strUpdQry = "Update DBNames Set Status='1' Where SetNameID=" + iSetID + " And DBName='" + tmpDBName.Replace("'", "''") + "'";
                                        log.WriteLog("BatchPrepration-Update Query : " + strUpdQry, LOG3, SESSION_LOG, "P");
                                        Updates_DBTemp(strUpdQry);
                                        log.WriteLog("BatchPrepration-DB Process Started for  : " + sPrepTempDBName.ToString(), LOG3, SESSION_LOG, "P");
                                        break;
                                    }
                                }
                                else
                                {
                                    log.WriteLog("BatchPrepration-No Connection String [ConnString_PrepDB] ", LOG3, SESSION_LOG, "P");
                                    return false;
                                }
                            }
                            else
                            {
                                log.WriteLog("BatchPrepration-Found Null DBName..", LOG3, SESSION_LOG, "P");
                                return false;
                            }
                        }

                        // The result is read from the shared field sPrepTempDBName, which the loop
                        // sets only when it chooses a database.
                        if (!string.IsNullOrEmpty(sPrepTempDBName))
                        {
                            log.WriteLog("BatchPrepration-Found DBName for Prep..", LOG3, SESSION_LOG, "P");
                            return true;
                        }
                        else
                        {
                            log.WriteLog("BatchPrepration-No DBName Found for Prep..", LOG3, SESSION_LOG, "P");
                            return false;
                        }
                    }
                    else
                    {
                        // An empty DBNames result counts as the end of preparation only after the
                        // scan has finished; before that, IsPrepCompleted is left as it was.
                        // Either way the method returns false.
                        if (IsScanCompleted)
                        {
                            IsPrepCompleted = true;
                        }
                        log.WriteLog("BatchPrepration-No Found records on DBTemp", LOG3, SESSION_LOG, "P");
                        return false;
                    }
                }
                catch (Exception ex)
                {
                    // Errors here are logged at LOG0 rather than the LOG3 used for tracing, and
                    // the method reports false.
                    log.WriteLog("BatchPrepration-Excp : " + ex.Message, LOG0, SESSION_LOG, "P");
                    return false;
                }
            }

            /// <summary>
            /// Settles the batch database file under sDirName and builds sBatchConnStringMDB for
            /// it, returning true when a name is available. A stored name whose file no longer
            /// exists is dropped. If objPrepSet.Err_in_Del_DB names a leftover transfer database
            /// that still exists, that file is deleted and the preparation and batch statuses go
            /// back to "Ready". With no name left, GetTempDBNameforBatch supplies one, and an empty
            /// result from it makes the method return false.
            /// </summary>
            private bool BatchPrepration_Backup_Before_DBTemp(int iSetID, string sExt, string sDirName)
            {
                try
                {
                    log.WriteLog("BatchPrepration-sDirName = " + sDirName.ToString(), LOG3, SESSION_LOG, "T");
                    log.WriteLog("BatchPrepration-sTempDBName = " + sTempDBName.ToString(), LOG3, SESSION_LOG, "T");
                    // Dropping a name whose file is missing forces a fresh name from
                    // GetTempDBNameforBatch further down.
                    if (!File.Exists(AppendBS(sDirName) + sTempDBName))
                    {
                        sTempDBName = "";
                    }

                    // A non-empty Err_in_Del_DB holds a file name under DB_Path\sTrans_DB_Folder
                    // for this block to delete. Any failure inside the block is logged and the
                    // method carries on.
                    if ((objPrepSet.Err_in_Del_DB) != "")
                    {
                        log.WriteLog("BatchPrepration-objPrepSet.Err_in_Del_DB = True", LOG3, SESSION_LOG, "T");

                        try
                        {
                            log.WriteLog("BatchPrepration- DBConn.DB_Path = " + DBConn.DB_Path.ToString(), LOG3, SESSION_LOG, "T");
                            log.WriteLog("BatchPrepration- sTrans_DB_Folder = " + sTrans_DB_Folder.ToString(), LOG3, SESSION_LOG, "T");
                            log.WriteLog("BatchPrepration- objPrepSet.Err_in_Del_DB = " + objPrepSet.Err_in_Del_DB.ToString(), LOG3, SESSION_LOG, "T");

                            if (File.Exists(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + objPrepSet.Err_in_Del_DB))
                            {
                                log.WriteLog("BatchPrepration- File Exist = True", LOG3, SESSION_LOG, "T");

                                // The file is deleted before the status fields change. If Delete
                                // throws, Err_in_Del_DB stays set and the statuses are unchanged,
                                // so the deletion is tried again on the next call. If the file
                                // does not exist at all, Err_in_Del_DB also stays set.
                                File.Delete(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + objPrepSet.Err_in_Del_DB);

                                log.WriteLog("BatchPrepration- set flag", LOG3, SESSION_LOG, "T");

                                objPrepSet.PreprationStatus = "Ready";
                                objTransfer.BatchStatus = "Ready";
                                objPrepSet.Err_in_Del_DB = "";
                                // Clearing sTempDBName here makes the step below fetch a new batch
                                // database name.
                                sTempDBName = "";

                                log.WriteLog("BatchPrepration- objPrepSet.PreprationStatus = " + objPrepSet.PreprationStatus.ToString(), LOG3, SESSION_LOG, "T");
                                log.WriteLog("BatchPrepration- objTransfer.BatchStatus = " + objTransfer.BatchStatus.ToString(), LOG3, SESSION_LOG, "T");
                                log.WriteLog("BatchPrepration- sTempDBName-1 = " + sTempDBName, LOG3, SESSION_LOG, "T");
                            }
                        }
                        catch (Exception ex1)
                        {
                            log.WriteLog("Excp(BatchPrepration()) : " + ex1.Message, LOG0, SESSION_LOG, "T");
                        }
                    }

                    if (sTempDBName == "")
                    {
                        // GetTempDBNameforBatch is asked for a name only when none survived the
                        // checks above.
                        sTempDBName = GetTempDBNameforBatch(iSetID, sExt, sDirName);
                    }

                    log.WriteLog("BatchPrepration- sTempDBName-2 = " + sTempDBName.ToString(), LOG3, SESSION_LOG, "T");

                    if (sTempDBName != "")
                    {
                        // This connection string targets a file under sDirName, whereas the
                        // Err_in_Del_DB file is looked for under DB_Path and sTrans_DB_Folder.
                        sBatchConnStringMDB = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(sDirName) + sTempDBName + "; Mode=16";

                        log.WriteLog("BatchPrepration- sBatchConnStringMDB = " + sBatchConnStringMDB, LOG3, SESSION_LOG, "T");
                        intBatchDBType = 0;
                        log.WriteLog("BatchPrepration- isSendSessionInfo = " + isSendSessionInfo.ToString(), LOG3, SESSION_LOG, "T");

                        // The FTP result does not change the return value. True is returned
                        // whether or not ConnectFTP succeeds, and RCDProcess_LoadEvent runs first
                        // when it fails.
                        if (!isSendSessionInfo)
                        {
                            if (!objTransfer.ConnectFTP())
                            {
                                RCDProcess_LoadEvent();
                            }
                        }
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(BatchPrepration()) : " + ex.Message, LOG0, SESSION_LOG, "T");
                    return false;
                }
            }   //----------------------------------------Added for Backup Before DBTemp  --- End

            /// <summary>
            /// Runs sQuery on a fresh OleDb connection and returns the first table filled into a
            /// DataSet under the name tblName, or null. A failed Fill is logged and swallowed, so a
            /// query error gives null when no table was created. A failed Open is caught by the
            /// outer handler and also gives null. Callers here treat null and an empty table the
            /// same way.
            /// </summary>
            private DataTable getDataforBatch_OLDB(string sQuery, string tblName, string sConnString)
            {
                DataSet dsData = new DataSet();
                DataTable dtResult = null;
                try
                {
                    using (OleDbConnection myConnection = new OleDbConnection(sConnString))
                    {
                        OleDbCommand myCommand = new OleDbCommand(sQuery, myConnection);
                        myConnection.Open();
                        OleDbDataAdapter objAdapter = new OleDbDataAdapter(myCommand);
                        try
                        {
                            objAdapter.Fill(dsData, tblName);
                        }
                        catch (Exception oledb_fill_ex)
                        {
                            log.WriteLog("Excp(getDataforBatch_OLDB(adapter)). Err --- " + oledb_fill_ex.Message, LOG0, SESSION_LOG, "");
                        }
                        try
                        {
                            // The command, adapter and connection are released before the result
                            // is read. The DataSet is disconnected and already holds the filled
                            // rows, so the table stays readable.
                            myCommand.Dispose();
                            objAdapter.Dispose();
                            myConnection.Close();
                            myConnection.Dispose();
                        }
                        catch (Exception mcd_ex)
                        {
                        }
                        try
                        {
                            // Only the first table is returned; for a single SELECT, that is the
                            // table named tblName.
                            if (dsData != null && dsData.Tables != null && dsData.Tables.Count > 0)
                            {
                                dtResult = dsData.Tables[0];
                            }
                        }
                        catch (Exception dsd_ex)
                        {
                            log.WriteLog("Excp(getDataforBatch_OLDB(dsData)). Err --- " + dsd_ex.Message, LOG0, SESSION_LOG, "");
                            dtResult = null;
                        }
                    }
                    try
                    {
                        // The DataSet is disposed here, but its first table is still handed back
                        // to the caller.
                        dsData.Dispose();
                    }
                    catch (Exception dsd_ex)
                    {
                    }
                    return dtResult;
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(getDataforBatch_OLDB()). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                    return dtResult;
                }
            }


            /// <summary>
            /// Reads the next batch of at most intBatchCount [Catalog] rows for the current set,
            /// lowest ID first. When no rows come back, it also deletes the transfer database file
            /// named by sTempDBName under DB_Path\sTrans_DB_Folder and clears sTempDBName. The
            /// active transfer database (DBConn.Active_TransDB_Name) is deleted only once
            /// IsScanCompleted is true. The returned table may be null or empty.
            /// </summary>
            private DataTable GetCatalogRecordsforBatch(string sConnString)
            {
                log.WriteLog("Calling GetCatalogRecordsforBatch()...", LOG3, SESSION_LOG, "");

                DataTable dtCatalogTemp = new DataTable();

                // The new DataTable is replaced by null straight away, so an exception before
                // getDataforBatch_OLDB returns makes this method return null.
                dtCatalogTemp = null;
                try
                {
                    // sQuery is a shared form field and is overwritten here. For example,
                    // intBatchCount 500 and SetNameID 7 give: SELECT TOP 500 * FROM [Catalog]
                    // WHERE [SetNameID] = 7 ORDER BY [ID].
                    sQuery = "SELECT TOP " + intBatchCount.ToString() + " * FROM [Catalog] WHERE [SetNameID] = " + BackupSet_Info.SetNameID + " ORDER BY [ID]";

                    dtCatalogTemp = getDataforBatch_OLDB(sQuery, "Catalog", sConnString);
                    if (dtCatalogTemp != null && dtCatalogTemp.Rows.Count > 0)
                    {
                        log.WriteLog("GetCatalogRecordsforBatch () --> dtCatTemp.Rows.Count - " + dtCatalogTemp.Rows.Count.ToString(), LOG0, SESSION_LOG, "");
                    }
                    else
                    {
                        log.WriteLog("GetCatalogRecordsforBatch () --> dtCatTemp.Rows.Count - 0", LOG0, SESSION_LOG, "");

                        // File cleanup is skipped when either name is empty, since the two names
                        // cannot then be compared.
                        if (string.IsNullOrEmpty(DBConn.Active_TransDB_Name))
                        {
                            log.WriteLog("GetCatalogRecordsforBatch () --> DBConn.Active_TransDB_Name - Empty", LOG0, SESSION_LOG, "");
                        }
                        else if (string.IsNullOrEmpty(sTempDBName))
                        {
                            log.WriteLog("GetCatalogRecordsforBatch () --> sTempDBName - Empty", LOG0, SESSION_LOG, "");
                        }
                        else
                        {
                            log.WriteLog("GetCatalogRecordsforBatch () --> sTempDBName - " + sTempDBName, LOG0, SESSION_LOG, "");

                            // The file matching Active_TransDB_Name is deleted only after
                            // IsScanCompleted is true; any other empty batch database file is
                            // deleted at once.
                            if (sTempDBName == DBConn.Active_TransDB_Name)
                            {

                                if (IsScanCompleted)
                                {
                                    if (File.Exists(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + sTempDBName))
                                    {
                                        File.Delete(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + sTempDBName);
                                        // Clearing sTempDBName after the delete lets
                                        // BatchPrepration_Backup_Before_DBTemp pick a new name on
                                        // its next call. If the file was not there, the name is
                                        // kept.
                                        sTempDBName = "";
                                    }
                                }
                            }
                            else
                            {
                                if (File.Exists(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + sTempDBName))
                                {
                                    File.Delete(AppendBS(DBConn.DB_Path) + AppendBS(sTrans_DB_Folder) + sTempDBName);
                                    sTempDBName = "";
                                }

                            }

                        }
                    }

                    return dtCatalogTemp;
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(GetCatalogRecordsforBatch()). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                    return dtCatalogTemp;
                }
            }

            /// <summary>
            /// Copies the next batch from [Catalog] into [Catalog_Temp] of the same database, one
            /// INSERT per row, and returns true when a batch was found. Row inserts that fail are
            /// logged and skipped, so true does not mean every row was copied. False means there
            /// were no rows or an error happened outside the row loop.
            /// </summary>
            private bool InsertCatalogforPerpBatch_MDB(string sConnString)
            {
                try
                {
                    log.WriteLog("Calling InsertCatalogforPerpBatch_MDB()...", LOG3, SESSION_LOG, "");
                    using (OleDbConnection myConn = new OleDbConnection(sConnString))
                    {
                        DataTable dtCatTemp = new DataTable();
                        // The batch is read on its own connection, before myConn is opened. When
                        // there are no rows, that call may also delete the batch file and clear
                        // sTempDBName.
                        dtCatTemp = GetCatalogRecordsforBatch(sConnString);

                        string sql = "";

                        if (dtCatTemp != null && dtCatTemp.Rows.Count > 0)
                        {
                            myConn.Open();

                            try
                            {
                                log.WriteLog("Calling InsertCatalogforPerpBatch_MDB() --> Insertion in progress.", LOG0, SESSION_LOG, "");
                                for (int cntCat = 0; cntCat < dtCatTemp.Rows.Count; cntCat++)
                                {
                                    sql = "";
                                    // The column list is rebuilt for every row because [PatchName]
                                    // and [Plugin] are listed only when the row has a value for
                                    // them; an empty value leaves those columns out of the insert.
                                    sql = "INSERT INTO [Catalog_Temp] ([DateStamp], [SetNameID], [Extension], [File], [Restore], [Status], [Attributes], [Filename], [StoreMethod], [StoreName], [LongPathID], [OrigSize], [PrepSize], [PrepResult], [TrfResult], [EncryptMethod], [SubFolder], [Patch], ";

                                    if (!string.IsNullOrEmpty(dtCatTemp.Rows[cntCat]["PatchName"].ToString()))
                                    {
                                        sql = sql + "[PatchName], ";
                                    }

                                    sql = sql + "[FullPFolder], ";

                                    if (!string.IsNullOrEmpty(dtCatTemp.Rows[cntCat]["Plugin"].ToString()))
                                    {
                                        sql = sql + "[Plugin], ";
                                    }

                                    sql = sql + "[BackupLocation], [DependentFolder], [DependentSN], [ModifiedDate], [PatchResult], [LPathID], [PartialPurge], [ProcessStage])";
                                    // The VALUES list mirrors the column list, including the same
                                    // optional entries, so both lists always have the same length.
                                    sql = sql + " Values (@DateStamp, @SetNameID, @Extension, @File, @Restore, @Status, @Attributes, @Filename, @StoreMethod, @StoreName, @LongPathID, @OrigSize, @PrepSize, @PrepResult, @TrfResult, @EncryptMethod, @SubFolder, @Patch, ";

                                    if (!string.IsNullOrEmpty(dtCatTemp.Rows[cntCat]["PatchName"].ToString()))
                                    {
                                        sql = sql + "@PatchName, ";
                                    }

                                    sql = sql + "@FullPFolder, ";

                                    if (!string.IsNullOrEmpty(dtCatTemp.Rows[cntCat]["Plugin"].ToString()))
                                    {
                                        sql = sql + "@Plugin, ";
                                    }

                                    sql = sql + "@BackupLocation, @DependentFolder, @DependentSN, @ModifiedDate, @PatchResult, @LPathID, @PartialPurge, @ProcessStage)";

                                    // OleDb binds parameters by position, not by name. The
                                    // AddWithValue calls below must therefore follow the exact
                                    // order of the VALUES list, including the optional @PatchName
                                    // and @Plugin.
                                    using (OleDbCommand myCmd = new OleDbCommand(sql, myConn))
                                    {
                                        try
                                        {
                                            myCmd.Parameters.AddWithValue("@DateStamp", dtCatTemp.Rows[cntCat]["DateStamp"].ToString());

                                            // Numeric columns turn an empty value into 0; DBNull
                                            // also gives an empty string through ToString. Any
                                            // other text is converted, and a value that is not a
                                            // number throws, which skips only this row.
                                            if (dtCatTemp.Rows[cntCat]["SetNameID"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@SetNameID", 0);
                                            }
                                            else
                                            {
                                                myCmd.Parameters.AddWithValue("@SetNameID", Convert.ToInt32(dtCatTemp.Rows[cntCat]["SetNameID"].ToString()));
                                            }

                                            myCmd.Parameters.AddWithValue("@Extension", dtCatTemp.Rows[cntCat]["Extension"].ToString());
                                            myCmd.Parameters.AddWithValue("@File", dtCatTemp.Rows[cntCat]["File"].ToString());
                                            // Restore is always written as 0, whatever the source
                                            // row holds.
                                            myCmd.Parameters.AddWithValue("@Restore", 0);

                                            if (dtCatTemp.Rows[cntCat]["Status"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@Status", 0);
                                            }
                                            else
                                            {
                                                myCmd.Parameters.AddWithValue("@Status", Convert.ToInt32(dtCatTemp.Rows[cntCat]["Status"].ToString()));
                                            }

                                            myCmd.Parameters.AddWithValue("@Attributes", dtCatTemp.Rows[cntCat]["Attributes"].ToString());
                                            myCmd.Parameters.AddWithValue("@Filename", dtCatTemp.Rows[cntCat]["Filename"].ToString());

                                            if (dtCatTemp.Rows[cntCat]["StoreMethod"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@StoreMethod", 0);
                                            }
                                            else
                                            {
                                                myCmd.Parameters.AddWithValue("@StoreMethod", Convert.ToInt32(dtCatTemp.Rows[cntCat]["StoreMethod"].ToString()));
                                            }

                                            myCmd.Parameters.AddWithValue("@StoreName", dtCatTemp.Rows[cntCat]["StoreName"].ToString());

                                            if (dtCatTemp.Rows[cntCat]["LongPathID"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@LongPathID", 0);
                                            }
                                            else
                                            {
                                                myCmd.Parameters.AddWithValue("@LongPathID", Convert.ToInt32(dtCatTemp.Rows[cntCat]["LongPathID"].ToString()));
                                            }

                                            if (dtCatTemp.Rows[cntCat]["OrigSize"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@OrigSize", 0);
                                            }
                                            else
                                            {
                                                // The sizes go through Convert.ToInt64, so values
                                                // above Int32.MaxValue keep their full value; for
                                                // example, OrigSize 5368709120 is stored unchanged.
                                                myCmd.Parameters.AddWithValue("@OrigSize", Convert.ToInt64(dtCatTemp.Rows[cntCat]["OrigSize"].ToString()));
                                            }

                                            if (dtCatTemp.Rows[cntCat]["PrepSize"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@PrepSize", 0);
                                            }
                                            else
                                            {
                                                myCmd.Parameters.AddWithValue("@PrepSize", Convert.ToInt64(dtCatTemp.Rows[cntCat]["PrepSize"].ToString()));
                                            }

                                            if (dtCatTemp.Rows[cntCat]["PrepResult"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@PrepResult", 0);
                                            }
                                            else
                                            {
                                                myCmd.Parameters.AddWithValue("@PrepResult", Convert.ToInt32(dtCatTemp.Rows[cntCat]["PrepResult"].ToString()));
                                            }

                                            if (dtCatTemp.Rows[cntCat]["TrfResult"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@TrfResult", 0);
                                            }
                                            else
                                            {
                                                myCmd.Parameters.AddWithValue("@TrfResult", Convert.ToInt32(dtCatTemp.Rows[cntCat]["TrfResult"].ToString()));
                                            }

                                            if (dtCatTemp.Rows[cntCat]["EncryptMethod"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@EncryptMethod", 0);
                                            }
                                            else
                                            {
                                                myCmd.Parameters.AddWithValue("@EncryptMethod", Convert.ToInt32(dtCatTemp.Rows[cntCat]["EncryptMethod"].ToString()));
                                            }

                                            myCmd.Parameters.AddWithValue("@SubFolder", dtCatTemp.Rows[cntCat]["SubFolder"].ToString());

                                            if (dtCatTemp.Rows[cntCat]["Patch"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@Patch", 0);
                                            }
                                            else
                                            {
                                                myCmd.Parameters.AddWithValue("@Patch", Convert.ToInt32(dtCatTemp.Rows[cntCat]["Patch"].ToString()));
                                            }

                                            // This is added only when non-empty, matching the
                                            // optional column and placeholder above. Adding it
                                            // when those were left out would shift every later
                                            // value by one position.
                                            if (!string.IsNullOrEmpty(dtCatTemp.Rows[cntCat]["PatchName"].ToString()))
                                            {
                                                myCmd.Parameters.AddWithValue("@PatchName", dtCatTemp.Rows[cntCat]["PatchName"].ToString());
                                            }

                                            myCmd.Parameters.AddWithValue("@FullPFolder", dtCatTemp.Rows[cntCat]["FullPFolder"].ToString());

                                            if (!string.IsNullOrEmpty(dtCatTemp.Rows[cntCat]["Plugin"].ToString()))
                                            {
                                                myCmd.Parameters.AddWithValue("@Plugin", dtCatTemp.Rows[cntCat]["Plugin"].ToString());
                                            }

                                            myCmd.Parameters.AddWithValue("@BackupLocation", dtCatTemp.Rows[cntCat]["BackupLocation"].ToString());
                                            myCmd.Parameters.AddWithValue("@DependentFolder", dtCatTemp.Rows[cntCat]["DependentFolder"].ToString());
                                            myCmd.Parameters.AddWithValue("@DependentSN", dtCatTemp.Rows[cntCat]["DependentSN"].ToString());
                                            myCmd.Parameters.AddWithValue("@ModifiedDate", dtCatTemp.Rows[cntCat]["ModifiedDate"].ToString());

                                            if (dtCatTemp.Rows[cntCat]["PatchResult"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@PatchResult", 0);
                                            }
                                            else
                                            {
                                                myCmd.Parameters.AddWithValue("@PatchResult", Convert.ToInt32(dtCatTemp.Rows[cntCat]["PatchResult"].ToString()));
                                            }

                                            if (dtCatTemp.Rows[cntCat]["LPathID"].ToString() == "")
                                            {
                                                myCmd.Parameters.AddWithValue("@LPathID", 0);
                                            }
                                            else
                                            {
                                                myCmd.Parameters.AddWithValue("@LPathID", Convert.ToInt32(dtCatTemp.Rows[cntCat]["LPathID"].ToString()));
                                            }
                                            // PartialPurge and ProcessStage are passed as the text
                                            // read from [Catalog], with no empty-to-0 mapping.
                                            myCmd.Parameters.AddWithValue("@PartialPurge", dtCatTemp.Rows[cntCat]["PartialPurge"].ToString());
                                            myCmd.Parameters.AddWithValue("@ProcessStage", dtCatTemp.Rows[cntCat]["ProcessStage"].ToString());

                                            // execute queries...
                                            myCmd.ExecuteNonQuery();
                                        }
                                        catch (Exception exe_ex)
                                        {
                                            // A failed insert is logged and the loop continues
                                            // with the next row.
                                            log.WriteLog("Excp(InsertCatalogforPerpBatch_MDB(ExecuteNonQuery)). Err --- " + exe_ex.Message, LOG0, SESSION_LOG, "");
                                        }
                                        myCmd.Dispose();
                                    }
                                }
                            }
                            catch (Exception exe_ex)
                            {
                                log.WriteLog("Excp(InsertCatalogforPerpBatch_MDB(command)). Err --- " + exe_ex.Message, LOG0, SESSION_LOG, "");
                            }
                            finally
                            {
                                // The connection is closed even if the loop throws, and the using
                                // block disposes it again on exit.
                                myConn.Close();

                                myConn.Dispose();
                            }

                            log.WriteLog("InsertCatalogforPerpBatch_MDB() --> Insertion completed.", LOG0, SESSION_LOG, "");

                            try
                            {
                                dtCatTemp.Dispose();
                            }
                            catch (Exception ex_dt) { }

                            // True once rows were found, however many of the inserts failed.
                            return true;
                        }
                        // No batch rows were found, so nothing is inserted and the connection is
                        // never opened.
                        return false;
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(InsertCatalogforPerpBatch_MDB()). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                    return false;
                }
            }

            /// <summary>
            /// Deletes from [Catalog] every row whose ID appears in [Catalog_Temp], so it has to
            /// run after the batch was copied there; with [Catalog_Temp] empty, nothing is removed.
            /// The subquery has no SetNameID filter, so rows are matched on the ID value alone. A
            /// failed delete is only logged and still returns true; false comes only from errors
            /// such as a failed Open.
            /// </summary>
            private bool ClearCatalogforPerpBatch_MDB(string sConnString)
            {
                try
                {
                    log.WriteLog("Calling ClearCatalogforPerpBatch_MDB()...", LOG3, SESSION_LOG, "");
                    using (OleDbConnection myConn = new OleDbConnection(sConnString))
                    {
                        string sql = "";
                        sql = "Delete from [Catalog] Where [ID] in (Select [ID] from [Catalog_Temp])";

                        myConn.Open();

                        try
                        {
                            using (OleDbCommand myCmd = new OleDbCommand(sql, myConn))
                            {
                                try
                                {
                                    myCmd.ExecuteNonQuery();
                                }
                                catch (Exception exe_ex)
                                {
                                    log.WriteLog("Excp(ClearCatalogforPerpBatch_MDB(ExecuteNonQuery)). Err --- " + exe_ex.Message, LOG0, SESSION_LOG, "");
                                }
                                myCmd.Dispose();
                            }
                        }
                        catch (Exception exe_ex)
                        {
                            log.WriteLog("Excp(ClearCatalogforPerpBatch_MDB(command)). Err --- " + exe_ex.Message, LOG0, SESSION_LOG, "");
                        }
                        finally
                        {
                            // Close and Dispose run even when the command fails, and the using
                            // block then disposes the connection again.
                            myConn.Close();
                            myConn.Dispose();
                        }
                    }
                    log.WriteLog("ClearCatalogforPerpBatch_MDB() --> Deletion completed.", LOG0, SESSION_LOG, "");

                    return true;
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(ClearCatalogforPerpBatch_MDB()). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                    return false;
                }
            }

            /// <summary>
            /// Reads every [Catalog_Temp] row of the current set in ID order, with no batch limit.
            /// The returned table may be null or empty. Like GetCatalogRecordsforBatch, it
            /// overwrites the shared sQuery field.
            /// </summary>
            private DataTable GetCatalogTempRecordsforBatch(string sConnString)
            {
                log.WriteLog("Calling GetCatalogTempRecordsforBatch()...", LOG3, SESSION_LOG, "");
                DataTable dtCatalogTemp = new DataTable();
                dtCatalogTemp = null;
                try
                {
                    sQuery = "SELECT * FROM [Catalog_Temp] WHERE [SetNameID] = " + BackupSet_Info.SetNameID + " ORDER BY [ID]";

                    dtCatalogTemp = getDataforBatch_OLDB(sQuery, "Catalog_Temp", sConnString);
                    if (dtCatalogTemp != null && dtCatalogTemp.Rows.Count > 0)
                    {
                        log.WriteLog("GetCatalogTempRecordsforBatch () --> dtCatTemp.Rows.Count - " + dtCatalogTemp.Rows.Count.ToString(), LOG0, SESSION_LOG, "");
                    }
                    else
                    {
                        log.WriteLog("GetCatalogTempRecordsforBatch () --> dtCatTemp.Rows.Count - 0", LOG0, SESSION_LOG, "");
                    }
                    return dtCatalogTemp;
                }
                catch (Exception ex)
                {
                    log.WriteLog("Error in GetCatalogTempRecordsforBatch(). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                    return dtCatalogTemp;
                }
            }

            /// <summary>
            /// Empties [Catalog_Temp] for all sets in the database named by sConnString. As in
            /// ClearCatalogforPerpBatch_MDB, a failed DELETE is only logged and true is still
            /// returned.
            /// </summary>
            private bool ClearCatalogTempforTranspBatch_MDB(string sConnString)
            {
                try
                {
                    using (OleDbConnection myConn = new OleDbConnection(sConnString))
                    {
                        string sql = "";
                        sql = "Delete from [Catalog_Temp]";

                        // Open sits outside the inner try, so a failure here reaches the outer
                        // handler and returns false.
                        myConn.Open();

                        try
                        {
                            using (OleDbCommand myCmd = new OleDbCommand(sql, myConn))
                            {
                                try
                                {
                                    myCmd.ExecuteNonQuery();
                                }
                                catch (Exception exe_ex)
                                {
                                    log.WriteLog("Excp(ClearCatalogTempforTranspBatch_MDB(ExecuteNonQuery)). Err --- " + exe_ex.Message, LOG0, SESSION_LOG, "");
                                }
                                myCmd.Dispose();
                            }
                        }
                        catch (Exception exe_ex)
                        {
                            log.WriteLog("Excp(ClearCatalogTempforTranspBatch_MDB(command)). Err --- " + exe_ex.Message, LOG0, SESSION_LOG, "");
                        }
                        finally
                        {
                            myConn.Close();
                            myConn.Dispose();
                        }
                    }
                    return true;
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(ClearCatalogTempforTranspBatch_MDB()). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                    return false;
                }
            }

        }
}
