/*
 * Holds the shared static state of the Manager partial class and a few catalog and file helpers
 * used during restores. The state covers reference and log paths, Restore All batching, resume and
 * retry counters, database connection settings, Exchange credentials, and redirection choices,
 * some exposed through pass-through static properties. MoveLongPathFileToDest relocates a file for
 * the current restore item (cCurrRestore) from its temporary name to a destination chosen from
 * RestoreLocation, a passed-in folder, or the original path, using long-path file APIs.
 * ResetMarkedFile and UpdateFailedStatus each run a single-row UPDATE on the Catalog table,
 * through OleDb or SqlClient depending on DBType, and bump a running counter. AddColumnToTable,
 * UpdateFieldsWithDefault and CheckColumnExists handle table schema and bulk values, and Set_Names
 * is a plain holder for a set's ID, name and status.
 */
using System;
using System.Data;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Forms;
using ADODB;
using Microsoft.Win32;
using Microsoft.VisualBasic.CompilerServices;

namespace Restore.UIControls
{
    public partial class Manager
    {
        /// <summary>
        /// Every field declared here is static, so one value is shared by all Manager instances and
        /// lasts across restores until some code resets it.
        /// </summary>
        private static string strRefPath = null;
        private static string strPatchRefPath = null;
        private static string strLog = null;
        private static int intLogLevel = 0;
        private static bool bProcessCancelled = false;
        private static bool bCanClose = false;
        private static string sStsAdmTool = null;
        private static bool bWss2 = false;
        private static bool bSPNewRestore = false;
        private static string sSPSqlInstance = null;
        private static string sSPSqlUsername = null;
        private static string sSPSqlPassword = null;
        private static string sSPRestoreSite = null;
        private static bool bResumeRestore = false;
        #region "RAW Path Details"
        private static  string DPathNew = "";
        private static  string DPathTemps = "";
        private static  string strDFName = "";
        private static  string strDFleName = "";
        private static  string DTLoc = "";

        private static  string LPBSID = "";
        private static  string LPID = "";

        /// <summary>
        /// Created once when the type's static fields are initialized, so every caller sees and
        /// changes the same table instance.
        /// </summary>
        private static  DataTable dsDTempPath = new DataTable();
        private static string strDisAES256 = "";
        // 'AES 256bit disable flag
        public static string strHaveDiskPath = "";
        public static bool bSReConnect = true;

        public static string strVMBackupPath = "";
        public static bool bSIsVMBackup = false;
        public static string strVMFilePath = "";

        public static string strHVBackupPath = "";
        public static bool bSIsHVBackup = false;
        public static string strHVFilePath = "";

        public static string iniConfigDBpath = "";
        public static string iniConfigDBLoca = "";
        public static bool bSIsConfigDB = false;

        /// <summary>
        /// Both counters start at zero and are only incremented by successful updates in the
        /// helpers below, so they total across calls unless reset elsewhere.
        /// </summary>
        private static int iRStatusUpdateCount = 0;
        private static int iRestored_DB_UpdateCount = 0;
		
		private static string sBkupSetUp_INI_Path = "";
        private static string sRES_FileSearch = "";        
        private static string sRES_SetName = "";
        private static int iRES_SetNameID = 0;
        private static string sRES_BackupLoc = "";
        private static string sRES_BackupLocPath = "";
        private static string sRES_RestorePath = "";
        private static string sRES_LOGFileName = "";
        private static int iTotal_Files_Selected = 0;
        private static double dblTotal_Bytes_Selected = 0;
        private static int iRestore_Done_Count = 0;
        private static double dblRestore_Done_Bytes = 0;
        private static int iRestore_Error_Count = 0;
        private static double dblNot_Restored_Bytes = 0;
        private static double dblColl_Removed_Bytes = 0;
        private static bool bRES_OMRV = false;
        private static bool bRES_NTFS = false;
        private static bool bRES_Show_NTFS = false;
        private static TimeSpan tsRES_ElapsedTime = new TimeSpan();
		private static string sSQLServiceName = "";
		private static bool bForceRestart = false;
        private static bool bFRestart = false;
        private static int iForceRestart_Limit = 0;
        private static string sDateSearch = "";
        /// <summary>
        /// DateTime.Now is read once, when the static fields are initialized, so dtDateFrom and
        /// dtDateTo hold that moment rather than the time they are later read.
        /// </summary>
        private static System.DateTime dtDateFrom = System.DateTime.Now;
        private static System.DateTime dtDateTo = System.DateTime.Now;
        private static bool bRUN_Via_SourceCode = false;
        private static bool bRESTORE_COMPLETED = false;
        private static bool bRESTORE_COMPLETED_WITH_ERRORS = false;
        private static string sCLIENT_PATH = "";
        /// <summary>
        /// The section name is a plain mutable static string, so it stays "ForceRestart" only until
        /// other code assigns it.
        /// </summary>
        private static string sForceRestart_SectionName = "ForceRestart";
        #endregion
		
        #region "Enhanced -- Variable Declarations"
        public static bool bEnhanced = true;
        private static int iGrid_PageSize = 0;
        private static string sFunction = "";
        private static string sFilters_Filename = "";
        private static bool bIsPlugIn_BackupSet = false;
        private static string sFilters_Date = "";
        private static string sFilters_SetName = "";
        private static string sFilters_BkupLoc = "";
        private static bool bSKIP_SERVER_AUTH = false;
        private static bool bENH_Batch = false;
        private static bool bAdjust_Counters = false;
        private static bool bGridEventsInProgress = false;
        private static bool bGrid_ProcessA = false;
        private static bool bGrid_ProcessB = false;
        private static bool bGrid_RowClick = false;
        private static bool bENH_LoadNextBatch = false;
        /// <summary>
        /// Both flags start true, so until batching code changes them the current batch counts as
        /// both the first and the last one.
        /// </summary>
        private static bool bENH_FirstBatch = true;
        private static bool bENH_LastBatch = true;
        private static string sRestore_Complete_Status = "";
        private static string sENH_Status = "";
        private static int iGrid_BatchSize = 0;
        private static int iCounter_colRemoved = 0;
        private static int iNullCounter_Extract = 0;
        private static int iNullCounter_Download = 0;
        /// <summary>
        /// The batch size defaults to 10000; since the field is not readonly, any code in Manager
        /// may reassign it.
        /// </summary>
        private static int iENH_Batch_Size = 10000;
        private static int iENH_Current_Batch = 0;
        private static int iFolders_Count = 0;
        private static long iENH_Total_Files_Count = 0;
        private static long iRestored_Count = 0;
        private static string sENH_Total_Bytes_Count = "";
        private static bool bENH_DownloadDone = false;
        private static bool bENH_RestoreAll = false;
        private static string sENH_StatusMsg = "";
        private static string sENH_SubStatus = "";
        private static string sHaveADiskLoc_RestoreAll = string.Empty;
        private static string sBkupLoc_RestoreAll = string.Empty;
        private static bool bENH_LoadingFiles = false;
        private static bool bENH_ResumeRestore = false;
        private static bool bExch2010 = false;
        private static bool bExch2013 = false;
        private static bool bExch2016 = false;
        private static bool bExch2007 = false;
        private static bool bDEVLog = false;
        /// <summary>
        /// The members are numbered 0 to 3 in declared order, so a level can be compared or cast as
        /// an int.
        /// </summary>
        public enum Log_Level
        {
            Log_Standard = 0,
            Log_Detailed = 1,
            Log_Verbose = 2,
            Log_Trace = 3
        }
        /// <summary>
        /// These public static tables are created empty at type initialization and shared with any
        /// code outside Manager that can reach them.
        /// </summary>
        public static DataTable objds256 = new DataTable();
        public static DataTable objdsTempPath = new DataTable();
        public static DataTable dtNTFSPermission = new DataTable();
        #endregion

        #region "Exchange Changes"
        private static string sExchangeUsername = "";
        private static string sExchangePassword = "";
        private static string sExchangeServerName = "";
        private static bool bExchangeExchDn = false;
        #endregion

        #region "2ViewRestore Changes"
        private static bool bRefreshFolders = false;
        private static bool bUpdateInProgress = false;
        private static string sredirectdisplay_text = string.Empty;
        #endregion

        #region "BMR"
        private static bool bTVChecked = false;
        #endregion

        #region "Restore All Enhanced"
        /// <summary>
        /// No initializer is given, so the field starts as false, the default for bool.
        /// </summary>
        private static bool b64Bit;
        public static bool bBlockingDecryption = false;
        public static bool bSysStateRestoreCompleted = false;
        private static string sApplicPath = string.Empty;
        private static bool bIsBatch = false;
        private static string sSelectedBatch = "";
        #endregion

        #region "BMR"
        private static string strIniBMRSPath = null;
        private static string strIsDevLog = string.Empty;
        #endregion

        #region "SQL INI FILE VARS"
        private static int iDBType = 0; // 0. MS Access , 1. SQL
        private static string sDBPath = string.Empty;
        private static string sConnString = string.Empty;

        private static string sDBServer = string.Empty;
        private static string sDBName = string.Empty;
        private static string sDBUser = string.Empty;
        private static string sDBPass = string.Empty;
        private static string sVERSION = string.Empty;
        private static bool bSQLRedirectLoc = false;
        #endregion

        #region "Restore All"
        private static bool bRestoreAll = false;
        private static bool bCheckResMarkedFile = false;

        private static int intBSize = 0;
        private static double dblRestoreSize = 0;
        private static double dblRestoredSize = 0;
        private static double dblNotRestoredSize = 0;
        private static double dblRestoreCount = 0;
        private static double dblRestoreDoneCount = 0;
        private static double dblRestoreErrorCount = 0;
        private static double dblSizeMismatchCount = 0;
        private static double dblRetrydwdCount = 0;
        #endregion


        #region "Resume Restore All || Retry -- Full"
        private static bool bIsFinalBatch = false;
        private static bool bResumeRestoreAll = false;
        private static bool bIsResumeRestoreAll = false;
        private static double dblraFilesSelected = 0;
        private static double dblraBytesSelected = 0;
        private static double dblAllraFilesSelected = 0;
        private static double dblAllraBytesSelected = 0;
        private static double dblAllraFilesRestored = 0;
        private static double dblAllraFilesNotRestored = 0;
        private static double dblAllraFilesBatchRestored = 0;
        private static double dblAllraFilesNotBatchRestored = 0;
        private static bool bIsRetryRestoreAll = false;
        private static bool bIsRestoreAllFinalBatch = false;
        #endregion

        #region "Retry Property"
            private static bool  bRetryFailedFiles = false;
        #endregion

        #region "Standard Restore UI Variables"
        private static bool bIsRestoreAll = false;
        #endregion
        private static string sStatusMessage = string.Empty;
        /// <summary>
        /// A plain pass-through to sStatusMessage with no checks; because it is static, the last
        /// value written is what every reader gets.
        /// </summary>
        public static string StatusMessage
        {
            get { return sStatusMessage; }
            set { sStatusMessage = value; }
        }
            
        #region "New Redirection Concept"
            /// <summary>
            /// Fields with no access modifier are private in a class, so outside code reaches these
            /// only through the public static properties that follow.
            /// </summary>
            static string sResumeMask = string.Empty;
            static int iSetNameIndex = 0;
            static string sSetNameText = "";
            static string sRedirectLoc_RestoreAll = string.Empty;
            static bool bStart_RestoreAll = false;
            static short cmbDate_Index_RA = 0;
            /// <summary>
            /// Like dtDateFrom, these take DateTime.Now once at static initialization until the
            /// dtpFrom and dtpTo setters replace them.
            /// </summary>
            static System.DateTime dtpFrom_RA = System.DateTime.Now;
            static System.DateTime dtpTo_RA = System.DateTime.Now;

            public static string ResumeMask
            { 
                get { return sResumeMask; }
                set { sResumeMask = value; }
            }

            public static int selected_SetNameIndex
            {
                get { return iSetNameIndex; }
                set { iSetNameIndex = value; }
            }

            public static string selected_SetNameText
            {
                get { return sSetNameText; }
                set { sSetNameText = value; }
            }

            public static string RedirectLoc_RestoreAll
            {
                get { return sRedirectLoc_RestoreAll; }
                set { sRedirectLoc_RestoreAll = value; }
            }

            public static bool Start_RestoreAll
            {
                get { return bStart_RestoreAll; }
                set { bStart_RestoreAll = value; }
            }

            public static short Date_Index_RA
            {
                get { return cmbDate_Index_RA; }
                set { cmbDate_Index_RA = value; }
            }

            public static System.DateTime dtpFrom
            {
                get { return dtpFrom_RA; }
                set { dtpFrom_RA = value; }
            }

            public static System.DateTime dtpTo
            {
                get { return dtpTo_RA; }
                set { dtpTo_RA = value; }
            }
        #endregion

        #region "Restore All - NEW FUNCTIONS"

        #region "Restore All -- SQL"

        #region "Generic Update Query Functions"

        /// <summary>
        /// Does work only when cCurrRestore.LPathID is positive; otherwise it returns at once. It
        /// moves the file named by cCurrRestore.FileName to a destination built from
        /// RestoreLocation, strNewDest or cCurrRestore.File, creating missing folders, copying and
        /// then deleting the source. All exceptions are logged under one of three tags at level 0,
        /// so the method never throws to its caller.
        /// </summary>
        private void MoveLongPathFileToDest(string strNewDest)
        {
            try
            {
                if (cCurrRestore.LPathID > 0)
                {
                    string strOrigFile = "", strOrigerFile = "";
                    string strDPath = "", strOrgDirPath = "";
                    try
                    {
                        WriteLog("LPathID - " + cCurrRestore.LPathID);
                        WriteLog("FileName - " + cCurrRestore.FileName);
                        WriteLog("File - " + cCurrRestore.File);

                        // File is logged as the original path and FileName as the temporary path;
                        // the rest of the method relies on that split.
                        strOrigFile = cCurrRestore.File;
                        strOrigerFile = cCurrRestore.FileName;
                        WriteLog("OrigFilepath - " + strOrigFile);// Should be original filepath
                        WriteLog("TempFilePath - " + strOrigerFile);// Should be temp path

                        WriteLog("RestoreLocation - " + RestoreLocation);
                        WriteLog("NewDest - " + strNewDest);
                        // If strNewDest is exactly the folder of the temporary file, including the
                        // trailing backslash, it is cleared, so the file goes back to its original
                        // path unless RestoreLocation is set. For example, a FileName of
                        // T:\tmp\a.txt and a strNewDest of T:\tmp\ clear strNewDest.
                        if (strNewDest == strOrigerFile.Substring(0, strOrigerFile.LastIndexOf(@"\") + 1))
                        {
                            strNewDest = "";
                        }

                        // RestoreLocation takes precedence over strNewDest, and the original path
                        // is used only when both are empty. Substring(3) drops the first three
                        // characters of File, so C:\Data\a.txt contributes Data\a.txt, which is
                        // appended after the AppendBS result.
                        if (!string.IsNullOrEmpty(RestoreLocation))
                        {
                            strDPath = AppendBS(RestoreLocation) + cCurrRestore.File.Substring(3);
                            
                        }
                        else if (!string.IsNullOrEmpty(strNewDest))
                        {
                            strDPath = AppendBS(strNewDest) + cCurrRestore.File.Substring(3);                            
                        }
                        else
                        {
                            strDPath = strOrigFile;
                        }
                                               
                        // Everything before the last backslash is the target folder. A path with
                        // no backslash makes Substring get a length of -1 and throw, which the
                        // outer catch logs as LP Call-2.
                        strOrgDirPath = strDPath.Substring(0, strDPath.LastIndexOf(@"\"));

                        WriteLog("DestPath - " + strDPath);
                        WriteLog("DestDir - " + strOrgDirPath);
                        if (!Microsoft.Experimental.IO.LongPathDirectory.Exists(strOrgDirPath))
                        {
                            string sCall = "";
                            // Folders are built one level at a time by adding each segment plus a
                            // backslash. For D:\Restore\Data the checks run on D:\, then
                            // D:\Restore\, then D:\Restore\Data\, and only the levels that are
                            // missing get created.
                            foreach (string dir in strOrgDirPath.Split(@"\"[0]))
                            {
                                sCall += dir + @"\";
                                if (!Microsoft.Experimental.IO.LongPathDirectory.Exists(sCall))
                                {
                                    Microsoft.Experimental.IO.LongPathDirectory.Create(sCall);
                                }
                            }
                        }


                        // The copy and delete act as a move. An existing destination file is
                        // deleted first, the copy is made with overwrite set, and the temporary
                        // source is removed only after the copy succeeds.
                        if (Microsoft.Experimental.IO.LongPathFile.Exists(strOrigerFile))
                        {
                            try
                            {
                                if (Microsoft.Experimental.IO.LongPathFile.Exists(strDPath)) Microsoft.Experimental.IO.LongPathFile.Delete(strDPath);
                                Microsoft.Experimental.IO.LongPathFile.Copy(cCurrRestore.FileName, strDPath, true);
                                if (Microsoft.Experimental.IO.LongPathFile.Exists(cCurrRestore.FileName)) Microsoft.Experimental.IO.LongPathFile.Delete(cCurrRestore.FileName);
                            }
                            catch (Exception ex)
                            {
                                WriteLog("Excp(LP Call-1) - " + ex.Message,0);
                            }
                        }
                        else
                        {
                            // If the temporary file is missing, the code instead looks for the
                            // same file name, as returned by FileNameOnly, inside strNewDest as it
                            // stands after the clearing above, and moves that file to the same
                            // destination.
                            string strTestLoc = AppendBS(strNewDest) + FileNameOnly(cCurrRestore.FileName);
                            WriteLog("TestLoc - " + strTestLoc);
                            if (Microsoft.Experimental.IO.LongPathFile.Exists(strTestLoc))
                            {
                                if (Microsoft.Experimental.IO.LongPathFile.Exists(strDPath)) Microsoft.Experimental.IO.LongPathFile.Delete(strDPath);
                                Microsoft.Experimental.IO.LongPathFile.Copy(strTestLoc, strDPath, true);
                                if (Microsoft.Experimental.IO.LongPathFile.Exists(strTestLoc)) Microsoft.Experimental.IO.LongPathFile.Delete(strTestLoc);
                            }
                        }

                    }
                    catch (Exception ex)
                    {
                        WriteLog("Excp(LP Call-2) - " + ex.Message,0);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLog("Excp(LP Call-3) - " + ex.Message,0);
            }
        }

        /// <summary>
        /// Sets the Restore column back to 0 for one Catalog row, chosen by the MDB or MSSQL branch
        /// of DBType. The return value is true when the last attempt ran its command without
        /// throwing, even if no row matched. Each attempt that changes at least one row adds one to
        /// Restored_DB_UpdateCount.
        /// </summary>
        private bool ResetMarkedFile(long lngFileID)
        {
            WriteLog("CALLING ResetMarkedFile()...");

            bool bReturn = false;
            string sQry = "";
            int iRes = 0;
            int iCurrCount = 0;

            // The loop runs at most twice. A second attempt happens only when the first one
            // affected zero rows, whether because no row matched, the command threw, or DBType was
            // neither MDB nor MSSQL. After two passes iCurrCount is 2, which ends the loop
            // whatever the result.
            do
            {
                try
                {
                    // The ID is concatenated straight into the SQL text, and the same statement
                    // string serves both providers.
                    sQry = "UPDATE [Catalog] Set [Restore] = 0 Where [ID] = " + lngFileID;
                    WriteLog("QUERY - " + sQry);

                    iCurrCount++;
                    if (DBType == eDataBaseType.MDB)
                    {

                        try
                        {
                            using (System.Data.OleDb.OleDbConnection dbConn2 = new System.Data.OleDb.OleDbConnection(ConnString))
                            {
                                System.Data.OleDb.OleDbCommand objCmd = new System.Data.OleDb.OleDbCommand(sQry, dbConn2);
                                // A CommandTimeout of 0 means ADO.NET waits with no time limit for
                                // the update to finish.
                                objCmd.CommandTimeout = 0;

                                dbConn2.Open();

                                iRes = objCmd.ExecuteNonQuery();
                                if (iRes > 0)
                                    Restored_DB_UpdateCount++;

                                // The count is logged with level argument 4 only once at least one
                                // update has succeeded in this process.
                                if (Restored_DB_UpdateCount > 0)
                                    WriteLog("Restored_DB_UpdateCount - " + Restored_DB_UpdateCount, 4);

                                bReturn = true;
                                dbConn2.Close();
                                objCmd = null;
                            }
                        }
                        catch (System.Exception excp)
                        {
                            WriteLog("Excp(ResetMarkedFile) - " + excp.Message);
                            bReturn = false;
                        }
                    }
                    else if (DBType == eDataBaseType.MSSQL)
                    {
                        try
                        {
                            using (System.Data.SqlClient.SqlConnection dbConn2 = new System.Data.SqlClient.SqlConnection(ConnString))
                            {
                                System.Data.SqlClient.SqlCommand objCmd = new System.Data.SqlClient.SqlCommand(sQry, dbConn2);
                                objCmd.CommandTimeout = 0;

                                dbConn2.Open();

                                iRes = objCmd.ExecuteNonQuery();
                                if (iRes > 0)
                                    Restored_DB_UpdateCount++;


                                if (Restored_DB_UpdateCount > 0)
                                    WriteLog("Restored_DB_UpdateCount - " + Restored_DB_UpdateCount, 4);

                                bReturn = true;
                                dbConn2.Close();
                                objCmd = null;
                            }
                        }
                        catch (System.Exception excp)
                        {
                            WriteLog("Excp(ResetMarkedFile) - " + excp.Message);
                            bReturn = false;
                        }
                    }
                }
                catch (System.Exception)
                {
                    bReturn = false;
                }
            } while (iRes == 0 && iCurrCount == 1);

            // iRes is the row count from the last attempt, so the log shows 0 both when no row
            // matched and when the command failed.
            WriteLog("File(" + lngFileID + ") Unmarked - " + iRes);
            return bReturn;



        }

        /// <summary>
        /// Sets RStatus to 1 for a single Catalog row in one attempt with no retry, using the same
        /// provider choice and counting as ResetMarkedFile but adding to RStatusUpdateCount. It
        /// returns true when the command ran without an exception, even if zero rows were affected,
        /// and false when it threw or when DBType matched neither branch.
        /// </summary>
        public static bool UpdateFailedStatus(long lngFileID)
        {
            WriteLog("CALLING UpdateFailedStatus()...");

            bool bReturn = false;
            string sQry = "";
            int iRes = 0;
            try
            {
                sQry = "UPDATE [Catalog] SET [RStatus] = 1 Where [ID] = " + lngFileID;
                WriteLog("QUERY - " + sQry);

                if (DBType == eDataBaseType.MDB)
                {
                    try
                    {
                        using (System.Data.OleDb.OleDbConnection dbConn2 = new System.Data.OleDb.OleDbConnection(ConnString))
                        {
                            System.Data.OleDb.OleDbCommand objCmd = new System.Data.OleDb.OleDbCommand(sQry, dbConn2);
                            objCmd.CommandTimeout = 0;

                            dbConn2.Open();

                            iRes = objCmd.ExecuteNonQuery();
                            if (iRes > 0)
                                RStatusUpdateCount++;

                            if (RStatusUpdateCount > 0)
                                WriteLog("RStatusUpdateCount - " + RStatusUpdateCount, 4);

                            bReturn = true;
                            dbConn2.Close();
                            objCmd = null;

                        }
                    }
                    catch (System.Exception excp)
                    {
                        WriteLog("Excp(UpdateFailedStatus) - " + excp.Message);
                        bReturn = false;
                    }
                }
                else if (DBType == eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (System.Data.SqlClient.SqlConnection dbConn2 = new System.Data.SqlClient.SqlConnection(ConnString))
                        {
                            System.Data.SqlClient.SqlCommand objCmd = new System.Data.SqlClient.SqlCommand(sQry, dbConn2);
                            objCmd.CommandTimeout = 0;

                            dbConn2.Open();

                            iRes = objCmd.ExecuteNonQuery();
                            if (iRes > 0)
                                RStatusUpdateCount++;

                            if (RStatusUpdateCount > 0)
                                WriteLog("RStatusUpdateCount - " + RStatusUpdateCount, 4);

                            bReturn = true;
                            dbConn2.Close();
                            objCmd = null;

                        }
                    }
                    catch (System.Exception excp)
                    {
                        WriteLog("Excp(UpdateFailedStatus) - " + excp.Message);
                        bReturn = false;
                    }

                }
            }
            catch (System.Exception)
            {
                bReturn = false;
            }

            return bReturn;
        }

        /// <summary>
        /// Adds one column to a table, using MDBType for the OleDb branch and SQLType otherwise.
        /// Any DBType other than MDB takes the SqlClient path, unlike the single-row updates above,
        /// which test for MSSQL explicitly.
        /// </summary>
        public static int AddColumnToTable(string TableName, string FieldName, string MDBType, string SQLType)
        {
            int Result = 0;
            string strQuery = "";
            string strAccessQuery = "";
            try
            {
                // Both statements are built up front and only the one matching DBType is run.
                // TableName is bracketed, while FieldName and the type text are inserted as given.
                strQuery = "ALTER TABLE [" + TableName + "] ADD " + FieldName + " " + SQLType;
                strAccessQuery = "ALTER TABLE [" + TableName + "] ADD " + FieldName + " " + MDBType;

                if (DBType == eDataBaseType.MDB)
                {
                    System.Data.OleDb.OleDbConnection objConn = new System.Data.OleDb.OleDbConnection();
                    objConn.ConnectionString = ConnString;
                    objConn.Open();
                    System.Data.OleDb.OleDbCommand objCmd = new System.Data.OleDb.OleDbCommand();
                    objCmd = new System.Data.OleDb.OleDbCommand(strAccessQuery, objConn);
                    objCmd.CommandTimeout = 0;
                    try
                    {
                        // An error from the ALTER itself, such as a column that already exists, is
                        // swallowed here, so Result keeps the 0 it started with and the connection
                        // is still closed.
                        Result = objCmd.ExecuteNonQuery();
                    }
                    catch (Exception)
                    {
                    }
                    objCmd.Dispose();
                    objConn.Close();
                    objConn.Dispose();
                }
                else
                {

                    System.Data.SqlClient.SqlConnection objConn = new System.Data.SqlClient.SqlConnection();
                    objConn.ConnectionString = ConnString;
                    objConn.Open();
                    System.Data.SqlClient.SqlCommand objCmd = new System.Data.SqlClient.SqlCommand();
                    objCmd = new System.Data.SqlClient.SqlCommand(strQuery, objConn);
                    objCmd.CommandTimeout = 0;
                    try
                    {
                        Result = objCmd.ExecuteNonQuery();
                    }
                    catch (Exception)
                    {
                    }
                    objCmd.Dispose();
                    objConn.Close();
                    objConn.Dispose();
                }
            }
            catch (Exception excp)
            {
                // Only failures before or after the execute reach this catch, such as a connection
                // that cannot open. These set Result to 1 whenever the exception has a non-empty
                // message, so a caller sees 1 for such failures and 0 for a swallowed ALTER error.
                if (excp.Message == "")
                    Result = 0;
                else
                    Result = 1;
            }
            return Result;
        }

        /// <summary>
        /// Sets FieldName to Value on every row of TableName, because the statement has no WHERE
        /// clause. It returns the number of rows affected, for example 5 for a five-row table, and
        /// 0 if the command or the connection fails, since every exception is swallowed.
        /// </summary>
        public static int UpdateFieldsWithDefault(string TableName, string FieldName, int Value)
        {
            int Result = 0;
            string strQuery = "";
            try
            {
                // Value is an int and is concatenated as its decimal text, so the statement writes
                // a numeric literal into the column.
                strQuery = "UPDATE [" + TableName + "] SET [" + FieldName + "] = " + Value;

                if (DBType == eDataBaseType.MDB)
                {
                    System.Data.OleDb.OleDbConnection objConn = new System.Data.OleDb.OleDbConnection();
                    objConn.ConnectionString = ConnString;
                    objConn.Open();
                    System.Data.OleDb.OleDbCommand objCmd = new System.Data.OleDb.OleDbCommand();
                    objCmd = new System.Data.OleDb.OleDbCommand(strQuery, objConn);
                    objCmd.CommandTimeout = 0;
                    try
                    {
                        Result = objCmd.ExecuteNonQuery();
                    }
                    catch
                    {
                    }
                    objCmd.Dispose();
                    objConn.Close();
                    objConn.Dispose();
                }
                else
                {
                    System.Data.SqlClient.SqlConnection objConn = new System.Data.SqlClient.SqlConnection();
                    objConn.ConnectionString = ConnString;
                    objConn.Open();
                    System.Data.SqlClient.SqlCommand objCmd = new System.Data.SqlClient.SqlCommand();
                    objCmd = new System.Data.SqlClient.SqlCommand(strQuery, objConn);
                    objCmd.CommandTimeout = 0;
                    try
                    {
                        Result = objCmd.ExecuteNonQuery();
                    }
                    catch
                    {
                    }
                    objCmd.Dispose();
                    objConn.Close();
                    objConn.Dispose();
                }
            }
            catch (Exception)
            {
            }
            return Result;
        }
        #endregion

        /// <summary>
        /// Returns true if any column of dTable has exactly colName as its name, using
        /// case-sensitive ordinal string equality. The loop keeps going after a match, which does
        /// not change the result. A null table throws inside the try, and the catch then yields
        /// false.
        /// </summary>
        public static bool CheckColumnExists(System.Data.DataTable dTable, string colName)
        {
            bool bRes = false;
            try
            {
                // A row count is never negative, so this test passes even for an empty table, and
                // the columns are checked whether or not the table has rows.
                if (dTable.Rows.Count >= 0)
                {
                    foreach (System.Data.DataColumn col in dTable.Columns)
                    {
                        if (col.ColumnName == colName)
                        {
                            bRes = true;
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            return bRes;
        }
        #endregion

        #endregion
    }

    #region "Set_Names"
    /// <summary>
    /// A plain data holder with auto-properties for a set's numeric ID, its name and a short
    /// restore status. Nothing in this class checks or limits these values.
    /// </summary>
    public class Set_Names
    {
        public long SetID { get; set; }
        public string SetName { get; set; }
        public short RestoreStatus { get; set; }

        /// <summary>
        /// The constructor copies its three arguments straight into the properties, with no check
        /// for a null name or for the status range.
        /// </summary>
        public Set_Names(long lngSetID, string sName, short iStatus)
        {
            this.SetID = lngSetID;
            this.SetName = sName;
            this.RestoreStatus = iStatus;
        }
    }
    #endregion
}
