/*
 * Uploads a local file through the shared Dart PowerTCP FTP client `ftpClnt` and retries on
 * failure, as three private members of the partial `TransferLibrary` class.
 * `CopyofTransferFiletoServer` does a replace-mode upload, reconnecting through `ConnectHSFTP`
 * when needed. On certain socket error messages it resends in append mode or hands over to
 * `RetryTransferFiletoServer`. `CopyofRetryTransferFiletoServer` and
 * `RetryIntegrityFailedFileswithOldClient_Old` count attempts in the shared field
 * `mlngFileRetryCNT` and retry by calling like-named methods rather than each other. The integrity
 * retry also checks the server size and, on a mismatch, passes the job to `velreVel.exe` through
 * `BCTransfer.ini`.
 */
using System;
using System.Threading;
using System.Diagnostics;
using System.Windows;
using System.Windows.Forms;
using System.IO;
#region FTP
using Dart.PowerTCP.Ftp;
#endregion FTP
using System.Data.SqlClient;
#region 'DiAMONDLib
#endregion 'DiAMONDLib
#region NORSATIX Descryption
#endregion NORSATIX Decryption

namespace VelreVel
{
    public partial class TransferLibrary
    {
        #region Retry Transfer New (08/09/2012 - Move from BackupAgent2)
        /// <summary>
        /// This function is for trying to re-transfer the file to FTP server when the transfer failed before.
        /// </summary>
        private bool RetryIntegrityFailedFileswithOldClient_Old(string sFile, string sSubFolder, string sDestFileName, int Throttle, int Timeout, string sOrgFilename, long lngTraPrepSize)
        {
            // This method uploads the file again and checks the server size against
            // lngTraPrepSize. On a mismatch it deletes the remote file, writes the job to
            // BCTransfer.ini for velreVel.exe, and then polls that file for the result. An
            // exception is handled by retrying recursively, limited by the shared retry counter.
            WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient().", gCATEGORY_OFF, gLOGMODE_VERBOSE);

            // The method returns this value only when neither the try block nor the catch block
            // returns first. It starts as true, and only the catch branch for exhausted retries
            // sets it to false.
            bool blnReturns = true;

            try
            {

                // A "Cancel" value in `BackupProgressStatus` stops the attempt before the counter
                // changes, before any sleep and before any network call, and the method reports
                // failure.
                if (BackupProgressStatus == "Cancel") { return false; }

                // When `intIntegrityMaxRetry` is positive it becomes the limit `mlngFTPFileRetry`.
                // Otherwise the limit keeps its earlier value and the shared counter is reset to
                // 0, so the increment below makes this attempt number 1.
                if (this.intIntegrityMaxRetry > 0)
                { this.mlngFTPFileRetry = this.intIntegrityMaxRetry; }
                else
                { mlngFileRetryCNT = 0; }

                // The counter is a field, not a local. Its value carries over between calls,
                // including the recursive calls made from the catch block at the end of this
                // method.
                mlngFileRetryCNT = mlngFileRetryCNT + 1;

                // `FTPFileRetryAfter` is a count of seconds: a value of 5 blocks the calling
                // thread for 5000 ms before every attempt, and zero or a negative value skips the
                // pause.
                if (this.FTPFileRetryAfter > 0)
                { System.Threading.Thread.Sleep(this.FTPFileRetryAfter * 1000); }

                if (mlngFileRetryCNT > 0)
                {
                    // Worked example with a limit of 3: calls 1 to 3 log "Retry Transfer: n out of
                    // 3" and go on to upload. On the fourth call the counter is 4, which exceeds
                    // 3, so the method logs "3 out of 3" and returns false without contacting the
                    // server.
                    if (mlngFileRetryCNT > mlngFTPFileRetry)
                    {
                        WriteLogFile("Retry Transfer: " + mlngFTPFileRetry + " out of " + mlngFTPFileRetry + "  for File = " + sOrgFilename.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                        return false;
                    }
                    else
                    {
                        WriteLogFile("Retry Transfer: " + mlngFileRetryCNT + " out of " + mlngFTPFileRetry + "  for File = " + sOrgFilename.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                    }
                }

                // `strNpLog` switches the extra tracing lines in all three methods; only the exact
                // strings "True" and "Trans" turn them on.
                if(strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                
                // Both branches below run the same upload, size check and handoff steps. This one
                // uses the open connection, and the else branch first reconnects once through
                // `ConnectHSFTP`.
                if (ftpClnt.Connected == true)
                {
                    try
                    {
                        // The progress, trace and connection-change handlers are attached on every
                        // call before the upload. An exception while attaching them is swallowed
                        // so the upload still goes ahead.
                        ftpClnt.Progress += new FtpProgressEventHandler(ftpClient_Progress);
                        ftpClnt.Trace += new SegmentEventHandler(ftpClnt_Trace);
                        ftpClnt.ConnectedChanged += new EventHandler(ftpClnt_ConnectedChanged);
                    }
                    catch (Exception excp)
                    {

                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Ftp connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        // `DoCheckRestart` is called here only when tracing is on, and its result
                        // is only written to the log.
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> Restart Supported : " + this.DoCheckRestart().ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient step 1.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> sFile : " + sFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> sSubFolder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> sDestFileName : " + sDestFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> bUsePassive : " + this.bUsePassive.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    // Restart is switched on for the shared client before the upload, and nothing
                    // in this method switches it off again. This branch does not set `Passive`,
                    // `Timeout` or `StoreType`, so their earlier values on the client apply.
                    ftpClnt.Restart = true;

                    // `Throttle` is applied only when positive. Zero leaves whatever
                    // `MaxTransferRate` the client already had, including a limit set by an
                    // earlier call.
                    if (Throttle > 0)
                    { ftpClnt.MaxTransferRate = Throttle; }
               
                    // The remote path is `sFTPDirectory` joined with `sSubFolder` by `AppendFS`,
                    // followed by the destination name and the `sFileExt` field. Any exception
                    // thrown by `Put` goes to the outer catch, which drives the recursive retry.
                    ftpClnt.Put(sFile, AppendFS(sFTPDirectory, sSubFolder) + sDestFileName + sFileExt);

                    long srvSize = 0;
                    // The size that `VerifyServer` returns for the remote path is the only success
                    // test in this method; it must equal `lngTraPrepSize` exactly.
                    srvSize = VerifyServer(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName, 0);

                    // Worked example: a prepared size of 1048576 against a server size of 1048000
                    // takes this branch, so the remote copy is deleted and the job is handed over.
                    // If both are 1048576, the else branch returns true at once.
                    if (srvSize != lngTraPrepSize)
                    {
                        WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 1", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        // A failed delete, including a failed reconnect before the delete, is
                        // swallowed. The handoff below runs whether or not the remote file was
                        // removed.
                        try
                        {
                            if (ftpClnt.Connected == true)
                            {
                                ftpClnt.Delete(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName);
                            }
                            else
                            {
                                // When the connection has dropped since the upload, the delete is
                                // tried once after reconnecting. If `ConnectHSFTP` returns false,
                                // nothing is deleted.
                                if (this.ConnectHSFTP() == true)
                                { ftpClnt.Delete(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName); }
                            }
                        }
                        catch (Exception exd)
                        { }
                        WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 2", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        // A one-second pause separates the delete from writing the job file.
                        System.Threading.Thread.Sleep(1000);

                        // The job file is `BCTransfer.ini` in the `MDBPath` folder. The external
                        // program reads its `[Backup]` section and the method reads back its
                        // `[Transfer]` section.
                        INIFile ini = new INIFile(AppendBS(MDBPath) + "BCTransfer.ini");
                        // The `[Backup]` section receives the server address and port, the login
                        // fields, the account group, the local file, the subfolder under the key
                        // "extension", the destination name, the expected size and the login
                        // record id. Because each value goes through `ToString`, a null field
                        // throws here and lands in the outer catch.
                        ini.IniWriteValue("Backup", "ftpurl", this.strFTPURL.ToString());
                        ini.IniWriteValue("Backup", "port", this.strFTPPort.ToString());
                        ini.IniWriteValue("Backup", "username", this.sUsername.ToString());
                        ini.IniWriteValue("Backup", "password", this.sPassword.ToString());
                        ini.IniWriteValue("Backup", "accountgroup", this.sAccount.ToString());
                        ini.IniWriteValue("Backup", "filename", sFile.ToString());
                        ini.IniWriteValue("Backup", "extension", sSubFolder.ToString());
                        ini.IniWriteValue("Backup", "storename", sDestFileName.ToString());
                        ini.IniWriteValue("Backup", "filesize", lngTraPrepSize.ToString());
                        ini.IniWriteValue("Backup", "rcdid", this.ST_LoginRcdID.ToString());

                        WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 3", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        // A 3000 ms pause separates writing the job from reading `[Transfer]
                        // IsStarted`.
                        System.Threading.Thread.Sleep(3000);

                        // Only the exact string "True" counts as started. A missing key or any
                        // other value leads to launching `velreVel.exe`.
                        IsTraStart = ini.IniReadValue("Transfer", "IsStarted");
                        if (IsTraStart != "True")
                        {
                            try
                            {
                                // The first launch uses the bare program name with empty
                                // arguments, so the process's usual lookup decides which file is
                                // started.
                                System.Diagnostics.Process.Start("velreVel.exe",""); 
                            }
                            catch (Exception excp)
                            {
                                // Only this exact exception message triggers a second launch from
                                // the `MDBPath` folder. Any other launch failure is swallowed and
                                // polling still starts. An exception from the second
                                // `Process.Start` leaves this catch and reaches the outer catch.
                                if (excp.Message.ToString() == "The system cannot find the file specified")
                                {
                                    string strEXEPath = AppendBS(MDBPath) + "velreVel.exe";
                                    
                                    System.Diagnostics.Process.Start(strEXEPath, "");
                                }

                            }
                        }
                        
                        WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 4", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        // A 2000 ms pause comes before the first poll of the job file.
                        System.Threading.Thread.Sleep(2000);


                        // Each pass rereads `IsTransferCompleted`, `TransferStatus`,
                        // `TransferredBytes` and `ErrorMsg` from the `[Transfer]` section. It
                        // copies what it can into shared fields, waits one second and logs the raw
                        // values.
                        do
                        {
                            IsTraCom = ini.IniReadValue("Transfer", "IsTransferCompleted");
                            sTraStat = ini.IniReadValue("Transfer", "TransferStatus");
                            sTraByte = ini.IniReadValue("Transfer", "TransferredBytes");
                            sTraErrMsg = ini.IniReadValue("Transfer", "ErrorMsg");

                            if (!String.IsNullOrEmpty(sTraStat))
                            {
                                // Only the status text "Connecting to Server" is copied, reworded,
                                // into `ST_ServerStatus`; other statuses leave that field
                                // unchanged.
                                if (sTraStat == "Connecting to Server")
                                { this.ST_ServerStatus = "Connecting to server..."; }
                            }

                            if (!String.IsNullOrEmpty(sTraByte))
                            {
                                try
                                {
                                    // `FTPBytesTransferred` follows the helper's byte count. A
                                    // value that `Convert.ToInt64` rejects, such as "12kB", is
                                    // ignored and the previous count is kept.
                                    FTPBytesTransferred = Convert.ToInt64(sTraByte);
                                }
                                catch
                                { }
                            }
                            
                            // The one-second wait sits inside the loop, so each pass takes at
                            // least a second plus the time of the four reads.
                            System.Threading.Thread.Sleep(1000);
                            WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> IsTraCom : " + IsTraCom.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraStat : " + sTraStat.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraByte : " + sTraByte.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraErrMsg : " + sTraErrMsg.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                        while (IsTraCom == "True" && (sTraStat == "Error" || sTraStat == "Completed"));
                        WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 5", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                        WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> Do While End.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraStat : " + sTraStat.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> IsTraCom : " + IsTraCom.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);

                        // After the loop only "Completed" and "Error" decide the result here. For
                        // "Completed" the job file is deleted first so that its `[Transfer]`
                        // values cannot be read by a later handoff, and then true is returned.
                        if (sTraStat == "Completed")
                        {
                            WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 6", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            // The delete is guarded by `Exists` and a swallowed catch, so a locked
                            // or already removed file does not change the result.
                            if (System.IO.File.Exists(AppendBS(MDBPath) + "BCTransfer.ini") == true)
                            {
                                try 
                                {
                                    System.IO.File.Delete(AppendBS(MDBPath) + "BCTransfer.ini");
                                }
                                catch
                                { }
                            }
                            WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> Transfer completed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            return true;
                        }
                        else if (sTraStat == "Error")
                        {
                            // On "Error" the job file is removed in the same guarded way, and the
                            // helper's `ErrorMsg` is logged before returning false.
                            WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 7", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            if (System.IO.File.Exists(AppendBS(MDBPath) + "BCTransfer.ini") == true)
                            {
                                try 
                                {
                                    System.IO.File.Delete(AppendBS(MDBPath) + "BCTransfer.ini");
                                }
                                catch
                                { }
                            }
                            WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> Re-try failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("RetryIntegrityFailedFileswithOldClient(). Err : " + sTraErrMsg.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            return false;
                        }

                    }
                    else
                    {
                        // Server File Size match with source size.
                        return true;
                    }

                    // This line is reached only after a size mismatch whose final status is
                    // neither "Completed" nor "Error".
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient step 2.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }
                else
                {
                    // Disconnected branch: it logs at the debug category, reconnects once, and
                    // then repeats the steps of the connected branch.
                    WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> Ftp is disconnected.", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                    WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> Trying to reconnect ftp.", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                    if (this.ConnectHSFTP() == true)
                    {
                        try
                        {
                            // Handlers are attached only after a successful reconnect here, and
                            // failures while attaching them are swallowed as in the connected
                            // branch.
                            ftpClnt.Progress += new FtpProgressEventHandler(ftpClient_Progress);
                            ftpClnt.Trace += new SegmentEventHandler(ftpClnt_Trace);
                            ftpClnt.ConnectedChanged += new EventHandler(ftpClnt_ConnectedChanged);
                        }
                        catch (Exception excp)
                        {

                        }

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> Ftp is re-connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            // This branch logs the `bRestartSupported` field instead of calling
                            // `DoCheckRestart`.
                            WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> Restart Supported : " + this.bRestartSupported.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                        // As in the connected branch, Restart is enabled and Passive, Timeout and
                        // StoreType are left as the client has them.
                        ftpClnt.Restart = true;

                        if (Throttle > 0)
                        { ftpClnt.MaxTransferRate = Throttle; }

                        // Same remote path as the connected branch; an exception from `Put` goes
                        // to the outer catch.
                        ftpClnt.Put(sFile, AppendFS(sFTPDirectory, sSubFolder) + sDestFileName + sFileExt);

                        long srvSize = 0;
                        srvSize = VerifyServer(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName, 0);

                        // The same exact-size test decides between deleting and handing over, or
                        // returning true.
                        if (srvSize != lngTraPrepSize)
                        {
                            WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 1.", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                            try
                            {
                                // `ConnectHSFTP` has just succeeded, yet the connection is checked
                                // again before the delete; any failure here is swallowed.
                                if (ftpClnt.Connected == true)
                                {
                                    ftpClnt.Delete(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName);
                                }
                                else
                                {
                                    if (this.ConnectHSFTP() == true)
                                    { ftpClnt.Delete(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName); }
                                }

                            }
                            catch(Exception exd)
                            { }

                            WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 2.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            System.Threading.Thread.Sleep(1000);

                            // The same `BCTransfer.ini` path and `[Backup]` keys are written as in
                            // the connected branch, so the external program sees one format from
                            // either branch.
                            INIFile ini = new INIFile(AppendBS(MDBPath) + "BCTransfer.ini");
                            ini.IniWriteValue("Backup", "ftpurl", this.strFTPURL.ToString());
                            ini.IniWriteValue("Backup", "port", this.strFTPPort.ToString());
                            ini.IniWriteValue("Backup", "username", this.sUsername.ToString());
                            ini.IniWriteValue("Backup", "password", this.sPassword.ToString());
                            ini.IniWriteValue("Backup", "accountgroup", this.sAccount.ToString());
                            ini.IniWriteValue("Backup", "filename", sFile.ToString());
                            ini.IniWriteValue("Backup", "extension", sSubFolder.ToString());
                            ini.IniWriteValue("Backup", "storename", sDestFileName.ToString());
                            ini.IniWriteValue("Backup", "filesize", lngTraPrepSize.ToString());
                            ini.IniWriteValue("Backup", "rcdid", this.ST_LoginRcdID.ToString());
                            
                            // Here the 3000 ms pause comes before the Step 3 log line, the reverse
                            // of the connected branch; the delay between writing the job and
                            // reading `IsStarted` is the same.
                            System.Threading.Thread.Sleep(3000);
                            WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 3.", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                            IsTraStart = ini.IniReadValue("Transfer", "IsStarted");
                            if (IsTraStart != "True")
                            {
                                try
                                {
                                    // Same two-stage launch: first the bare name, then, only after
                                    // the exact "cannot find the file" message, the copy in
                                    // `MDBPath`.
                                    System.Diagnostics.Process.Start("velreVel.exe", "");
                                }
                                catch (Exception excp)
                                {
                                    if (excp.Message.ToString() == "The system cannot find the file specified")
                                    {
                                        string strEXEPath = AppendBS(MDBPath) + "velreVel.exe";

                                        System.Diagnostics.Process.Start(strEXEPath, "");
                                    }

                                }
                            }
                            
                            System.Threading.Thread.Sleep(2000);
                            WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 4.", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                            // The polling loop matches the connected branch: four reads, status
                            // and byte mirroring, then a one-second wait and logging.
                            do
                            {
                                IsTraCom = ini.IniReadValue("Transfer", "IsTransferCompleted");
                                sTraStat = ini.IniReadValue("Transfer", "TransferStatus");
                                sTraByte = ini.IniReadValue("Transfer", "TransferredBytes");
                                sTraErrMsg = ini.IniReadValue("Transfer", "ErrorMsg");

                                if (!String.IsNullOrEmpty(sTraStat))
                                {
                                    if (sTraStat == "Connecting to Server")
                                    { this.ST_ServerStatus = "Connecting to server..."; }
                                }

                                if (!String.IsNullOrEmpty(sTraByte))
                                {
                                    try
                                    {
                                        FTPBytesTransferred = Convert.ToInt64(sTraByte);
                                    }
                                    catch
                                    { }
                                }
                               
                                System.Threading.Thread.Sleep(1000);
                                WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> IsTraCom : " + IsTraCom.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraStat : " + sTraStat.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraByte : " + sTraByte.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraErrMsg : " + sTraErrMsg.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            }
                            while (IsTraCom == "True" && (sTraStat == "Error" || sTraStat == "Completed"));

                            WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 5.", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                            WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> Do While End.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraStat : " + sTraStat.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> IsTraCom : " + IsTraCom.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);

                            // "Completed" removes the job file and returns true; "Error" removes
                            // it, logs `ErrorMsg` and returns false.
                            if (sTraStat == "Completed")
                            {
                                WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 6.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                if (System.IO.File.Exists(AppendBS(MDBPath) + "BCTransfer.ini") == true)
                                {
                                    try 
                                    {
                                        System.IO.File.Delete(AppendBS(MDBPath) + "BCTransfer.ini");
                                    }
                                    catch
                                    { }
                                }
                                WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> Transfer completed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                          
                                return true;
                            }
                            else if (sTraStat == "Error")
                            {
                                WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 7.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                if (System.IO.File.Exists(AppendBS(MDBPath) + "BCTransfer.ini") == true)
                                {
                                    try 
                                    {
                                        System.IO.File.Delete(AppendBS(MDBPath) + "BCTransfer.ini");
                                    }
                                    catch
                                    { }
                                }
    
                                WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> Re-try failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                WriteLogFile("RetryIntegrityFailedFileswithOldClient(). Err : " + sTraErrMsg.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                return false;
                            }
                        }
                        else
                        {
                            // Server File Size match with source size.
                            return true;
                        }
                    }
                    else
                    {
                        // When `ConnectHSFTP` reports failure, nothing is uploaded; only the
                        // failure and the local file name are logged.
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> Re-try failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient(). File : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }

            }
            catch (Exception excp)
            {
                // A cancel during the failed attempt stops retrying before any counter change or
                // recursive call.
                if (BackupProgressStatus == "Cancel") { return false; }
                // This catch compares the shared counter with `FTPFileRetry`. While the counter is
                // lower, it calls `RetryIntegrityFailedFileswithOldClient` with the same arguments
                // and does not use its result. The message checks below run only after that call
                // has returned.
                if (mlngFileRetryCNT < FTPFileRetry)
                {
                    RetryIntegrityFailedFileswithOldClient(sFile, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename, lngTraPrepSize);
                    // Four messages each lower the shared counter by one: a data-connection
                    // opening reply, a closed control connection, a failed connection attempt and
                    // a forcibly closed connection. The last three also call `Logout`. Matching
                    // uses `Contains`, so the text may appear anywhere in the message.
                    if (excp.Message.ToString().Contains("150 Opening Binary mode data connection"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                    }
                    else if (excp.Message.ToString().Contains("Control connection unexpectedly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (excp.Message.ToString().Contains("A connection attempt failed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (excp.Message.ToString().Contains("An existing connection was forcibly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (excp.Message.ToString().Contains("Request: PASV"))
                    {
                        // For a message containing "Request: PASV", a raw PASV command is sent
                        // before the counter is lowered. An exception from `SendCommand` escapes
                        // the method, because it is thrown inside the catch block.
                        ftpClnt.SendCommand("PASV");
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                    }
                    else
                    {
                        

                        // Other messages leave the counter unchanged and only log the position.
                        // The logged count is capped at the limit: a counter of 5 with a limit of
                        // 3 logs "3 out of 3".
                        if (mlngFileRetryCNT > 0)
                        {
                            if (mlngFileRetryCNT > mlngFTPFileRetry)
                            {
                                WriteLogFile("Retry Transfer: " + mlngFTPFileRetry + " out of " + mlngFTPFileRetry + "  for File = " + sOrgFilename.ToString(), gCATEGORY_DEBUG, gLOGMODE_DEFAULT);
                            }
                            else
                            {
                                WriteLogFile("Retry Transfer: " + mlngFileRetryCNT + " out of " + mlngFTPFileRetry + "  for File = " + sOrgFilename.ToString(), gCATEGORY_DEBUG, gLOGMODE_DEFAULT);
                            }
                        }
                    }
                }
                else
                {
                    // Retries are exhausted, so the result becomes false. No further attempt is
                    // made, but the same message checks still adjust the counter and log out.
                    blnReturns = false;

                    if (excp.Message.ToString().Contains("150 Opening Binary mode data connection"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;

                    }
                    else if (excp.Message.ToString().Contains("Control connection unexpectedly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (excp.Message.ToString().Contains("A connection attempt failed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (excp.Message.ToString().Contains("An existing connection was forcibly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (excp.Message.ToString().Contains("Request: PASV"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        // In this branch the counter is lowered before PASV is sent, so it is
                        // already adjusted even if `SendCommand` throws.
                        ftpClnt.SendCommand("PASV");
                    }
                    else
                    {
                        

                        if (mlngFileRetryCNT > 0)
                        {
                            if (mlngFileRetryCNT > mlngFTPFileRetry)
                            {
                                WriteLogFile("Retry Transfer: " + mlngFTPFileRetry + " out of " + mlngFTPFileRetry + "  for File = " + sOrgFilename.ToString(), gCATEGORY_OFF, gLOGMODE_DEFAULT);
                            }
                            else
                            {
                                WriteLogFile("Retry Transfer: " + mlngFileRetryCNT + " out of " + mlngFTPFileRetry + "  for File = " + sOrgFilename.ToString(), gCATEGORY_OFF, gLOGMODE_DEFAULT);
                            }
                            // For unmatched errors, when the counter is positive, the full
                            // exception text including its stack trace is written through
                            // `excp.ToString()` at the default log mode.
                            WriteLogFile("FILE NOT TRANSFERRED. FILE NAME = " + sOrgFilename.ToString() + " REASON: " + excp.ToString(), gCATEGORY_OFF, gLOGMODE_DEFAULT);
                        }
                    }
                }
            }

            return blnReturns;
        }


        /// <summary>
        /// This function is used for transferring a file to FTP server.
        /// </summary>
        private bool CopyofTransferFiletoServer(string sFile, string sSubFolder, string sDestFileName, int Throttle, int Timeout, string sOrgFilename)
        {
            // The entry trace is written only when `strNpLog` is "True" or "Trans".
            if(strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling TransferFiletoServer().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            #region Transfer available
            try
            {
                try
                {
                    // Handlers are attached on every call before the connection check. A failure
                    // to attach them is swallowed so the transfer still runs.
                    ftpClnt.Progress += new FtpProgressEventHandler(ftpClient_Progress);
                    ftpClnt.Trace += new SegmentEventHandler(ftpClnt_Trace);
                    ftpClnt.ConnectedChanged += new EventHandler(ftpClnt_ConnectedChanged);
                }
                catch (Exception excp)
                {

                }

                // With an open connection, the method applies the transfer settings and uploads.
                // It returns true as soon as `Put` returns without an exception; no server size
                // check is made.
                if (ftpClnt.Connected == true)
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Ftp connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    if(strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("TransferFiletoServer step 1.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). --> sFile : " + sFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). --> sSubFolder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). --> sDestFileName : " + sDestFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    // `Throttle` and `Timeout` are applied only when positive. Zero keeps whatever
                    // the shared client already had from earlier calls.
                    if (Throttle > 0)
                    { ftpClnt.MaxTransferRate = Throttle; }

                    if (Timeout > 0)
                    { ftpClnt.Timeout = Timeout; }

                    // `Passive` is set from `bUsePassive` on every call, so a change to that field
                    // takes effect on the next transfer.
                    ftpClnt.Passive = this.bUsePassive;

                    // Replace mode is set so that an existing remote file with the same name is
                    // overwritten rather than added to.
                    ftpClnt.StoreType = StoreType.Replace;

                    // The remote path here is `AppendBS(sSubFolder)` plus the destination name.
                    // Unlike the integrity retry, it uses neither `sFTPDirectory` nor `sFileExt`.
                    ftpClnt.Put(sFile, AppendBS(sSubFolder) + sDestFileName);

                    if(strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("TransferFiletoServer step 2.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    return true;
                }
                else
                {
                    WriteLogFile("TransferFiletoServer(). --> Ftp is disconnected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("TransferFiletoServer(). --> Trying to reconnect ftp.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    // After a successful reconnect the settings are applied again. Any exception
                    // in this path is caught locally and returns false, so the message-based
                    // recovery in the outer catch covers only the connected path.
                    if (this.ConnectHSFTP() == true)
                    {
                        WriteLogFile("TransferFiletoServer(). --> Ftp is re-connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        try
                        {
                            if (Throttle > 0)
                            { ftpClnt.MaxTransferRate = Throttle; }

                            if (Timeout > 0)
                            { ftpClnt.Timeout = Timeout; }

                            ftpClnt.Passive = this.bUsePassive;

                            ftpClnt.StoreType = StoreType.Replace;

                            ftpClnt.Put(sFile, AppendBS(sSubFolder) + sDestFileName);

                            return true;
                        }
                        catch (Exception excp)
                        {
                            WriteLogFile("Excp(TransferFiletoServer()).. Ex -- " + excp.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("TransferFiletoServer(). File : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            return false;
                        }
                    }
                    else
                    {
                        // A failed reconnect returns false with no further attempt.
                        WriteLogFile("TransferFiletoServer(). --> Re-try failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). File : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        return false;
                    }
                }
            }
             #endregion Transfer available
            #region Transfer catch error exceptions
            catch (Exception excp)
            {
                // Every exception from the connected path arrives here. The shared byte counter is
                // reset to 0 before logging and before any recovery is attempted.
                FTPBytesTransferred = 0;

                WriteLogFile("Excp(TransferFiletoServer()). Ex -- " + excp.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);

                WriteLogFile("TransferFiletoServer(). --> sFile : " + sFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("TransferFiletoServer(). --> sSubFolder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("TransferFiletoServer(). --> sDestFileName : " + sDestFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                // The throttle and timeout values are logged under the labels "Th.e" and "T.ot".
                WriteLogFile("TransferFiletoServer(). --> Th.e : " + Throttle, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("TransferFiletoServer(). --> T.ot : " + Timeout, gCATEGORY_OFF, gLOGMODE_VERBOSE);

                //=== START : Added due to FTP client not able to detect lost connection during transfer.
                if (excp.Message.ToString() == "Send failed at the Socket Level.  The Socket may have been closed abruptly or timed out." ||
                    excp.Message.ToString() == "A connection attempt failed because the connected party did not properly respond after a period of time, or established connection failed because connected host has failed to respond")
                {
                    // For these two exact socket messages, the client is first disconnected
                    // through `DisConnectFTP` if it still reports a connection, and then the
                    // connection state is checked again.
                    if (ftpClnt.Connected == true)
                    {
                        DisConnectFTP();
                    }

                    // If the client still reports a connection after `DisConnectFTP`, the file is
                    // sent again on that connection; otherwise the method reconnects first. Both
                    // paths return false on a second failure.
                    if (ftpClnt.Connected == true)
                    {
                        WriteLogFile("TransferFiletoServer(). --> ftpClnt.Connected = True", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        try
                        {
                            
                        // Append mode makes the server add the upload to the remote file instead
                        // of replacing it. Throttle, timeout and passive settings from the first
                        // attempt remain on the client.
                        ftpClnt.StoreType = StoreType.Append;

                            ftpClnt.Put(sFile, AppendBS(sSubFolder) + sDestFileName);

                            return true;
                        }
                        catch (Exception excpRetry)
                        {
                            WriteLogFile("Excp(TransferFiletoServer()). Ex -- " + excpRetry.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("TransferFiletoServer(). File : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            return false;
                        }
                    }
                    else
                    {
                        WriteLogFile("TransferFiletoServer(). --> Ftp is disconnected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). --> Trying to reconnect ftp.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        // One reconnect attempt is made; on success the resend uses append mode,
                        // and on failure false is returned.
                        if (this.ConnectHSFTP() == true)
                        {
                            WriteLogFile("TransferFiletoServer(). --> Ftp is re-connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            try
                            {
                                ftpClnt.StoreType = StoreType.Append;

                                ftpClnt.Put(sFile, AppendBS(sSubFolder) + sDestFileName);

                                return true;
                            }
                            catch (Exception excpRetry)
                            {
                                WriteLogFile("Excp(TransferFiletoServer()). Ex -- " + excpRetry.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                WriteLogFile("TransferFiletoServer(). File : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                return false;
                            }
                        }
                        else
                        {
                            WriteLogFile("TransferFiletoServer(). --> Re-try failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("TransferFiletoServer(). File : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            return false;
                        }

                    }


                
                }
                else if (excp.Message.ToString().Replace(".", "").Trim() == "Operation in progress")
                {
                    try
                    {
                        ftpClnt.StoreType = StoreType.Append;
                        WriteLogFile("TransferFiletoServer(). Retry the file again. Filename : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);

                        ftpClnt.Put(sFile, AppendBS(sSubFolder) + sDestFileName);

                        return true;

                    }
                    catch (Exception excpRetry)
                    {
                        WriteLogFile("Excp(TransferFiletoServer()). Ex -- " + excpRetry.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). File : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        return false;
                    }
                }
                else if (excp.Message.ToString().ToLower().Trim() == "control connection unexpectedly closed" || 
                            excp.Message.ToString().Replace(".", "").Trim() == "An existing connection was forcibly closed by the remote host")
                {
                    if (RetryTransferFiletoServer(sFile, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename) == true)
                    {
                        return true;
                    }
                    else
                    {
                        WriteLogFile("TransferFiletoServer(). --> Re-try failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). File : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        return false;
                    }
                }
                // Any other exception message ends with false and no resend.
                return false;
            }
            #endregion Transfer catch error exceptions
        }

        /// <summary>
        /// This function is for trying to re-transfer the file to FTP server when transfer failed.
        /// </summary>
        private bool CopyofRetryTransferFiletoServer(string sFile, string sSubFolder, string sDestFileName, int Throttle, int Timeout,string sOrgFilename)
        {
            // The handler attachment is wrapped in two try blocks; an exception from either level
            // is swallowed and the retry continues.
            try
            {
                try
                {
                    ftpClnt.Progress += new FtpProgressEventHandler(ftpClient_Progress);
                    ftpClnt.Trace += new SegmentEventHandler(ftpClnt_Trace);
                    ftpClnt.ConnectedChanged += new EventHandler(ftpClnt_ConnectedChanged);
                }
                catch (Exception excp)
                {

                }
            }
            catch (Exception excp)
            {
            }

            // `blnReturns` starts as true and is set to false only when the catch block finds the
            // counter not below `FTPFileRetry`.
            bool blnReturns = true;
            try
            {
                // The increment uses the shared counter, which this method never resets, so the
                // count continues from earlier calls and from the integrity retry.
                mlngFileRetryCNT = mlngFileRetryCNT + 1;

                if(strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("Calling RetryTransferFiletoServer().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }


                // The connected path applies the same throttle, timeout, passive and replace-mode
                // settings as `CopyofTransferFiletoServer` before uploading.
                if (ftpClnt.Connected == true)
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Ftp connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    if(strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("RetryTransferFiletoServer step 1.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryTransferFiletoServer(). --> sFile : " + sFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryTransferFiletoServer(). --> sSubFolder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryTransferFiletoServer(). --> sDestFileName : " + sDestFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    if (Throttle > 0)
                    { ftpClnt.MaxTransferRate = Throttle; }

                    if (Timeout > 0)
                    { ftpClnt.Timeout = Timeout; }

                    ftpClnt.Passive = this.bUsePassive;

                    ftpClnt.StoreType = StoreType.Replace;

                    // No return follows the upload; success is reported through `blnReturns` at
                    // the end of the method.
                    ftpClnt.Put(sFile, AppendBS(sSubFolder) + sDestFileName);

                    if(strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("RetryTransferFiletoServer step 2.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }
                else
                {
                    WriteLogFile("RetryTransferFiletoServer(). --> Ftp is disconnected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("RetryTransferFiletoServer(). --> Trying to reconnect ftp.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    // A single reconnect attempt is made; on success the settings are applied
                    // again and the file is uploaded in replace mode.
                    if (this.ConnectHSFTP() == true)
                    {
                        WriteLogFile("RetryTransferFiletoServer(). --> Ftp is re-connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                        if (Throttle > 0)
                        { ftpClnt.MaxTransferRate = Throttle; }

                        if (Timeout > 0)
                        { ftpClnt.Timeout = Timeout; }

                        ftpClnt.Passive = this.bUsePassive;

                        ftpClnt.StoreType = StoreType.Replace;

                        ftpClnt.Put(sFile, AppendBS(sSubFolder) + sDestFileName);
                    }
                    else
                    {
                        // When the reconnect fails, the method only logs the failure and the local
                        // file name.
                        WriteLogFile("RetryTransferFiletoServer(). --> Re-try failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryTransferFiletoServer(). File : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }
            }
            catch (Exception excp)
            {
                // Worked example with `FTPFileRetry` 3: a failure at counter 1 or 2 calls
                // `RetryTransferFiletoServer` with the same arguments, and its result is not used.
                // A failure at counter 3 is not below the limit, so the result is set to false.
                if (mlngFileRetryCNT < FTPFileRetry)
                { RetryTransferFiletoServer(sFile, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename); }
                else
                { blnReturns = false; }

            }
            // The value returned here is false only when the retry limit was reached in the catch
            // block.
            return blnReturns;
        }
        #endregion Retry Transfer New (08/09/2012 - Move from BackupAgent2)
    }
}
