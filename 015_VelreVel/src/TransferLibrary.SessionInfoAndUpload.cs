/*
 * Moves files between this machine and a remote FTP server through the shared client field
 * ftpClnt, which every method here uses. Connections go through ConnectToServer: ConnectFTP makes
 * one attempt, while ConnectHSFTP loops over server details from CurrentServer and waits 30
 * seconds before each attempt. The session-info methods upload a file, download a file or read a
 * remote file's size. When an upload or download fails with a known connection-loss message, they
 * log out, reconnect with ConnectHSFTP and try once more. TransferFiletoServer uploads a transfer
 * file and hands any failure to RetryTransferFiletoServer, which calls itself again while the
 * shared counter mlngFileRetryCNT stays below FTPFileRetry. Verbose logging is written only when
 * strNpLog is "True" or "Trans".
 */
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using Dart.PowerTCP.Ftp;
using Delimon.Win32.IO;
using System.Threading;
using System.Net.NetworkInformation;
using Microsoft.SqlServer.Server;

namespace VelreVel
{
    public partial class TransferLibrary
    {
        #region "Platform Stuff"
        //For Desktop, this is invoice page by page or batch pages by batch pages
        private bool Send_SessionInfoFile_Old(string strSourceFile, string strFileName)
        {

            // Verbose trace is gated on strNpLog; the failure logging in the catch below runs
            // whatever strNpLog holds.
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling Send_SessionInfoFile().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("Send_SessionInfoFile(). --> strSourceFile : " + strSourceFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("Send_SessionInfoFile(). --> strFileName : " + strFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            bool bRtnValue = false;

            try
            {
                //check if ftp connection is connected..
                if (ftpClnt.Connected)
                {
                    // Put is given the local path first and the remote name second, so strFileName
                    // is the name the file gets on the server.
                    ftpClnt.Put(strSourceFile, strFileName);
                    bRtnValue = true;
                }
                else
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Ftp connection failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    // This branch does not call ConnectHSFTP, so a dropped link reported by
                    // Connected yields false here instead of a reconnect.
                    bRtnValue = false;
                }
                return bRtnValue;

            }
            catch (Exception Ex)
            {
                WriteLogFile("Excp(Send_SessionInfoFile()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("Send_SessionInfoFile(). --> strSourceFile : " + strSourceFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("Send_SessionInfoFile(). --> strFileName : " + strFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);

                // Only the first message is lowercased and trimmed before it is compared. The
                // other two must match character for character, including the double space after
                // "Level.". Any other wording skips the reconnect path and goes on to the
                // "Operation in progress" check.
                if (Ex.Message.ToString().ToLower().Trim() == "control connection unexpectedly closed" ||
                    Ex.Message.ToString() == "Send failed at the Socket Level.  The Socket may have been closed abruptly or timed out." ||
                    Ex.Message.ToString() == "A connection attempt failed because the connected party did not properly respond after a period of time, or established connection failed because connected host has failed to respond")
                {

                    //disconnect deadlink
                    if (ftpClnt.Connected)
                    {
                        // DisConnectFTP calls Logout. The Connected test that follows then decides
                        // whether to retry on the same client or to open a new connection first.
                        DisConnectFTP();
                    }

                    // This branch runs when the client still reports Connected after the logout
                    // step. The single retry reuses that link, and a second failure returns false
                    // without another attempt.
                    if (ftpClnt.Connected == true)
                    {
                        WriteLogFile("Send_SessionInfoFile(). --> ftpClnt.Connected = True", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                        try
                        {
                            ftpClnt.Put(strSourceFile, strFileName);
                            return true;
                        }
                        catch (Exception ex2)
                        {
                            WriteLogFile("Excp(Send_SessionInfoFile()). Ex -- " + ex2.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("Send_SessionInfoFile(). File : " + strSourceFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            return false;
                        }
                    }
                    else
                    {
                        WriteLogFile("Send_SessionInfoFile(). --> Ftp is disconnected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("Send_SessionInfoFile(). --> Trying to reconnect ftp.", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                        // ConnectHSFTP returns at once if it is already connected. Otherwise it
                        // sleeps 30 seconds before each server attempt, so this call can block for
                        // a long time.
                        if (ConnectHSFTP())
                        {
                            WriteLogFile("Send_SessionInfoFile(). --> Ftp is re-connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            try
                            {
                                ftpClnt.Put(strSourceFile, strFileName);
                                return true;
                            }
                            catch (Exception ex2)
                            {
                                WriteLogFile("Excp(Send_SessionInfoFile()). Ex -- " + ex2.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                WriteLogFile("Send_SessionInfoFile(). File : " + strSourceFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                return false;
                            }
                        }
                        else
                        {
                            WriteLogFile("Send_SessionInfoFile(). --> Re-try failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("Send_SessionInfoFile(). File : " + strSourceFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            return false;
                        }
                    }
                }

                // Dots are removed before the compare, so "Operation in progress." matches. Longer
                // text does not: "451 File system error during request. Operation in progress."
                // becomes "451 File system error during request Operation in progress", which is
                // not equal, and the method falls through to return false.
                if (Ex.Message.ToString().Replace(".", "").Trim() == "Operation in progress")
                {
                    try
                    {
                        // This retry does not check Connected first. It relies on the client still
                        // being usable after the in-progress reply.
                        WriteLogFile("Send_SessionInfoFile(). Retry the file again. Filename : " + strSourceFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);

                        //Upload backup to HS
                        ftpClnt.Put(strSourceFile, strFileName);
                        return true;
                    }
                    catch (Exception ex2)
                    {
                        WriteLogFile("Excp(Send_SessionInfoFile()). Ex -- " + ex2.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("Send_SessionInfoFile(). File : " + strSourceFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        return false;
                    }
                }

                // Any other message has already been logged at the top of the catch, and the
                // upload is reported as failed with no retry.
                return false;
            }
        }//Send_SessionInfoFile

        //For Desktop, this is invoice page by page or batch pages by batch pages
        private bool Download_SessionInfoFile(string strRemoteFileName, string strLocalFileName)
        {

            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling Download_SessionInfoFile().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("Download_SessionInfoFile(). --> strRemoteFileName : " + strRemoteFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("Download_SessionInfoFile(). --> strLocalFileName : " + strLocalFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            bool bRtnValue = false;

            try
            {
                //check if ftp connection is connected..
                if (ftpClnt.Connected)
                {
                    // Get takes the remote name first and the local path second, the reverse of
                    // the argument order given to Put.
                    ftpClnt.Get(strRemoteFileName, strLocalFileName);
                    bRtnValue = true;
                }
                else
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Ftp connection failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    bRtnValue = false;
                }
                return bRtnValue;

            }
            catch (Exception Ex)
            {
                // The first two messages are lowercased and trimmed before the compare, and the
                // last two must match exactly. A match leads to a logout, a reconnect if needed
                // and one more Get.
                if (Ex.Message.ToString().ToLower().Trim() == "an existing connection was forcibly closed by the remote host" ||
                    Ex.Message.ToString().ToLower().Trim() == "control connection unexpectedly closed" ||
                    Ex.Message.ToString() == "Send failed at the Socket Level.  The Socket may have been closed abruptly or timed out." ||
                    Ex.Message.ToString() == "A connection attempt failed because the connected party did not properly respond after a period of time, or established connection failed because connected host has failed to respond")
                {
                    //disconnect deadlink
                    if (ftpClnt.Connected)
                    {
                        // The logout comes before the Connected check below. After it, the method
                        // either retries on the same client or reconnects through ConnectHSFTP.
                        DisConnectFTP();
                    }

                    if (ftpClnt.Connected == true)
                    {
                        WriteLogFile("Download_SessionInfoFile(). --> ftpClnt.Connected = True", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                        try
                        {
                            ftpClnt.Get(strRemoteFileName, strLocalFileName);
                            return true;
                        }
                        catch (Exception ex2)
                        {
                            WriteLogFile("Excp(Download_SessionInfoFile()). Ex -- " + ex2.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("Download_SessionInfoFile(). --> strRemoteFileName : " + strRemoteFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("Download_SessionInfoFile(). --> strLocalFileName : " + strLocalFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            return false;
                        }
                    }
                    else
                    {
                        WriteLogFile("Download_SessionInfoFile(). --> Ftp is disconnected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("Download_SessionInfoFile(). --> Trying to reconnect ftp.", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                        // A reconnect through ConnectHSFTP waits at least 30 seconds before its
                        // first attempt. A failed reconnect logs both file names and returns
                        // false.
                        if (ConnectHSFTP())
                        {
                            WriteLogFile("Download_SessionInfoFile(). --> Ftp is re-connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            try
                            {
                                ftpClnt.Get(strRemoteFileName, strLocalFileName);
                                return true;
                            }
                            catch (Exception ex2)
                            {
                                WriteLogFile("Excp(Download_SessionInfoFile()). Ex -- " + ex2.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                WriteLogFile("Download_SessionInfoFile(). --> strRemoteFileName : " + strRemoteFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                WriteLogFile("Download_SessionInfoFile(). --> strLocalFileName : " + strLocalFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                return false;
                            }
                        }
                        else
                        {
                            WriteLogFile("Download_SessionInfoFile(). --> Re-try failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("Download_SessionInfoFile(). --> strRemoteFileName : " + strRemoteFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("Download_SessionInfoFile(). --> strLocalFileName : " + strLocalFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            return false;
                        }
                    }
                }
                else
                {
                    // Errors that do not signal a lost connection are never retried here. Logging
                    // is skipped only when the message, with its dots removed and trimmed, is
                    // exactly "Operation in progress".
                    if (Ex.Message.ToString().Replace(".", "").Trim() != "Operation in progress") //Eg. 451 File system error during request. Operation in progress.
                    {
                        WriteLogFile("Excp(Download_SessionInfoFile()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("Download_SessionInfoFile(). --> strRemoteFileName : " + strRemoteFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("Download_SessionInfoFile(). --> strLocalFileName : " + strLocalFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }                    
                }
                // Reached for every unmatched message, whether or not it was logged.
                return false;
            }
        }//Download_SessionInfoFile

        //For Desktop, this is invoice page by page or batch pages by batch pages
        private bool Check_SessionInfoFile(string strFileName)
        {

            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling Check_SessionInfoFile().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("Check_SessionInfoFile(). --> strFileName : " + strFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            bool bRtnValue = false;
            // Despite its name, this variable holds the byte count returned by GetSize.
            long lngOriginalFileTimeStamp = 0;
            try
            {
                //check if ftp connection is connected..
                if (ftpClnt.Connected)
                {
                    // A size of 0 counts the same as a missing file. For example, an empty remote
                    // file gives 0, and the method returns false.
                    lngOriginalFileTimeStamp = ftpClnt.GetSize(strFileName);
                    if (lngOriginalFileTimeStamp > 0)
                    {
                        bRtnValue = true;
                    }
                    else 
                    {
                        bRtnValue = false;
                    }
                }
                else
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Ftp connection failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                    bRtnValue = false;
                }
                return bRtnValue;

            }
            catch (Exception Ex)
            {
                // "Operation in progress" errors are not logged, and every other error is logged
                // with the file name. In both cases the result is false.
                if (Ex.Message.ToString().Replace(".", "").Trim() != "Operation in progress")
                {
                    WriteLogFile("Excp(Check_SessionInfoFile()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("Check_SessionInfoFile(). --> strFileName : " + strFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }
                return false;
            }//try
        }//Check_SessionInfoFile
        #endregion               

        #region Harv_Transfer
        /// <summary>
        /// ConnectHSFTP sets this to true when a cancel is seen inside its connect loop. The other
        /// properties in this region are plain accessors over their backing fields and do no
        /// checks.
        /// </summary>
        public bool TransCompleted
        {
            get
            {
                return isTransCompleted;
            }
            set
            {
                isTransCompleted = value;
            }
        }

        /// <summary>
        /// ConnectFTP and ConnectHSFTP both reset this to an empty string at the start of every
        /// call.
        /// </summary>
        public string OriTransferStatus
        {
            get
            {
                return strOriTransferStatus;
            }
            set
            {
                strOriTransferStatus = value;
            }
        }

        public string TransferStatus
        {
            get
            {
                return strTransferStatus;
            }
            set
            {
                strTransferStatus = value;
            }
        }

        public string TransferError
        {
            get
            {
                return strTransferError;
            }
            set
            {
                strTransferError = value;
            }
        }

        /// <summary>
        /// Stored exactly as given, with no clamping to a percentage range here.
        /// </summary>
        public int TransferProgress
        {
            get
            {
                return intTransferProgress;
            }
            set
            {
                intTransferProgress = value;
            }
        }

        public string BatchStatus
        {
            get
            {
                return strBatchStatus;
            }
            set
            {
                strBatchStatus = value;
            }
        }

        /// <summary>
        /// Makes one connection attempt to serverURL on ServerPort, with no wait, no server
        /// failover and no cancel check. It returns false on any failure, including an exception.
        /// </summary>
        public bool ConnectFTP()
        {
            // When ST_LOGFolder is set, log output goes to Transfer.log in that folder. The folder
            // string is joined with a backslash, so it should not already end in one.
            if (ST_LOGFolder != null && ST_LOGFolder != "")
            {
                strLog = ST_LOGFolder + "\\Transfer.log";
            }

            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling ConnectFTP().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            OriTransferStatus = "";
            bool bIsConnectFTP = false;

            try
            {

                // Trim on a null serverURL, Username or Password throws. The catch below then
                // turns that into a false result.
                serverURL = serverURL.Trim();
                Username = Username.Trim();
                Password = Password.Trim();

                bool bReconnect = false;
                // The trimmed credentials and AccountGroup are copied into the s-prefixed fields
                // before ConnectToServer runs.
                sUsername = Username;
                sPassword = Password;
                sAccount = AccountGroup;

                // These status fields hold the attempt's start time as a string and a progress
                // message while the connection is attempted. If an exception is thrown, they are
                // not cleared, because the clearing lines are skipped.
                ST_AttemptWindow = System.DateTime.Now.ToString();
                ST_ServerStatus = "Connecting to server...";

                // A ServerPort that is not a whole number makes Convert.ToInt32 throw, which gives
                // false. The bReconnect value set by reference is not read afterwards.
                bIsConnectFTP = ConnectToServer(serverURL, Convert.ToInt32(ServerPort), ref bReconnect);

                if (bIsConnectFTP)
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("ConnectFTP(). Connected successfully", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }
                else
                {
                    bIsConnectFTP = false;
                    WriteLogFile("ConnectFTP(). Connection failed!", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                ST_AttemptWindow = "";
                ST_ServerStatus = "";

            }
            catch (Exception)
            {
                bIsConnectFTP = false;
            }
            return bIsConnectFTP;
        }
        /// <summary>
        /// Opens a connection, or reports an existing one, by trying server details from
        /// CurrentServer in a loop. Each try first waits 30 seconds. The loop ends on a successful
        /// connection, a cancel, a reply starting with "530", or an exception. Callers in this file
        /// use it as their reconnect step.
        /// </summary>
        public bool ConnectHSFTP()
        {
            if (ST_LOGFolder != null && ST_LOGFolder != "")
            {
                strLog = ST_LOGFolder + "\\Transfer.log";
            }

            OriTransferStatus = "";
            bool bIsConnectFTP = false;

            try
            {
                // An existing connection is reused as it is: no wait, no credential refresh and no
                // logging.
                if (ftpClnt.Connected)
                {
                    bIsConnectFTP = true;
                }
                else if (BackupProgressStatus == "Cancel")
                {
                    bIsConnectFTP = false;
                }
                else if (serverURL == null || serverURL == "")
                {
                    bIsConnectFTP = false;
                }
                else
                {
                    serverURL = serverURL.Trim();
                    Username = Username.Trim();
                    Password = Password.Trim();

                    bool bReconnect = false;

                    sUsername = Username;
                    sPassword = Password;
                    sAccount = AccountGroup;
                    strFTPPort = ServerPort;

                    // When ST_OverrideHS is true, strFTPURL is serverURL as it stands. Otherwise
                    // strHotsiteURL is appended with no separator.
                    if (ST_OverrideHS)
                    {
                        strFTPURL = serverURL;
                    }
                    else
                    {
                        strFTPURL = serverURL + strHotsiteURL;
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Calling ConnectHSFTP().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("ConnectHSFTP() --> serverURL : " + serverURL, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("ConnectHSFTP() --> ServerPort : " + ServerPort, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("ConnectHSFTP() --> Username : " + Username, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        // The password is masked in the log, but the user name and account group
                        // are written as they are.
                        WriteLogFile("ConnectHSFTP() --> Password : ******", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("ConnectHSFTP() --> AccountGroup : " + AccountGroup, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    string strURL = null;
                    string strPort = null;
                    string strServerDetail;
                    string[] arrServerDetail;

                    bool bIsChangeServer = false;
                    // miFailsafeIX is reset to 0 before the first CurrentServer call of this
                    // connect attempt.
                    miFailsafeIX = 0;

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Connecting to server...", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    ST_AttemptWindow = System.DateTime.Now.ToString();
                    ST_ServerStatus = "Connecting to server...";

                    WriteLogFile("Trying to Connect to " + ST_ProductName + " server...", gCATEGORY_OFF, gLOGMODE_DEFAULT);

                    // CurrentServer(false) supplies the starting detail string, either "host" or
                    // "host:port". CurrentServer(true) is called after each failed attempt to get
                    // the next one.
                    strServerDetail = CurrentServer(false);

                    while (!bIsConnectFTP)
                    {
                        WriteLogFile("ConnectHSFTP() --> While Begin()", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                        //Split strTempServer to IP and port
                        if (strServerDetail != null && strServerDetail != "")
                        {
                            if (strServerDetail.IndexOf(":") > 0)
                            {
                                arrServerDetail = strServerDetail.Split(':');

                                // Splitting a string that contains ':' always gives at least two
                                // elements, so reading index 1 cannot go out of range here.
                                if (arrServerDetail.Length > 0)
                                {
                                    strURL = arrServerDetail.GetValue(0).ToString();
                                    strPort = arrServerDetail.GetValue(1).ToString();
                                }
                            }
                            else
                            {
                                strURL = strServerDetail;
                                strPort = strFTPPort;
                            }
                        }
                        else
                        {
                            //resort to default Lastknown server
                            strURL = strServerDetail;
                            strPort = strFTPPort;
                        }

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("ConnectHSFTP() --> strURL : " + strURL, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("ConnectHSFTP --> Connecting to Server, Address : " + strURL + " ,Port : " + strPort, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        // Cancel is checked once per pass, before the wait. It marks the transfer
                        // status "Completed", sets TransCompleted to true and leaves the loop, so
                        // the method returns false.
                        if (BackupProgressStatus == "Cancel")
                        {
                            bIsConnectFTP = false;
                            ST_TransferStatus = "Completed";
                            WriteLogFile("Transfer completed : TransCompleted 1 ", gCATEGORY_NORMAL, gLOGMODE_VERBOSE);
                            this.TransCompleted = true;
                            break;
                        }

                        // Waits for 30 one-second sleeps, about 30 seconds, before every connect
                        // attempt, the first one included. A cancel made during this wait is only
                        // seen on the next pass, after this attempt has run.
                        var IsWait = true;
                        var WaitCount = 0;
                        //Sleep control
                        while (IsWait)
                        {
                            System.Threading.Thread.Sleep(1000);

                            WaitCount++;
                            //default 30
                            if(WaitCount >= 30)
                            {
                                IsWait = false;
                            }
                            if(IsWait == false) 
                            {
                                break;
                            }

                        }

                        // A port string that is not a number makes Convert.ToInt32 throw. The
                        // catch at the end of the method then returns false and logs the
                        // connection settings.
                        bIsConnectFTP = ConnectToServer(strURL, Convert.ToInt32(strPort), ref bReconnect);
                        // The same result is logged twice, once in verbose mode and once in
                        // default mode, so it shows up in either log mode.
                        WriteLogFile("ConnectHSFTP() --> Connected to server, Result : " + bIsConnectFTP, gCATEGORY_VERBOSE, gLOGMODE_VERBOSE);
                        WriteLogFile("ConnectHSFTP() --> Connected to server, Result : " + bIsConnectFTP, gCATEGORY_VERBOSE, gLOGMODE_DEFAULT);

                        if (!bIsConnectFTP)
                        {
                            // The next server detail is requested after every failure. When the
                            // value is non-null, it becomes the target of the next pass.
                            string sTempServer = CurrentServer(true);
                            WriteLogFile("ConnectHSFTP() --> strTempServer : " + sTempServer, gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                            WriteLogFile("ConnectHSFTP() --> sFTPError : " + sFTPError, gCATEGORY_DEBUG, gLOGMODE_VERBOSE);

                            // An FTP 530 reply means the login was refused, so the loop stops
                            // instead of moving to another server. If sFTPError is null or shorter
                            // than three characters, Substring throws and the method ends through
                            // its catch with false.
                            if (sFTPError.Substring(0, 3) == "530")
                            {

                                if (strNpLog == "True" || strNpLog == "Trans")
                                {
                                    WriteLogFile("ConnectHSFTP() --> sFTPError : " + sFTPError.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                }
                                WriteLogFile("ConnectHSFTP() --> FTP Error : 530... break()." + sFTPError, gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                break;
                            }

                            // A null from CurrentServer(true) keeps the current server detail, so
                            // the loop retries the same host after another 30-second wait.
                            if (sTempServer != null)
                            {
                                if (bIsChangeServer)
                                {
                                    if (strNpLog == "True" || strNpLog == "Trans")
                                    {
                                        WriteLogFile("ConnectHSFTP() --> Failed to establish connection to the server, Error: " + sFTPError.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                    }
                                }
                                else
                                {
                                    strServerDetail = sTempServer;
                                    if (strNpLog == "True" || strNpLog == "Trans")
                                    {
                                        WriteLogFile("ConnectHSFTP() --> Failed to establish connection to the server, Error: " + sFTPError.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                        WriteLogFile("ConnectHSFTP() --> strTempServer : " + sTempServer.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                    }
                                }
                            }
                            else
                            {
                                if (bIsChangeServer)
                                {
                                    WriteLogFile("ConnectHSFTP() --> Failed to establish connection to the server, Error: " + sFTPError.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                    WriteLogFile("ConnectHSFTP() --> break().", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                    break;
                                }
                                else
                                {
                                    if (strNpLog == "True" || strNpLog == "Trans")
                                    {
                                        WriteLogFile("ConnectHSFTP() --> Failed to establish connection to the server, Error: " + sFTPError.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                    }
                                }
                            }

                        }
                    }

                    // The success message is chosen by whether ST_ServerURL contains "hotsite".
                    // ST_ServerURL is a separate member from the strFTPURL built above.
                    if (bIsConnectFTP)
                    {
                        if (ST_ServerURL.Contains("hotsite"))
                        {
                            WriteLogFile("CONNECT: Connected Successfully to HotSite Server", gCATEGORY_OFF, gLOGMODE_DEFAULT);
                        }
                        else
                        {
                            WriteLogFile("CONNECT: Connected Successfully to " + ST_ProductName + " server (" + ST_ServerURL.ToString() + ")", gCATEGORY_OFF, gLOGMODE_DEFAULT);
                        }

                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("ConnectHSFTP(). Connected to server.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                    }
                    else
                    {
                        bIsConnectFTP = false;
                        WriteLogFile("ConnectHSFTP(). Failed to connect to server.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }

                // The status fields are cleared on every path that does not throw, including the
                // early returns for an existing connection, a cancel or an empty URL.
                ST_AttemptWindow = "";
                ST_ServerStatus = "";

            }
            catch (Exception ex)
            {
                bIsConnectFTP = false;
                WriteLogFile("Excp(ConnectHSFTP()). Ex : " + ex.Message.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                WriteLogFile("ConnectHSFTP() --> serverURL : " + serverURL, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ConnectHSFTP() --> ServerPort : " + ServerPort, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ConnectHSFTP() --> Username : " + Username, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ConnectHSFTP() --> Password : ******", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ConnectHSFTP() --> AccountGroup : " + AccountGroup, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
            return bIsConnectFTP;

        }

        /// <summary>
        /// Closes the session by calling Logout. It returns true when Logout does not throw and
        /// false when it does, logging the exception message in that case.
        /// </summary>
        public bool DisConnectFTP()
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling DisConnectFTP().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            bool bIsDisConnectFTP = false;

            try
            {
                Logout();
                bIsDisConnectFTP = true;

            }
            catch (Exception ex)
            {
                bIsDisConnectFTP = false;
                WriteLogFile("Excp(DisConnectFTP()). Ex : " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
            return bIsDisConnectFTP;
        }
        #endregion

        #region "Transfer"

        /// <summary>
        /// Logs its arguments, then records a transferred count of "0" through
        /// UpdatedTransferredRecords. It does not read the file system or the server. It returns
        /// true unless that update throws.
        /// </summary>
        private bool FilenotExist(string sSourcePath, string sSubFolder, string sDestFileName)
        {

            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling FilenotExist().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("FilenotExist(). --> sSourcePath : " + sSourcePath, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("FilenotExist(). --> sSubFolder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("FilenotExist(). --> sDestFileName : " + sDestFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            try
            {
                //Return ture no file found.
                UpdatedTransferredRecords("0");
                return true;
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(FilenotExist()). Ex -- " + ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return false;
            }
        }//function:FilenotExist

        /// <summary>
        /// Uploads sFile to the remote folder built from sFTPDirectory and sSubFolder, naming it
        /// sDestFileName plus sFileExt. If the client is disconnected, it first reconnects through
        /// ConnectHSFTP. An exception from the first upload on an already connected client is
        /// passed to RetryTransferFiletoServer, and that call's result becomes this method's
        /// result.
        /// </summary>
        private bool TransferFiletoServer(string sFile, string sSubFolder, string sDestFileName, int Throttle, int Timeout, string sOrgFilename, long lngTraPrepSize)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling TransferFiletoServer().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("TransferFiletoServer(). --> Restart Supported : " + bRestartSupported.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }


            // A cancelled backup is checked before any event wiring or network work, and it
            // returns false.
            if (BackupProgressStatus == "Cancel")
            {
                return false;
            }

            try
            {
                // The progress, trace and connected-changed handlers are added with += here. If
                // subscribing throws, the empty catch lets the upload go ahead without them.
                ftpClnt.Progress += new FtpProgressEventHandler(ftpClient_Progress);
                ftpClnt.Trace += new SegmentEventHandler(ftpClnt_Trace);
                ftpClnt.ConnectedChanged += new EventHandler(ftpClnt_ConnectedChanged);
            }
            catch (Exception)
            {
            }

            try
            {
                //check if ftp connection is connected..
                if (ftpClnt.Connected)
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Ftp connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("TransferFiletoServer step 1.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). --> sFile : " + sFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). --> sSubFolder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). --> sDestFileName : " + sDestFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). --> bUsePassive : " + bUsePassive.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    // Restart is set to true, and MaxTransferRate is set only for a positive
                    // Throttle. A Throttle of 0 or less leaves whatever rate the client already
                    // had, possibly from an earlier call.
                    ftpClnt.Restart = true;

                    if (Throttle > 0)
                    {
                        ftpClnt.MaxTransferRate = Throttle;
                    }

                    // The remote path is the AppendFS result joined directly to sDestFileName and
                    // sFileExt. Nothing is inserted between them, so sFileExt must include its own
                    // dot if one is needed.
                    ftpClnt.Put(sFile, AppendFS(sFTPDirectory, sSubFolder) + sDestFileName + sFileExt);

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("TransferFiletoServer step 2.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    return true;
                }
                else
                {
                    WriteLogFile("TransferFiletoServer(). --> Ftp is disconnected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("TransferFiletoServer(). --> Trying to reconnect ftp.", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                    // Reconnecting can block for 30 seconds or more per server attempt inside
                    // ConnectHSFTP.
                    if (ConnectHSFTP())
                    {
                        WriteLogFile("TransferFiletoServer(). --> Ftp is re-connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);

                        try
                        {
                            ftpClnt.Restart = true;

                            if (Throttle > 0)
                            {
                                ftpClnt.MaxTransferRate = Throttle;
                            }
                            ftpClnt.Put(sFile, AppendFS(sFTPDirectory, sSubFolder) + sDestFileName + sFileExt);

                            return true;
                        }
                        catch (Exception ex2)
                        {
                            WriteLogFile("Excp(TransferFiletoServer()).. Ex -- " + ex2.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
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
            catch (Exception Ex)
            {
                // The message text picks the recovery step. A "150 Opening Binary mode data
                // connection" message is not treated as an error, but it still goes on to the
                // retry below like every other message.
                if (Ex.Message.ToString().Contains("150 Opening Binary mode data connection"))
                {   // This is not exception - do nothing
                }
                else if (Ex.Message.ToString().Contains("Request: PASV"))
                {
                    // When the message mentions a PASV request, the PASV command is sent before
                    // the retry is attempted.
                    ftpClnt.SendCommand("PASV");
                }
                else if (Ex.Message.ToString().Contains("Control connection unexpectedly closed"))
                {
                    // On connection-loss messages, Logout runs so that the retry can go through
                    // its reconnect branch if the client then reports that it is disconnected.
                    Logout();
                }
                else if (Ex.Message.ToString().Contains("A connection attempt failed"))
                {
                    Logout();
                }
                else
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("Excp(TransferFiletoServer()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). --> sFile : " + sFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). --> sSubFolder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("TransferFiletoServer(). --> sDestFileName : " + sDestFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }

                // A cancel that arrives during the failed upload stops before any retry. The retry
                // method also checks for a cancel on entry.
                if (BackupProgressStatus == "Cancel")
                {
                    return false;
                }

                //May restart here
                bool ret = RetryTransferFiletoServer(sFile, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename);

                if (ret == true)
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
        }

        /// <summary>
        /// Makes one more upload attempt for the same file after an optional delay, connecting
        /// first through ConnectHSFTP if needed. If that attempt throws, it calls itself again
        /// while mlngFileRetryCNT is below FTPFileRetry. bRtnvalue starts as true and is set to
        /// false only in the branch where that limit has been reached.
        /// </summary>
        private bool RetryTransferFiletoServer(string sFile, string sSubFolder, string sDestFileName, int Throttle, int Timeout, string sOrgFilename)
        {
            if (BackupProgressStatus == "Cancel")
            {
                return false;
            }
            bool bRtnvalue = true;
            try
            {
                // The counter is incremented before the delay and before the upload, so the first
                // retry after a failed upload logs as 1.
                mlngFileRetryCNT = mlngFileRetryCNT + 1;

                if (FTPFileRetryAfter > 0)
                {
                    // FTPFileRetryAfter is given in seconds. For example, 5 sleeps for 5000 ms. A
                    // value of 0 or less retries at once.
                    Thread.Sleep(FTPFileRetryAfter * 1000);
                }

                // The logged count is capped at mlngFTPFileRetry. With mlngFTPFileRetry at 3 and
                // the counter at 4, the log shows "3 out of 3". The recursion limit further down
                // is checked against FTPFileRetry, which is a separate member.
                if (mlngFileRetryCNT > 0)
                {
                    if (mlngFileRetryCNT > mlngFTPFileRetry)
                    {
                        WriteLogFile("Retry Transfer: " + mlngFTPFileRetry + " out of " + mlngFTPFileRetry + "  for File = " + sOrgFilename.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                    }
                    else
                    {
                        WriteLogFile("Retry Transfer: " + mlngFileRetryCNT + " out of " + mlngFTPFileRetry + "  for File = " + sOrgFilename.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                    }
                }

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("Calling RetryTransferFiletoServer().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                // The connected branch attaches the handlers again, sets Restart and the throttle
                // the same way as the first upload, and then uploads to the same remote path.
                if (ftpClnt.Connected)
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
                        WriteLogFile("Ftp connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        // DoCheckRestart is called only to build this verbose log line, so it runs
                        // only when strNpLog enables logging.
                        WriteLogFile("RetryTransferFiletoServer(). --> Restart Supported : " + DoCheckRestart().ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("RetryTransferFiletoServer step 1.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryTransferFiletoServer(). --> sFile : " + sFile, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryTransferFiletoServer(). --> sSubFolder : " + sSubFolder, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryTransferFiletoServer(). --> sDestFileName : " + sDestFileName, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryTransferFiletoServer(). --> bUsePassive : " + bUsePassive.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    ftpClnt.Restart = true;

                    if (Throttle > 0)
                    {
                        ftpClnt.MaxTransferRate = Throttle;
                    }
                    ftpClnt.Put(sFile, AppendFS(sFTPDirectory, sSubFolder) + sDestFileName + sFileExt);

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("RetryTransferFiletoServer step 2.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }
                else
                {
                    WriteLogFile("RetryTransferFiletoServer(). --> Ftp is disconnected.", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                    WriteLogFile("RetryTransferFiletoServer(). --> Trying to reconnect ftp.", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);

                    // A successful reconnect repeats the handler wiring, the Restart and throttle
                    // settings and the upload.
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
                            WriteLogFile("RetryTransferFiletoServer(). --> Ftp is re-connected.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("RetryTransferFiletoServer(). --> Restart Supported : " + bRestartSupported.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        ftpClnt.Restart = true;

                        if (Throttle > 0)
                        {
                            ftpClnt.MaxTransferRate = Throttle;
                        }
                        ftpClnt.Put(sFile, AppendFS(sFTPDirectory, sSubFolder) + sDestFileName + sFileExt);
                    }
                    else
                    {
                        // A failed reconnect only writes to the log. No exception is raised, so
                        // bRtnvalue keeps its starting value of true.
                        WriteLogFile("RetryTransferFiletoServer(). --> Re-try failed.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        WriteLogFile("RetryTransferFiletoServer(). File : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                }

            }
            catch (Exception Ex)
            {
                // A cancel seen after a failure ends the retries with false, before the counter is
                // compared with the limit.
                if (BackupProgressStatus == "Cancel")
                {
                    return false;
                }

                // Below the limit, the nested retry runs first. For example, with FTPFileRetry at
                // 3, the calls continue as the counter goes 1, 2, 3, and the call that fails at 3
                // takes the else branch, which makes no further nested call.
                if (mlngFileRetryCNT < FTPFileRetry)
                {
                    RetryTransferFiletoServer(sFile, sSubFolder, sDestFileName, Throttle, Timeout, sOrgFilename);

                    if (Ex.Message.ToString().Contains("150 Opening Binary mode data connection"))
                    {   // This is not exception - do nothing
                        // The decrements run only after the nested retry has returned. They lower
                        // the shared count that later calls will see, not the count used by the
                        // nested calls already made.
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                    }
                    else if (Ex.Message.ToString().Contains("Control connection unexpectedly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        // Connection-loss messages log out here as well, after the nested retry,
                        // so the next upload in this object starts with a reconnect check.
                        Logout();
                    }
                    else if (Ex.Message.ToString().Contains("A connection attempt failed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (Ex.Message.ToString().Contains("An existing connection was forcibly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (Ex.Message.ToString().Contains("Request: PASV"))
                    {
                        ftpClnt.SendCommand("PASV");
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                    }
                    else
                    {
                        // Messages that match none of the cases above are only logged as a retry
                        // count, using the same cap on the displayed number as the log near the
                        // top.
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
                    return true;
                }
                else
                {
                    // The retry limit has been reached, so the result is false. The message is
                    // still classified so that the counter and the connection state are adjusted,
                    // but no further upload is attempted.
                    bRtnvalue = false;
                    if (Ex.Message.ToString().Contains("150 Opening Binary mode data connection"))
                    {   // This is not exception - do nothing
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                    }
                    else if (Ex.Message.ToString().Contains("Control connection unexpectedly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (Ex.Message.ToString().Contains("A connection attempt failed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (Ex.Message.ToString().Contains("An existing connection was forcibly closed"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        Logout();
                    }
                    else if (Ex.Message.ToString().Contains("Request: PASV"))
                    {
                        mlngFileRetryCNT = mlngFileRetryCNT - 1;
                        // Here the counter is decremented before PASV is sent. In the branch below
                        // the limit, the command is sent first; in both branches this happens only
                        // after the failed attempt.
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
                        }
                    }
                }


            }
            // The result is false only when the retry limit was reached after an exception. The
            // cancel paths return false directly above.
            return bRtnvalue;
        }
        #endregion
    }
}
