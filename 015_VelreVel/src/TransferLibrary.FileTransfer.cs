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
        public long ST_LogSize
        {
            get { return mlngLogSize; }
            set { mlngLogSize = value; }
        }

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
        private void IncrementFilesTransferred(long filesTransferred, long filesPrepared)
        {
            FTPBytesTransferred = 0;

            mlngFilesTransferred++;
            mlngBytesTransferred += filesTransferred;

            mlngBytesPrepared += filesPrepared;

        }
        private void IncrementFilesNotTransferred(long filesNotTransferred)
        {
            mlngFilesNotTransferred++;
            mlngBytesNotTransferred += filesNotTransferred;
        }        

        private void ResetArchieveBit(string filePath)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling ResetArchieveBit().", 0, 1);
                WriteLogFile("ResetArchieveBit(). --> filePath : " + filePath.ToString(), 0, 1);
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
                            System.IO.File.SetAttributes(filePath, System.IO.File.GetAttributes(filePath) & ~FileAttributes.Archive);
                        }
                        catch (Exception e)
                        {
                            Delimon.Win32.IO.File.SetAttributes(filePath, Delimon.Win32.IO.File.GetAttributes(filePath) & ~Delimon.Win32.IO.FileAttributes.Archive);
                        }
                        

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("ResetArchieveBit(). --> Successful.", 0, 1);
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                WriteLogFile("Excp(ResetArchieveBit()). Ex -- " + Ex.Message.ToString(), 0, 1);
                WriteLogFile("ResetArchieveBit(). --> File Path : " + filePath.ToString(), 0, 1);
            }

            
        }        

        private bool FileTransfer(string sSourcePath, string sSubFolder, string sDestFileName, string sOrgFilename, long lngTraPrepSize, bool bIntegrityRetry)
        {
            if (strNpLog=="True" || strNpLog== "Trans")
            {
                WriteLogFile("Calling FileTransfer().", 0, 1);
                WriteLogFile("FileTransfer(). --> sSourcePath : " + sSourcePath, 0, 1);
                WriteLogFile("FileTransfer(). --> sSubFolder : " + sSubFolder, 0, 1);
                WriteLogFile("FileTransfer(). --> sDestFileName : " + sDestFileName, 0, 1);
            }
            
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("FileTransfer(). --> TransferStatus : " + TransferStatus, 0, 1);
            }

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
                    WriteLogFile("FileTransfer(). --> TransferStatus : " + TransferStatus, 0, 1);
                }

                TransferProgress = 10;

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
                    WriteLogFile("FileTransfer(). --> TransferStatus : " + TransferStatus, 0, 1);
                }

                OriTransferStatus = "Completed";
                TransferStatus = "Completed";

                TransferProgress = 100;

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("FileTransfer(). --> TransferStatus : " + TransferStatus, 0, 1);
                }
            }
            catch (Exception Ex)
            {
                TransferStatus = "Error";               
                OriTransferStatus = "Error";

                TransferProgress = 0;

                bTransferred = false;
                TransferError = Ex.Message.ToString();

                WriteLogFile("Excp(FileTransfer()). Ex -- " + Ex.Message.ToString(), 0, 1);
                WriteLogFile("FileTransfer(). --> Source Path : " + sSourcePath, 0, 1);
                WriteLogFile("FileTransfer(). --> Sub Folder : " + sSubFolder, 0, 1);
                WriteLogFile("FileTransfer(). --> Dest. FileName : " + sDestFileName, 0, 1);
            }

            return bTransferred;
        }

        public bool TransferBatchProcess(string Batch_MDBPath, string Batch_MDBName)
        {
            strVersion = Version;
            strBackupLog = BackupLogPath;
            lngLogSize = ST_LogSize;

            if (strNpLog=="True" || strNpLog=="Trans")
            {
                WriteLogFile("Calling TransferBatchProcess().", 0, 1);
                WriteLogFile("TransferBatchProcess(). --> Batch_MDBPath : " + Batch_MDBPath, 0, 1);
                WriteLogFile("TransferBatchProcess(). --> Batch_MDBName : " + Batch_MDBName, 0, 1);
            }

            try
            {
                BatchThread = new Thread(() => StartBatchTransfer(Batch_MDBPath, Batch_MDBName));
                BatchThread.IsBackground = true;
                BatchThread.Start();    
                return true;
            }
            catch (Exception Ex)
            {
                WriteLogFile("Excp(TransferBatchProcess()). Ex -- " + Ex.Message.ToString(), 0, 1);
                return false;
            }
            

        }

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
                WriteLogFile("Calling StartBatchTransfer().", 0, 1);
                WriteLogFile("StartBatchTransfer(). --> Batch_MDBPath : " + Batch_MDBPath, 0, 1);
                WriteLogFile("StartBatchTransfer(). --> Batch_MDBName : " + Batch_MDBName, 0, 1);
                WriteLogFile("StartBatchTransfer(). --> DBType : " + DBType, 0, 1);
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
                    if (sLoginRcdID.Trim() == "")
                    {
                        INIFile iniFile = new INIFile(AppendBS(MDBPath) + "%session$info.ini");

                        if (SendSessionInfo(AppendBS(MDBPath) + "%session$info.ini", "%session$info.ini") == true)
                        {
                            if (DownloadSessionInfo("%session$info.ini", AppendBS(MDBPath) + "%session$info.ini") == true)
                            {
                                string sLoginRcdID = "";
                                sLoginRcdID = iniFile.IniReadValue("Session", "RcdID");

                                if (string.IsNullOrEmpty(sLoginRcdID) == false)
                                {
                                    ST_LoginRcdID = sLoginRcdID;
                                    WriteLogFile("RCDProcess(). --> RCDID : " + sLoginRcdID, 3, 1);
                                    iniFile.IniWriteValue("Session", "RcdID", sLoginRcdID.ToString());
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
                    if (DBType == 1) // SQL Server
                    {
                        sConnString = "Provider=Microsoft.Jet.Oledb.4.0; " +
                        "Data Source=" + AppendBS(Batch_MDBPath) + Batch_MDBName + "; " +
                        "Mode=16";

                        if ((SQLUserName != ""))
                        {
                            sTransConnString = "Initial Catalog=RBBACKUP;" +
                                                          "Data Source=" + SQLServerName + ";" + "uid=" + SQLUserName + ";password=" + SQLPassword + ";" + "integrated security=SSPI;persist security info=false;";
                        }
                        else
                        {
                            sTransConnString = "Initial Catalog=RBBACKUP;Data Source=" + SQLServerName + ";integrated security=SSPI;persist security info=false;";
                        }

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("StartBatchTransfer(). --> sBatchConnString : " + sConnString, 0, 1);
                            WriteLogFile("StartBatchTransfer(). --> sTransConnString : " + sTransConnString.Replace("password=" + SQLPassword + ";", "password=********;"), 0, 1);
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
                        sConnString = "Provider=Microsoft.Jet.Oledb.4.0; " +
                        "Data Source=" + AppendBS(Batch_MDBPath) + Batch_MDBName + "; " +
                        "Mode=16";

                        sTransConnString = "Provider=Microsoft.Jet.Oledb.4.0; " +
                        "Data Source=" + AppendBS(MDBPath) + MDBName + "; " +
                        "Mode=16";

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("StartBatchTransfer(). --> sBatchConnString : " + sConnString, 0, 1);
                            WriteLogFile("StartBatchTransfer(). --> sTransConnString : " + sTransConnString, 0, 1);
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
                WriteLogFile("Exch(StartBatchTransfer()). Ex -- " + Ex.Message.ToString(), 0, 1);
                BatchStatus = "Error";
                bTransfer = false;
            }

            return bTransfer;


        }

        public bool SendSessionInfo(string strSourceFile, string strServerFilename)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling SendSessionInfo().", 0, 1);
                WriteLogFile("SendSessionInfo(). --> strSourceFile : " + strSourceFile, 0, 1);
                WriteLogFile("SendSessionInfo(). --> strServerFilename : " + strServerFilename, 0, 1);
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
                WriteLogFile("Exch(SendSessionInfo()). Ex -- " + Ex.Message.ToString(), 0, 1);
                WriteLogFile("SendSessionInfo(). --> strSourceFile : " + strSourceFile, 0, 1);
                WriteLogFile("SendSessionInfo(). --> strServerFilename : " + strServerFilename, 0, 1);
                return false;
            }
        }
        public bool DownloadSessionInfo(string strRemoteFileName, string strLocalFileName)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling DownloadSessionInfo().", 0, 1);
                WriteLogFile("DownloadSessionInfo(). --> strRemoteFileName : " + strRemoteFileName, 0, 1);
                WriteLogFile("DownloadSessionInfo(). --> strLocalFileName : " + strLocalFileName, 0, 1);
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
                WriteLogFile("Excp(DownloadSessionInfo()). Ex -- " + Ex.Message.ToString(), 0, 1);
                WriteLogFile("DownloadSessionInfo(). --> strRemoteFileName : " + strRemoteFileName, 0, 1);
                WriteLogFile("DownloadSessionInfo(). --> strLocalFileName : " + strLocalFileName, 0, 1);
                return false;
            }
        }
        public bool CheckSessionInfo(string strServerFilename)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling CheckSessionInfo().", 0, 1);
                WriteLogFile("CheckSessionInfo(). --> strServerFilename : " + strServerFilename, 0, 1);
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
                WriteLogFile("Exch(CheckSessionInfo()). Ex -- " + Ex.Message.ToString(), 0, 1);
                WriteLogFile("CheckSessionInfo(). --> strServerFilename : " + strServerFilename, 0, 1);
                return false;
            }
        }

        public bool DoMakeDirectory(string sSubFolder)
        {
            bool bCreated=false;
            if (strNpLog=="True" || strNpLog=="Trans")
            {
                WriteLogFile("Calling DoMakeDirectory().", 0, 1);
                WriteLogFile("DoMakeDirectory(). --> sSubFolder : " + sSubFolder, 0, 1);
            }

            try
            {
                DoMkdir(sSubFolder);
                bCreated = true;
            }
            catch (Exception Exc1)
            {
                bCreated = false;
                WriteLogFile("Unable to create the folder for server backup. Exc1 : " + Exc1.Message.ToString(), 0, 1);
                WriteLogFile("DoMakeDirectory(). --> Sub Folder : " + sSubFolder, 0, 1);
            }
            

            return bCreated;
        }

        private DataTable GetTransDetails(int NoofFiles)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling GetTransDetails().", 0, 1);
                WriteLogFile("GetTransDetails(). --> NoofFiles : " + NoofFiles.ToString(), 0, 1);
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

                if (DBType == 0)
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("GetTransDetails(). --> sSQL : " + sSQL.ToString(), 0, 1);
                        WriteLogFile("GetTransDetails(). --> MDBPath : " + MDBPath.ToString(), 0, 1);
                        WriteLogFile("GetTransDetails(). --> MDBName : " + MDBName.ToString(), 0, 1);
                    }
                    dt = GetData_MDB(MDBPath, MDBName, sSQL, "Catalog_Temp");
                }
                else
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("GetTransDetails(). --> sSQL : " + sSQL.ToString(), 0, 1);
                        WriteLogFile("GetTransDetails(). --> SQLServerName : " + SQLServerName.ToString(), 0, 1);
                        WriteLogFile("GetTransDetails(). --> SQLUserName : " + SQLUserName.ToString(), 0, 1);
                        WriteLogFile("GetTransDetails(). --> SQLPassword : ********", 0, 1);
                        WriteLogFile("GetTransDetails(). --> SQLDBName : " + SQLDBName.ToString(), 0, 1);
                        WriteLogFile("GetTransDetails(). --> strTableName : " + strTableName.ToString(), 0, 1);
                    }
                    dt = GetData_SQL(sSQL, SQLServerName, SQLUserName, SQLPassword, "RBBACKUP", strTableName.Replace("[", "").Replace("]", ""));
                }

                return dt;
            }
            catch (Exception Exc1)
            {
                WriteLogFile("Excp(GetTransDetails()). Ex -- " + Exc1.Message.ToString(), 0, 1);
                WriteLogFile("GetTransDetails(). --> Query : " + sSQL.ToString(), 0, 1);
                return dt;
            }

            
        }

        public DataTable GetFTPDetails() 
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling GetFTPDetails().", 0, 1);
                WriteLogFile("GetFTPDetails(). --> DBType : " + DBType, 0, 1);
            }

            DataTable dtFTP = new DataTable();
            string sSQL = "";

            try
            {
                sSQL = "SELECT FTPLogin, FTPPassword, ServerURL, FTPPort, Authentication, TempPath FROM Preferences";

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("GetFTPDetails(). --> sSQL : " + sSQL, 0, 1);
                }

                if (DBType == 0)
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
                WriteLogFile("Excp(GetFTPDetails()). Ex -- " + Exc1.Message.ToString(), 0, 1);
                WriteLogFile("GetFTPDetails(). --> DBType : " + DBType, 0, 1);
                WriteLogFile("GetFTPDetails(). --> Query : " + sSQL, 0, 1);
                return dtFTP;
            }
            
        }

        public string DecryptString(string sIn)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling DecryptString().", 0, 1);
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
                    sResult = sPlain.TrimEnd(trimChars);
                }
            }
            catch (Exception Ex)
            {
                if (sResult == null || sResult == "")
                {
                    WriteLogFile("Excp(DecryptString()). Ex : " + Ex.Message.ToString(), 0, 1);
                }
            }

            return sResult;
        }

        private bool OnlyHexInString(string sValue)
        {
            return Regex.IsMatch(sValue, @"\A\b[0-9a-fA-F]+\b\Z");
        }

        private void UpdatedTransferredRecords(string sValue)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling UpdatedTransferredRecords().", 0, 1);
                WriteLogFile("UpdatedTransferredRecords(). --> sValue : " + sValue, 0, 1);
            }

            string sQuery = "";
            string sCatalogTemp = "";
            sCatalogTemp = "[Catalog]";

            try
            {
                if (DBType == 0)
                {
                    if (UpdatePreparedFiles_OLDB(FileID, SetID, sValue, MDBPath, MDBName, sCatalogTemp)>0)
                    {
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("UpdatedTransferredRecords(). --> The records updaed successfully.", 0, 1);
                        }
                    }
                    else
                    {
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("UpdatedTransferredRecords(). --> Updation failed.", 0, 1);
                        }
                    }
                }
                else
                {
                    string sSafeValue = (sValue ?? "").Replace("'", "''");

                    if (sValue == "3")
                    {
                        sQuery = "UPDATE " + sCatalogTemp + " SET ProcessStage  = '" + sSafeValue + "' WHERE SetNameID = " + SetID + " And [ID] = " + FileID ;
                    }
                    else if (sValue == "2")
                    {
                        sQuery = "UPDATE " + sCatalogTemp + " SET ProcessStage  = '" + sSafeValue + "' WHERE SetNameID = " + SetID + " And [ID] = " + FileID;
                    }
                    else if (sValue == "0")
                    {
                        sQuery = "UPDATE " + sCatalogTemp + " SET ProcessStage  = '" + sSafeValue + "' WHERE SetNameID = " + SetID + " And [ID] = " + FileID;
                    }
                    else
                    {
                        sQuery = "UPDATE " + sCatalogTemp + " SET ProcessStage  = '" + sSafeValue + "', [Status] = 2, TrfResult = 0 " +
                             "WHERE SetNameID = " + SetID + " And [ID] = " + FileID;
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("UpdatedTransferredRecords(). --> sQuery : " + sQuery, 0, 1);
                    }
                    
                    if (UpdateRecordstoSQLDB(sQuery, "RBBACKUP", SQLServerName, SQLUserName, SQLPassword)>0)
                    {
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("UpdatedTransferredRecords(). --> The records updaed successfully.", 0, 1);
                        }
                    }
                    else
                    {
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("UpdatedTransferredRecords(). --> Updation failed.", 0, 1);
                        }
                    }
                }
        

            }
            catch (Exception Exc1)
            {
                WriteLogFile("Excp(UpdatedTransferredRecords()). Ex -- " + Exc1.Message.ToString(), 0, 1);
                WriteLogFile("UpdatedTransferredRecords(). --> Value : " + sValue, 0, 1);
            }
        }

        private bool CleanCatalogTemp_MDB(string sConnString)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling CleanCatalogTemp_MDB().", 0, 1);
            }
            string query = "";
            try
            {
                using (OleDbConnection conn = new OleDbConnection(sConnString))
                {
                    query = "Delete from [Catalog_Temp] Where [ProcessStage] = '0'";

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("CleanCatalogTemp_MDB() --> sConnString : " + sConnString, 0, 1);
                        WriteLogFile("CleanCatalogTemp_MDB() --> query : " + query, 0, 1);
                    }
                    
                    conn.Open();
                    using (OleDbCommand Comm = new OleDbCommand(query, conn))
                    {
                        WriteLogFile("CleanCatalogTemp_MDB() --> query : " + query, 2, 1);
                        Comm.ExecuteNonQuery();
                        Comm.Dispose();
                    }
                    try
                    {
                        conn.Close();
                        conn.Dispose();
                    }
                    catch (Exception Excx)
                    {
                        WriteLogFile("Excp(CleanCatalogTemp_MDB(con.Close)). Exx -- " + Excx.Message.ToString(), 0, 1);
                    }
                   
                }
                return true;
            }
            catch (Exception exc1)
            {
                WriteLogFile("Excp(CleanCatalogTemp_MDB()). Ex -- " + exc1.Message.ToString(), 0, 1);
                WriteLogFile("CleanCatalogTemp_MDB() --> sConnString : " + sConnString, 0, 1);
                WriteLogFile("CleanCatalogTemp_MDB() --> query : " + query, 0, 1);
                return false;
            }
            
        }

        private void ResetTransfer()
        {
            TransferStatus = "Ready";
            OriTransferStatus = "";
            TransferError = "";
        }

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
                WriteLogFile("Exch(IsProcessOpen()). Ex -- " + Ex.Message.ToString(), 0, 1);
            }

            if (strNpLog=="True" || strNpLog=="Trans")
            {
                WriteLogFile("IsProcessOpen(). Result : " + Running.ToString(), 0, 1);
            }

            return Running;
        }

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
                WriteLogFile("Error in IsProcessOpen(): Process Name: " + name + " - Error: " + Ex.Message.ToString(), 0,1);
            }

            pName = null;
            return Running;
        }
    }
}
