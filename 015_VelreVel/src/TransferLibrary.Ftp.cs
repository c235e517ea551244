/*
 * Opens and logs in the FTP session that the rest of TransferLibrary uses through the shared
 * ftpClnt field, and supplies small helpers for listing, directories, sizes, uploads and text
 * formatting. ConnectToServer reads an optional token from BackupSetUp.ini and raw-connects. It
 * can take a numeric key from the 220 greeting, divide it by 13 and encrypt the login name and
 * password with it. It then hands off to one of two Login overloads, which replay the REIN, USER,
 * PASS (and optionally ACCT) handshake and check each reply code. Login results flow back through
 * shared fields such as ST_ServerQuotaError, ST_ServerURL, ST_Port, bRestartSupported,
 * sFTPDirectory and the bOKToRun reference flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Dart.PowerTCP.Ftp;
using System.IO;
using System.Windows.Forms;
using System.Security.Policy;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using RBSysLibNet82;

namespace VelreVel
{
    public partial class TransferLibrary
    {
        /// <summary>
        /// Returns true at once when the client is already connected, otherwise true only when a
        /// login succeeds. Any exception makes it return false with the message kept in sFTPError.
        /// bOKToRun is only changed on the account path that calls the six-parameter Login, and
        /// intConnectAttempt grows by one per attempt until a success resets it.
        /// </summary>
        private bool ConnectToServer(string strURL, int intPort, ref bool bOKToRun)
        {
            // Every verbose trace in this file is written only when strNpLog is exactly "True" or
            // "Trans"; other values, including null, skip these lines.
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Calling ConnectToServer().", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

            string sFinalLogin, sFinalPassword, sEncryptedName;
            string sEncryptedPass, sVal;
            long iEncryption, lngOrgKeyVal;
            bool bRet = false;
            bool bLogin = false;
            Response respString = null;
            string strEndChars = null;
            string welcomMess = null;
            string gTokenString = null;

            // strVersion is refreshed from Version here so the versioned login name built below
            // carries the current value.
            strVersion = Version;

            lngLogSize = ST_LogSize;

            // The token comes from the NGClient section, key Token, of BackupSetUp.ini in the
            // MDBPath folder. Any failure reading it, such as a missing file, leaves an empty
            // token so the login goes on without one.
            try
            {
                INIFile objIniFile = new INIFile(AppendBS(MDBPath) + "BackupSetUp.ini");
                gTokenString = objIniFile.IniReadValue("NGClient", "Token");
            }
            catch (Exception ex)
            {
                gTokenString = "";
            }
            // Only whether a token exists is logged; its text is masked.
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("ConnectToServer(). --> gTokenString : " + (String.IsNullOrEmpty(gTokenString) ? "" : "********"), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

            // An open connection is reused as it is: no new login is sent and the attempt counter
            // is not touched.
            if (ftpClnt.Connected == true)
            {
                bRet = true;
            }
            else
            {
                if (ftpClnt == null)
                {
                    ftpClnt = new Ftp();
                }

                // The counter is reset to 0 only after a successful login; the catch block below
                // uses it to decide how often errors reach the log.
                intConnectAttempt = intConnectAttempt + 1;

                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("ConnectToServer(). --> gbUseAccount : " + gbUseAccount.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("ConnectToServer(). --> mbLoginSendVersion : " + mbLoginSendVersion.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("ConnectToServer(). --> gbSecuredLogin : " + gbSecuredLogin.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("ConnectToServer(). --> sUsername : " + sUsername.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("ConnectToServer(). --> sPassword : ********", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("ConnectToServer(). --> strURL : " + strURL.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("ConnectToServer(). --> intPort : " + intPort.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("ConnectToServer(). --> gbForcePassive : " + gbForcePassive.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("ConnectToServer(). --> sAccount : " + sAccount.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("ConnectToServer(). --> AltSerialNo : " + ST_AltSerialNo.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("ConnectToServer(). --> HotSite Override : " + ST_OverrideHS.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                try
                {
                    // gbUseAccount picks the path: with it, the account-style handshake (ending in
                    // ACCT and able to set bOKToRun) can be used; without it, the plain USER/PASS
                    // Login runs.
                    if (gbUseAccount == true)
                    {
                        // NEW Edition Requirements... First login with Version Information
                        // USERNAME$V.5.6.2
                        if (mbLoginSendVersion == true)
                        {
                            // Login name is built as username + "$V." + version, then optionally
                            // prefixed and suffixed. Example: username "bob", version "5.6.2",
                            // ST_AltSerialNo "A1", ST_LoginRcdID "7" gives "A1$$$bob$V.5.6.2[7]";
                            // with both blank it stays "bob$V.5.6.2".
                            sFinalLogin = sUsername.Trim() + "$V." + strVersion;

                            if (ST_AltSerialNo.Trim() != "")
                            {
                                sFinalLogin = ST_AltSerialNo + "$$$" + sFinalLogin;
                            }

                            if (ST_LoginRcdID.Trim() != "")
                            {
                                sFinalLogin = sFinalLogin + "[" + ST_LoginRcdID.Trim() + "]";
                            }

                            if (strNpLog == "True" || strNpLog == "Trans")
                                WriteLogFile("ConnectToServer(). --> sFinalLogin : " + sFinalLogin.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                            // Both branches trim the password; only the secured branch also trims
                            // the finished login name.
                            if (gbSecuredLogin == true)
                            {
                                sFinalPassword = sPassword.Trim();
                                sFinalLogin = sFinalLogin.Trim();
                            }
                            else
                            {
                                sFinalPassword = sPassword.Trim();
                            }

                            // Ver 10.24 changes ==> Start

                            strEndChars = Convert.ToChar(255).ToString();
                            // strEndChars holds two characters with code 255; the greeting is
                            // searched for this pair to find where the key digits begin.
                            strEndChars = strEndChars + Convert.ToChar(255);
                            if (strNpLog == "True" || strNpLog == "Trans")
                                WriteLogFile("ConnectToServer(). --> strEndChars : " + strEndChars.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                            // The trimmed URL is used both for RawConnect and for the later Login
                            // call, so both talk to the same host string.
                            strURL = strURL.Trim();

                            // RawConnect opens the control connection and returns the server's
                            // first reply with its numeric Code and Text; the Login call later
                            // restarts the handshake on this connection with REIN.
                            respString = ftpClnt.RawConnect(strURL, intPort);

                            if (strNpLog == "True" || strNpLog == "Trans")
                                WriteLogFile("ConnectToServer(). --> respString.Text : " + respString.Text.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                            // Passive mode is switched on after connecting when bUsePassive is
                            // set; nothing here switches it off.
                            if (bUsePassive == true)
                            {
                                ftpClnt.Passive = true;
                            }

                            if (strNpLog == "True" || strNpLog == "Trans")
                                WriteLogFile("ConnectToServer(). --> respString.Code : " + respString.Code.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                            // Only a 220 greeting is kept in welcomMess; any other code leaves it
                            // null, which sends control to the final else branch that logs in with
                            // unencrypted credentials.
                            if (respString.Code == 220)
                                welcomMess = respString.Text;
                            if (respString.Code == 334 || respString.Code == 530 || respString.Code == 531 || respString.Code == 536 || respString.Code == 538)
                            {
                                // 530 clears ST_ServerQuotaError while 531, 536, 538 and 334 store
                                // a fixed text for callers. The log line after this is written
                                // with mode 1 regardless of strNpLog.
                                if (respString.Code == 530)
                                {
                                    ST_ServerQuotaError = "";
                                }
                                else if (respString.Code == 531)
                                {
                                    ST_ServerQuotaError = "531 Account Suspended.";
                                }
                                else if (respString.Code == 536)
                                {
                                    ST_ServerQuotaError = "536 Quota Exceeded.";
                                }
                                else if (respString.Code == 538)
                                {
                                    ST_ServerQuotaError = "538 User Quota Exceeded.";
                                }
                                else if (respString.Code == 334)
                                {
                                    ST_ServerQuotaError = "334 Trial Expired.";
                                }
                                WriteLogFile("ConnectToServer(). --> ST_ServerQuotaError : " + ST_ServerQuotaError.ToString(), (int)enumLogLevel.Normal, 1);
                            }
                            else
                            {
                                // Any other greeting code clears a quota error left from an
                                // earlier attempt.
                                ST_ServerQuotaError = "";
                            }

                            if (strNpLog == "True" || strNpLog == "Trans")
                                WriteLogFile("ConnectToServer(). --> welcomMess : " + welcomMess, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                            if (welcomMess != null)
                            {
                                try
                                {
                                    ST_WelcomeMessage = "";
                                    // ST_WelcomeMessage is reset first, then filled only when the
                                    // greeting is non-empty and lacks the fixed default greeting
                                    // text. It keeps the characters before the first code-255
                                    // character. Example: "Hello there" followed by the marker and
                                    // digits gives "Hello there".
                                    if (!String.IsNullOrEmpty(welcomMess) && !welcomMess.Contains("Welcome to RBS Server"))
                                    {
                                        StringBuilder str = new StringBuilder();
                                        foreach (char ch in welcomMess)
                                        {
                                            // Stops at the first code-255 character, so the key
                                            // digits after the marker never reach
                                            // ST_WelcomeMessage.
                                            if (Convert.ToString(ch).Contains(@"ÿ")) break;
                                            str.Append(ch);
                                        }
                                        ST_WelcomeMessage = str.ToString();
                                    }
                                }
                                catch (Exception ex)
                                {
                                    ST_WelcomeMessage = "";
                                }
                                if (strNpLog == "True" || strNpLog == "Trans")
                                    WriteLogFile("ConnectToServer(). --> ST_WelcomeMessage : " + ST_WelcomeMessage.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                                if (strNpLog == "True" || strNpLog == "Trans")
                                    WriteLogFile("ConnectToServer(). --> After welcomMessage", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                                // LastIndexOf finds the final pair of code-255 characters, so an
                                // earlier pair in the greeting text does not shift where the key
                                // is read.
                                int itPosKey = welcomMess.LastIndexOf(strEndChars);
                                if (strNpLog == "True" || strNpLog == "Trans")
                                    WriteLogFile("ConnectToServer(). --> itPosKey : " + itPosKey.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                                if (itPosKey >= 0)
                                {
                                    // Skips the two marker characters and drops the last character
                                    // of the greeting. Example: "Hi ÿÿ2600X" has length 10, marker
                                    // at 3, so Substring(5, 10-3-3=4) yields "2600". A non-numeric
                                    // result makes Convert.ToInt64 throw, which the outer catch
                                    // turns into a failed connect.
                                    sVal = welcomMess.Substring(itPosKey + 2, welcomMess.Length - itPosKey - 3);
                                    if (strNpLog == "True" || strNpLog == "Trans")
                                        WriteLogFile("ConnectToServer(). --> strVal : " + sVal.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                                    iEncryption = System.Convert.ToInt64(sVal);
                                    if (strNpLog == "True" || strNpLog == "Trans")
                                        WriteLogFile("ConnectToServer(). --> encrypKey : " + iEncryption.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                                    // Long division truncates: 2600 / 13 = 200, and 2605 / 13 is
                                    // also 200. Its decimal string is the key for both
                                    // stringEncrypt calls.
                                    lngOrgKeyVal = iEncryption / 13;
                                    if (strNpLog == "True" || strNpLog == "Trans")
                                        WriteLogFile("ConnectToServer(). --> orgEncrypKey : " + lngOrgKeyVal.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                                    sEncryptedName = LibObj.stringEncrypt(sFinalLogin, System.Convert.ToString(lngOrgKeyVal));
                                    // With bWKey set, the encrypted name gets a suffix: "xÿ" plus
                                    // the token when one was read, or just "x" without it. Either
                                    // form then takes "$$@$$" and the decimal key. Example with no
                                    // token and key 200: encrypted name + "x$$@$$200".
                                    if (bWKey == true)
                                    {
                                        if (!String.IsNullOrEmpty(gTokenString))
                                        {
                                            sEncryptedName = sEncryptedName + "xÿ" + gTokenString + "$$@$$" + lngOrgKeyVal.ToString();
                                        }
                                        else
                                        {
                                            sEncryptedName = sEncryptedName + "x$$@$$" + lngOrgKeyVal.ToString();
                                        }
                                    }

                                    if (strNpLog == "True" || strNpLog == "Trans")
                                        WriteLogFile("ConnectToServer(). --> sEncryptedName : " + sEncryptedName.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                                    sEncryptedPass = LibObj.stringEncrypt(sFinalPassword, System.Convert.ToString(lngOrgKeyVal));
                                    if (strNpLog == "True" || strNpLog == "Trans")
                                        WriteLogFile("ConnectToServer(). --> sEncryptedPass : ********", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                                    if (strNpLog == "True" || strNpLog == "Trans")
                                        WriteLogFile("ConnectToServer(). --> itPosKey : 1", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                                    // Uses the account overload, so the reply sequence must
                                    // include 332 and then 230, and bOKToRun is decided from the
                                    // SYST reply.
                                    bLogin = Login(strURL, intPort, sEncryptedName, sEncryptedPass, sAccount, ref bOKToRun);
                                }
                                else
                                {
                                    // Fallback when no marker pair exists: a single code-255
                                    // character is searched for instead.
                                    itPosKey = welcomMess.LastIndexOf('ÿ');
                                    if (itPosKey >= 0)
                                    {
                                        // Skips the one marker character and drops the last two
                                        // characters. Example: "Hiÿ2600XY" has length 9, marker at
                                        // 2, so Substring(3, 9-2-3=4) yields "2600", giving key
                                        // 200 after dividing by 13.
                                        sVal = welcomMess.Substring(itPosKey + 1, welcomMess.Length - itPosKey - 3);
                                        iEncryption = System.Convert.ToInt64(sVal);
                                        lngOrgKeyVal = iEncryption / 13;

                                        // Here the login name and password variables are
                                        // overwritten with their encrypted forms, with the same
                                        // bWKey suffix rule as the pair-marker branch.
                                        sFinalLogin = LibObj.stringEncrypt(sFinalLogin, System.Convert.ToString(lngOrgKeyVal));
                                        if (bWKey == true)
                                        {
                                            if (!String.IsNullOrEmpty(gTokenString))
                                            {
                                                sFinalLogin = sFinalLogin + "xÿ" + gTokenString + "$$@$$" + lngOrgKeyVal.ToString();
                                            }
                                            else
                                            {
                                                sFinalLogin = sFinalLogin + "x$$@$$" + lngOrgKeyVal.ToString();
                                            }
                                        }

                                        if (strNpLog == "True" || strNpLog == "Trans")
                                            WriteLogFile("ConnectToServer(). --> sFinalLogin : " + sFinalLogin.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                                        sFinalPassword = LibObj.stringEncrypt(sFinalPassword, System.Convert.ToString(lngOrgKeyVal));
                                        if (strNpLog == "True" || strNpLog == "Trans")
                                            WriteLogFile("ConnectToServer(). --> sFinalPassword : ********", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                                        if (strNpLog == "True" || strNpLog == "Trans")
                                            WriteLogFile("ConnectToServer(). --> itPosKey : 2", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                                        bLogin = Login(strURL, intPort, sFinalLogin, sFinalPassword, sAccount, ref bOKToRun);
                                    }
                                    else if (itPosKey < 0)
                                    {
                                        if (strNpLog == "True" || strNpLog == "Trans")
                                            WriteLogFile("ConnectToServer(). --> itPosKey : 3", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                                        // No marker at all, so the versioned login name and
                                        // password are sent unencrypted.
                                        bLogin = Login(strURL, intPort, sFinalLogin, sFinalPassword, sAccount, ref bOKToRun);
                                    }
                                }

                                // Ver 10.24 changes ==> End

                            }
                            else
                            {
                                if (strNpLog == "True" || strNpLog == "Trans")
                                    WriteLogFile("ConnectToServer(). --> itPosKey : 4", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                                // Reached when the greeting code was not 220; credentials go out
                                // unencrypted through the account overload.
                                bLogin = Login(strURL, intPort, sFinalLogin, sFinalPassword, sAccount, ref bOKToRun);
                            }
                        }
                        else
                        {
                            // OLD FORMAT
                            if (gbSecuredLogin == true)
                            {
                                // The old format sends the stored username and password exactly as
                                // held, untrimmed and without the version suffix.
                                sFinalLogin = sUsername;
                                sFinalPassword = sPassword;
                            }
                            else
                            {
                                sFinalLogin = sUsername;
                                sFinalPassword = sPassword;
                            }

                            if (strNpLog == "True" || strNpLog == "Trans")
                                WriteLogFile("ConnectToServer(). --> itPosKey : 5", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                            // The four-parameter Login has no ACCT step and never touches
                            // bOKToRun.
                            bLogin = Login(strURL, intPort, sFinalLogin, sFinalPassword);
                        }
                    }
                    else
                    {
                        if (gbSecuredLogin == true)
                        {
                            sFinalLogin = sUsername;
                            sFinalPassword = sPassword;
                        }
                        else
                        {
                            sFinalLogin = sUsername;
                            sFinalPassword = sPassword;
                        }

                        // The client is closed before this login, whereas the account path logs in
                        // over the connection RawConnect opened.
                        ftpClnt.Close();

                        if (strNpLog == "True" || strNpLog == "Trans")
                            WriteLogFile("ConnectToServer(). --> itPosKey : 6", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                        bLogin = Login(strURL, intPort, sFinalLogin, sFinalPassword);
                    }

                    // A rejected login (or a quota, suspension or trial reply) ends the attempt as failed, and the
                    // link is closed, so that the next attempt does not take it for a connection.
                    sFTPDirectory = bLogin ? "/" : "";

                    if (sFTPDirectory != "")
                    {
                        // Success resets the attempt counter, so logging of later failures starts
                        // counting from scratch.
                        bRet = true;
                        intConnectAttempt = 0;
                    }
                    else
                    {
                        ftpClnt.Close();
                    }
                }
                catch (Exception conE)
                {
                    // Callers can read the failure text from sFTPError after a false return.
                    sFTPError = conE.Message;

                    // "Operation in progress." failures are never logged. Others are logged only
                    // when the counter is 0 or above 60, and the counter is then set to 1.
                    // Example: failed attempts 1 to 60 stay silent, the 61st is logged, and the
                    // next log comes 60 attempts later.
                    if (conE.Message.ToString() != "Operation in progress.")
                    {
                        if (intConnectAttempt < 1 || intConnectAttempt > 60)
                        {
                            intConnectAttempt = 0;
                            WriteLogFile("ConnectToServer() : " + conE.Message.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                            intConnectAttempt = intConnectAttempt + 1;
                        }
                    }
                }
            }
            return bRet;
        }

        /// <summary>
        /// Returns the raw reply text; when the client throws instead, the text is recovered from
        /// the exception message by GetFTPReply, which may give null. Either way the caller can
        /// pass the result to getFtpCode.
        /// </summary>
        private string SendCommandToServer(string strCommand)
        {
            string strRet = null;
            try
            {
                strRet = ftpClnt.SendCommand(strCommand);
            }
            catch (Exception ex)
            {
                strRet = GetFTPReply(ex.Message.ToString());
            }
            return strRet;
        }

        /// <summary>
        /// Splits the message on ':' and returns the third piece trimmed, but only when there are
        /// exactly three pieces. Example: "a:b: 530 Not logged in" gives "530 Not logged in"; a
        /// message with one or three colons gives null.
        /// </summary>
        private string GetFTPReply(string strCommand)
        {
            WriteLogFile("GetFTPReply(). --> strCommand : " + strCommand, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

            string strRet = null;
            try
            {
                string[] strArr = strCommand.Split(new char[] { ':' });
                if (strArr != null && strArr.Count() > 0 && strArr.Count() == 3)
                    strRet = strArr[2].ToString().Trim();
            }
            catch (Exception ex)
            {
                strRet = null;
            }
            return strRet;
        }

        /// <summary>
        /// Account handshake: REIN must answer 220, USER 331, PASS 332 and ACCT 230, and the first
        /// mismatch returns false. After success it probes REST support, sends PWD and SYST, and
        /// sets bOKToRun from a flag in the SYST reply. ST_ServerURL and ST_Port are updated only
        /// on success.
        /// </summary>
        private bool Login(string strURL, int intPort, string sUser, string sPass, string sAcct, ref bool bOKToRun)
        {
            string strFTPReply = null;
            string strFtpCode = null;
            bool bRet = false;
            // bOKToRun is cleared first so every failing exit, including exceptions, leaves it
            // false.
            bOKToRun = false;

            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Calling Login().", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            try
            {
                // Server, port, credentials and account are stored on the client before any
                // command is sent.
                ftpClnt.Server = strURL;
                ftpClnt.ServerPort = intPort;
                ftpClnt.Username = sUser;
                ftpClnt.Password = sPass;
                ftpClnt.Account = sAcct;

                if (bUsePassive == true)
                {
                    ftpClnt.Passive = bUsePassive;
                }

                // Throttle and Timeout are applied only when positive; zero or negative values
                // leave the client's current settings.
                if (Throttle > 0)
                {
                    ftpClnt.MaxTransferRate = Throttle;
                }
                if (Timeout > 0)
                {
                    ftpClnt.Timeout = Timeout;
                }

                // REIN restarts the session on the open connection; anything but 220, including a
                // null reply, ends the login.
                strFTPReply = SendCommandToServer("REIN");
                strFtpCode = getFtpCode(strFTPReply);

                //Verify response code
                if (strFtpCode != "220")
                {
                    WriteLogFile("Excp(Login())(220). Err. Server did not respond Properly, Response : " + strFTPReply, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    return false;
                }

                //Here send user name
                strFTPReply = SendCommandToServer("USER " + sUser);
                strFtpCode = getFtpCode(strFTPReply);

                //331 User name okay, need password.

                //Verify response code
                if (strFtpCode != "331")
                {
                    WriteLogFile("Excp(Login())(331). Err. Server did not respond Properly, Response : " + strFTPReply, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    return false;
                }

                //Send password
                strFTPReply = SendCommandToServer("PASS " + sPass);
                // Only 332 lets the sequence go on to ACCT; any other code, 230 included, ends the
                // login as failed.
                strFtpCode = getFtpCode(strFTPReply);

                //332 Need account for login.
                    if (strFtpCode != "332")
                    {
                        WriteLogFile("Excp(Login())(332). Err. Server did not respond Properly, Response : " + strFTPReply, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                        return false;
                    }

                //Account command
                strFTPReply = SendCommandToServer("ACCT " + (sAcct));
                strFtpCode = getFtpCode(strFTPReply);

                //230 User logged in.
                if (strFtpCode != "230")
                {
                    miFailsafeIX = -1;  // We cannot skip if the URL is the same but the connection is lost
                    // strFTPURL is set back to serverURL on every non-230 ACCT reply, before the
                    // specific code is examined.
                    strFTPURL = serverURL;

                    // Each quota-type code stores its text and logs it with mode 1. A 530 returns
                    // silently, leaving ST_ServerQuotaError as ConnectToServer set it, and any
                    // other code is logged with the reply.
                    if (strFtpCode == "531")
                        { ST_ServerQuotaError = "531 Account Suspended."; WriteLogFile(ST_ServerQuotaError, (int)enumLogLevel.Normal, 1); return false; }
                    if (strFtpCode == "536")
                        { ST_ServerQuotaError = "536 Quota Exceeded."; WriteLogFile(ST_ServerQuotaError, (int)enumLogLevel.Normal, 1); return false; }
                    if (strFtpCode == "538")
                        { ST_ServerQuotaError = "538 User Quota Exceeded."; WriteLogFile(ST_ServerQuotaError, (int)enumLogLevel.Normal, 1); return false; }
                    if (strFtpCode == "334")
                        { ST_ServerQuotaError = "334 Trial Expired."; WriteLogFile(ST_ServerQuotaError, (int)enumLogLevel.Normal, 1); return false; }

                    if (strFtpCode == "530")      // Account is either not present or has been suspended
                        return false;

                    WriteLogFile("Excp(Login())(530 Else). Err. Server did not respond Properly, Response : " + strFTPReply, (int)enumLogLevel.Normal, 1);
                    return false;
                }

                bRet = true;
                // A successful login clears any quota error left from the greeting, then the REST
                // probe records whether transfers can resume.
                ST_ServerQuotaError = "";

                //Ver5.00
                bRestartSupported = DoCheckRestart();

                //ver 4.09

                strFTPReply = ftpClnt.SendCommand("PWD");

                // SYST is sent straight to the client, not through SendCommandToServer. An
                // exception here lands in the catch with bRet already true, so nothing is logged,
                // true is returned and bOKToRun stays false.
                strFTPReply = ftpClnt.SendCommand("SYST");
                if (strFTPReply != null && strFTPReply != "" && strFTPReply.IndexOf(':') > 0)
                {
                    string[] strArrSYST = strFTPReply.Split(new char[] { ':' });
                    if (strArrSYST.Count() > 0)
                    {
                        // Only the text between the first and second colons is examined; a reply
                        // with no colon after position 0 leaves bOKToRun false.
                        string strTemp = strArrSYST[1];
                        char[] ch1 = strTemp.ToCharArray();
                        // The text needs at least 26 characters. Example: 25 characters followed
                        // by '0' sets bOKToRun true, while '1' or a shorter text leaves it false.
                        if (ch1.Count() >= 26)
                        {
                            // Check Flag at index 25, 0 = Normal Mode 1 = Compression Mode
                            if (ch1[25] == '0')
                            {
                                bOKToRun = true;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Details are logged only for failures before the 230 check passed; the password
                // is always masked.
                if (bRet == false)
                {
                    WriteLogFile("Excp(Login()). Ex -- " + e.Message.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("Excp(Login()). URL -- " + strURL.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("Excp(Login()). Port -- " + intPort.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("Excp(Login()). Username -- " + sUser.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("Excp(Login()). password -- ********", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("Excp(Login()). Account -- " + sAcct.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                }
            }


            WriteLogFile("Login(). --> bConnected : " + bRet.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

            // The connected server and port are recorded as strings only for a successful login.
            if (bRet)
            {
                ST_ServerURL = strURL;
                ST_Port = Convert.ToString(intPort);
            }


            return bRet;
        }

        /// <summary>
        /// Plain handshake: REIN must answer 220, USER 331 and PASS 230, with no ACCT step and no
        /// bOKToRun result. On success it logs at Start level, stores bRestartSupported, sends PWD
        /// and SYST, and records ST_ServerURL and ST_Port.
        /// </summary>
        private bool Login(string strURL, int intPort, string sUser, string sPass)   //sURL,sPort,sLogonName, sPassword
        {
            string strFTPReply = null;
            string strFtpCode = null;
            bool bRet = false;

            try
            {
                ftpClnt.Server = strURL;
                ftpClnt.ServerPort = intPort;
                ftpClnt.Username = sUser;
                ftpClnt.Password = sPass;

                if (bUsePassive == true)
                {
                    ftpClnt.Passive = bUsePassive;
                }
                if (Throttle > 0)
                {
                    ftpClnt.MaxTransferRate = Throttle;
                }
                if (Timeout > 0)
                {
                    ftpClnt.Timeout = Timeout;
                }

                //Start login process by sending REIN command
                strFTPReply = SendCommandToServer("REIN");
                strFtpCode = getFtpCode(strFTPReply);

                //Verify response code
                if (strFtpCode != "220")
                {
                    WriteLogFile("Exp(Login1())(220). Server did not respond Properly, Response: " + strFTPReply, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    return false;
                }

                //Here send user name
                strFTPReply = SendCommandToServer("USER " + sUser);
                strFtpCode = getFtpCode(strFTPReply);

                if (strFtpCode != "331")
                {
                    WriteLogFile("Excp(Login1())(331). Server did not respond Properly, Response: " + strFTPReply, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    return false;
                }

                //Send password
                strFTPReply = SendCommandToServer("PASS " + sPass);
                strFtpCode = getFtpCode(strFTPReply);

                //230 User logged in.
                if (strFtpCode != "230")
                {
                    WriteLogFile("Exp(Login1())(230). Server did not respond Properly, Response: " + strFTPReply, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    return false;
                }

                bRet = true;
                WriteLogFile("Login1. Connected successfully!(" + ")", (int)enumLogLevel.Start, gLOGMODE_VERBOSE);

                bRestartSupported = DoCheckRestart();

                //ver 4.09
                strFTPReply = ftpClnt.SendCommand("PWD");
                // The PWD and SYST replies are discarded in this overload.
                strFTPReply = ftpClnt.SendCommand("SYST");
            }
            catch (Exception e)
            {
                if (bRet == false)
                {
                    WriteLogFile("Excp(Login1()). Ex -- " + e.Message.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("Excp(Login1()). URL -- " + strURL.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("Excp(Login1()). Port -- " + intPort.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("Excp(Login1()). Username -- " + sUser.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    WriteLogFile("Excp(Login1()). password -- ********", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                }
            }

            if (bRet)
            {
                ST_ServerURL = strURL;
                ST_Port = Convert.ToString(intPort);
            }
            return bRet;
        }

        /// <summary>
        /// Returns the first three characters of the reply, or characters 3 to 5 when it starts
        /// with "\r". Example: "331 Password required" gives "331". A null reply gives null, and a
        /// reply too short for the substring throws, which is logged and also gives null.
        /// </summary>
        private string getFtpCode(string sReply)
        {
            string sFtpCode = null;

            try
            {
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("Calling getFtpCode().", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                if (sReply != null)
                {
                    //Need the following connection in 220 Connected message response
                    if (sReply.StartsWith("\r"))
                    {
                        sFtpCode = sReply.Substring(3, 3);
                    }
                    else
                    {
                        sFtpCode = sReply.Substring(0, 3);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(getFtpCode()). Reply: " + sReply + ", Ex : " + ex.Message, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                sFtpCode = null;
            }

            return sFtpCode;
        }

        /// <summary>
        /// Requests a listing for sListSpec with the second List argument set to true; on any
        /// failure it logs and returns null, so callers must check for null.
        /// </summary>
        private Listing DoFTPListing(string sListSpec)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Calling DoFTPListing().", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            Listing fileListing = null;
            try
            {
                fileListing = ftpClnt.List(sListSpec, true);
            }
            catch (Exception ex)
            {
                fileListing = null;
                WriteLogFile("Excp(DoFTPListing()). Ex -- " + ex.Message.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                WriteLogFile("Excp(DoFTPListing()). ListSpec : " + sListSpec.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            }
            return fileListing;
        }

        /// <summary>
        /// Closes only an open connection; returns true in that case and when nothing was open, and
        /// false only when Close throws.
        /// </summary>
        public bool Logout()
        {
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Calling Logout().", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

            try
            {
                if (ftpClnt.Connected == true)
                {
                    WriteLogFile("Calling Logout() Begin", (int)enumLogLevel.Start, gLOGMODE_VERBOSE);
                    ftpClnt.Close();
                    WriteLogFile("Calling Logout() End", (int)enumLogLevel.Start, gLOGMODE_VERBOSE);
                }
                return true;
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(Logout()). Ex -- " + ex.Message.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                return false;
            }
        }

        /// <summary>
        /// Passes input and key to DxxDecrypt and returns its result, or "" if an exception
        /// escapes. With verbose logging on, input, key and result are written in clear to the log.
        /// </summary>
        private string DxStringEncrypt(string strInput, string strKey)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Calling DxStringEncrypt().", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

            string strRet = null;

            try
            {
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("DxStringEncrypt(). --> strInput : " + strInput, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("DxStringEncrypt(). --> strKey : " + strKey, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                strRet = DxxDecrypt(strInput, strKey);
                if (strNpLog == "True" || strNpLog == "Trans")
                    WriteLogFile("DxStringEncrypt(). --> strRet : " + strRet, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            }
            catch (Exception ex)
            {
                strRet = "";
                WriteLogFile("Excp(DxStringEncrypt()). Ex -- " + ex.Message.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                WriteLogFile("DxStringEncrypt(). --> strInput : " + strInput, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                WriteLogFile("DxStringEncrypt(). --> strKey : " + strKey, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            }

            return strRet;
        }

        /// <summary>
        /// Points the shared strLog path at Transfer.log inside ST_LOGFolder when that folder is
        /// set, then sends MKD. Any error, such as an existing directory, is swallowed and not
        /// reported to the caller.
        /// </summary>
        private void DoMkdir(string dirname)
        {
            if (ST_LOGFolder != null && ST_LOGFolder != "")
                strLog = ST_LOGFolder + "\\Transfer.log";

            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Calling DoMkdir().", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("DoMkdir(). --> dirname : " + dirname, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

            try
            {
                ftpClnt.Invoke(FtpCommand.Mkdir, dirname);
            }
            catch (Exception ex)
            {
                string strExc = ex.Message;
            }
        }
        /// <summary>
        /// Logs the file name and returns true in every case.
        /// </summary>
        private bool VerifyServerOld(string sFileName)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Calling VerifyServer().", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("VerifyServer(). --> sFileName : " + sFileName, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

            try
            {
                return true;
            }
            catch (Exception ex)
            {
                string strEx = ex.Message;
                WriteLogFile("Excp(VerifyServer()). -- " + "Ex : " + strEx, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                WriteLogFile("VerifyServer(). --> sFileName : " + sFileName, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                return true;
            }
        }

        /// <summary>
        /// Returns the remote size of sFileName, reconnecting through ConnectHSFTP first when the
        /// client is closed. When that reconnect fails it returns 0; when any call throws it
        /// returns the caller's PrepSize instead.
        /// </summary>
        private long VerifyServer(string sFileName, long PrepSize)
        {
            long lRetSize = 0;
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Calling VerifyServer().", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("VerifyServer(). --> sFileName : " + sFileName, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

            try
            {
                if (ftpClnt.Connected == true)
                {
                    lRetSize = ftpClnt.GetSize(sFileName);
                }
                else
                {
                    if (ConnectHSFTP() == true)
                    {
                        lRetSize = ftpClnt.GetSize(sFileName);
                    }
                }
                return lRetSize;
            }
            catch (Exception ex)
            {
                lRetSize = PrepSize;
                string strEx = ex.Message;
                WriteLogFile("Excp(VerifyServer()). -- " + "Ex : " + strEx, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                WriteLogFile("VerifyServer(). --> sFileName : " + sFileName, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                return lRetSize;
            }
        }

        /// <summary>
        /// Called by both Login overloads right after a successful login; the result is kept in
        /// bRestartSupported.
        /// </summary>
        private bool DoCheckRestart()
        {
            //Return bool value for restart supported or not

            //Ver4.12 *******************************************************
            //Check the Restart command without Execption Message box
            //On test purpose use REST command with marker byte '10'
            try
            {
                ftpClnt.Invoke(FtpCommand.Restart, "10");
            }
            catch
            {
                //If 350 is not return then Restart not Supported
                return false;
            }
            //******************************************************* Ver4.12

            return true;
        }

        /// <summary>
        /// Asks the client to stop the current transfer; failures are logged with the text held in
        /// sFTPError.
        /// </summary>
        public void AbortTransfer()
        {
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Calling AbortTransfer().", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

            try
            {
                ftpClnt.AbortTransfer();
            }
            catch (Exception ex)
            {
                string strExc = ex.Message;
                WriteLogFile("Excp(AbortTransfer()). Ex : " + sFTPError, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            }
        }

        /// <summary>
        /// Aborts the client session; any exception is swallowed without a log entry.
        /// </summary>
        public void AbortSession()
        {
            try
            {
                ftpClnt.Abort();
            }
            catch (Exception ex)
            {
                string strExc = ex.Message;
            }
        }


        //****************************************
        private static string GetFilename(string Path)
        {
            // Uses whichever of '\' or '/' comes last. Example: "C:\dir/sub\file.txt" gives
            // "file.txt"; with no separator the index is -1 and the whole string is returned.
            int DirectorySeparatorPosition = Path.LastIndexOf("\\");
            int AlternateDirectorySeparatorPosition = Path.LastIndexOf("/");

            if (AlternateDirectorySeparatorPosition > DirectorySeparatorPosition)
            {
                DirectorySeparatorPosition = AlternateDirectorySeparatorPosition;
            }

            return Path.Substring(DirectorySeparatorPosition + 1);
        }

        private static string GetPath(string Filename)
        {
            // Keeps everything up to and including the last separator of either kind. Example:
            // "a/b\c.txt" gives "a/b\"; with no separator it returns "".
            int DirectorySeparatorPosition = Filename.LastIndexOf(@"\");
            int AlternateDirectorySeparatorPosition = Filename.LastIndexOf("/");

            if (AlternateDirectorySeparatorPosition > DirectorySeparatorPosition)
            {
                DirectorySeparatorPosition = AlternateDirectorySeparatorPosition;
            }

            return Filename.Substring(0, DirectorySeparatorPosition + 1);
        }

        private static string GetSafeFileName(string Filename)
        {
            // Replaces each of the nine characters < > " ? * \ / | : with an underscore. Example:
            // "a:b?.txt" becomes "a_b_.txt".
            string safeFilename = Filename;
            string replacementChar = "_";

            safeFilename = safeFilename.Replace("<", replacementChar);

            safeFilename = safeFilename.Replace(">", replacementChar);

            safeFilename = safeFilename.Replace("\"", replacementChar);

            safeFilename = safeFilename.Replace("?", replacementChar);

            safeFilename = safeFilename.Replace("*", replacementChar);

            safeFilename = safeFilename.Replace("\\", replacementChar);

            safeFilename = safeFilename.Replace("/", replacementChar);

            safeFilename = safeFilename.Replace("|", replacementChar);

            safeFilename = safeFilename.Replace(":", replacementChar);

            return safeFilename;
        }

        /// <summary>
        /// Names are matched case-insensitively; any unknown name falls back to ASCII. A null name
        /// throws, since ToLower is called on it.
        /// </summary>
        private static Encoding GetEncoding(string encoding)
        {
            switch (encoding.ToLower())
            {
                case "default":
                    return Encoding.Default;

                case "unicode":
                    return Encoding.Unicode;

                case "utf7":
                    return Encoding.UTF7;

                case "utf8":
                    return Encoding.UTF8;

                default:
                    return Encoding.ASCII;
            }
        }

        /// <summary>
        /// Parses a listing date made of month, day and either a time or a year, and returns it as
        /// "M/d/yyyy h:mm tt". Any parse failure returns the current time in that format.
        /// </summary>
        private string FormatDate(string RawData)
        {
            DateTime MyDate = DateTime.MinValue;

            try
            {
                string[] myDateString = null;
                string myFileYear = null;

                // Each pair of spaces becomes one before splitting, so a single-digit day padded
                // with two spaces still lands in the second field.
                myDateString = RawData.Replace("  ", " ").Split(' ');

                // A time in the third field means no year was given: the current year is assumed,
                // and a result later than now is moved back 365 days.
                if (myDateString[2].IndexOf(":") != -1)
                {
                    myFileYear = DateTime.Now.Year.ToString();
                    MyDate = Convert.ToDateTime(myDateString[0] + " " + myDateString[1] + " " + myFileYear + " " + myDateString[2]);

                    if (MyDate > DateTime.Now)
                    {
                        MyDate = MyDate.Subtract(new TimeSpan(365, 0, 0, 0));
                    }
                }
                else
                {
                    // A year in the third field is used as the year and the time is fixed at
                    // 12:00.
                    myFileYear = myDateString[2];
                    myDateString[2] = "12:00";
                    MyDate = Convert.ToDateTime(myDateString[0] + " " + myDateString[1] + " " + myFileYear + " " + myDateString[2]);
                }
            }
            catch
            {
                MyDate = DateTime.Now;
            }

            return MyDate.ToString("M/d/yyyy h:mm tt");
        }

        /// <summary>
        /// Divides by 1024 while the rounded quotient stays above zero, up to four steps, and
        /// labels the last quotient that passed. Example: 1536 gives 1.5, which rounds to 2, so
        /// "1.50 KB"; 500 gives 0.49, which rounds to 0, so "500.00 Bytes".
        /// </summary>
        private static string FileSize(double dblSize)
        {
            double lngDiv = 1024;

            int Unit = 0;
            double lastValidSize = dblSize;
            double dblValue = dblSize;
            long lngRetRem = 0;

            string retSize = dblSize.ToString() + " Bytes";

            try
            {
                dblValue = (dblSize / lngDiv);
                // Convert.ToInt64 rounds rather than truncates, so 600 bytes gives 0.59, which
                // rounds to 1 and is shown as "0.59 KB".
                lngRetRem = Convert.ToInt64(dblValue);
                while (lngRetRem > 0)
                {
                    lastValidSize = dblValue;
                    Unit += 1;

                    // Stops at the fourth unit, so very large sizes are shown in TB even when the
                    // value could be divided further.
                    if (Unit == 4)
                    {
                        break;
                    }

                    dblValue = lastValidSize / lngDiv;
                    lngRetRem = Convert.ToInt64(dblValue);
                }

                if (Unit == 0)
                {
                    retSize = dblSize.ToString("N2") + " Bytes";
                }
                else if (Unit == 1)
                {
                    retSize = lastValidSize.ToString("N2") + " KB";
                }
                else if (Unit == 2)
                {
                    retSize = lastValidSize.ToString("N2") + " MB";
                }
                else if (Unit == 3)
                {
                    retSize = lastValidSize.ToString("N2") + " GB";
                }
                else if (Unit == 4)
                {
                    retSize = lastValidSize.ToString("N2") + " TB";
                }
                else
                {
                    retSize = dblValue.ToString("N2") + " Bytes";
                }
            }
            catch (Exception ex)
            {
                // On an error the initial text built before the try, the raw number plus " Bytes",
                // is returned.
                WriteLogFile("Error in converting bytes to appropriate unit, Error: " + ex.Message, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            }

            return retSize;
        }

        /// <summary>
        /// True when Convert.ToInt32 accepts the text; null converts to 0 and also returns true,
        /// while non-numeric or out-of-range text returns false.
        /// </summary>
        private Boolean chkForNumericValue(string num_Str)
        {
            try
            {
                int iRetVal = Convert.ToInt32(num_Str);
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// True as soon as any character code is above 125, so '~' (126) counts as well. A null
        /// string throws inside the try and returns false.
        /// </summary>
        private static bool HasUnicodeChar(string strKey)
        {
            bool bRet = false;
            try
            {
                char[] strdata = strKey.ToCharArray();
                int iCharCode;
                foreach (char ch in strdata)
                {
                    iCharCode = System.Convert.ToInt32(ch);
                    if (iCharCode > 125)
                    {
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
            }
            return bRet;
        }

        /// <summary>
        /// Calls DxXCrypted with mode 0, passing input and key by reference, and turns any
        /// exception into "".
        /// </summary>
        private string DxxDecrypt(string strInput, string strKey)
        {
            try
            {
                return DxXCrypted(ref strInput, ref strKey, 0);
            }
            catch (Exception ex)
            {
                return "";
            }
        }

        /// <summary>
        /// Uploads strSourceFile as strFileName with resume off. When the failure message is one of
        /// four known connection-loss texts, it disconnects if needed and retries the upload once.
        /// The retry uses the same client if it still reports connected, otherwise a fresh
        /// ConnectHSFTP session. Returns true only when an upload call completes.
        /// </summary>
        private bool Send_SessionInfoFile(string strSourceFile, string strFileName)
        {
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Calling Send_SessionInfoFile().", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Send_SessionInfoFile(). --> strSourceFile : " + strSourceFile, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
            if (strNpLog == "True" || strNpLog == "Trans")
                WriteLogFile("Send_SessionInfoFile(). --> strFileName : " + strFileName, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

            bool ret = false;
            try
            {
                if (ftpClnt.Connected == true)
                {
                    // Restart is turned off so the file is sent from its start instead of resuming
                    // a partial copy.
                    ftpClnt.Restart = false;
                    ftpClnt.Put(strSourceFile, strFileName);
                    ret = true;
                }
                else
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                        WriteLogFile("Ftp connection failed.", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    ret = false;
                }
                return ret;
            }
            catch (Exception ex)
            {
                // The first two messages are compared lowercased and trimmed; the last two must
                // match exactly, case and spacing included.
                if (ex.Message.ToString().ToLower().Trim() == "an existing connection was forcibly closed by the remote host" ||
                       ex.Message.ToString().ToLower().Trim() == "control connection unexpectedly closed" ||
                       ex.Message.ToString() == @"Send failed at the Socket Level.  The Socket may have been closed abruptly or timed out." ||
                       ex.Message.ToString() == @"A connection attempt failed because the connected party did not properly respond after a period of time, or established connection failed because connected host has failed to respond")
                {
                    // DisConnectFTP runs only on a client that still reports connected; the state
                    // is then read again to choose between a direct retry and a full reconnect.
                    if (ftpClnt.Connected == true)
                    {
                        DisConnectFTP();
                    }

                    if (ftpClnt.Connected == true)
                    {
                        WriteLogFile("Send_SessionInfoFile(). --> ftpClnt.Connected = True", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                        try
                        {
                            ftpClnt.Put(strSourceFile, strFileName);
                            return true;
                        }
                        catch (Exception exxx)
                        {
                            WriteLogFile("Excp(Send_SessionInfoFile()). Ex -- " + exxx.Message.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                            WriteLogFile("Send_SessionInfoFile(). File : " + strSourceFile.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                            return false;
                        }
                    }
                    else
                    {
                        WriteLogFile("Send_SessionInfoFile(). --> Ftp is disconnected.", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                        WriteLogFile("Send_SessionInfoFile(). --> Trying to reconnect ftp.", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                        if (ConnectHSFTP() == true)
                        {
                            WriteLogFile("Send_SessionInfoFile(). --> Ftp is re-connected.", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                            try
                            {
                                ftpClnt.Put(strSourceFile, strFileName);
                                return true;
                            }
                            catch (Exception exxx)
                            {
                                WriteLogFile("Excp(Send_SessionInfoFile()). Ex -- " + exxx.Message.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                                WriteLogFile("Send_SessionInfoFile(). File : " + strSourceFile.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                                return false;
                            }
                        }
                        else
                        {
                            WriteLogFile("Send_SessionInfoFile(). --> Re-try failed.", (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                            WriteLogFile("Send_SessionInfoFile(). File : " + strSourceFile.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                            return false;
                        }
                    }
                }
                else
                {
                    // Dots are removed before comparing, so "Operation in progress." is recognised
                    // and left out of the log; the method still returns false.
                    if (ex.Message.ToString().Replace(".", "").Trim() != "Operation in progress")
                    {
                        WriteLogFile("Excp(Send_SessionInfoFile()). Ex -- " + ex.Message.ToString(), (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                        if (strNpLog == "True" || strNpLog == "Trans")
                            WriteLogFile("Send_SessionInfoFile(). --> strSourceFile : " + strSourceFile, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);

                        if (strNpLog == "True" || strNpLog == "Trans")
                            WriteLogFile("Send_SessionInfoFile(). --> strFileName : " + strFileName, (int)enumLogLevel.Normal, gLOGMODE_VERBOSE);
                    }
                }
                return false;
            }
        }
    }
}
