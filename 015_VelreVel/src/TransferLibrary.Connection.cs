/*
 * Connects to FTP servers and copies catalog records from a batch database into a transaction
 * database, and holds the instance's connection, status and path settings as fields. DoLogin loads
 * timeout and passive settings from ServerConfig.ini through SetFTPParameters and ReadString. It
 * then walks the semicolon-separated server list in strFTPURL with CurrentServer, whose cursor
 * fields miFailsafeIX, mIPArray and miFailsafeCount persist between calls and are reset by DoLogin
 * before each login. InsertPrimaryCatalogforTransBatch_SQL fetches a batch's temporary catalog
 * rows, inserts each into the Catalog table and deletes the batch copy of each row that inserted.
 * MaskConnStringForLog hides password values wherever that method logs a connection string, and
 * verbose tracing everywhere is gated by strNpLog.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Threading;
using System.IO;
using System.Security.Cryptography;
using System.Net.Sockets;
using Dart.PowerTCP.Ftp;
using RBSysLibNet82;
using DESBytes;
using Delimon.Win32.IO;

namespace VelreVel
{
    public partial class TransferLibrary
    {
        /// <summary>
        /// Holds host:port entries separated by semicolons, with a leading semicolon, so a split on
        /// ';' gives an empty first element.
        /// </summary>
        private string strHotsiteURL = ";hotsite1.sample-vendor.example:2774;hotsite2.sample-vendor.example:2774";
        /// <summary>
        /// Created without a connection string, so callers must set ConnectionString before opening
        /// it.
        /// </summary>
        public System.Data.SqlClient.SqlConnection DB_SQL_Connection = new System.Data.SqlClient.SqlConnection();
        private int intConnectAttempt = -1;
        private cCryptoSys LibObj = new cCryptoSys();
        /// <summary>
        /// Default FTP timeout; SetFTPParameters replaces it with the Timeout key from
        /// ServerConfig.ini before DoLogin copies it to ftpClnt.Timeout.
        /// </summary>
        private int gFTPTimeout = 60;
        /// <summary>
        /// Replaced by SetFTPParameters with the value of the UsePassive key.
        /// </summary>
        private bool gbForcePassive = true;
        public string sAccount = "TryAllAccounts";
        private bool mbLoginSendVersion = true;
        private bool gbUseAccount = true;
        /// <summary>
        /// Verbose trace lines in these methods are written only when this holds "True" or "Trans";
        /// any other value, including empty, suppresses them, while error and result lines are
        /// logged regardless.
        /// </summary>
        public string strNpLog = string.Empty;
        public string strTransferStatus = "Ready";
        public string strBatchStatus = "Ready";
        public string strTransferError = "";
        public string strOriTransferStatus = "";
        public string SQLDBName = "RBBACKUP";
        public string sC2DPath = "";
        public string sLocalPath = "";
        public string sCloudPath = "";

        private DESBytes.clsDESBytesClass desNEW = new DESBytes.clsDESBytesClass();
        private string ST_FileID = "";
        public string SR_TemPath = "";
        public string ST_BITBACKUP_TEMPPATH = "";
        private DataTable objDTtransfer = new DataTable();
        private DataTable objDTpatch = new DataTable();
        public string SR_TempDBLocation = "";
        public string SR_TempDBName = "";
        public string strServerTransferStatus = "Ready";
        public string sAttemptWindow = "";
        public string sServerQuotaError = "";
        public string sServerStatus = "";
        public string sProductName = "";
        private string ST_SubFolder = "";

        public string sLoginRcdID = "";

        public string sAltSerialNo = "";
        public string sServerURL = "";
        public string sPort = "";
        public string sWelcomeMessage = "";
        public string sLOGFolder = "";
        private string sBuffer = "";
        public string sFileExt = "1";
        public bool bWKey = true;
        public string sTransferProgress = "";

        private string IsTraCom = "";
        private string sTraStat = "";
        private string sTraByte = "";
        private string sTraErrMsg = "";
        private string IsTraStart = "";



        public TransferLibrary()
        {
            // The FTP client is created once per instance and reused by DoLogin for every server
            // attempt, so DoLogin only changes its settings and never replaces the object.
            ftpClnt = new Dart.PowerTCP.Ftp.Ftp();
        }

        /// <summary>
        /// Returns a server entry from the semicolon-separated strFTPURL, using miFailsafeIX,
        /// mIPArray and miFailsafeCount as a cursor shared between calls. A call with bFailsafe
        /// false while the index is 0 re-splits the list and returns the first entry, and a call
        /// with bFailsafe true advances the cursor. With a null or empty strFTPURL it returns null
        /// and leaves the cursor untouched.
        /// </summary>
        private string CurrentServer(bool bFailsafe)
        {
            string functionReturnValue = null;

            if(!(strFTPURL == null || string.IsNullOrEmpty(strFTPURL)))
            {
                if(strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("Calling CurrentServer().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("CurrentServer() --> bFailsafe : " + bFailsafe.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("CurrentServer() --> strFTPURL : " + strFTPURL.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                // For "a:21;b:21" the first call stores two entries and returns "a:21"; the next
                // true call returns "b:21", and the one after returns null because the index
                // reached the count of 2.
                if(miFailsafeIX == 0 && bFailsafe == false)
                {
                    mIPArray = strFTPURL.Split(';');
                    miFailsafeCount = mIPArray.Length;
                    // IndexOf must be above 0, so a single entry, or a list that starts with ';',
                    // is returned whole rather than taken from the array.
                    if(strFTPURL.IndexOf(";") > 0)
                    {
                        functionReturnValue = Convert.ToString(mIPArray.GetValue(miFailsafeIX));
                    }
                    else
                    {
                        functionReturnValue = strFTPURL;
                    }
                }
                else if(bFailsafe == true)
                {
                    miFailsafeIX = miFailsafeIX + 1;
                    if(miFailsafeIX >= miFailsafeCount)
                    {
                        // The cursor becomes -1 and null signals that the list is exhausted; the
                        // next true call moves it back to 0 and returns the first entry again.
                        miFailsafeIX = -1;
                        functionReturnValue = null;
                    }
                    else
                    {
                        functionReturnValue = Convert.ToString(mIPArray.GetValue(miFailsafeIX));
                    }
                }
                else
                {
                    // Repeats the current entry without moving the cursor, which depends on
                    // mIPArray having been filled by an earlier first call.
                    functionReturnValue = Convert.ToString(mIPArray.GetValue(miFailsafeIX));
                }
            }

            return functionReturnValue;
        }

        /// <summary>
        /// Returns the text after "key=" on the first line of sFile that starts with it, or null
        /// when no line matches or the file cannot be read. sSection is only written to the log, so
        /// a key under any section matches, and the comparison is case-sensitive with no trimming
        /// of spaces.
        /// </summary>
        private string ReadString(string sSection, string sKey, string sFile)
        {
            int iKEY;
            string sGetLine = null;
            string lsLine;
            if(strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling ReadString().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ReadString() --> sSection : " + sSection.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ReadString() --> sKey : " + sKey.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ReadString() --> sFile : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
            try
            {
                using(System.IO.StreamReader reader = new System.IO.StreamReader(sFile))
                {
                    while(!(reader.EndOfStream))
                    {
                        lsLine = reader.ReadLine();
                        if(lsLine.StartsWith(sKey + "="))
                        {
                            // For key "Timeout" and the line "Timeout=30", iKEY is 8 and the
                            // substring from index 8 is "30"; a line of just "Timeout=" yields an
                            // empty string, not null.
                            iKEY = sKey.Length + 1;
                            sGetLine = lsLine.Substring(iKEY, lsLine.Length - iKEY);
                            break;
                        }
                    }
                    reader.Close();
                }

                return sGetLine;
            }
            catch(Exception excp)
            {
                sGetLine = null;
                WriteLogFile("Excp(ReadString()). Ex -- " + excp.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ReadString() --> sSection : " + sSection.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ReadString() --> sKey : " + sKey.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("ReadString() --> sFile : " + sFile.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                return sGetLine;
            }
        }

        /// <summary>
        /// Set the ftp classes timeout.
        /// </summary>
        private void SetFTPParameters()
        {
            // A missing key makes ReadString return null, which Convert.ToInt32 turns into 0; a
            // non-numeric value throws, and nothing here or in DoLogin catches it.
            gFTPTimeout = Convert.ToInt32(ReadString("Server", "Timeout", System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerConfig.ini")));
            // A missing key gives false; text other than a boolean throws FormatException up to
            // DoLogin's caller.
            gbForcePassive = Convert.ToBoolean(ReadString("Server", "UsePassive", System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerConfig.ini")));
        }

        /// <summary>
        /// Establish a FTP connection using the Dart PowerFTP Ftp control.
        /// </summary>
        /// <returns>True if a connection was establish, else false</returns>
        private bool DoLogin(ref bool bOKToRun)
        {
            string strURL = null;
            string strPort = null;
            string strTempURL;
            string[] spIP;
            bool bLogin = false;

            // Resetting the cursor to 0 makes the CurrentServer(false) call below re-split
            // strFTPURL and start from its first entry, even after an earlier login ran through
            // the list.
            miFailsafeIX = 0;
            SetFTPParameters();
            // Passive mode is only switched on here, never off, so a false bUsePassive leaves
            // whatever mode ftpClnt already had.
            if(bUsePassive == true)
            {
                ftpClnt.Passive = true;
            }
            // Applied on every login, so an edited timeout in ServerConfig.ini takes effect on the
            // next connection.
            ftpClnt.Timeout = gFTPTimeout;
            if(strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Connecting to server...", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            // The first entry is fetched before the loop; inside it, strTempURL changes only when
            // CurrentServer(true) returns another entry.
            strTempURL = CurrentServer(false);
            while(bLogin == false)
            {
                if(!(strTempURL == null || string.IsNullOrEmpty(strTempURL)))
                {
                    // An entry such as "host:2121" gives host "host" and port "2121"; an entry
                    // with no colon, or one starting with a colon, keeps the whole text as host
                    // and uses strFTPPort.
                    if(strTempURL.IndexOf(":") > 0)
                    {
                        spIP = strTempURL.Split(':');
                        if(spIP.Length > 0)
                        {
                            strURL = Convert.ToString(spIP.GetValue(spIP.GetLowerBound(0)));
                            strPort = Convert.ToString(spIP.GetValue(spIP.GetLowerBound(0) + 1));
                        }
                    }
                    else
                    {
                        strURL = strTempURL;
                        strPort = strFTPPort;
                    }
                }
                else
                {
                    // A null or empty entry, as with an empty server list, is passed on as the
                    // host with the default port.
                    strURL = strTempURL;
                    strPort = strFTPPort;
                }
                if(strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("DoLogin() --> strURL : " + strURL, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    WriteLogFile("Connecting to Server, Address : " + strURL + " ,Port : " + strPort, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                // Convert.ToInt32 throws on a non-numeric port and is not caught here; a null port
                // becomes 0.
                bLogin = ConnectToServer(strURL, Convert.ToInt32(strPort), ref bOKToRun);
                // The result is logged twice, under two category and mode pairs, whatever strNpLog
                // holds.
                WriteLogFile("Connected to server, Result : " + bLogin, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("Connected to server, Result : " + bLogin, gCATEGORY_VERBOSE, gLOGMODE_DEFAULT);

                if(bLogin == false)
                {
                    // aFail is never set to true, so the branches that test it always take their
                    // else path and the loop ends only on a successful login, a 530 reply or an
                    // exception.
                    bool aFail = false;
                    // The cursor is advanced before the error code is checked, so even the 530
                    // exit leaves it moved on.
                    string strNextURL = CurrentServer(true);
                    // FTP reply 530 means the login itself was refused rather than the connection,
                    // so the loop stops with bLogin false instead of trying other servers.
                    if(sFTPError.Substring(0, 3) == "530")
                    {
                        if(strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("DoLogin() --> sFTPError : " + sFTPError.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }

                        break;
                    }

                    if(strNextURL != null)
                    {
                        string sMessage = "Failed to establish connection to the server, Error: " + sFTPError + "\n";
                        sMessage += "Would you like to connect to the next configured server? \n\n";
                        sMessage += "Select Yes to connect to the next configured server, \n";
                        sMessage += "Select No to try the connection again to the current server\n";
                        sMessage += "Select Cancel to stop connecting to the server";
                        if(aFail == true)
                        {
                            if(strNpLog == "True" || strNpLog == "Trans")
                            {
                                WriteLogFile("Failed to establish connection to the server, Error: " + sFTPError.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            }
                        }
                        else
                        {
                            WriteLogFile("Failed to establish connection to the server, Error: " + sFTPError.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            // Only here does the next entry become the target; with two entries, a
                            // failure on the first moves to the second.
                            strTempURL = strNextURL;
                        }
                    }
                    else
                    {
                        // When the list is exhausted the cursor is -1 and strTempURL keeps the
                        // last entry, so the next pass retries it; if that fails too,
                        // CurrentServer(true) wraps to index 0 and the first entry is tried again.
                        string sMessage = "Failed to establish connection to the server, Error: " + sFTPError + "\n";
                        sMessage += "Would you like to try the connection again? \n";
                        if(aFail == true)
                        {
                            WriteLogFile("Failed to establish connection to the server, Error: " + sFTPError.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            break;
                        }
                        else
                        {
                            WriteLogFile("Failed to establish connection to the server, Error: " + sFTPError.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                    }
                }
            }

            if(bLogin == true)
            {
                WriteLogFile("Connected to server.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                // Restart support is checked only over a live connection and its result is kept in
                // bRestartSupported.
                bRestartSupported = DoCheckRestart();
            }
            else
            {
                WriteLogFile("Failed to connect to server.", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            return bLogin;
        }


        /// <summary>
        /// Insert primary Catalog records for Transaction Rows Found in a batch DB
        /// --using connection to Transaction DB and connection to batch DB
        /// </summary>
        /// <param name="sBatchConnString"></param>
        /// <param name="intSetID"></param>
        /// <param name="sTransConnectionString"></param>
        private bool InsertPrimaryCatalogforTransBatch_SQL(string sBatchConnString, int intSetID, string sTransConnectionString)
        {
            if(strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("Calling InsertPrimaryCatalogforTransBatch_SQL().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("InsertPrimaryCatalogforTransBatch_SQL() --> sBatchConnString : " + MaskConnStringForLog(sBatchConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("InsertPrimaryCatalogforTransBatch_SQL() --> sTransConnectionString : " + MaskConnStringForLog(sTransConnectionString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            try
            {


                using(SqlConnection con = new SqlConnection(sTransConnectionString))
                {
                    DataTable objDT = new DataTable();
                    // The rows are read through the batch connection string; this method opens
                    // only the transaction connection itself and passes the batch string on to the
                    // helpers.
                    objDT = GetCatalogTempRecordsforBatch(sBatchConnString, intSetID);
                    string strQry = "";
                    if(!(objDT == null))
                    {
                        if(objDT.Rows.Count > 0)
                        {
                            bool blnAllInserted = true;
                            for(int dtRow = 0; dtRow <= objDT.Rows.Count - 1; dtRow++)
                            {
                                bool blnRowInserted = false;
                                // The connection is opened once per row; an Open failure is
                                // outside the per-row try, so it skips the remaining rows and
                                // returns false through the outer catch.
                                con.Open();
                                strQry = "INSERT INTO [Catalog] ([DateStamp], [SetNameID], [Extension], [File], [Restore], [Status], [Attributes], [Filename], [StoreMethod], [StoreName], [LongPathID], [OrigSize], [PrepSize], [PrepResult], [TrfResult], [EncryptMethod], [SubFolder], [Patch], ";
                                // PatchName and Plugin join the column list, the values list and
                                // the parameters only when non-empty, so all three checks must
                                // stay in step or the statement and its parameters will not match;
                                // when left out, those columns take their default or NULL.
                                if(!string.IsNullOrEmpty(objDT.Rows[dtRow]["PatchName"].ToString()))
                                {
                                    strQry += "[PatchName], ";
                                }
                                strQry += "[FullPFolder], ";
                                if(!string.IsNullOrEmpty(objDT.Rows[dtRow]["Plugin"].ToString()))
                                {
                                    strQry += "[Plugin], ";
                                }
                                strQry += "[BackupLocation], [DependentFolder], [DependentSN], [ModifiedDate], [PatchResult], [LPathID], [PartialPurge], [ProcessStage], [FileIndex], [FileVersion])";
                                strQry += " Values (@DateStamp, @SetNameID, @Extension, @File, @Restore, @Status, @Attributes, @Filename, @StoreMethod, @StoreName, @LongPathID, @OrigSize, @PrepSize, @PrepResult, @TrfResult, @EncryptMethod, @SubFolder, @Patch, ";
                                if(!string.IsNullOrEmpty(objDT.Rows[dtRow]["PatchName"].ToString()))
                                {
                                    strQry += "@PatchName, ";
                                }
                                strQry += "@FullPFolder, ";
                                if(!string.IsNullOrEmpty(objDT.Rows[dtRow]["Plugin"].ToString()))
                                {
                                    strQry += "@Plugin, ";
                                }
                                strQry += "@BackupLocation, @DependentFolder, @DependentSN, @ModifiedDate, @PatchResult, @LPathID, @PartialPurge, @ProcessStage, @FileIndex, @FileVersion)";

                                if(strNpLog == "True" || strNpLog == "Trans")
                                {
                                    WriteLogFile("InsertPrimaryCatalogforTransBatch_SQL() --> query : " + strQry, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                }

                                using(SqlCommand command = new SqlCommand(strQry, con))
                                {
                                    try
                                    {
                                        // The dates are sent as "MM/dd/yyyy h:mm:ss tt" strings,
                                        // with slashes and AM/PM whatever the current culture. An
                                        // empty date throws and fails only this row.
                                        command.Parameters.AddWithValue("@DateStamp", System.Convert.ToDateTime(objDT.Rows[dtRow]["DateStamp"].ToString()).ToString("MM/dd/yyyy h:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture));
                                        // A DBNull value turns into "" through ToString, so NULL
                                        // and empty numeric fields both become 0; any other
                                        // non-numeric text throws and fails only this row.
                                        if(objDT.Rows[dtRow]["SetNameID"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@SetNameID", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@SetNameID", Convert.ToInt32(objDT.Rows[dtRow]["SetNameID"].ToString()));
                                        }
                                        command.Parameters.AddWithValue("@Extension", objDT.Rows[dtRow]["Extension"].ToString());
                                        command.Parameters.AddWithValue("@File", objDT.Rows[dtRow]["File"].ToString());
                                        // Restore is always written as 0, whatever the batch row
                                        // holds.
                                        command.Parameters.AddWithValue("@Restore", 0);
                                        if(objDT.Rows[dtRow]["Status"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@Status", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@Status", Convert.ToInt32(objDT.Rows[dtRow]["Status"].ToString()));
                                        }
                                        // Text fields are sent as strings, so a DBNull value
                                        // arrives as an empty string rather than NULL.
                                        command.Parameters.AddWithValue("@Attributes", objDT.Rows[dtRow]["Attributes"].ToString());
                                        command.Parameters.AddWithValue("@Filename", objDT.Rows[dtRow]["Filename"].ToString());
                                        if(objDT.Rows[dtRow]["StoreMethod"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@StoreMethod", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@StoreMethod", Convert.ToInt32(objDT.Rows[dtRow]["StoreMethod"].ToString()));
                                        }
                                        command.Parameters.AddWithValue("@StoreName", objDT.Rows[dtRow]["StoreName"].ToString());
                                        if(objDT.Rows[dtRow]["LongPathID"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@LongPathID", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@LongPathID", Convert.ToInt32(objDT.Rows[dtRow]["LongPathID"].ToString()));
                                        }
                                        if(objDT.Rows[dtRow]["OrigSize"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@OrigSize", 0);
                                        }
                                        else
                                        {
                                            // Sizes use ToInt64 so files beyond the Int32 limit of
                                            // 2,147,483,647 bytes still convert.
                                            command.Parameters.AddWithValue("@OrigSize", Convert.ToInt64(objDT.Rows[dtRow]["OrigSize"].ToString()));
                                        }
                                        if(objDT.Rows[dtRow]["PrepSize"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@PrepSize", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@PrepSize", Convert.ToInt64(objDT.Rows[dtRow]["PrepSize"].ToString()));
                                        }
                                        if(objDT.Rows[dtRow]["PrepResult"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@PrepResult", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@PrepResult", Convert.ToInt32(objDT.Rows[dtRow]["PrepResult"].ToString()));
                                        }
                                        if(objDT.Rows[dtRow]["TrfResult"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@TrfResult", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@TrfResult", Convert.ToInt32(objDT.Rows[dtRow]["TrfResult"].ToString()));
                                        }
                                        if(objDT.Rows[dtRow]["EncryptMethod"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@EncryptMethod", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@EncryptMethod", Convert.ToInt32(objDT.Rows[dtRow]["EncryptMethod"].ToString()));
                                        }
                                        command.Parameters.AddWithValue("@SubFolder", objDT.Rows[dtRow]["SubFolder"].ToString());
                                        if(objDT.Rows[dtRow]["Patch"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@Patch", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@Patch", Convert.ToInt32(objDT.Rows[dtRow]["Patch"].ToString()));
                                        }
                                        if(!(string.IsNullOrEmpty(objDT.Rows[dtRow]["PatchName"].ToString())))
                                        {
                                            command.Parameters.AddWithValue("@PatchName", objDT.Rows[dtRow]["PatchName"].ToString());
                                        }
                                        command.Parameters.AddWithValue("@FullPFolder", objDT.Rows[dtRow]["FullPFolder"].ToString());
                                        if(!(string.IsNullOrEmpty(objDT.Rows[dtRow]["Plugin"].ToString())))
                                        {
                                            command.Parameters.AddWithValue("@Plugin", objDT.Rows[dtRow]["Plugin"].ToString());
                                        }
                                        command.Parameters.AddWithValue("@BackupLocation", objDT.Rows[dtRow]["BackupLocation"].ToString());
                                        command.Parameters.AddWithValue("@DependentFolder", objDT.Rows[dtRow]["DependentFolder"].ToString());
                                        command.Parameters.AddWithValue("@DependentSN", objDT.Rows[dtRow]["DependentSN"].ToString());
                                        command.Parameters.AddWithValue("@ModifiedDate", System.Convert.ToDateTime(objDT.Rows[dtRow]["ModifiedDate"].ToString()).ToString("MM/dd/yyyy h:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture));
                                        if(objDT.Rows[dtRow]["PatchResult"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@PatchResult", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@PatchResult", Convert.ToInt32(objDT.Rows[dtRow]["PatchResult"].ToString()));
                                        }
                                        if(objDT.Rows[dtRow]["LPathID"].ToString() == "")
                                        {
                                            command.Parameters.AddWithValue("@LPathID", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@LPathID", Convert.ToInt32(objDT.Rows[dtRow]["LPathID"].ToString()));
                                        }
                                        command.Parameters.AddWithValue("@PartialPurge", objDT.Rows[dtRow]["PartialPurge"].ToString());
                                        command.Parameters.AddWithValue("@ProcessStage", objDT.Rows[dtRow]["ProcessStage"].ToString());

                                        // FileLength stays 0, so the else branch always runs and
                                        // FileIndex is the length of the directory part of the
                                        // row's file name: for "C:\Data\a.txt" DirectoryName is
                                        // "C:\Data" and FileIndex is 7.
                                        int FileLength = 0;
                                        // The column is read as "FileName" while the parameter
                                        // above uses "Filename"; DataTable lookup falls back to a
                                        // case-insensitive match, so both read the same column. An
                                        // empty name makes FileInfo throw, and a root path gives a
                                        // null DirectoryName, each failing only this row.
                                        System.IO.FileInfo fProp = new System.IO.FileInfo(objDT.Rows[dtRow]["FileName"].ToString());
                                        string sSubFolder = fProp.DirectoryName;
                                        if(FileLength > 0)
                                        {
                                            command.Parameters.AddWithValue("@FileIndex", 0);
                                        }
                                        else
                                        {
                                            command.Parameters.AddWithValue("@FileIndex", sSubFolder.Length);
                                        }
                                        // strVersion is stamped on every inserted row.
                                        command.Parameters.AddWithValue("@FileVersion", strVersion);

                                        // The lock on this instance serializes execution with any
                                        // other code locking the same object, and the timeout
                                        // comes from intCommandTimeOut.
                                        lock(this)
                                        {
                                            command.CommandTimeout = intCommandTimeOut;
                                            command.ExecuteNonQuery();
                                        }
                                        // Set only after ExecuteNonQuery returns, so any exception
                                        // above leaves the row marked as not inserted and its
                                        // batch record in place.
                                        blnRowInserted = true;

                                        try
                                        {
                                            command.Dispose();
                                        }
                                        catch(Exception excp)
                                        {
                                            WriteLogFile("Excp(InsertPrimaryCatalogforTransBatch_SQL(command.Dispose)). Exx -- " + excp.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                        }
                                    }
                                    catch(System.Exception Ex)
                                    {
                                        WriteLogFile("Excp(InsertPrimaryCatalogforTransBatch_SQL()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                        WriteLogFile("InsertPrimaryCatalogforTransBatch_SQL() --> Trans ConnString : " + MaskConnStringForLog(sTransConnectionString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                        WriteLogFile("InsertPrimaryCatalogforTransBatch_SQL() --> Batch ConnString : " + MaskConnStringForLog(sBatchConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                        WriteLogFile("InsertPrimaryCatalogforTransBatch_SQL() --> Query : " + strQry, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                    }
                                }

                                try
                                {
                                    // Close runs whether or not the insert succeeded, so the next
                                    // iteration's Open finds the connection closed.
                                    con.Close();
                                }
                                catch(Exception excp)
                                {
                                    WriteLogFile("Excp(InsertPrimaryCatalogforTransBatch_SQL(con.Close)). Exx -- " + excp.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                }

                                // The batch row is deleted only after its insert succeeds. If
                                // the first delete returns false, it is tried one more time, and
                                // the result of the retry is ignored.
                                if(!blnRowInserted)
                                {
                                    blnAllInserted = false;
                                }
                                else if(DeleteCatalogTempforTranspBatch_MDB(sBatchConnString, Convert.ToInt32(objDT.Rows[dtRow]["ID"].ToString())) == false)
                                {
                                    DeleteCatalogTempforTranspBatch_MDB(sBatchConnString, Convert.ToInt32(objDT.Rows[dtRow]["ID"].ToString()));
                                }
                            }
                            try
                            {
                                objDT.Dispose();
                            }
                            catch(Exception)
                            {

                            }
                            // A failed delete does not change this result; only failed inserts
                            // make it false.
                            return blnAllInserted;
                        }
                        else
                        {
                            // An empty batch counts as failure, not as nothing to do.
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }
            }
            catch(Exception Ex)
            {
                WriteLogFile("Excp(InsertPrimaryCatalogforTransBatch_SQL()).. Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("InsertPrimaryCatalogforTransBatch_SQL() --> Trans ConnString : " + MaskConnStringForLog(sTransConnectionString), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("InsertPrimaryCatalogforTransBatch_SQL() --> Batch ConnString : " + MaskConnStringForLog(sBatchConnString), gCATEGORY_OFF, gLOGMODE_VERBOSE);

                return false;
            }
        }

        /// <summary>
        /// Rewrites a connection string for logging with the value of any Password, Pwd or Jet
        /// OLEDB:Database Password key replaced by asterisks. DbConnectionStringBuilder matches
        /// these keys without regard to case and rebuilds the string in its own format, so spacing
        /// and quoting may differ from the input. A string it cannot parse is logged as "(hidden)",
        /// so this method never returns the raw text.
        /// </summary>
        private static string MaskConnStringForLog(string sConnString)
        {
            try
            {
                System.Data.Common.DbConnectionStringBuilder builder = new System.Data.Common.DbConnectionStringBuilder();
                builder.ConnectionString = sConnString;
                foreach(string sKey in new string[] { "Password", "Pwd", "Jet OLEDB:Database Password" })
                {
                    if(builder.ContainsKey(sKey))
                    {
                        // For "Server=s;Pwd=x" the Pwd value becomes ***** and the Server part is
                        // kept as it was.
                        builder[sKey] = "*****";
                    }
                }
                return builder.ConnectionString;
            }
            catch(Exception)
            {
                return "(hidden)";
            }
        }
    }
}
