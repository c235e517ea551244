/*
 * Holds the transfer class's shared settings together with its logging, path-string and database
 * helpers. WriteLogFile appends timestamped lines to the backup or debug log, but only when the
 * static log level and version allow it. The database routines write their failures to the debug
 * log. Their wrappers then return a sentinel such as 0, -1, "Error" or null instead of rethrowing.
 * Work on the shared SQL Server connection follows a fixed order: SQLDB_Open builds
 * gSQLConnectionString and opens DB_SQL_Connection, a SQLDB_Execute_* helper runs the text, and
 * SQLDB_Close closes and disposes the connection. The Insert and Delete wrappers run that sequence
 * once per query. UpdateRecordstoSQLDB, GetData_SQL and GetData_MDB instead open a private
 * connection for each call.
 */
using System;
using System.Text;
using Microsoft.Win32;
using System.Windows.Forms;
using System.IO;
using System.Runtime.InteropServices;
using System.Data;
using System.Data.OleDb;
using System.Security;
using System.Data.SqlClient;
using System.Text.RegularExpressions;
using System.Threading;
using System.Net.NetworkInformation;
using System.Data.Common;
using System.Data.SqlTypes;
using Dart.PowerTCP.Ftp;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;

namespace VelreVel
{
    public partial class TransferLibrary
    {
        #region CLASS VARIABLES
        /// <summary>
        /// Path of the backup log. It is static because the static WriteLogFile appends BACKUP_LOG
        /// lines here, so one value serves every instance.
        /// </summary>
        public static string strBackupLog;

        /// <summary>
        /// Registry key path for the client settings under the native registry view.
        /// </summary>
        private const String REG_CLIENT_SETTINGS = "Software\\FennoVik, Inc.\\QuadaVio\\Settings";
        /// <summary>
        /// The same key under Wow6432Node, which is where 64-bit Windows keeps registry settings
        /// written by 32-bit programs.
        /// </summary>
        private const String REG_CLIENT_SETTINGS_64 = "SOFTWARE\\Wow6432Node\\FennoVik, Inc.\\QuadaVio\\Settings";

        public string BackupLogPath;
        /// <summary>
        /// Rebuilt on every call by SQLDB_Open, UpdateRecordstoSQLDB and GetData_SQL, so it holds
        /// whichever string was built last. When a user name is given, it contains the password in
        /// clear text, which is why it passes through HidePassword before being logged.
        /// </summary>
        public string gSQLConnectionString;
        /// <summary>
        /// Created by SQLDB_Begin_Transaction on the shared connection and ended by SQLDB_Commit or
        /// SQLDB_RollBack. SQLDB_Execute_Non_Query attaches it to each command it runs.
        /// </summary>
        private SqlTransaction mySQLtransaction;
        /// <summary>
        /// Row count from the last Insert, Update or Delete wrapper call. Each wrapper resets it to
        /// 0 first, so a failed open or a failed update reports 0.
        /// </summary>
        private int SQLAffectedRows;

        // ftp2 variables - start
        Ftp ftpClnt = new Ftp();
        public string strFTPURL = "";
        public string strFTPPort = "";
        /// <summary>
        /// Values for the LogType argument of WriteLogFile. BACKUP_LOG writes to strBackupLog and
        /// DEBUG_LOG writes to the debug log path. Any other value makes WriteLogFile write
        /// nothing.
        /// </summary>
        private const int BACKUP_LOG = 0;
        private const int DEBUG_LOG = 1;
        int miFailsafeIX = 0;
        int miFailsafeCount = 0;
        string[] mIPArray;
        private string sFTPError;
        /// <summary>
        /// Version text stamped into debug lines. While it is null or empty, WriteLogFile writes no
        /// line of either kind, whatever the log level.
        /// </summary>
        public static string strVersion;

        public string sUsername;
        public string sPassword;
        public long mlngLogSize;
        private static long lngLogSize;
        private long mlngFilesTransferred = 0;
        private long mlngBytesTransferred = 0;
        private long mlngFTPBytesTransferred = 0;

        private long mlngFTPFileRetry = 0;
        private int mlngFTPQueueLimit = 100000;

        private string sFTPDirectory;
        bool gbSecuredLogin;
        private string sDBTempConnString;
        private long mlngFileRetryCNT = 0;
        private int mlngFileRetryAfter;
        private long mlngBytesPrepared = 0;
        private long mlngFilesNotTransferred = 0;
        private long mlngBytesNotTransferred = 0;
        // ftp2 variables - end

        Thread BatchThread;

        #region CONSTRUCTOR VARIABLES
        // User input parameters Start
        public int intTransferProgress;
        public string serverURL;
        public string ServerPort;
        public string Username;
        public string Password;
        public string AccountGroup;
        public string SubFolder;
        public string Version;
        public int SetID;
        public string TempPathLocation;
        public int DBType;
        public string BackupProgressStatus;
        public string SQLServerName;
        public string SQLUserName;
        public string SQLPassword;
        public string MDBPath;
        public string MDBName;
        public long FileID;
        public int Throttle;
        public int Timeout;
        public bool IsC2D;
        public bool IsServerBackup;
        public bool CatalogTemp;
        public bool IsLocalBackup;
        public bool IsCloudBackup;
        public bool isTransCompleted;
        public bool ST_IsDifferential;
        public bool ST_ArchieveBit;
        // User input parameters End
        #endregion
        Thread SR_TransferThread;

        public bool bOverrideNGTransfer = false;
        public bool isPrepCompleted = false;
        public bool bBitBackup;
        public bool bOverrideHS = false;
        public int intPatchMode = 2;

        public bool bVerifyEach;
        public bool bVerifyBaseFileinServer;
        public bool bVerifyFileinServer;
        public bool bUsePassive;
        private bool IsFileTransferred;
        bool bEnableTrace;

        public bool bRestartSupported;
        public int intIntegrityMaxRetry;

        /// <summary>
        /// Command timeout in seconds. Each SQLDB_Execute_* helper and both GetData routines set it
        /// on their commands. UpdateRecordstoSQLDB leaves its SqlCommand at the library default.
        /// </summary>
        private int intCommandTimeOut = 9000;
        private int intConnectionTimeOut = 300;
        public bool bOverrideTransfer = false;
        public bool bTransferwithOldClient = false;
        #endregion


        #region API Decrypt
        /// <summary>
        /// Binds DxXCrypted to the export of the same name in the native library named in the
        /// attribute. Both strings are marshalled as VB by-reference strings, so the native side
        /// gets writable buffers and any change it makes is copied back into Txt and Key.
        /// SetLastError lets Marshal.GetLastWin32Error report the native error code after a call.
        /// </summary>
        [DllImport("Stamin32", EntryPoint = "DxXCrypted", CharSet = CharSet.Ansi, SetLastError = true)]
        public static extern string DxXCrypted([MarshalAs(UnmanagedType.VBByRefStr)] ref string Txt, [MarshalAs(UnmanagedType.VBByRefStr)] ref string Key, System.Int64 Offset);
        #endregion Declarations



        #region LOGFILE FUNCTIONS
        /// <summary>
        /// Static, so instance methods and static helpers share one log level, version and pair of
        /// log paths. nLevel is the minimum level a message needs, and LogType picks which file
        /// receives it.
        /// </summary>
        private static void WriteLogFile(string strmessage, int nLevel, int LogType)
        {
            // Everything, including opening the file, sits inside one try with an empty catch. A
            // locked, missing or null log path therefore drops the line silently and never
            // interrupts the caller.
            try
            {
                string sBackupLine;
                string sDebugLine;
                System.DateTime DT;
                DT = System.DateTime.Now;

                // A line is written only when the static intLogLevel is at least nLevel and
                // strVersion is set. For example, a message sent with nLevel 3 appears at log
                // level 3 or higher and is skipped at level 2.
                if ((intLogLevel >= nLevel) && (!string.IsNullOrEmpty(strVersion)))
                {
                    // Backup lines start with a space, then the short date, long time and message.
                    // Debug lines start with the date and time, then add the version and a " : T :
                    // " marker before the message.
                    sBackupLine = " " + DT.ToShortDateString() + " " + DT.ToLongTimeString() + " " + strmessage;
                    sDebugLine = DT.ToShortDateString() + " " + DT.ToLongTimeString() + " " + strVersion + " : T : " + strmessage;
                    if (LogType == BACKUP_LOG)
                    {
                        // Each call opens the file in append mode as UTF-8, writes one line and
                        // closes it. The file is therefore never held open between messages, and
                        // it is closed before Split_Logfile is called on the same path.
                        StreamWriter objfile = new StreamWriter(strBackupLog, true, Encoding.UTF8);
                        objfile.WriteLine(sBackupLine);
                        objfile.Close();
                        Split_Logfile(strBackupLog);//Call Log Split
                    }
                    else if (LogType == DEBUG_LOG)
                    {
                        StreamWriter objfile = new StreamWriter(strLog, true, Encoding.UTF8);
                        objfile.WriteLine(sDebugLine);
                        objfile.Close();
                        Split_Logfile(strLog);//Call Log Split
                    }
                }
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Masks the value of each password= key, ignoring case, up to the next semicolon or the
        /// end of the string. For example, "uid=u1;Password=abc;" becomes "uid=u1;password=*****;",
        /// because the replacement text is lowercase. Null or empty input is returned unchanged.
        /// </summary>
        private static string HidePassword(string strConnection)
        {
            if (string.IsNullOrEmpty(strConnection)) return strConnection;
            return Regex.Replace(strConnection, "password=[^;]*", "password=*****", RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Adds a trailing backslash only when one is missing. "C:\data" becomes "C:\data\" and
        /// "C:\data\" stays as it is, so callers can append a file name directly.
        /// </summary>
        private static string AppendBS(string strA)
        {
            string tempstr;
            if (strA.EndsWith(@"\")) tempstr = strA;
            else tempstr = strA + @"\";
            return tempstr;
        }

        /// <summary>
        /// Turns every forward slash into a backslash; for example, "a/b/c.txt" becomes
        /// "a\b\c.txt".
        /// </summary>
        private static string ReverseFS(string strA)
        {
            return strA.Replace("/", @"\");
        }

        /// <summary>
        /// Joins a base and sSub with forward slashes and always ends the result with a slash.
        /// "root" and "/sub" give "root/sub/", and "root/" with an empty sSub gives "root/". Only
        /// one leading slash of sSub is dropped, and slashes inside the base are left alone.
        /// </summary>
        private static string AppendFS(string strA, string sSub)
        {
            string tempStr;
            if (strA.EndsWith("/")) tempStr = strA;
            else tempStr = strA + @"/";

            if (sSub != "")
            {
                if (sSub.StartsWith("/"))
                {
                    tempStr = tempStr + sSub.Substring(1, sSub.Length - 1);
                }
                else tempStr = tempStr + sSub;
                if (!sSub.EndsWith("/"))
                    tempStr = tempStr + "/";
            }
            return tempStr;
        }

        /// <summary>
        /// Returns the part after the last backslash, so a Windows path is reduced to its file
        /// name.
        /// </summary>
        private static string FileNameOnly(string sIn)
        {

            int j;
            int iPos = 0;
            string tempStr = "";

            // The search starts at index 1, so a backslash at position 0 never counts as a
            // separator: "\file" with no other backslash comes back unchanged.
            j = 1;

            if (sIn.Length > 0)
            {
                // Each hit moves j one past the backslash and records that position in iPos, and
                // the loop ends when IndexOf returns -1. For "C:\dir\a.txt" the hits are at 2 and
                // 6, iPos ends at 7, and the result is "a.txt".
                while (j > 0)
                {
                    j = sIn.IndexOf(@"\", j);
                    if (j > 0)
                    {
                        j = j + 1;
                        iPos = j;
                    }
                }
            }

            // With no separator found, the whole input is returned, and an empty input comes back
            // as an empty string.
            if (iPos > 0)
            {
                tempStr = sIn.Substring(iPos, sIn.Length - iPos);
            }
            else
            {
                tempStr = sIn;
            }
            return tempStr;
        }

        /// <summary>
        /// Uses the same scan as FileNameOnly but on forward slashes. "pub/in/a.zip" gives "a.zip",
        /// and a string whose only slash is at index 0 is returned whole.
        /// </summary>
        private static string FileNameOnlyFS(string sIn)
        {

            int j;
            int iPos = 0;
            string tempStr = "";

            j = 1;

            if (sIn.Length > 0)
            {
                while (j > 0)
                {
                    j = sIn.IndexOf(@"/", j);
                    if (j > 0)
                    {
                        j = j + 1;
                        iPos = j;
                    }
                }
            }

            if (iPos > 0)
            {
                tempStr = sIn.Substring(iPos, sIn.Length - iPos);
            }
            else
            {
                tempStr = sIn;
            }
            return tempStr;
        }

        /// <summary>
        /// Returns the folder part including its trailing backslash, using the same scan as
        /// FileNameOnly. "C:\dir\a.txt" gives "C:\dir\". Input with no backslash after index 0 is
        /// returned unchanged rather than emptied.
        /// </summary>
        private static string FilePath(string sIn)
        {

            int j;
            int iPos = 0;
            string tempStr = "";

            j = 1;

            while (j > 0)
            {
                j = sIn.IndexOf(@"\", j);
                if (j > 0)
                {
                    j = j + 1;
                    iPos = j;
                }
            }
            if (iPos > 0)
            {
                tempStr = sIn.Substring(0, iPos);
            }
            else
            {
                tempStr = sIn;
            }
            return tempStr;
        }

        /// <summary>
        /// Removes everything from the last dot onward. "report.tar.gz" gives "report.tar". The
        /// loop stops at index 1, so a name whose only dot is at index 0, such as ".cfg", and a
        /// name with no dot are returned unchanged. Separators are not checked, so a dot in a
        /// folder name also counts when the file name has none.
        /// </summary>
        private static string OnlyFileName(string sIn)
        {
            Int32 cLoop;
            string tempStr = "";

            tempStr = sIn;
            for (cLoop = sIn.Length - 1; cLoop >= 1; --cLoop)
            {
                if (sIn.Substring(cLoop, 1) == ".")
                {
                    tempStr = sIn.Substring(0, cLoop);
                    break;
                }
            }
            return tempStr;
        }

        /// <summary>
        /// Scans back for the last forward slash after index 0 and returns the text from index 1 up
        /// to, but not including, that slash. "/in/day/a.zip" gives "in/day". The character at
        /// index 0 is never part of the result, and a string with no slash after index 0 gives an
        /// empty string.
        /// </summary>
        private static string GetFilePathFS(string strIn)
        {
            int cLoop;
            string tempstr = "";

            for (cLoop = strIn.Length - 1; cLoop > 0; --cLoop)
            {
                if (strIn.Substring(cLoop, 1) == "/")
                {
                    tempstr = strIn.Substring(1, cLoop - 1);
                    break;
                }
            }
            return tempstr;
        }

        /// <summary>
        /// Returns the three characters just before the last dot; for example, "ab123.zip" gives
        /// "123". Null, empty or dotless input gives an empty string. A last dot at index 0, 1 or 2
        /// makes Substring throw ArgumentOutOfRangeException, which is not caught here.
        /// </summary>
        private static string extFromNewFileName(string sIn)
        {
            int iPos;
            string tempStr = "";
            if ((sIn != "") && (sIn != null))
            {
                iPos = sIn.LastIndexOf('.');
                if (iPos >= 0)
                {
                    tempStr = sIn.Substring(iPos - 3, 3);
                }
            }
            return tempStr;
        }

        /// <summary>
        /// Reads a twelve-character stamp placed just before the last dot of a name and returns it
        /// as a DateTime. Null, empty or dotless input returns the fixed fallback value set on the
        /// first line.
        /// </summary>
        private static DateTime timeStampfromFilename(string sIn)
        {
            int iPos;
            string sTime = "";
            string sDate = "";
            DateTime sampleDate = Convert.ToDateTime("1/1/2000 1:00:00 PM");

            if ((sIn != "") && (sIn != null))
            {
                iPos = sIn.LastIndexOf('.');//get the position of the last dot
                // Working back from the dot at iPos, the year's four characters start at iPos-12,
                // then the month at iPos-8, the day at iPos-6, the hour at iPos-4 and the minute
                // at iPos-2. A dot before index 12 makes Substring throw outside the try.
                if (iPos >= 0)
                {
                    //Get Date from File
                    sDate = sIn.Substring(iPos - 8, 2) + sIn.Substring(iPos - 6, 2) +
                        sIn.Substring(iPos - 12, 4);

                    //Get Time from File
                    sTime = sIn.Substring(iPos - 4, 2) + sIn.Substring(iPos - 2, 2);
                    // The date is assembled as month, day and year run together, and the time as
                    // hour and minute run together, so digits laid out as YYYYMMDDhhmm become
                    // "MMDDYYYY hhmm". Convert.ToDateTime parses that text with the current
                    // culture, and whenever it cannot, the same fixed fallback value is returned
                    // instead of an error.
                    try
                    {
                        sampleDate = Convert.ToDateTime(sDate + " " + sTime);
                    }
                    catch (Exception e2)
                    {
                        sampleDate = Convert.ToDateTime("1/1/2000 1:00:00 PM");
                    }
                }
            }
            return sampleDate;
        }
        #endregion Functions

        #region Declarations LogFile

        /// <summary>
        /// Static accessor for strLog, the path WriteLogFile uses for DEBUG_LOG lines.
        /// </summary>
        private static string LogFile
        {
            get { return strLog; }
            set { strLog = value; }
        }

        /// <summary>
        /// An instance property over the static intLogLevel, so setting it on any instance changes
        /// the threshold WriteLogFile applies everywhere.
        /// </summary>
        public int LogLevel
        {
            get { return intLogLevel; }
            set { intLogLevel = value; }
        }
        #endregion


        #region local DB functions
        ///*******SQL-Start******

        //Function to open SQL Sever Connection
        private bool SQLDB_Open(string DB_Error_String, string strDBName, string strSerName, string strUserName, string strPassword)
        {
            int iCountError;

            string errormsg;
            string strErrorMessage;
            // Returns true once DB_SQL_Connection is open with the newly built string, and false
            // after a SqlException. In that case the error list and message are logged along with
            // the masked connection string. Other exception types are not caught here and pass to
            // the caller.
            try
            {
                // A non-empty user name gives a SQL Server login with uid and password; otherwise
                // integrated security is used.
                if (strUserName != "")
                {
                    // With persist security info=false, ADO.NET drops the password from the
                    // connection's own ConnectionString once it opens. gSQLConnectionString still
                    // holds it.
                    gSQLConnectionString = "Initial Catalog=" + strDBName +
                                           ";Data Source=" + strSerName + ";uid=" +
                                           strUserName + ";password=" +
                                           strPassword + ";persist security info=false;";

                }
                else
                {
                    gSQLConnectionString = "Initial Catalog=" + strDBName +
                                           ";Data Source=" + strSerName +
                                           ";integrated security=SSPI;persist security info=false;";
                }
                DB_SQL_Connection.ConnectionString = gSQLConnectionString;
                // Trace lines are written only when strNpLog is exactly "True" or "Trans". The
                // comparison is case-sensitive, so "true" leaves tracing off.
                if ((strNpLog == "True") || (strNpLog == "Trans"))
                    WriteLogFile("gSQLConnectionString : " + HidePassword(gSQLConnectionString),gCATEGORY_OFF,DEBUG_LOG);
                // An already open connection is closed through SQLDB_Close before Open is called,
                // so the open below starts again from a closed state.
                if (DB_SQL_Connection.State == ConnectionState.Open)
                {
                    if ((strNpLog == "True") || (strNpLog == "Trans"))
                        WriteLogFile("State Opened.",gCATEGORY_OFF,DEBUG_LOG);
                    SQLDB_Close();
                    if ((strNpLog == "True") || (strNpLog == "Trans"))
                        WriteLogFile("State Closed.",gCATEGORY_OFF,DEBUG_LOG);
                }
                
                DB_SQL_Connection.Open();
                if ((strNpLog == "True") || (strNpLog == "Trans"))
                    WriteLogFile("State Opened.", gCATEGORY_OFF,DEBUG_LOG);
                return true;
            }
            catch (SqlException ex)
            {
                errormsg = "";
                iCountError = 0;
                // Every entry of ex.Errors is appended with its index. Because the escape is
                // doubled, the separator written is a literal backslash followed by n, not a line
                // break.
                for (; iCountError < ex.Errors.Count; iCountError++)
                {
                    errormsg = errormsg +
                               "Index #" + iCountError + "\\n" +
                               "SQLException: " + ex.Errors[iCountError].ToString() + "\\n";
                }
                DB_Error_String = errormsg;
                strErrorMessage = "Excp(SQLDB_Open()). Ex. : " + ex.Message.ToString();
                WriteLogFile(strErrorMessage, gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("SQLDB_Open() --> SQLConnectionString : " + HidePassword(gSQLConnectionString), gCATEGORY_OFF,DEBUG_LOG);
                return false;
            }
        }



        //Function to close SQL Sever Connection
        private void SQLDB_Close()
        {
            // Close is followed by Dispose. SQLDB_Open assigns the connection string again before
            // each Open. Failures in either call are logged and not rethrown.
            try
            {
                DB_SQL_Connection.Close();
                DB_SQL_Connection.Dispose();
            }
            catch (Exception ex)
            {
                string strErrorMessage;
                strErrorMessage = "Excp(SQLDB_Close()). Ex. : " + ex.Message.ToString();
                WriteLogFile(strErrorMessage, gCATEGORY_OFF,DEBUG_LOG);
            }
        }

        //Function to BeginTran SQL Sever Connection
        private void SQLDB_Begin_Transaction()
        {
            // Starts a ReadCommitted transaction on the shared connection, which must already be
            // open. If that fails, the error is only logged and mySQLtransaction keeps its
            // previous value.
            try
            {
                mySQLtransaction = DB_SQL_Connection.BeginTransaction(IsolationLevel.ReadCommitted);
            }
            catch (Exception ex)
            {
                string strErrorMessage;
                strErrorMessage = "Excp(SQLDB_Begin_Transaction()). Ex. : " + ex.Message.ToString();
                WriteLogFile(strErrorMessage,gCATEGORY_OFF, DEBUG_LOG);
            }
        }

        //Function to Commit SQL Sever Connection
        private void SQLDB_Commit()
        {
            // Commits mySQLtransaction. If no transaction was begun, the resulting null reference
            // is caught and logged like any other commit failure.
            try
            {
                mySQLtransaction.Commit();
            }
            catch (Exception ex)
            {
                string strErrorMessage;
                strErrorMessage = "Excp(SQLDB_Commit()). Ex. : " + ex.Message.ToString();
                WriteLogFile(strErrorMessage,gCATEGORY_OFF, DEBUG_LOG);
            }
        }

        //Function to Rollback SQL Sever Connection
        private void SQLDB_RollBack()
        {
            // Rolls back mySQLtransaction. A missing transaction or a failed rollback is only
            // logged, so the caller continues as if the call had succeeded.
            try
            {
                mySQLtransaction.Rollback();
            }
            catch (Exception ex)
            {
                string strErrorMessage;
                strErrorMessage = "Excp(SQLDB_RollBack()). Ex. : " + ex.Message.ToString();
                WriteLogFile(strErrorMessage,gCATEGORY_OFF, DEBUG_LOG);
            }
        }

        //Function to Execute_Non_Query SQL Sever Connection
        private int SQLDB_Execute_Non_Query(string DB_SP_Name,
                                            int DB_Total_Parameters,
                                            string DB_Error_String,
                                            SqlParameter[] DB_Param_Array)
        {
            int iLoop;
            int iAffectedRows;

            // Runs DB_SP_Name as command text, not as a procedure name, on the shared connection
            // and returns ExecuteNonQuery's row count, or -1 after a SqlException. ExecuteNonQuery
            // itself also returns -1 for statements that report no row count, such as under SET
            // NOCOUNT ON.
            iAffectedRows = 0;
            SqlCommand myCommand = new SqlCommand();
            myCommand.Connection = this.DB_SQL_Connection;
            myCommand.CommandTimeout = intCommandTimeOut;
            // ADO.NET refuses to run a command on a connection with a pending local transaction
            // unless the command carries that transaction. When none was begun the field is null
            // and the command runs without one.
            myCommand.Transaction = mySQLtransaction;
            myCommand.CommandType = System.Data.CommandType.Text;
            myCommand.CommandText = DB_SP_Name;

            myCommand.Parameters.Clear();

            // Only the first DB_Total_Parameters entries of the array are added. The wrappers here
            // pass 0 with a one-element array, so no parameters are bound. A count larger than the
            // array throws IndexOutOfRangeException before the try is reached.
            if (DB_Total_Parameters > 0)
            {
                iLoop = 0;
                for (; iLoop < DB_Total_Parameters; iLoop++)
                {
                    myCommand.Parameters.Add(DB_Param_Array[iLoop]);
                }
            }
            int itrycount;
            string errormsg;
            string strErrorMessage;
            try
            {
                iAffectedRows = myCommand.ExecuteNonQuery();
                myCommand.Dispose();
                DB_Error_String = "";
                return iAffectedRows;
            }
            catch (SqlException ex)
            {
                errormsg = "";
                itrycount = 0;
                for (; itrycount < ex.Errors.Count; itrycount++)
                {
                    errormsg = errormsg +
                               "Index #" + itrycount + "\\n" +
                               "SQLException: " + ex.Errors[itrycount].ToString() + "\\n";
                }
                DB_Error_String = errormsg;
                iAffectedRows = -1;
                strErrorMessage = "Excp(DB_Execute_Non_Query()). Ex. : " + ex.Message.ToString();
                WriteLogFile(strErrorMessage,gCATEGORY_OFF, DEBUG_LOG);
                return iAffectedRows;
            }
            finally
            {
                myCommand.Dispose();
            }
        }

        //Function to Execute_Query_Scalar SQL Sever Connection
        private string SQLDB_Execute_Query_Scalar(string DB_SP_Name,
                                                  int DB_Total_Parameters,
                                                  string DB_Error_String,
                                                  SqlParameter[] DB_Param_Array)
        {

            SqlCommand myCommand = new SqlCommand();
            string strAffectedRows = "";
            int iLoop;

            int itrycount;
            string errormsg;
            string strErrorMessage;
            // Returns the first column of the first row as text, such as "42" when a SELECT
            // COUNT(*) counts 42 rows, or the sentinel "Error" after a SqlException. A database
            // NULL comes back as an empty string. When there are no rows, ExecuteScalar returns
            // null and the ToString call throws NullReferenceException, which is not caught here.
            try
            {
                iLoop = 0;
                myCommand.Connection = this.DB_SQL_Connection;
                myCommand.CommandTimeout = intCommandTimeOut; 
                myCommand.CommandType = System.Data.CommandType.Text;
                myCommand.CommandText = DB_SP_Name;

                if (DB_Total_Parameters > 0)
                {
                    iLoop = 0;
                    for (; iLoop < DB_Total_Parameters; iLoop++)
                    {
                        myCommand.Parameters.Add(DB_Param_Array[iLoop]);
                    }
                }
                strAffectedRows = myCommand.ExecuteScalar().ToString();
                DB_Error_String = "";
                return strAffectedRows;
            }
            catch (SqlException ex)
            {
                errormsg = "";
                itrycount = 0;
                for (; itrycount < ex.Errors.Count; itrycount++)
                {
                    errormsg = errormsg +
                               "Index #" + itrycount + "\\n" +
                               "SQLException: " + ex.Errors[itrycount].ToString() + "\\n";
                }
                strAffectedRows = "Error";
                DB_Error_String = errormsg;
                strErrorMessage = "Excp(DB_Execute_Query_Scalar()). Ex. : " + ex.Message.ToString();
                WriteLogFile(strErrorMessage,gCATEGORY_OFF, DEBUG_LOG);
                return strAffectedRows;
            }
            finally
            {
                myCommand.Dispose();
            }
        }



        //Function to Execute_Non_Query SQL Sever Connection
        private int SQLDB_Execute_Non_Query_Delete(string DB_SP_Name,
                                                   int DB_Total_Parameters,
                                                   string DB_Error_String,
                                                   SqlParameter[] DB_Param_Array)
        {
            int iLoop;
            int iAffectedRows;

            // Runs like SQLDB_Execute_Non_Query but without attaching mySQLtransaction. It returns
            // the row count, or -1 after a SqlException.
            iAffectedRows = 0;
            SqlCommand myCommand = new SqlCommand();
            myCommand.Connection = this.DB_SQL_Connection;
            myCommand.CommandTimeout = intCommandTimeOut;
            myCommand.CommandType = System.Data.CommandType.Text;
            myCommand.CommandText = DB_SP_Name;

            if (DB_Total_Parameters > 0)
            {
                iLoop = 0;
                for (; iLoop < DB_Total_Parameters; iLoop++)
                {
                    myCommand.Parameters.Add(DB_Param_Array[iLoop]);
                }
            }
            int itrycount;
            string errormsg;
            string strErrorMessage;
            string strDBErrorMessage;
            try
            {
                iAffectedRows = myCommand.ExecuteNonQuery();
                myCommand.Dispose();
                DB_Error_String = "";
                return iAffectedRows;
            }
            catch (SqlException ex)
            {
                errormsg = "";
                itrycount = 0;
                for (; itrycount < ex.Errors.Count; itrycount++)
                {
                    errormsg = errormsg +
                               "Index #" + itrycount + "\\n" +
                               "SQLException: " + ex.Errors[itrycount].ToString() + "\\n";
                }
                DB_Error_String = errormsg;
                iAffectedRows = -1;
                // SQL Server raises error 547 when a statement conflicts with a constraint,
                // typically a row still referenced through a foreign key. That case is logged as a
                // dependency problem, and every other error number logs the server's message.
                if (ex.Number == 547)
                {
                    strDBErrorMessage = "Excp(DB_Execute_Non_Query_Delete()). Ex. : Cannot delete this record." + Environment.NewLine + " First remove dependencies...";
                    WriteLogFile(strDBErrorMessage,gCATEGORY_OFF, DEBUG_LOG);
                }
                else
                {
                    strErrorMessage = "Excp(DB_Execute_Non_Query_Delete()). Ex. : " + ex.Message.ToString();
                    WriteLogFile(strErrorMessage,gCATEGORY_OFF, DEBUG_LOG);
                }
                return iAffectedRows;
            }
            finally
            {
                myCommand.Dispose();
            }
        }


        //Function to Execute_Reader SQL Sever Connection
        private SqlDataReader SQLDB_Execute_Query_Reader(string DB_SP_Name,
                                                         int DB_Total_Parameters,
                                                         string DB_Error_String,
                                                         SqlParameter[] DB_Param_Array)
        {

            // Unlike the other helpers, this one uses CommandType.StoredProcedure, so DB_SP_Name
            // must name a procedure whose arguments come through the array. The caller owns the
            // returned reader and must close it. While it is open, the shared connection cannot
            // run another command unless multiple active result sets are enabled. Null is returned
            // after a SqlException.
            SqlCommand myCommand = new SqlCommand();
            SqlDataReader dr = null;
            int iLoop;

            int itrycount;
            string errormsg;
            string strErrorMessage;
            try
            {
                iLoop = 0;
                myCommand.Connection = this.DB_SQL_Connection;
                myCommand.CommandTimeout = intCommandTimeOut;
                myCommand.CommandType = System.Data.CommandType.StoredProcedure; // "Sp_Name" is stored procedure name
                myCommand.CommandText = DB_SP_Name;              // string "Sp_Name"

                if (DB_Total_Parameters > 0)
                {
                    iLoop = 0;
                    for (; iLoop < DB_Total_Parameters; iLoop++)
                    {
                        myCommand.Parameters.Add(DB_Param_Array[iLoop]);
                    }
                }
                dr = myCommand.ExecuteReader();
                DB_Error_String = "";
                return dr;
            }
            catch (SqlException ex)
            {
                errormsg = "";
                itrycount = 0;
                for (; itrycount < ex.Errors.Count; itrycount++)
                {
                    errormsg = errormsg + "Index #" + itrycount + "\\n" +
                               "Error: " + ex.Errors[itrycount].ToString() + "\\n";
                }
                dr = null;
                DB_Error_String = errormsg;
                // This path logs the assembled error list under the label "Error:" instead of
                // ex.Message.
                strErrorMessage = "Excp(DB_Execute_Query_Reader()). Ex. : " + DB_Error_String.ToString();
                WriteLogFile(strErrorMessage,gCATEGORY_OFF, DEBUG_LOG);
                return dr;
            }
            finally
            {
                myCommand.Dispose();
            }
        }

        //Function to Execute SQLDataSet SQL Server Connection
        private DataSet SQLDB_Execute_Dataset(string DB_SP_Name,
                                              int DB_Total_Parameters,
                                              string DB_Error_String,
                                              SqlParameter[] DB_Param_Array)
        {

            // Fills and returns a new DataSet from command text on the shared connection. There is
            // no try, so any exception passes to the caller. Fill opens a closed connection itself
            // and closes it again afterwards, while an already open connection is left open.
            SqlCommand myCommand = new SqlCommand();
            int iLoop;
            myCommand.Connection = this.DB_SQL_Connection;
            myCommand.CommandTimeout = intCommandTimeOut;
            myCommand.CommandType = System.Data.CommandType.Text;
            myCommand.CommandText = DB_SP_Name;

            if (DB_Total_Parameters > 0)
            {
                iLoop = 0;
                for (; iLoop < DB_Total_Parameters; iLoop++)
                {
                    myCommand.Parameters.Add(DB_Param_Array[iLoop]);
                }
            }

            DB_Error_String = "";
            SqlDataAdapter da = new SqlDataAdapter(myCommand);
            DataSet ds = new DataSet();
            da.Fill(ds);
            return ds;
        }

        //Function to Insert Query Data to Specified SQL Server,DataBase
        private int InsertRecordstoSQLDB(string strQuery, string strDBName, string strSerName, string strUserName, string strPassword)
        {
            // Opens the shared connection with the given credentials, runs strQuery with no
            // parameters through SQLDB_Execute_Non_Query, and closes the connection again. It
            // returns the affected row count, 0 when the open fails, or -1 after a SqlException
            // during execution.
            if ((strNpLog == "True") || (strNpLog == "Trans"))
                WriteLogFile("Calling InsertRecordstoSQLDB().",gCATEGORY_OFF,DEBUG_LOG);
            SQLAffectedRows = 0;
            // array of parameters
            try
            {
                if ((strNpLog == "True") || (strNpLog == "Trans"))
                    WriteLogFile("InsertRecordstoSQLDB(). --> strQuery : " + strQuery,gCATEGORY_OFF,DEBUG_LOG);
                if (SQLDB_Open("open", strDBName, strSerName, strUserName, strPassword))
                {
                    // A one-element array is passed only because the helper's signature requires
                    // one. With a count of 0, its single null slot is never read.
                    SqlParameter[] DB_Param_Array = new SqlParameter[1];
                    SQLAffectedRows = SQLDB_Execute_Non_Query(strQuery,
                                                              0,
                                                              "",
                                                              DB_Param_Array);
                    if ((strNpLog == "True") || (strNpLog == "Trans"))
                        WriteLogFile("InsertRecordstoSQLDB(). --> SQLAffectedRows : " + SQLAffectedRows.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                    SQLDB_Close();
                }
                return SQLAffectedRows;
            }
            catch (Exception ex)
            {
                // The catch logs the query, server, database and user name, but writes a fixed
                // mask in place of strPassword.
                WriteLogFile("Excp(InsertRecordstoSQLDB()). Ex -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("InsertRecordstoSQLDB(). --> Query : " + strQuery.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("InsertRecordstoSQLDB(). --> Server Name : " + strSerName.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("InsertRecordstoSQLDB(). --> DB Name : " + strDBName.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("InsertRecordstoSQLDB(). --> User Name : " + strUserName.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("InsertRecordstoSQLDB(). --> Password : *****",gCATEGORY_OFF,DEBUG_LOG);
                return SQLAffectedRows;
            }
        }

        //Function to Update Query Data to Specified SQL Sever,DataBase
        private int UpdateRecordstoSQLDB(string strQuery, string strDBName, string strSerName, string strUserName, string strPassword)
        {
            // Unlike the Insert and Delete wrappers, this builds its own connection string and
            // uses a private SqlConnection inside a using block. DB_SQL_Connection and
            // mySQLtransaction are left alone, but gSQLConnectionString is still overwritten. The
            // result is the affected row count, or 0 after any failure, because SQLAffectedRows
            // was reset beforehand.
            if ((strNpLog == "True") || (strNpLog == "Trans"))
                WriteLogFile("Calling UpdateRecordstoSQLDB().",gCATEGORY_OFF,DEBUG_LOG);
            SQLAffectedRows = 0;
            try
            {
                if (strUserName != "")
                {
                    gSQLConnectionString = "Initial Catalog=" + strDBName +
                                           ";Data Source=" + strSerName + ";uid=" +
                                           strUserName + ";password=" +
                                           strPassword + ";persist security info=false;";

                }
                else
                {
                    gSQLConnectionString = "Initial Catalog=" + strDBName +
                                           ";Data Source=" + strSerName +
                                           ";integrated security=SSPI;persist security info=false;";
                }
                if ((strNpLog == "True") || (strNpLog == "Trans"))
                    WriteLogFile("UpdateRecordstoSQLDB(). --> gSQLConnectionString : " + HidePassword(gSQLConnectionString),gCATEGORY_OFF,DEBUG_LOG);

                using (SqlConnection con = new SqlConnection(gSQLConnectionString))
                {
                    // An open failure is not caught by the inner handlers. It goes to the outer
                    // catch, which logs the masked connection string and the query and returns 0.
                    con.Open();
                    using (SqlCommand cmd = new SqlCommand(strQuery, con))
                    {
                        // Execution errors are caught inside the using block, so the explicit
                        // Close below still runs. The using statements then dispose the command
                        // and connection again on exit.
                        try
                        {
                            SQLAffectedRows = cmd.ExecuteNonQuery();
                            if ((strNpLog == "True") || (strNpLog == "Trans"))
                                WriteLogFile("UpdateRecordstoSQLDB(). --> SQLAffectedRows : " + SQLAffectedRows.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                        }
                        catch (Exception ex)
                        {
                            WriteLogFile("Excp(UpdateRecordstoSQLDB(ExecuteNonQuery)). Ex -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                            WriteLogFile("UpdateRecordstoSQLDB(). --> SQL ConnectionString : " + HidePassword(gSQLConnectionString.ToString()),gCATEGORY_OFF,DEBUG_LOG);
                            WriteLogFile("UpdateRecordstoSQLDB(). --> Query : " + strQuery.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                        }
                        cmd.Dispose();
                    }
                    try
                    {
                        con.Close();
                        con.Dispose();
                    }
                    catch (Exception ex)
                    {
                        WriteLogFile("Excp(UpdateRecordstoSQLDB(con.Close)). Ex -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                    }
                }
                return SQLAffectedRows;
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(UpdateRecordstoSQLDB()). Ex -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("UpdateRecordstoSQLDB(). --> SQL ConnectionString : " + HidePassword(gSQLConnectionString.ToString()),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("UpdateRecordstoSQLDB(). --> Query : " + strQuery.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                return SQLAffectedRows;
            }
        }

        //Function to Delete Query Data from Specified SQL Server,DataBase
        private int DeleteRecordstoSQLDB(string strQuery, string strDBName, string strSerName, string strUserName, string strPassword)
        {
            // Follows the same sequence as InsertRecordstoSQLDB but goes through
            // SQLDB_Execute_Non_Query_Delete, so the statement runs without mySQLtransaction and a
            // constraint conflict is logged as a dependency problem. It returns the rows deleted,
            // 0 when the open fails, or -1 after a SqlException.
            if ((strNpLog == "True") || (strNpLog == "Trans"))
                WriteLogFile("Calling DeleteRecordstoSQLDB().",gCATEGORY_OFF,DEBUG_LOG);
            SQLAffectedRows = 0;
            try
            {
                if (SQLDB_Open("open", strDBName, strSerName, strUserName, strPassword))
                {
                    // array of parameters
                    SqlParameter[] DB_Param_Array = new SqlParameter[1];
                    if ((strNpLog == "True") || (strNpLog == "Trans"))
                        WriteLogFile("DeleteRecordstoSQLDB(). --> strQuery : " + strQuery,gCATEGORY_OFF,DEBUG_LOG);
                    SQLAffectedRows = SQLDB_Execute_Non_Query_Delete(strQuery,
                                                       0,
                                                       "",
                                                       DB_Param_Array);
                    if ((strNpLog == "True") || (strNpLog == "Trans"))
                        WriteLogFile("DeleteRecordstoSQLDB(). --> SQLAffectedRows : " + SQLAffectedRows.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                    SQLDB_Close();
                }
                return SQLAffectedRows;
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(DeleteRecordstoSQLDB()). Ex -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("DeleteRecordstoSQLDB(). --> Query : " + strQuery.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("DeleteRecordstoSQLDB(). --> DB Name : " + strDBName.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("DeleteRecordstoSQLDB(). --> Server Name : " + strSerName.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("DeleteRecordstoSQLDB(). --> User Name : " + strUserName.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("DeleteRecordstoSQLDB(). --> Password : *****",gCATEGORY_OFF,DEBUG_LOG);
                return SQLAffectedRows;
            }
        }
        //*********SQL-End****************
        #endregion LOCALDB Functions
        //****************getdata from MDB  **********

        //Function to getdata from MDB returning datatable
        private DataTable GetData_MDB(string strDBPath, string strDBFile, string sSQL, string srcTableName)
        {
            // Runs sSQL against an .mdb file through the Jet OLE DB provider and returns the first
            // table of the filled data set. It returns null when the file is missing, the query
            // fails or nothing was filled. Every failure is logged and swallowed, so null is the
            // only failure signal the caller gets.
            if ((strNpLog == "True") || (strNpLog == "Trans"))
                WriteLogFile("Calling GetData_MDB().",gCATEGORY_OFF,DEBUG_LOG);
            DataTable dtAccess;
            dtAccess = null;
            try
            {
                DataSet myDataSet = new DataSet();

                String dbConn = null;

                // -Object "dbConn" will store the accessConnection string
                // - Use Provider=Microsoft.Jet.Oledb.4.0 
                dbConn = "Provider=Microsoft.Jet.Oledb.4.0;Data Source=" + AppendBS(strDBPath) + strDBFile + "; Mode=16";

                if ((strNpLog == "True") || (strNpLog == "Trans"))
                {
                    WriteLogFile("GetData_MDB() --> dbConn : " + dbConn.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                    WriteLogFile("GetData_MDB() --> sSQL : " + sSQL.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                }

                try
                {
                    // The file is checked before connecting, so a missing database logs its full
                    // path and returns null without any OLE DB error.
                    if (File.Exists(AppendBS(strDBPath) + strDBFile))
                    {
                        // - Recordset fed from this connection Object
                        OleDbConnection accessConnection = new OleDbConnection();
                        //- accessConnection instance is assigned the access connection string.
                        accessConnection.ConnectionString = dbConn;
                        // This connection is opened and closed within the call and shares nothing
                        // with the SQL Server members.
                        accessConnection.Open();

                        //- Create and Fill data Adapter 
                        OleDbCommand recordCommand = new OleDbCommand(sSQL, accessConnection);
                        recordCommand.CommandTimeout = intCommandTimeOut;

                        try
                        {
                            OleDbDataAdapter accessAdapter = new OleDbDataAdapter(recordCommand);
                            // Rows go into a table named srcTableName. Because the data set starts
                            // empty, that table is the one later taken as Tables[0].
                            accessAdapter.Fill(myDataSet, srcTableName);


                            accessAdapter.Dispose();
                        }
                        catch (Exception ex)
                        {
                            // A Fill failure is logged here and execution continues, so the
                            // command and connection are still released below. The result then
                            // depends on whether the data set holds any table.
                            WriteLogFile("Excp(GetData_MDB(Adapter)). Ex -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                        }
                        try
                        {
                            recordCommand.Dispose();
                            accessConnection.Close();
                            accessConnection.Dispose();
                        }
                        catch (Exception ex)
                        {

                        }
                        try
                        {
                            // Only the first table is returned; an empty data set leaves the
                            // result null.
                            if ((myDataSet != null) && (myDataSet.Tables != null) && (myDataSet.Tables.Count > 0))
                            {
                                dtAccess = myDataSet.Tables[0];
                            }
                        }
                        catch (Exception ex)
                        {
                            WriteLogFile("Excp(GetData_MDB(ds)). Ex -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                            dtAccess = null;
                        }
                    }
                    else
                    {
                        WriteLogFile("GetData_MDB(). File doesn't exist. File : " + AppendBS(strDBPath) + strDBFile, gCATEGORY_OFF,DEBUG_LOG);
                    }
                }
                catch (Exception ex)
                {
                    WriteLogFile("Excp(GetData_MDB()). Ex -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                    WriteLogFile("GetData_MDB(). --> Query : " + sSQL.ToString(),gCATEGORY_OFF,DEBUG_LOG );
                    // dbConn is logged without masking because the Jet connection string built
                    // here holds only the provider, path and mode, with no password.
                    WriteLogFile("GetData_MDB(). --> Connectionstring : " + dbConn.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                    dtAccess = null;
                }
                try
                {
                    // Disposing the DataSet after taking its table does not clear that table, so
                    // the returned DataTable stays usable.
                    myDataSet.Dispose();
                }
                catch (Exception ex)
                {
                }
            }
            catch (Exception ex)
            {
                dtAccess = null;
            }
            return dtAccess;
        }

        //Function to getdata from MSSQL returning datatable
        private DataTable GetData_SQL(string sSQL, string sServerName, string sUserName, string sPassword, string sDBName, string srcTableName)
        {
            // The SQL Server counterpart of GetData_MDB. It builds gSQLConnectionString with the
            // same user-name rule as SQLDB_Open, opens a private SqlConnection, fills a table
            // named srcTableName, and returns the data set's first table, or null after any logged
            // failure.
            if ((strNpLog == "True") || (strNpLog == "Trans"))
                WriteLogFile("Calling GetData_SQL().",gCATEGORY_OFF,DEBUG_LOG);
            DataTable dtSQL;
            dtSQL = null;
            try
            {
                DataSet myDataSet = new DataSet();

                SqlConnection sqlConnection = new SqlConnection();
                if (sUserName != "")
                {
                    gSQLConnectionString = "Initial Catalog=" + sDBName +
                                           ";Data Source=" + sServerName + ";uid=" +
                                           sUserName + ";password=" +
                                           sPassword + ";persist security info=false;";

                }
                else
                {
                    gSQLConnectionString = "Initial Catalog=" + sDBName +
                                           ";Data Source=" + sServerName +
                                           ";integrated security=SSPI;persist security info=false;";
                }
                if ((strNpLog == "True") || (strNpLog == "Trans"))
                {
                    WriteLogFile("GetData_SQL() --> gSQLConnectionString : " + HidePassword(gSQLConnectionString),gCATEGORY_OFF,DEBUG_LOG);
                    WriteLogFile("GetData_SQL() --> sSQL : " + sSQL,gCATEGORY_OFF,DEBUG_LOG);
                }
                try
                {
                    sqlConnection.ConnectionString = gSQLConnectionString;
                    // An open or Fill failure skips the release calls below and goes to the
                    // handler that logs the query and masked connection string, leaving the result
                    // null.
                    sqlConnection.Open();

                    //- Create and Fill data Adapter 
                    SqlCommand recordCommand = new SqlCommand(sSQL, sqlConnection);
                    recordCommand.CommandTimeout = intCommandTimeOut;
                    SqlDataAdapter sqlAdapter = new SqlDataAdapter(recordCommand);
                    sqlAdapter.Fill(myDataSet, srcTableName);
                    recordCommand.Dispose();
                    // The adapter and connection are released before the table is read, because
                    // the filled DataTable no longer needs the connection.
                    try
                    {
                        sqlAdapter.Dispose();
                        sqlConnection.Close();
                        sqlConnection.Dispose();
                    }
                    catch (Exception ex)
                    {
                        WriteLogFile("Excp(GetData_SQL(sqlAdapter)). Exx -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                    }
                    try
                    {
                        // Only the first table is returned; if Fill produced none, the result
                        // stays null.
                        if ((myDataSet != null) && (myDataSet.Tables != null) && (myDataSet.Tables.Count > 0))
                        {
                            dtSQL = myDataSet.Tables[0];
                        }
                    }
                    catch (Exception ex)
                    {
                        WriteLogFile("Excp(GetData_SQL(ds)). Ex -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                        dtSQL = null;
                    }
                }
                catch (Exception ex)
                {
                    WriteLogFile("Excp(GetData_SQL()). Ex. -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                    WriteLogFile("GetData_SQL(). --> Query : " + sSQL.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                    WriteLogFile("GetData_SQL(). --> Connectionstring : " + HidePassword(gSQLConnectionString.ToString()),gCATEGORY_OFF,DEBUG_LOG);
                }

                try
                {
                    myDataSet.Dispose();
                }
                catch (Exception ex)
                {
                    // No need to handle this in this function.                    
                }
            }
            catch (Exception ex)
            {
                // The outer handler covers failures while creating the data set or building the
                // connection string, and also returns null.
                dtSQL = null;
                WriteLogFile("Excp(GetData_SQL()). Ex -- " + ex.Message.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("GetData_SQL(). --> Query : " + sSQL.ToString(),gCATEGORY_OFF,DEBUG_LOG);
                WriteLogFile("GetData_SQL(). --> Connectionstring : " + HidePassword(gSQLConnectionString.ToString()),gCATEGORY_OFF,DEBUG_LOG);
            }
            return dtSQL;
        }
    }
}
