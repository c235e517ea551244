/*
 * Moves backup files to a server and keeps the status and counters that callers poll while it
 * runs. The property accessors expose settings and tallies kept in fields of the partial class.
 * FileTransfer chooses one of three transfer routines for a file and steps TransferStatus and
 * TransferProgress through its stages. TransferBatchProcess starts a background thread that runs
 * StartBatchTransfer, which first registers a session with the server and then merges a batch
 * database's catalog into the main store, either SQL Server or a Jet database. The other helpers
 * read Catalog_Temp and Preferences, set ProcessStage on Catalog rows, clear the Archive
 * attribute, decrypt stored strings and look for running processes. Verbose tracing is written
 * only when strNpLog is "True" or "Trans", while exceptions are logged in every case, and most
 * methods return false or an empty table instead of letting an exception escape.
 */
using System;

using System.Data;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.IO;
using System.Net.NetworkInformation;
using System.Text.RegularExpressions;
using System.Threading;
using Dart.PowerTCP.Ftp;
using CryptoSysAPI;
using System.Diagnostics;


namespace VelreVel
{
    public partial class TransferLibrary
    {
        /// <summary>
        /// Maximum log size. TransferBatchProcess and StartBatchTransfer copy it into lngLogSize
        /// before they write to the log, so set it before starting a batch.
        /// </summary>
        public long ST_LogSize
        {
            get { return mlngLogSize; }
            set { mlngLogSize = value; }
        }

        /// <summary>
        /// Server-side login record id. StartBatchTransfer fills it from the session ini only when
        /// it is blank, so a non-blank value skips the session handshake.
        /// </summary>
        public string ST_LoginRcdID
        {
            get
            {
                return sLoginRcdID;
            }
            set
            {
                sLoginRcdID = value;
            }
        }
        /// <summary>
        /// Folder for the transfer log. When it is non-empty, StartBatchTransfer points strLog at
        /// Transfer.log inside it; when it is null or empty, strLog keeps its current value.
        /// </summary>
        public string ST_LOGFolder
        {
            get
            {
                return sLOGFolder;
            }
            set
            {
                sLOGFolder = value;
            }
        }
        /// <summary>
        /// When true, StartBatchTransfer also reads the batch's Catalog_Temp rows once the primary
        /// catalog insert succeeds.
        /// </summary>
        public bool ST_BitBackup
        {
            get
            {
                return bBitBackup;
            }
            set
            {
                bBitBackup = value;
            }
        }
        public bool ST_EnableTrace
        {
            get
            {
                return bEnableTrace;
            }
            set
            {
                bEnableTrace = value;
            }
        }
        public bool ST_OverrideHS
        {
            get
            {
                return bOverrideHS;
            }
            set
            {
                bOverrideHS = value;
            }
        }
        public bool ST_VerifyEach
        {
            get
            {
                return bVerifyEach;
            }
            set
            {
                bVerifyEach = value;
            }
        }
        public bool ST_VerifyBaseFileinServer
        {
            get
            {
                return bVerifyBaseFileinServer;
            }
            set
            {
                bVerifyBaseFileinServer = value;
            }
        }
        public bool ST_VerifyFileinServer
        {
            get
            {
                return bVerifyFileinServer;
            }
            set
            {
                bVerifyFileinServer = value;
            }
        }
        public string ST_FileExt
        {
            get
            {
                return sFileExt;
            }
            set
            {
                sFileExt = value;
            }
        }
        public bool ST_WKey
        {
            get
            {
                return bWKey;
            }
            set
            {
                bWKey = value;
            }
        }
        public string ST_TransferProgress
        {
            get
            {
                return sTransferProgress;
            }
            set
            {
                sTransferProgress = value;
            }
        }
        public int ST_IntegrityMaxRetry
        {
            get
            {
                return intIntegrityMaxRetry;
            }
            set
            {
                intIntegrityMaxRetry = value;
            }
        }
        public int CommandTimeOut
        {
            get
            {
                return intCommandTimeOut;
            }
            set
            {
                intCommandTimeOut = value;
            }
        }
        public int ConnectionTimeOut
        {
            get
            {
                return intConnectionTimeOut;
            }
            set
            {
                intConnectionTimeOut = value;
            }
        }
        public bool ST_UsePassive
        {
            get
            {
                return bUsePassive;
            }
            set
            {
                bUsePassive = value;
            }
        }
        public int ST_PatchMode
        {
            get
            {
                return intPatchMode;
            }
            set
            {
                intPatchMode = value;
            }
        }
        public string ST_AltSerialNo
        {
            get
            {
                return sAltSerialNo;
            }
            set
            {
                sAltSerialNo = value;
            }
        }
        /// <summary>
        /// Backs strServerTransferStatus, which is a separate field from the TransferStatus value
        /// that FileTransfer updates.
        /// </summary>
        public string ST_TransferStatus
        {
            get
            {
                return strServerTransferStatus;
            }
            set
            {
                strServerTransferStatus = value;
            }
        }
        public string ST_AttemptWindow
        {
            get
            {
                return sAttemptWindow;
            }
            set
            {
                sAttemptWindow = value;
            }
        }
        public string ST_WelcomeMessage
        {
            get
            {
                return sWelcomeMessage;
            }
            set
            {
                sWelcomeMessage = value;
            }
        }
        public string ST_ServerQuotaError
        {
            get
            {
                return sServerQuotaError;
            }
            set
            {
                sServerQuotaError = value;
            }
        }
        public string ST_ServerStatus
        {
            get
            {
                return sServerStatus;
            }
            set
            {
                sServerStatus = value;
            }
        }
        public string ST_ProductName
        {
            get
            {
                return sProductName;
            }
            set
            {
                sProductName = value;
            }
        }
        public string ST_ServerURL
        {
            get
            {
                return sServerURL;
            }
            set
            {
                sServerURL = value;
            }
        }
        public string ST_Port
        {
            get
            {
                return sPort;
            }
            set
            {
                sPort = value;
            }
        }
        public long FilesTransferred
        {
            get
            {
                return mlngFilesTransferred;
            }
            set
            {
                mlngFilesTransferred = value;
            }
        }
        public long BytesTransferred
        {
            get
            {
                return mlngBytesTransferred;
            }
            set
            {
                mlngBytesTransferred = value;
            }
        }
        /// <summary>
        /// Byte count for the file currently in transfer. IncrementFilesTransferred sets it back to
        /// 0 each time a file is counted as done.
        /// </summary>
        public long FTPBytesTransferred
        {
            get
            {
                return mlngFTPBytesTransferred;
            }
            set
            {
                mlngFTPBytesTransferred = value;
            }
        }
        public long FTPFileRetry
        {
            get
            {
                return mlngFTPFileRetry;
            }
            set
            {
                mlngFTPFileRetry = value;
            }
        }
        /// <summary>
        /// The property is an int, but the backing field carries the "mlng" prefix used by the long
        /// counters.
        /// </summary>
        public int FTPFileRetryAfter
        {
            get
            {
                return mlngFileRetryAfter;
            }
            set
            {
                mlngFileRetryAfter = value;
            }
        }
        public bool ST_OverrideNGTransfer
        {
            get
            {
                return bOverrideNGTransfer;
            }
            set
            {
                bOverrideNGTransfer = value;
            }
        }
        /// <summary>
        /// Running total of prepared bytes for files that completed. IncrementFilesTransferred adds
        /// to it alongside BytesTransferred.
        /// </summary>
        public long BytesPrepared
        {
            get
            {
                return mlngBytesPrepared;
            }
            set
            {
                mlngBytesPrepared = value;
            }
        }
        public long FilesNotTransferred
        {
            get
            {
                return mlngFilesNotTransferred;
            }
            set
            {
                mlngFilesNotTransferred = value;
            }
        }
        public long BytesNotTransferred
        {
            get
            {
                return mlngBytesNotTransferred;
            }
            set
            {
                mlngBytesNotTransferred = value;
            }
        }
        /// <summary>
        /// Records one finished file. Despite their names, both parameters are byte amounts.
        /// Example: with 3 files and 10000 bytes already counted, a call with (2048, 1024) leaves 4
        /// files, 12048 bytes transferred, 1024 more bytes prepared, and FTPBytesTransferred at 0
        /// for the next file.
        /// </summary>
        private void IncrementFilesTransferred(long filesTransferred, long filesPrepared)
        {
            // Clears the per-file counter first so progress for the next file starts from zero.
            FTPBytesTransferred = 0;

            mlngFilesTransferred++;
            mlngBytesTransferred += filesTransferred;

            mlngBytesPrepared += filesPrepared;

        }
        /// <summary>
        /// Records one failed file. The argument is that file's byte size. Example: after 1 failure
        /// of 500 bytes, a call with 300 gives 2 files and 800 bytes.
        /// </summary>
        private void IncrementFilesNotTransferred(long filesNotTransferred)
        {
            mlngFilesNotTransferred++;
            mlngBytesNotTransferred += filesNotTransferred;
        }        

        /// <summary>
        /// Clears the Archive attribute after a full backup so the next differential or incremental
        /// pass sees the file as unchanged. Every failure is logged and swallowed, so callers never
        /// see an exception from here.
        /// </summary>
        private void ResetArchieveBit(string filePath)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling ResetArchieveBit().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ResetArchieveBit(). --> filePath : " + filePath.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            try
            {
                //See the value of the variables
                if (ST_IsDifferential == false && ST_PatchMode != 1)
                {
                    if (ST_ArchieveBit == true)
                    {
                        try
                        {
                            // Reads the current attributes and masks out only Archive, so the
                            // other flags are kept. Example: ReadOnly|Archive becomes ReadOnly.
                            System.IO.File.SetAttributes(filePath, System.IO.File.GetAttributes(filePath) & ~FileAttributes.Archive);
                        }
                        catch (Exception e)
                        {
                            // On any failure from System.IO, the same masking is retried through a
                            // second file API. If that also throws, the outer catch logs the error
                            // and the path.
                            Delimon.Win32.IO.File.SetAttributes(filePath, Delimon.Win32.IO.File.GetAttributes(filePath) & ~Delimon.Win32.IO.FileAttributes.Archive);
                        }
                        

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("ResetArchieveBit(). --> Successful.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                WriteLogFile("Excp(ResetArchieveBit()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ResetArchieveBit(). --> File Path : " + filePath.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            
        }        

        /// <summary>
        /// Sends one file to the server by choosing a routine from bIntegrityRetry and
        /// bOverrideTransfer. It returns that routine's result, and it returns false whenever an
        /// exception is thrown. The Throttle and Timeout fields are passed through unchanged to
        /// whichever routine runs.
        /// </summary>
        private bool FileTransfer(string sSourcePath, string sSubFolder, string sDestFileName, string sOrgFilename, long lngTraPrepSize, bool bIntegrityRetry)
        {
            if (strNpLog=="True" || strNpLog== "Trans")
            {
                WriteLogFile("Calling FileTransfer().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("FileTransfer(). --> sSourcePath : " + sSourcePath, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("FileTransfer(). --> sSubFolder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("FileTransfer(). --> sDestFileName : " + sDestFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
            
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("FileTransfer(). --> TransferStatus : " + TransferStatus, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            // Status and progress are shared fields that callers poll. A new transfer starts at
            // Started with progress 0, even if the last one ended in Error.
            TransferStatus = "Started";
            OriTransferStatus = "Started";
            TransferProgress = 0;

            bool bTransferred = false;

            try
            {
                TransferStatus = "Running";
                OriTransferStatus = "Running";

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("FileTransfer(). --> TransferStatus : " + TransferStatus, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                TransferProgress = 10;

                // bTransferwithOldClient is shared state. Later in this method it is set to true
                // only on the integrity-retry path when no override is in force.
                bTransferwithOldClient = false;

                if (bTransferwithOldClient)
                {
                    //Use Old Transfer routines and process files retried for Integrity
                    if (RetryIntegrityFailedFileswithOldClient(sSourcePath, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename, lngTraPrepSize))
                    {
                        bTransferred = true;
                    }
                    else
                    {
                        bTransferred = false;
                    }
                }
                else
                {
                    // Integrity retries go through the newer retry routine when bOverrideTransfer
                    // is set, and through the old-client routine otherwise. First-time transfers
                    // always use TransferFiletoServer.
                    if (bIntegrityRetry)
                    {
                        //Use new transfer routines and process files retried for Integrity
                        if (bOverrideTransfer)
                        {
                            if (RetryIntegrityFailedFiles(sSourcePath, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename, lngTraPrepSize))
                            {
                                bTransferred = true;
                            }
                            else
                            {
                                bTransferred = false;
                            }
                        }
                        else
                        {
                            // The flag is set before the old-client retry runs, so code reading it
                            // during or after that call sees the old-client path as active.
                            bTransferwithOldClient = true;
                            if (RetryIntegrityFailedFileswithOldClient(sSourcePath, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename, lngTraPrepSize))
                            {
                                bTransferred = true;
                            }
                            else
                            {
                                bTransferred = false;
                            }
                        }
                    }
                    else
                    {
                        //Use new transfer routines and process normal files
                        if (TransferFiletoServer(sSourcePath, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename, lngTraPrepSize))
                        {
                            bTransferred = true;
                        }
                        else
                        {
                            bTransferred = false;
                        }
                    }
                }

                TransferStatus = "Running";
                OriTransferStatus = "Running";

                TransferProgress = 90;

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("FileTransfer(). --> TransferStatus : " + TransferStatus, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                // Completed here means the routine ran to its end, not that the file arrived. A
                // routine that returns false still ends as Completed with progress 100, and only
                // bTransferred carries the outcome.
                OriTransferStatus = "Completed";
                TransferStatus = "Completed";

                TransferProgress = 100;

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("FileTransfer(). --> TransferStatus : " + TransferStatus, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }
            }
            catch (Exception Ex)
            {
                // Error status is reached only through an exception. Progress drops back to 0 and
                // the message is kept in TransferError for the caller.
                TransferStatus = "Error";               
                OriTransferStatus = "Error";

                TransferProgress = 0;

                bTransferred = false;
                TransferError = Ex.Message.ToString();

                WriteLogFile("Excp(FileTransfer()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("FileTransfer(). --> Source Path : " + sSourcePath, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("FileTransfer(). --> Sub Folder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("FileTransfer(). --> Dest. FileName : " + sDestFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            return bTransferred;
        }

        /// <summary>
        /// Starts the batch merge in the background and returns at once. A true result only means
        /// the thread started, so callers must poll BatchStatus to learn the outcome.
        /// StartBatchTransfer's own boolean result is dropped by the thread.
        /// </summary>
        public bool TransferBatchProcess(string Batch_MDBPath, string Batch_MDBName)
        {
            // Log settings are copied into the fields WriteLogFile relies on before the first log
            // line is written.
            strVersion = Version;
            strBackupLog = BackupLogPath;
            lngLogSize = ST_LogSize;

            if (strNpLog=="True" || strNpLog=="Trans")
            {
                WriteLogFile("Calling TransferBatchProcess().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("TransferBatchProcess(). --> Batch_MDBPath : " + Batch_MDBPath, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("TransferBatchProcess(). --> Batch_MDBName : " + Batch_MDBName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            try
            {
                BatchThread = new Thread(() => StartBatchTransfer(Batch_MDBPath, Batch_MDBName));
                // As a background thread, it does not keep the process alive, so the batch stops
                // if the host exits first.
                BatchThread.IsBackground = true;
                BatchThread.Start();    
                return true;
            }
            catch (Exception Ex)
            {
                WriteLogFile("Excp(TransferBatchProcess()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return false;
            }
            

        }

        /// <summary>
        /// Runs on the batch thread. It ensures a login record id, then acts on
        /// BackupProgressStatus: Cancel updates DB-Temp, Pause does nothing, and any other value
        /// copies the batch catalog into the main store. An exception anywhere sets BatchStatus to
        /// Error and returns false.
        /// </summary>
        private bool StartBatchTransfer(string Batch_MDBPath, string Batch_MDBName)
        {
            if (ST_LOGFolder != null && ST_LOGFolder != "")
            {
                strLog = ST_LOGFolder + @"\Transfer.log";
            }

            strBackupLog = BackupLogPath;
            lngLogSize = ST_LogSize;

            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling StartBatchTransfer().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("StartBatchTransfer(). --> Batch_MDBPath : " + Batch_MDBPath, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("StartBatchTransfer(). --> Batch_MDBName : " + Batch_MDBName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("StartBatchTransfer(). --> DBType : " + DBType, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            BatchStatus = "Running";

            bool bTransfer = false;

            try
            {
                string sConnString, sTransConnString;
                sConnString = "";
                sTransConnString = "";

                //Connect HS and update the Login Record ID
                if (ConnectHSFTP() == true)
                {
                    // Trim is called on the field, so a null login id throws here, and the outer
                    // catch reports that as BatchStatus Error.
                    if (sLoginRcdID.Trim() == "")
                    {
                        // The order matters: the local ini is uploaded, the server's copy is
                        // downloaded over the same path, and only then is RcdID read, so the value
                        // comes from the server's version of the file.
                        INIFile iniFile = new INIFile(AppendBS(MDBPath) + "%session$info.ini");

                        if (SendSessionInfo(AppendBS(MDBPath) + "%session$info.ini", "%session$info.ini") == true)
                        {
                            if (DownloadSessionInfo("%session$info.ini", AppendBS(MDBPath) + "%session$info.ini") == true)
                            {
                                // This local shadows the field of the same name. The field is
                                // changed only through ST_LoginRcdID, and only when a non-empty id
                                // comes back.
                                string sLoginRcdID = "";
                                sLoginRcdID = iniFile.IniReadValue("Session", "RcdID");

                                if (string.IsNullOrEmpty(sLoginRcdID) == false)
                                {
                                    ST_LoginRcdID = sLoginRcdID;
                                    WriteLogFile("RCDProcess(). --> RCDID : " + sLoginRcdID, gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                    iniFile.IniWriteValue("Session", "RcdID", sLoginRcdID);
                                }
                            }
                        }
                    }
                }

                if (BackupProgressStatus == "Cancel")
                {
                    //Update DB-Temp and Cancel the Transfer
                    if (UpdateDBTemp_MDB(ST_DBTempConnString, true))
                    {
                        BatchStatus = "Completed";
                        TransCompleted = true;
                    }
                }
                else if (BackupProgressStatus == "Pause")
                {
                    //Nothing to the Database. End this routine gracefully
                    BatchStatus = "Completed";
                    bTransfer = true;
                }
                else
                {
                    if (DBType == clsDBType.DBTYPE_SQL) // SQL Server
                    {
                        // The batch source is always a Jet database at Batch_MDBPath. Mode=16 is
                        // the ADO share-deny-none flag, so other connections can keep the file
                        // open while it is read.
                        sConnString = "Provider=Microsoft.Jet.Oledb.4.0; " +
                        "Data Source=" + AppendBS(Batch_MDBPath) + Batch_MDBName + "; " +
                        "Mode=16";

                        // A non-empty SQLUserName selects SQL Server authentication with the
                        // stored password; an empty one falls back to Windows integrated security.
                        if ((SQLUserName != ""))
                        {
                            sTransConnString = "Initial Catalog=RBBACKUP;" +
                                                          "Data Source=" + SQLServerName + ";" + "uid=" + SQLUserName + ";password=" + SQLPassword + ";" + "persist security info=false;";
                        }
                        else
                        {
                            sTransConnString = "Initial Catalog=RBBACKUP;Data Source=" + SQLServerName + ";integrated security=SSPI;persist security info=false;";
                        }

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("StartBatchTransfer(). --> sBatchConnString : " + sConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            // The password is masked before logging by replacing the exact
                            // "password=...;" fragment built above.
                            WriteLogFile("StartBatchTransfer(). --> sTransConnString : " + sTransConnString.Replace("password=" + SQLPassword + ";", "password=********;"), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        if (InsertPrimaryCatalogforTransBatch_SQL(sConnString, SetID, sTransConnString) == true)
                        {
                            if (ST_BitBackup == true)
                            {
                                DataTable dtCatTemp = new DataTable();
                                dtCatTemp = GetCatalogTempRecordsforBatch(sConnString, SetID);

                                for (int i = 0; i < dtCatTemp.Rows.Count; i++)
                                {
                                }

                                try
                                {
                                    dtCatTemp.Dispose();
                                }
                                catch (Exception)
                                {

                                }
                            }

                            // The insert's success and failure both end as Completed with true, so
                            // the return value cannot tell a failed merge from a good one; only
                            // the insert routine's own handling records the difference.
                            BatchStatus = "Completed";
                            bTransfer = true;
                        }
                        else
                        {
                            //Transfer Failed
                            BatchStatus = "Completed";
                            bTransfer = true;
                        }
                    }
                    else // OLDB
                    {
                        // In Jet mode, both ends are Jet databases: the batch file is the source
                        // and the main MDBPath/MDBName database is the target.
                        sConnString = "Provider=Microsoft.Jet.Oledb.4.0; " +
                        "Data Source=" + AppendBS(Batch_MDBPath) + Batch_MDBName + "; " +
                        "Mode=16";

                        sTransConnString = "Provider=Microsoft.Jet.Oledb.4.0; " +
                        "Data Source=" + AppendBS(MDBPath) + MDBName + "; " +
                        "Mode=16";

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("StartBatchTransfer(). --> sBatchConnString : " + sConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("StartBatchTransfer(). --> sTransConnString : " + sTransConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        if (InsertPrimaryCatalogforTransBatch_MDB(sConnString, SetID, sTransConnString) == true)
                        {
                            if (ST_BitBackup == true)
                            {
                                DataTable dtCatTemp = new DataTable();
                                dtCatTemp = GetCatalogTempRecordsforBatch(sConnString, SetID);

                                for (int i = 0; i < dtCatTemp.Rows.Count; i++)
                                {
                                }

                                try
                                {
                                    dtCatTemp.Dispose();
                                }
                                catch (Exception)
                                {

                                }
                            }

                            BatchStatus = "Completed";
                            bTransfer = true;
                        }
                        else
                        {
                            //Transfer Failed
                            BatchStatus = "Completed";
                            bTransfer = true;
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                WriteLogFile("Exch(StartBatchTransfer()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                BatchStatus = "Error";
                bTransfer = false;
            }

            return bTransfer;


        }

        /// <summary>
        /// Uploads the session ini through Send_SessionInfoFile. Any exception is logged with both
        /// names and reported as false, the same as a plain failure.
        /// </summary>
        public bool SendSessionInfo(string strSourceFile, string strServerFilename)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling SendSessionInfo().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("SendSessionInfo(). --> strSourceFile : " + strSourceFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("SendSessionInfo(). --> strServerFilename : " + strServerFilename, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            try
            {

                if (Send_SessionInfoFile(strSourceFile, strServerFilename))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception Ex)
            {
                WriteLogFile("Exch(SendSessionInfo()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("SendSessionInfo(). --> strSourceFile : " + strSourceFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("SendSessionInfo(). --> strServerFilename : " + strServerFilename, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return false;
            }
        }
        /// <summary>
        /// Fetches the server's session file over the local path. Exceptions become false, so the
        /// caller cannot tell a thrown error from a refusal.
        /// </summary>
        public bool DownloadSessionInfo(string strRemoteFileName, string strLocalFileName)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling DownloadSessionInfo().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("DownloadSessionInfo(). --> strRemoteFileName : " + strRemoteFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("DownloadSessionInfo(). --> strLocalFileName : " + strLocalFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            try
            {
                if (Download_SessionInfoFile(strRemoteFileName, strLocalFileName))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception Ex)
            {
                WriteLogFile("Excp(DownloadSessionInfo()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("DownloadSessionInfo(). --> strRemoteFileName : " + strRemoteFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("DownloadSessionInfo(). --> strLocalFileName : " + strLocalFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return false;
            }
        }
        /// <summary>
        /// Reports whether Check_SessionInfoFile accepts the named server file. An exception is
        /// logged and reported as false.
        /// </summary>
        public bool CheckSessionInfo(string strServerFilename)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling CheckSessionInfo().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("CheckSessionInfo(). --> strServerFilename : " + strServerFilename, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            try
            {
                if (Check_SessionInfoFile(strServerFilename))
                {
                    return true;
                }
                else
                {
                    return false;
                }

            }
            catch (Exception Ex)
            {
                WriteLogFile("Exch(CheckSessionInfo()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("CheckSessionInfo(). --> strServerFilename : " + strServerFilename, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return false;
            }
        }

        /// <summary>
        /// True means only that DoMkdir returned without throwing. What DoMkdir does when the
        /// folder already exists decides whether a repeat call returns true.
        /// </summary>
        public bool DoMakeDirectory(string sSubFolder)
        {
            bool bCreated=false;
            if (strNpLog=="True" || strNpLog=="Trans")
            {
                WriteLogFile("Calling DoMakeDirectory().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("DoMakeDirectory(). --> sSubFolder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            try
            {
                DoMkdir(sSubFolder);
                bCreated = true;
            }
            catch (Exception Exc1)
            {
                bCreated = false;
                WriteLogFile("Unable to create the folder for server backup. Exc1 : " + Exc1.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("DoMakeDirectory(). --> Sub Folder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
            

            return bCreated;
        }

        /// <summary>
        /// Fetches up to NoofFiles Catalog_Temp rows for the current SetID that are at ProcessStage
        /// '2', ordered by FileName. Example: NoofFiles 5 builds "SELECT TOP 5 ...". If the fetch
        /// throws, the empty table created up front is returned, so callers get no rows instead of
        /// an exception.
        /// </summary>
        private DataTable GetTransDetails(int NoofFiles)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling GetTransDetails().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("GetTransDetails(). --> NoofFiles : " + NoofFiles.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            DataTable dt = new DataTable();
            string sSQL="";

            try
            {
                string strTableName = "[Catalog_Temp]";

                sSQL = "SELECT TOP " + NoofFiles.ToString() + " ID, SetNameID, Extension, [File], [FileName], StoreName, OrigSize, PrepSize, SubFolder, BackupLocation, ProcessStage " +
                      "FROM " + strTableName + " " +
                      "WHERE ProcessStage = '2' " +
                      "AND SetNameID = " + SetID + " ORDER BY [FileName]";

                if (DBType == clsDBType.DBTYPE_MDB)
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("GetTransDetails(). --> sSQL : " + sSQL.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("GetTransDetails(). --> MDBPath : " + MDBPath.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("GetTransDetails(). --> MDBName : " + MDBName.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    dt = GetData_MDB(MDBPath, MDBName, sSQL, "Catalog_Temp");
                }
                else
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("GetTransDetails(). --> sSQL : " + sSQL.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("GetTransDetails(). --> SQLServerName : " + SQLServerName.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("GetTransDetails(). --> SQLUserName : " + SQLUserName.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("GetTransDetails(). --> SQLPassword : ********", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("GetTransDetails(). --> SQLDBName : " + SQLDBName.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("GetTransDetails(). --> strTableName : " + strTableName.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    // The SQL Server path always queries the RBBACKUP database and takes the table
                    // name without brackets; the bracketed form is used only inside the SQL text.
                    dt = GetData_SQL(sSQL, SQLServerName, SQLUserName, SQLPassword, "RBBACKUP", strTableName.Replace("[", "").Replace("]", ""));
                }

                return dt;
            }
            catch (Exception Exc1)
            {
                WriteLogFile("Excp(GetTransDetails()). Ex -- " + Exc1.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("GetTransDetails(). --> Query : " + sSQL.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return dt;
            }

            
        }

        /// <summary>
        /// Reads the FTP login, password, server URL, port, authentication and temp path from
        /// Preferences in whichever store DBType selects. On failure it returns an empty table, so
        /// check Rows.Count before reading row 0.
        /// </summary>
        public DataTable GetFTPDetails() 
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling GetFTPDetails().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("GetFTPDetails(). --> DBType : " + DBType, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            DataTable dtFTP = new DataTable();
            string sSQL = "";

            try
            {
                sSQL = "SELECT FTPLogin, FTPPassword, ServerURL, FTPPort, Authentication, TempPath FROM Preferences";

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("GetFTPDetails(). --> sSQL : " + sSQL, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                if (DBType == clsDBType.DBTYPE_MDB)
                {
                    dtFTP = GetData_MDB(MDBPath, MDBName, sSQL, "Preferences");
                }
                else
                {
                    dtFTP = GetData_SQL(sSQL, SQLServerName, SQLUserName, SQLPassword, "RBBACKUP", "Preferences");
                }
                return dtFTP;

            }
            catch (Exception Exc1)
            {
                WriteLogFile("Excp(GetFTPDetails()). Ex -- " + Exc1.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("GetFTPDetails(). --> DBType : " + DBType, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("GetFTPDetails(). --> Query : " + sSQL, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return dtFTP;
            }
            
        }

        /// <summary>
        /// Returns plaintext for a stored value, or an empty string on empty input or failure. A
        /// string made only of hex digits goes to desNEW.DecryptBYTES. Any other string is treated
        /// as raw ciphertext: it and a fixed key are converted to hex, decrypted with DES in ECB
        /// mode, and converted back. A null input makes the regex call throw, which ends in the
        /// catch and returns an empty string.
        /// </summary>
        public string DecryptString(string sIn)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling DecryptString().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            string sEncrypted, sDecryptedHex, sInputHex, sKeyHex, sKey, sPlain;
            string sResult = "";
            char[] trimChars = new char[] { ' ', '\0' };

            try
            {
                sKey = "CHANGEME";

                if (sIn == "")
                {
                    return sResult;
                }

                if (OnlyHexInString(sIn))
                {
                    sResult = desNEW.DecryptBYTES(ref sIn);
                }
                else
                {
                    sEncrypted = sIn;
                    sInputHex = Cnv.ToHex(sEncrypted);
                    sKeyHex = Cnv.ToHex(sKey);
                    sDecryptedHex = new string(' ', sInputHex.Length);
                    sDecryptedHex = Des.Decrypt(sInputHex, sKeyHex, Mode.ECB, null);
                    sPlain = Cnv.StringFromHex(sDecryptedHex);
                    // Trailing spaces and NUL characters are the block padding left by decryption,
                    // so they are trimmed off the plaintext.
                    sResult = sPlain.TrimEnd(trimChars);
                }
            }
            catch (Exception Ex)
            {
                // The error is logged only when no result was produced, so a failure after a value
                // was already set is silent and that value is still returned.
                if (sResult == null || sResult == "")
                {
                    WriteLogFile("Excp(DecryptString()). Ex : " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }
            }

            return sResult;
        }

        /// <summary>
        /// True only when the whole string is one or more hex digits. Example: "0A1f" passes, but
        /// "0A 1f" and "" fail. \Z also allows one trailing newline.
        /// </summary>
        private bool OnlyHexInString(string sValue)
        {
            return Regex.IsMatch(sValue, @"\A\b[0-9a-fA-F]+\b\Z");
        }

        /// <summary>
        /// Sets ProcessStage on the Catalog row identified by the shared FileID and SetID fields,
        /// so set both before calling. A zero row count is logged only when tracing is on, and
        /// exceptions are logged and swallowed.
        /// </summary>
        private void UpdatedTransferredRecords(string sValue)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling UpdatedTransferredRecords().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("UpdatedTransferredRecords(). --> sValue : " + sValue, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            string sQuery = "";
            string sTableName = "";
            sTableName = "[Catalog]";

            try
            {
                if (DBType == clsDBType.DBTYPE_MDB)
                {
                    // The Jet path passes the raw value to UpdatePreparedFiles_OLDB, which builds
                    // its own statement; the quote doubling below applies only to SQL Server.
                    if (UpdatePreparedFiles_OLDB(FileID, SetID, sValue, MDBPath, MDBName, sTableName)>0)
                    {
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("UpdatedTransferredRecords(). --> The records updaed successfully.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                    }
                    else
                    {
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("UpdatedTransferredRecords(). --> Updation failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                    }
                }
                else
                {
                    // Single quotes are doubled so that the value stays inside its SQL string
                    // literal.
                    string sSafeValue = (sValue ?? "").Replace("'", "''");

                    // Stages "3", "2" and "0" change only ProcessStage. Any other value also sets
                    // Status to 2 and TrfResult to 0.
                    if (sValue == "3")
                    {
                        sQuery = "UPDATE " + sTableName + " SET ProcessStage  = '" + sSafeValue + "' WHERE SetNameID = " + SetID + " And [ID] = " + FileID ;
                    }
                    else if (sValue == "2")
                    {
                        sQuery = "UPDATE " + sTableName + " SET ProcessStage  = '" + sSafeValue + "' WHERE SetNameID = " + SetID + " And [ID] = " + FileID;
                    }
                    else if (sValue == "0")
                    {
                        sQuery = "UPDATE " + sTableName + " SET ProcessStage  = '" + sSafeValue + "' WHERE SetNameID = " + SetID + " And [ID] = " + FileID;
                    }
                    else
                    {
                        sQuery = "UPDATE " + sTableName + " SET ProcessStage  = '" + sSafeValue + "', [Status] = 2, TrfResult = 0 " +
                             "WHERE SetNameID = " + SetID + " And [ID] = " + FileID;
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("UpdatedTransferredRecords(). --> sQuery : " + sQuery, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    
                    if (UpdateRecordstoSQLDB(sQuery, "RBBACKUP", SQLServerName, SQLUserName, SQLPassword)>0)
                    {
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("UpdatedTransferredRecords(). --> The records updaed successfully.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                    }
                    else
                    {
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("UpdatedTransferredRecords(). --> Updation failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                    }
                }
        

            }
            catch (Exception Exc1)
            {
                WriteLogFile("Excp(UpdatedTransferredRecords()). Ex -- " + Exc1.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("UpdatedTransferredRecords(). --> Value : " + sValue, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
        }

        /// <summary>
        /// Deletes every Catalog_Temp row at ProcessStage '0' in the Jet database named by
        /// sConnString. It returns true once the delete has run even if closing the connection
        /// fails, and returns false only when opening or executing throws.
        /// </summary>
        private bool CleanCatalogTemp_MDB(string sConnString)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling CleanCatalogTemp_MDB().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
            string query = "";
            try
            {
                using (OleDbConnection conn = new OleDbConnection(sConnString))
                {
                    query = "Delete from [Catalog_Temp] Where [ProcessStage] = '0'";

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("CleanCatalogTemp_MDB() --> sConnString : " + sConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("CleanCatalogTemp_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    
                    conn.Open();
                    using (OleDbCommand Comm = new OleDbCommand(query, conn))
                    {
                        WriteLogFile("CleanCatalogTemp_MDB() --> query : " + query, gCATEGORY_VERBOSE, gLOGMODE_VERBOSE);
                        Comm.ExecuteNonQuery();
                        Comm.Dispose();
                    }
                    // A failure while closing is logged separately so it cannot turn a completed
                    // delete into a false result; the using block disposes the connection again on
                    // exit.
                    try
                    {
                        conn.Close();
                        conn.Dispose();
                    }
                    catch (Exception Excx)
                    {
                        WriteLogFile("Excp(CleanCatalogTemp_MDB(con.Close)). Exx -- " + Excx.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                   
                }
                return true;
            }
            catch (Exception exc1)
            {
                WriteLogFile("Excp(CleanCatalogTemp_MDB()). Ex -- " + exc1.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("CleanCatalogTemp_MDB() --> sConnString : " + sConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("CleanCatalogTemp_MDB() --> query : " + query, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return false;
            }
            
        }

        /// <summary>
        /// Puts the shared status back to Ready and clears the original status and the error text,
        /// so a caller sees no leftover error from the previous file.
        /// </summary>
        private void ResetTransfer()
        {
            TransferStatus = "Ready";
            OriTransferStatus = "";
            TransferError = "";
        }

        /// <summary>
        /// Substring match against lowercased process names, so name must already be in lowercase
        /// to match. Example: "note" matches a process named Notepad, but "Note" does not. Stops at
        /// the first hit, and returns false if enumeration throws.
        /// </summary>
        public bool IsProcessOpen_OLD(string name)
        {
            bool Running = false;
            try
            {
                //here we're going to get a list of all running processes on
                //the computer
                foreach (Process clsProcess in Process.GetProcesses())
                {
                    if (clsProcess.ProcessName.ToLower().Contains(name))
                    {
                        //if the process is found to be running then we
                        //return a true
                        Running = true;
                        break;
                    }
                    else
                    {
                        Running = false;
                    }
                }
            }
            catch (Exception Ex)
            {
                WriteLogFile("Exch(IsProcessOpen()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            if (strNpLog=="True" || strNpLog=="Trans")
            {
                WriteLogFile("IsProcessOpen(). Result : " + Running.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            return Running;
        }

        /// <summary>
        /// Exact-name lookup through GetProcessesByName, which expects the name without the ".exe"
        /// extension. Any number of matching instances gives true; an exception is logged and
        /// leaves the result false.
        /// </summary>
        public bool IsProcessOpen(string name)
        {
            bool Running = false;

            //create an array and load in the processes returned from calling the GetProcessesByName using the already passed in variable "name"
            Process[] pName;

            try
            {
                //call the static (shared in VB) method of the Process Class called GetProcessesByName. Pass the name of the process to look for
                pName = Process.GetProcessesByName(name);

                //if the Length of the pName array is greater than 0 that means we found a running instance of the process
                if (pName.Length > 0)
                {
                    Running = true;
                }
                else
                {
                    Running = false;
                }
            }
            catch (Exception Ex)
            {
                WriteLogFile("Error in IsProcessOpen(): Process Name: " + name + " - Error: " + Ex.Message.ToString(), gCATEGORY_OFF,gLOGMODE_VERBOSE);
            }

            pName = null;
            return Running;
        }
    }
}
