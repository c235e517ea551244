/*
 * Re-sends a file whose server-side size did not match the size prepared for it, in one of two
 * ways. RetryIntegrityFailedFiles uploads again over the class's shared FTP client, asks
 * VerifyServer for the stored size, and calls itself until the sizes agree or the shared counter
 * mlngFileRetryCNT reaches FTPFileRetry, waiting FTPFileRetryAfter seconds before each attempt.
 * RetryIntegrityFailedFileswithOldClient instead removes the server copy, closes the client and
 * hands the job to an external program through BCTransfer.ini in MDBPath, then follows that
 * program's progress through the same file until it exits. Both methods read BackupProgressStatus
 * to stop on "Cancel", and both rely on ConnectHSFTP to bring the client back when it has dropped.
 * The counter is a field that each call only raises or lowers, so its value on entry decides how
 * many attempts remain.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Dart.PowerTCP.Ftp;
using System.Diagnostics;
using System.IO.Compression;
using System.Threading;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace VelreVel
{
    #region TransferLibrary
    public partial class TransferLibrary
    {
        #region RetryIntegrityFailedFiles
        /// <summary>
        /// Uploads sFile again, compares the size reported by VerifyServer with lngTraPrepSize, and
        /// calls itself while they differ. Returns false on cancel, or when an exception or a size
        /// mismatch arrives after the counter has reached FTPFileRetry; otherwise returns true.
        /// </summary>
        private bool RetryIntegrityFailedFiles(string sFile, string sSubFolder, string sDestFileName, int Throttle, int Timeout, string sOrgFilename, long lngTraPrepSize)
        {

            // Starts true and changes only through the nested call's result, the limit branches
            // and the cancel returns.
            bool bRst = true;

            try
            {
                // Checked before the counter moves, so a cancelled backup returns false without
                // using up an attempt or sleeping.
                if (this.BackupProgressStatus == "Cancel")
                {
                    return false;
                }

                // A positive intIntegrityMaxRetry replaces mlngFTPFileRetry on every call, and
                // zero or less keeps the value already there. Here mlngFTPFileRetry only feeds the
                // log text, while the limit checks read FTPFileRetry.
                if (this.intIntegrityMaxRetry > 0)
                {
                    this.mlngFTPFileRetry = this.intIntegrityMaxRetry;
                }

                // Each call, the first one included, counts as one attempt on the shared counter
                // before any connection check. Example: entering at 0 with FTPFileRetry 3, the
                // calls see 1, 2 and 3, and at 3 a mismatch no longer recurses and false comes
                // back.
                mlngFileRetryCNT = mlngFileRetryCNT + 1;

                if (this.FTPFileRetryAfter > 0)
                {
                    // The wait is in whole seconds and blocks the calling thread.
                    // FTPFileRetryAfter 5 sleeps 5000 ms before every attempt, the first one
                    // included.
                    System.Threading.Thread.Sleep(FTPFileRetryAfter * 1000);
                }

                if (mlngFileRetryCNT > 0)
                {
                    // Once the counter passes mlngFTPFileRetry, the log shows the cap on both
                    // sides, so counter 5 with cap 3 reads "3 out of 3" instead of "5 out of 3".
                    if (mlngFileRetryCNT > mlngFTPFileRetry)
                    {
                        WriteLogFile("Retry Transfer: " + mlngFTPFileRetry.ToString() + " out of " + mlngFTPFileRetry.ToString() + "  for File = " + sOrgFilename.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                    }
                    else
                    {
                        WriteLogFile("Retry Transfer: " + mlngFileRetryCNT.ToString() + " out of " + mlngFTPFileRetry.ToString() + "  for File = " + sOrgFilename.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                    }
                }

                // strNpLog set to "True" or "Trans" turns on the step-by-step verbose trace used
                // throughout both methods.
                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("Calling RetryIntegrityFailedFiles().", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                }

                // The connected and disconnected branches run the same upload and size check, and
                // the second one first reconnects through ConnectHSFTP.
                if (ftpClnt.Connected)
                {
                    try
                    {
                        // Handlers are attached on every call, nested ones included. The empty
                        // catch means a failure to attach does not stop the upload.
                        ftpClnt.Progress += new FtpProgressEventHandler(ftpClient_Progress);
                        ftpClnt.Trace += new SegmentEventHandler(ftpClnt_Trace);
                        ftpClnt.ConnectedChanged += new EventHandler(ftpClnt_ConnectedChanged);
                    }
                    catch (Exception)
                    {
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Ftp connected.", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                        // DoCheckRestart is called only for this log line, and its result is not
                        // kept.
                        WriteLogFile("RetryIntegrityFailedFiles(). --> Restart Supported : " + DoCheckRestart().ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("RetryIntegrityFailedFiles step 1.", (int)enumLogType.Normal, gLOGMODE_VERBOSE);

                        WriteLogFile("RetryIntegrityFailedFiles(). --> sFile : " + sFile, (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFiles(). --> sSubFolder : " + sSubFolder, (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFiles(). --> sDestFileName : " + sDestFileName, (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFiles(). --> bUsePassive : " + bUsePassive.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    }

                    // Restart and, for a positive Throttle, MaxTransferRate are set on the shared
                    // client before Put. A Throttle of zero or less leaves whatever rate the
                    // client already had.
                    ftpClnt.Restart = true;

                    if (Throttle > 0)
                    {
                        ftpClnt.MaxTransferRate = Throttle;
                    }

                    // The target path is sFTPDirectory joined with sSubFolder by AppendFS,
                    // followed by sDestFileName and sFileExt.
                    ftpClnt.Put(sFile, AppendFS(sFTPDirectory, sSubFolder) + sDestFileName + sFileExt);

                    long lngVerifyResult = 0;
                    // VerifyServer's result is taken as the size of the stored file, and it must
                    // equal lngTraPrepSize exactly for this attempt to count as good.
                    lngVerifyResult = VerifyServer(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName, 0);

                    if (lngVerifyResult != lngTraPrepSize)
                    {
                        // Only a copy larger than expected is deleted before the retry, and a
                        // smaller one stays on the server. Example: with 1000 bytes prepared, a
                        // reported 1200 removes the copy, while a reported 800 keeps it and goes
                        // straight to the retry check.
                        if(lngVerifyResult > lngTraPrepSize)
                        {
                            try
                            {
                                if (ftpClnt.Connected)
                                {
                                    ftpClnt.Delete(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName);
                                }
                                else
                                {
                                    // When the client has dropped, deletion is tried once after
                                    // ConnectHSFTP. A failed reconnect or any delete error is
                                    // swallowed, and the retry check still follows.
                                    if (ConnectHSFTP())
                                    {
                                        ftpClnt.Delete(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName);
                                    }
                                }
                            }
                            catch (Exception)
                            {

                            }
                        }

                        // The nested call's result becomes this call's result. Once the counter
                        // has reached FTPFileRetry, no further attempt is made and false is returned.
                        if (mlngFileRetryCNT < FTPFileRetry)
                        {
                            bRst = RetryIntegrityFailedFiles(sFile, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename, lngTraPrepSize);
                        }
                        else
                        {
                            bRst = false;
                        }
                    }

                    // With nested attempts, this line is written once per level as each call
                    // returns, innermost first.
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("RetryIntegrityFailedFiles step 2.", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    }
                }
                else
                {
                    // Both lines are logged as Critical and are written whatever strNpLog holds.
                    WriteLogFile("RetryIntegrityFailedFiles(). --> Ftp is disconnected.", (int)enumLogType.Critical, gLOGMODE_VERBOSE);

                    WriteLogFile("RetryIntegrityFailedFiles(). --> Trying to reconnect ftp.", (int)enumLogType.Critical, gLOGMODE_VERBOSE);

                    // After a successful reconnect, the same sequence as the connected branch
                    // runs: handlers, Restart, throttle, Put, size check and the guarded retry.
                    if (ConnectHSFTP())
                    {
                        try
                        {
                            ftpClnt.Progress += new FtpProgressEventHandler(ftpClient_Progress);
                            ftpClnt.Trace += new SegmentEventHandler(ftpClnt_Trace);
                            ftpClnt.ConnectedChanged += new EventHandler(ftpClnt_ConnectedChanged);
                        }
                        catch (Exception)
                        {
                        }

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("RetryIntegrityFailedFiles(). --> Ftp is re-connected.", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                            // Unlike the connected branch, this logs the stored bRestartSupported
                            // field instead of calling DoCheckRestart.
                            WriteLogFile("RetryIntegrityFailedFiles(). --> Restart Supported : " + bRestartSupported.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                        }

                        ftpClnt.Restart = true;

                        if (Throttle > 0)
                        {
                            ftpClnt.MaxTransferRate = Throttle;
                        }

                        ftpClnt.Put(sFile, AppendFS(sFTPDirectory, sSubFolder) + sDestFileName + sFileExt);


                        long lngVerifyResult = 0;
                        lngVerifyResult = VerifyServer(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName, 0);

                        if (lngVerifyResult != lngTraPrepSize)
                        {
                            // The same rule as above applies here: only an oversized copy is
                            // removed before the next attempt.
                            if (lngVerifyResult > lngTraPrepSize)
                            {
                                try
                                {
                                    if (ftpClnt.Connected)
                                    {
                                        ftpClnt.Delete(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName);
                                    }
                                    else
                                    {
                                        if (ConnectHSFTP())
                                        {
                                            ftpClnt.Delete(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName);
                                        }
                                    }
                                }
                                catch (Exception)
                                {

                                }
                            }

                            // The limit check and the way the nested result is taken match the
                            // connected branch.
                            if (mlngFileRetryCNT < FTPFileRetry)
                            {
                                bRst = RetryIntegrityFailedFiles(sFile, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename, lngTraPrepSize);
                            }
                            else
                            {
                                bRst = false;
                            }
                        }
                    }
                    else
                    {
                        // When ConnectHSFTP fails, nothing is uploaded and no further attempt
                        // starts from this branch; only these two lines are logged.
                        WriteLogFile("RetryIntegrityFailedFiles(). --> Re-try failed.", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFiles(). File : " + sFile.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Cancel is checked first in the catch as well, so a cancelled backup returns
                // false whatever the exception was.
                if (this.BackupProgressStatus == "Cancel")
                {
                    return false;
                }

                // The limit test uses the counter as it was raised at the start of this call.
                if (mlngFileRetryCNT < FTPFileRetry)
                {
                    // The retry runs before the exception text is examined, so the counter
                    // adjustments below happen only after the whole nested chain has finished.
                    RetryIntegrityFailedFiles(sFile, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename, lngTraPrepSize);

                    // These connection messages are matched as substrings of the exception
                    // message. Each lowers the shared counter by one after the nested attempt has
                    // returned, which gives one attempt back to any later use of the counter. The
                    // three socket and control-connection failures also call Logout.
                    if (ex.Message.ToString().Contains("150 Opening Binary mode data connection"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                    }
                    else if (ex.Message.ToString().Contains("Control connection unexpectedly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (ex.Message.ToString().Contains("A connection attempt failed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (ex.Message.ToString().Contains("An existing connection was forcibly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (ex.Message.ToString().Contains("Request: PASV"))
                    {
                        // For the PASV message, the command is sent over the client before the
                        // counter is lowered. An exception from SendCommand leaves the method from
                        // inside this catch.
                        ftpClnt.SendCommand("PASV");
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                    }
                    else
                    {
                        // Any other message only logs the attempt count, at gLOGMODE_DEFAULT
                        // rather than the verbose mode used at the top.
                        if (mlngFileRetryCNT > 0)
                        {
                            if (mlngFileRetryCNT > mlngFTPFileRetry)
                            {
                                WriteLogFile("Retry Transfer: " + mlngFTPFileRetry.ToString() + " out of " + mlngFTPFileRetry.ToString() + "  for File = " + sOrgFilename.ToString(), gCATEGORY_DEBUG, gLOGMODE_DEFAULT);
                            }
                            else
                            {
                                WriteLogFile("Retry Transfer: " + mlngFileRetryCNT.ToString() + " out of " + mlngFTPFileRetry.ToString() + "  for File = " + sOrgFilename.ToString(), gCATEGORY_DEBUG, gLOGMODE_DEFAULT);
                            }
                        }
                    }
                }
                else
                {
                    // Once the limit is reached, this call reports failure and no further attempt
                    // is made for any message.
                    bRst = false;

                    // The same substring matching lowers the counter and logs out as in the branch
                    // above, but no nested attempt is started.
                    if (ex.Message.ToString().Contains("150 Opening Binary mode data connection"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                    }
                    else if (ex.Message.ToString().Contains("Control connection unexpectedly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (ex.Message.ToString().Contains("A connection attempt failed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (ex.Message.ToString().Contains("An existing connection was forcibly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (ex.Message.ToString().Contains("Request: PASV"))
                    {
                        // Here the counter is lowered before PASV is sent, so it changes even when
                        // SendCommand throws.
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        ftpClnt.SendCommand("PASV");
                    }
                    else
                    {
                        // For unknown messages, the final "FILE NOT TRANSFERRED" line with the
                        // full exception text is logged under gCATEGORY_OFF. This happens only
                        // when the counter is above zero.
                        if (mlngFileRetryCNT > 0)
                        {
                            if (mlngFileRetryCNT > mlngFTPFileRetry)
                            {
                                WriteLogFile("Retry Transfer: " + mlngFTPFileRetry.ToString() + " out of " + mlngFTPFileRetry.ToString() + "  for File = " + sOrgFilename.ToString(), gCATEGORY_OFF, gLOGMODE_DEFAULT);
                            }
                            else
                            {
                                WriteLogFile("Retry Transfer: " + mlngFileRetryCNT.ToString() + " out of " + mlngFTPFileRetry.ToString() + "  for File = " + sOrgFilename.ToString(), gCATEGORY_OFF, gLOGMODE_DEFAULT);
                            }

                            WriteLogFile("FILE NOT TRANSFERRED. FILE NAME = " + sOrgFilename.ToString() + " REASON: " + ex.ToString(), gCATEGORY_OFF, gLOGMODE_DEFAULT);
                        }
                    }
                }
            }

            return bRst;
        }

        /// <summary>
        /// Hands the file to the external velreVel.exe tool through BCTransfer.ini in MDBPath. It
        /// polls that file once a second until the process is gone or the backup is cancelled.
        /// </summary>
        private bool RetryIntegrityFailedFileswithOldClient(string sFile, string sSubFolder, string sDestFileName, int Throttle, int Timeout, string sOrgFilename, long lngTraPrepSize)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient().", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
            }

            // Starts true and is set false only by a cancel inside the polling loop or by the
            // final size check. The early returns below bypass it.
            bool bRst = true;

            try
            {
                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> sFile : " + sFile, (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> sSubFolder : " + sSubFolder, (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> sDestFileName : " + sDestFileName, (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> bUsePassive : " + bUsePassive.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);

                    WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 1", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                }

                // The server copy is removed first, reconnecting through ConnectHSFTP when needed.
                // Any error is ignored, so the hand-off goes ahead even when nothing was deleted.
                try
                {
                    if (ftpClnt.Connected)
                    {
                        ftpClnt.Delete(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName);
                    }
                    else
                    {
                        if (ConnectHSFTP())
                        {
                            ftpClnt.Delete(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName);
                        }
                    }
                }
                catch (Exception)
                {

                }

                try
                {
                    // The shared client is closed and errors are ignored. Later code in this
                    // method must therefore reconnect through ConnectHSFTP before using it, as the
                    // size check at the end does.
                    ftpClnt.Close();
                }
                catch (Exception)
                {

                }

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 2", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                }

                // Together with the later pauses of three and four seconds, this blocks the thread
                // for eight seconds before the first poll, whatever the outcome.
                System.Threading.Thread.Sleep(1000);

                // Every value the external program needs goes under the Backup section of this
                // file, and its progress is read back from the Transfer section.
                VelreVel.TransferLibrary.INIFile objCfg = new VelreVel.TransferLibrary.INIFile(AppendBS(MDBPath) + "BCTransfer.ini");

                objCfg.IniWriteValue("Backup", "ftpurl", this.ST_ServerURL.ToString());
                objCfg.IniWriteValue("Backup", "port", this.ST_Port.ToString());
                objCfg.IniWriteValue("Backup", "username", sUsername.ToString());
                objCfg.IniWriteValue("Backup", "password", sPassword.ToString());
                objCfg.IniWriteValue("Backup", "accountgroup", sAccount.ToString());
                // The extension key carries sSubFolder, storename carries sDestFileName, and
                // filesize carries lngTraPrepSize as decimal text, for example "1048576".
                objCfg.IniWriteValue("Backup", "filename", sFile.ToString());
                objCfg.IniWriteValue("Backup", "extension", sSubFolder.ToString());
                objCfg.IniWriteValue("Backup", "storename", sDestFileName.ToString());
                objCfg.IniWriteValue("Backup", "filesize", lngTraPrepSize.ToString());
                objCfg.IniWriteValue("Backup", "rcdid", this.ST_LoginRcdID.ToString());

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 3", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                }

                System.Threading.Thread.Sleep(3000);

                // When the Transfer section already reports IsStarted as exactly "True", no new
                // process is launched and the loop below follows the one already running. Any
                // other value starts it.
                IsTraStart = objCfg.IniReadValue("Transfer", "IsStarted");

                if (IsTraStart != "True")
                {
                    try
                    {
                        ProcessStartInfo Info = new ProcessStartInfo();

                        Info.FileName = "velreVel.exe";
                        Info.CreateNoWindow = false;
                        // UseShellExecute is required for the Verb to take effect. On Windows
                        // major version 6 and later, the runas verb asks for elevation, while
                        // older systems start the program plainly.
                        Info.UseShellExecute = true;

                        if (Environment.OSVersion.Version.Major >= 6)
                        {
                            Info.Verb = "runas";
                        }

                        Process Start = new Process();
                        Start.StartInfo = Info;
                        Start.Start();
                    }
                    catch (Exception Excp)
                    {
                        // A second launch with MDBPath as the working directory happens only on
                        // this exact English message. Other failures are logged and the method
                        // returns false.
                        if (Excp.Message.ToString() == "The system cannot find the file specified")
                        {
                            ProcessStartInfo Info = new ProcessStartInfo();

                            Info.FileName = "velreVel.exe";
                            Info.WorkingDirectory = MDBPath;
                            Info.CreateNoWindow = false;
                            Info.UseShellExecute = true;

                            if (Environment.OSVersion.Version.Major >= 6)
                            {
                                Info.Verb = "runas";
                            }

                            Process Start = new Process();
                            Start.StartInfo = Info;
                            Start.Start();
                        }
                        else
                        {
                            WriteLogFile("Excp(RetryIntegrityFailedFileswithOldClient). Ex : " + Excp.Message.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                            return false;
                        }
                    }
                }

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 4", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                }

                System.Threading.Thread.Sleep(4000);

                Boolean bWhile = true;

                // Each pass reads the four Transfer keys, updates the status and byte count held
                // by the class, waits a second, and then stops on cancel or when IsProcessOpen
                // finds no process named velrevel. The loop has no time limit of its own.
                while (bWhile)
                {
                    IsTraCom = objCfg.IniReadValue("Transfer", "IsTransferCompleted");
                    sTraStat = objCfg.IniReadValue("Transfer", "TransferStatus");
                    sTraByte = objCfg.IniReadValue("Transfer", "TransferredBytes");
                    sTraErrMsg = objCfg.IniReadValue("Transfer", "ErrorMsg");

                    if (!string.IsNullOrEmpty(sTraStat))
                    {
                        // Only the exact text "Connecting to Server" sets a visible status. Any
                        // other non-empty status clears it, and an empty one leaves the previous
                        // value in place.
                        if (sTraStat == "Connecting to Server")
                        {
                            ST_ServerStatus = "Connecting to server...";
                        }
                        else
                        {
                            ST_ServerStatus = "";
                        }
                    }

                    if (!string.IsNullOrEmpty(sTraByte))
                    {
                        try
                        {
                            // Non-numeric text throws and is ignored, which leaves
                            // FTPBytesTransferred at its last value; "20480" becomes 20480.
                            FTPBytesTransferred = Convert.ToInt64(sTraByte);
                        }
                        catch
                        {

                        }
                    }

                    System.Threading.Thread.Sleep(1000);

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> IsTraCom : " + IsTraCom.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraStat : " + sTraStat.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraByte : " + sTraByte.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraErrMsg : " + sTraErrMsg.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    }

                    if (BackupProgressStatus == "Cancel")
                    {
                        // After this break, the status checks below still run on the values read
                        // in this last pass.
                        objCfg.IniWriteValue("Backup", "IsCancelled", "True");
                        bRst = false;
                        break;
                    }

                    // The presence of the process, not IsTransferCompleted, ends the loop;
                    // IsTraCom is only logged.
                    bWhile = IsProcessOpen("velrevel");

                    if(bWhile == false)
                    {
                        break;
                    }
                }

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 5", (int)enumLogType.Normal, gLOGMODE_VERBOSE);

                    WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> Do While End.", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> sTraStat : " + sTraStat.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> IsTraCom : " + IsTraCom.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                }

                // A Completed status returns true at once, without the server size check at the
                // end.
                if (sTraStat == "Completed")
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 6", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    }

                    if (File.Exists(AppendBS(MDBPath) + "BCTransfer.ini"))
                    {
                        try
                        {
                            File.Delete(AppendBS(MDBPath) + "BCTransfer.ini");
                        }
                        catch
                        {

                        }
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("RetryIntegrityFailedFileswithOldClient. --> Transfer completed.", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    }

                    return true;
                }
                else if (sTraStat == "Error")
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 7", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    }

                    if (File.Exists(AppendBS(MDBPath) + "BCTransfer.ini"))
                    {
                        try
                        {
                            File.Delete(AppendBS(MDBPath) + "BCTransfer.ini");
                        }
                        catch
                        {

                        }
                    }

                    WriteLogFile("RetryIntegrityFailedFileswithOldClient(). --> Re-try failed.", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("RetryIntegrityFailedFileswithOldClient(). Err : " + sTraErrMsg.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);

                    return false;
                }
                else if (sTraStat == "" || sTraStat == "Running")
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Calling RetryIntegrityFailedFileswithOldClient(). Step 8", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                    }
                }

                // Reconnects the client that was closed earlier, and the size check below runs
                // whether or not this succeeds.
                if (ConnectHSFTP())
                {
                    WriteLogFile("Ftp is connected!", (int)enumLogType.Normal, gLOGMODE_VERBOSE);
                }

                // A server size other than lngTraPrepSize makes this path return false.
                if (VerifyServer(AppendFS(sFTPDirectory, sSubFolder) + sDestFileName, lngTraPrepSize) != lngTraPrepSize)
                {
                    bRst = false;
                }
            }
            catch (Exception Excp)
            {
                // Any exception, such as one from an INI write or from the size check, is logged
                // with its message, and cancel turns it into false.
                WriteLogFile("Excp(RetryIntegrityFailedFileswithOldClient). Ex : " + Excp.Message.ToString(), (int)enumLogType.Normal, gLOGMODE_VERBOSE);

                if (this.BackupProgressStatus == "Cancel")
                {
                    return false;
                }
            }
            finally
            {
                // BCTransfer.ini holds the server login: it is not left on disk once the tool has
                // ended or failed to start. On cancel the running tool still reads IsCancelled there.
                if (this.BackupProgressStatus != "Cancel")
                {
                    // File.Delete does not throw for a file already removed by a branch above, and
                    // any other error is swallowed.
                    try { File.Delete(AppendBS(MDBPath) + "BCTransfer.ini"); }
                    catch { }
                }
            }

            return bRst;
        }
        #endregion
    }
    #endregion
}
