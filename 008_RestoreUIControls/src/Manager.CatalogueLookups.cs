using System;
using System.Linq;
using System.IO;
using System.Threading;
using System.ServiceProcess;
using System.Windows.Forms;
using System.Security;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using Microsoft.Win32;
using System.Text.RegularExpressions;
using System.Security.Principal;

namespace Restore.UIControls
{
    public partial class Manager
    {
        //This static function returns the timestamp from the filename and returns it back.
        public static DateTime timeStampfromFilename(string sIn)
        {
            //sIn is queue file name.
            //the timestamp digits precede the last period (.) as YYYYMMDDHHMM.
            //the date and time strings are built from these digits, converted to date and returned

            int pos = 0;
            string sDate = "";
            string sTime = "";
            //Giving default date time as the filename date time, if it goes wrong somewhere, it will not be sorted correctly.
            DateTime dt = Convert.ToDateTime("1/1/2000 1:00:00 PM");
            try
            {
                // An empty or null name keeps the 1/1/2000 default, which sorts those files before
                // any real queue file.
                if (sIn != "" && sIn != null)
                {//found the last sepearator
                    // A name such as "queue201403150930.dat" gives pos at the period. The twelve
                    // characters before it are read as YYYYMMDDHHMM, so this one gives 15 March
                    // 2014 09:30.
                    pos = sIn.LastIndexOf('.');
                    // A name with no period also keeps the default. Fewer than twelve characters
                    // before the period make Substring throw, and the catch below restores the
                    // same default.
                    if (pos >= 0)
                    {
                        //build the date string from the month, day and year digits
                        sDate = sIn.Substring(pos - 8, 2) + sIn.Substring(pos - 6, 2) + sIn.Substring(pos - 12, 4); ;

                        //build the time string from the hour and minute digits
                        sTime = sIn.Substring(pos - 4, 2) + sIn.Substring(pos - 2, 2);

                        //get the datetime from given string
                        dt = Convert.ToDateTime(sDate + " " + sTime);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, including a date the current culture cannot parse from "MMDDYYYY
                // HHMM", ends up on this fixed default and is not logged.
                dt = Convert.ToDateTime("1/1/2000 1:00:00 PM");
            }
            return dt;
        }

        //This function returns the formatted unit
        public static string FileSize(double dblSize)
        {
            //FUNCTION:     FileSize()
            //ARGUMENTS:        dblSize - file size to be converted.
            //RETURN:           string - formatted output in KB, MB etc.
            //DESCRIPTION:  given the file size this function returns back the formatted outpu (kb, mb etc.)

            double doubleTemp = 1024.0;

            //counter for kb, mb conversion.
            int TimesDivided = 0;

            //variable to hold fomratted size.
            string strFileSize = dblSize.ToString() + "Bytes";

            try
            {
                // Convert.ToInt64 rounds to the nearest whole number rather than truncating. 1536
                // bytes gives 1.5, which rounds to 2, so the value moves up one unit. 600 bytes
                // gives 0.586, which rounds to 1, so it shows as "0.59 KB" rather than bytes.
                double doubleRemainder = dblSize / doubleTemp;

                double doubleResult = System.Convert.ToInt64(doubleRemainder);

                // Each pass divides by 1024 and moves up one unit. The loop stops once the next
                // quotient rounds to zero. For 1536 that happens after one pass, and the result is
                // "1.50 KB".
                while (doubleResult > 0)
                {
                    dblSize = doubleRemainder;
                    // The counter only reaches 0 through 4, because the break at 4 caps the output
                    // at TB. Larger sizes are shown as many thousands of TB.
                    TimesDivided += 1;

                    //we don't want to divide more than 4 times
                    if (TimesDivided == 4)
                    {
                        break;
                    }

                    doubleRemainder = dblSize / doubleTemp;

                    doubleResult = System.Convert.ToInt64(doubleRemainder);
                }

                switch (TimesDivided)
                {
                    case 0:
                        strFileSize = dblSize.ToString("N2") + " Bytes";

                        break;

                    case 1:
                        strFileSize = dblSize.ToString("N2") + " KB";
                        break;

                    case 2:
                        strFileSize = dblSize.ToString("N2") + " MB";
                        break;

                    case 3:
                        strFileSize = dblSize.ToString("N2") + " GB";
                        break;

                    case 4:
                        strFileSize = dblSize.ToString("N2") + " TB";
                        break;

                    default:
                        strFileSize = doubleRemainder.ToString("N2") + " Bytes";
                        break;
                }
            }
            catch (Exception ex)
            {
                // On an exception the unformatted value is returned, with "Bytes" and no space,
                // e.g. "1536Bytes".
                WriteLog("Error in converting bytes to appropriate unit, Error: " + ex.Message, 1);
            }

            //return formatted size.
            return strFileSize;
        }

        /// <summary>
        /// This returns the last folder name, not the parent path. After UnAppendBS, "C:\a\b" gives
        /// "b".
        /// </summary>
        public static String GetUpOneFolderLevel(String strInput)
        {
            //Offset 1 character to remove the last "\" character.
            String strChopOffLastSeparator = UnAppendBS(strInput);

            String strReturn = null;

            //What index is  last "\" character on?
            int iRegExCharLocationInString = strChopOffLastSeparator.LastIndexOf("\\");

            // A separator at index 0 or no separator at all returns the input unchanged. A
            // trailing separator left at the end gives an empty string.
            if (iRegExCharLocationInString > 0)
            {
                //Chop off the last Folder name, and what would be left in a "junkname","" to the caller.
                //because it returns the IndexOf and I only want "junkname".

                strReturn = strChopOffLastSeparator.Substring(iRegExCharLocationInString + 1, (strChopOffLastSeparator.Length - iRegExCharLocationInString - 1));
            }
            else
            {
                strReturn = strInput;
            }

            //Return the chopped off path back to the calling function
            //This may be an empty string if they entered the root directory,
            //the calling method is responsible for checking this.
            return strReturn;
        }

        /// <summary>
        /// Children are removed before the folder itself because Directory.Delete without the
        /// recursive flag throws on a directory that is not empty. Every exception is swallowed, so
        /// a partial delete is silent.
        /// </summary>
        private void DeleteDirectory(string path)
        {
            //if the path exist
            try
            {

                if (System.IO.Directory.Exists(path))
                {
                    //get all the files in the current path
                    string[] files = System.IO.Directory.GetFiles(path);

                    //go through each file in the path
                    foreach (string file in files)
                    {
                    }

                    //get all the directories in the path
                    string[] dirs = System.IO.Directory.GetDirectories(path);

                    //recursively delete the directories
                    foreach (string dir in dirs)
                    {
                        // The recursion runs depth first, so the deepest folders are deleted
                        // first.
                        DeleteDirectory(dir);
                    }

                    //finally delete the directory
                    WriteLog("Deleting(path) - " + path);
                    System.IO.Directory.Delete(path);
                }
            }
            catch (Exception ex)
            {
            }
        }

        private void InitiateConnection()
        {
            // ********* FUNCTION IMPLEMENTATION walkthru ********
            //ARGUMENTS:
            //RETURN TYPE: VOID
            //DESCRIPTION: THIS FUNCTION USES DATABASE TYPE TO CONSTRUCT A CONNECTION STRING
            //AND OPENS THE CONNECTION.

            try
            {
                WriteLog("CALLING InitiateConnection(Manager)...");

                try
                {
                    // DBType 1 selects SQL Server and 0 selects Access. Any other value builds no
                    // connection string here and opens no connection below.
                    if (DBType == eDataBaseType.MSSQL)
                    {
                        WriteLog("STEP 1");

                        // Connect Timeout=0 makes SqlClient wait with no limit when opening.
                        // Integrated security is the default. It is replaced by a SQL login only
                        // when a user name is set.
                        _ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + DBName + ";Integrated Security=SSPI;MultipleActiveResultSets=true;Connect Timeout=0;";
                        if (!String.IsNullOrEmpty(sDBUser))
                            _ConnString = "Data Source=" + DBServer + ";user id=" + DBUser + ";password=" + DBPass + ";Initial Catalog=" + DBName + ";MultipleActiveResultSets=true;Connect Timeout=0;";
                    }
                    else
                    {
                        WriteLog("STEP 2 - (DBPath) - " + _DBPath);

                        // If no database path is configured, this default Access file location is
                        // used.
                        if (_DBPath == null)
                        {
                            _DBPath = "C:\\Program Files\\QuadaVio\\backup.mdb";
                        }

                        if (intDBType == eDataBaseType.MDB)
                        {
                            // so we are accesing the test database        
                            _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + DBPath;
                        }
                    }
                }
                catch (Exception ex)
                {
                    WriteLog("STEP 3");
                    WriteLog("Error - " + ex.Message);
                }

                WriteLog("STEP 4 - (DBType) - " + DBType.ToString());

                if (DBType.ToString() == "0")
                {
                    WriteLog("DBType : MSAccess", 4);
                }
                else
                {
                    WriteLog("DBType : SQLServer", 4);
                }

                // This second chance covers a string left unbuilt because the block above threw.
                if (_ConnString == null)
                {
                    if (_DBPath == null)
                    {
                        _DBPath = "C:\\Program Files\\QuadaVio\\backup.mdb";
                    }

                    if (intDBType == eDataBaseType.MDB)
                    {
                        // so we are accesing the test database        
                        _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    }
                }

                // The password is masked before logging so the connection string can be written to
                // the log.
                WriteLog("STEP 4 - (ConnString) - " + Regex.Replace(_ConnString.ToString(), "password=[^;]*", "password=****", RegexOptions.IgnoreCase));

                // The opened connection is kept in the oleDB or sqlConn field for later use.
                // Failures are only logged, so callers must cope with an unopened or null
                // connection.
                if (DBType == eDataBaseType.MDB)
                {
                    //Our access based scripts use oleDB connections while the SQL server bit uses SQLClient connections
                    //because SQLClient turns these things in around 5x faster for very little extra coding.
                    ////have to use OleDB if its a Access databasem, SQLClient if it is a SQL Server

                    oleDB = new OleDbConnection(_ConnString);
                    oleDB.Open();

                    WriteLog("STEP 5 - OLEDB opened.");
                }
                else if (DBType == eDataBaseType.MSSQL)
                {
                    sqlConn = new SqlConnection(_ConnString);
                    sqlConn.Open();

                    WriteLog("STEP 5 - SQLDB opened.");
                }
            }
            catch (Exception ex)
            {
                WriteLog("Error --- " + ex.Message);
            }
        }

        //This function returns the backup sets that have an NTFS permission file.
        private DataTable GetNTFSPermissionFileInfo()
        {
            //gets the backup set rows whose NTFSFileName column is filled.

            WriteLog("CALLING GetNTFSPermissionFileInfo()...");

            // The connection string is built on first use. InitiateConnection also opens the
            // shared connection as a side effect.
            if (_ConnString == null)
            {
                InitiateConnection();
            }

            string sConnString = "";
            sConnString = _ConnString;

            string sSQL = "";

            //variable to build sql string
            try
            {
                //get the NTFS File name, if is there then there is NTFS permission file
                //this string is stored in the NTFSFileName column of BackupSet table.
                sSQL = "SELECT * FROM [BackupSet] WHERE NTFSFileName <> ''";

                WriteLog("QUERY - " + sSQL);

                //if database type is microsoft access.
                if (DBType == eDataBaseType.MDB)
                {
                    // This uses its own connection rather than the shared field, so each query
                    // works apart from the long-lived one.
                    OleDbConnection objOLEConnection = new OleDbConnection(sConnString);

                    try
                    {
                        OleDbCommand objOLECommand = new OleDbCommand();

                        OleDbDataAdapter da = new OleDbDataAdapter();

                        objOLEConnection.Open();
                        //build the query
                        objOLECommand = new OleDbCommand(sSQL, objOLEConnection);
                        // Fill adds rows to the shared dtNTFSPermission table. With no primary
                        // key, calling this again appends the same rows a second time.
                        da.SelectCommand = objOLECommand;

                        //Fill the datatable
                        da.Fill(dtNTFSPermission);
                    }
                    catch (Exception ex)
                    {
                        WriteLog("Error in GetNTFSPermissionFileInfo() - " + ex.Message);
                        objOLEConnection.Dispose();
                        objOLEConnection = null;
                    }
                }
                else if (DBType == eDataBaseType.MSSQL)//Microsoft SQL.
                {
                    //if database type is SQL server.

                    SqlConnection sqlConnection = new SqlConnection(sConnString);

                    try
                    {
                        SqlCommand sqlCommand;

                        SqlDataAdapter da = new SqlDataAdapter();

                        sqlConnection.Open();
                        //build the SQL query
                        sqlCommand = new SqlCommand(sSQL, sqlConnection);
                        da.SelectCommand = sqlCommand;

                        //fill the data table
                        da.Fill(dtNTFSPermission);
                    }
                    catch (Exception ex)
                    {
                        WriteLog("Error in GetNTFSPermissionFileInfo() - " + ex.Message);
                        sqlConnection.Dispose();
                    }
                }
                // The same table is returned on success and on failure. After an error it holds
                // whatever rows were loaded before.
                return dtNTFSPermission;
            }
            catch (Exception ex)
            {
                WriteLog("Error in GetNTFSPermissionFileInfo() - " + ex.Message);

                return dtNTFSPermission;
            }
        }

        private void GetCatalogueAndLongPaths(string strStoreName, string strFName)
        {
            //function to GETExchangeCatalogueFilePath from the offline catalogue db5.
            //the written file name existing ib function call will be compared/
            //checked against long paths table in the offline catalogue db5.
            //if that file store name is existing created file name will be renamed to catalogue file name.

            WriteLog("CALLING GetCatalogueAndLongPaths()...");

            DataTable dtCatalogue = new DataTable();
            DataTable dtLongPaths = new DataTable();
            string sSourcePath = null;

            string sConnString = null;

            string sPath = null;

            // The Access file location comes from the ClientDB value under the local machine key.
            // If the key or value is missing, sSourcePath stays null and the default path below is
            // used.
            RegistryKey RegLocalMachine = Registry.LocalMachine;
            RegistryKey RegSetting = RegLocalMachine.OpenSubKey(REG_CLIENT_SETTINGS);
            try
            {
                sPath = RegSetting.GetValue("ClientDB").ToString();

                sSourcePath = Path.Combine(sPath, "backup.mdb");
            }
            catch (Exception ex)
            {

            }

            if (sConnString == null)
            {
                if (sSourcePath == null)
                {
                    sSourcePath = "C:\\Program Files\\QuadaVio\\backup.mdb";
                }

                // so we are accesing the test database        
                sConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + sSourcePath;
            }

            // The Access branch below uses this Access-style connection string.
            string sConnString1 = sConnString;


            string sSQL = "";

            //variable to build sql string
            try

            {
                string sStoreName = "";
                //get the store name for mailstoreguid
                sSQL = "Select [Filename], [StoreName], [LongPathID] from [Catalog] Where [StoreName] = @StoreName";

                WriteLog("QUERY - " + sSQL);

                //if database type is microsoft access.
                if (DBType == eDataBaseType.MDB)
                {
                    OleDbConnection objOLEConnection = new OleDbConnection(sConnString1);

                    try
                    {
                        OleDbCommand objOLECommand = new OleDbCommand();

                        OleDbDataAdapter da = new OleDbDataAdapter();

                        objOLEConnection.Open();
                        //build the query
                        objOLECommand = new OleDbCommand(sSQL, objOLEConnection);
                        // OleDb binds parameters by position, not by name, so the order of
                        // AddWithValue calls must match the order of the placeholders. A null
                        // store name is sent as an empty string.
                        objOLECommand.Parameters.AddWithValue("@StoreName", strStoreName ?? "");
                        da.SelectCommand = objOLECommand;

                        //Fill the datatable
                        da.Fill(dtCatalogue);

                        if (dtCatalogue != null)
                        {
                            if (dtCatalogue.Rows.Count > 0)
                            {
                                // Column 0, Filename, of the first matching catalogue row becomes
                                // the target name for the restored file.
                                sStoreName = dtCatalogue.Rows[0].ItemArray[0].ToString();
                                dtCatalogue.Rows[0].ItemArray[1].ToString();
                            }
                            else
                            {
                                sSQL = "Select [PathID], [LongPath] from [LongPaths] Where PathID = @PathID";
                                WriteLog("QUERY - " + sSQL);

                                //build the query
                                objOLECommand = new OleDbCommand(sSQL, objOLEConnection);
                                objOLECommand.Parameters.AddWithValue("@PathID", dtCatalogue.Rows[0].ItemArray[2]);
                                da.SelectCommand = objOLECommand;

                                //Fill the datatable
                                da.Fill(dtLongPaths);
                                sStoreName = dtLongPaths.Rows[0].ItemArray[1].ToString();
                            }
                        }
                        else
                        {
                            sSQL = "Select [PathID], [LongPath] from [LongPaths] Where PathID = @PathID";
                            WriteLog("QUERY - " + sSQL);

                            //build the query
                            objOLECommand = new OleDbCommand(sSQL, objOLEConnection);
                            objOLECommand.Parameters.AddWithValue("@PathID", dtCatalogue.Rows[0].ItemArray[2]);
                            da.SelectCommand = objOLECommand;

                            //Fill the datatable
                            da.Fill(dtLongPaths);
                            sStoreName = dtLongPaths.Rows[0].ItemArray[1].ToString();
                        }
                    }
                    catch (Exception ex)
                    {
                        WriteLog("Error in GetCatalogueAndLongPaths() - " + ex.Message);
                        objOLEConnection.Dispose();
                        objOLEConnection = null;
                    }
                }
                else if (DBType == eDataBaseType.MSSQL) //Microsoft SQL.
                {
                    //if database type is SQL server.

                    if (_ConnString == null)
                    {
                        InitiateConnection();
                    }

                    SqlConnection sqlConnection = new SqlConnection(_ConnString);

                    try
                    {
                        SqlCommand sqlCommand;

                        SqlDataAdapter da = new SqlDataAdapter();

                        sqlConnection.Open();
                        //build the SQL query
                        sqlCommand = new SqlCommand(sSQL, sqlConnection);
                        // A null store name is sent as an empty string, the same as in the Access
                        // branch.
                        sqlCommand.Parameters.AddWithValue("@StoreName", strStoreName ?? "");
                        da.SelectCommand = sqlCommand;

                        //fill the data table
                        da.Fill(dtCatalogue);

                        if (dtCatalogue != null)
                        {
                            if (dtCatalogue.Rows.Count > 0)
                            {
                                sStoreName = dtCatalogue.Rows[0].ItemArray[0].ToString();
                                dtCatalogue.Rows[0].ItemArray[1].ToString();
                            }
                            else
                            {
                                sSQL = "Select [PathID], [LongPath] from [LongPaths] Where PathID = @PathID";
                                WriteLog("QUERY - " + sSQL);

                                //build the query
                                sqlCommand = new SqlCommand(sSQL, sqlConnection);
                                sqlCommand.Parameters.AddWithValue("@PathID", dtCatalogue.Rows[0].ItemArray[2]);
                                da.SelectCommand = sqlCommand;

                                //Fill the datatable
                                da.Fill(dtLongPaths);
                                sStoreName = dtLongPaths.Rows[0].ItemArray[1].ToString();
                            }
                        }
                        else
                        {
                            sSQL = "Select [PathID], [LongPath] from [LongPaths] Where PathID = @PathID";
                            WriteLog("QUERY - " + sSQL);

                            //build the query
                            sqlCommand = new SqlCommand(sSQL, sqlConnection);
                            sqlCommand.Parameters.AddWithValue("@PathID", dtCatalogue.Rows[0].ItemArray[2]);
                            da.SelectCommand = sqlCommand;

                            //Fill the datatable
                            da.Fill(dtLongPaths);
                            sStoreName = dtLongPaths.Rows[0].ItemArray[1].ToString();
                        }
                    }
                    catch (Exception ex)
                    {
                        WriteLog("Error in GetCatalogueAndLongPaths() - " + ex.Message);
                        sqlConnection.Dispose();
                    }

                }
                // The rename happens only when the catalogue name differs from the written name.
                // An existing file at the target is deleted first because FileInfo.MoveTo throws
                // when the destination exists.
                if (sStoreName != strFName)
                {
                    if (File.Exists(sStoreName))
                    {
                        File.Delete(sStoreName);
                    }
                    FileInfo fi = new FileInfo(strFName);
                    fi.MoveTo(sStoreName);
                    // After a successful move the source normally no longer exists. This check
                    // only removes a copy that is still left.
                    if (File.Exists(strFName))
                    {
                        File.Delete(strFName);
                    }
                }
            }
            catch (Exception ex)
            {
                WriteLog("Error in GetCatalogueAndLongPaths() - " + ex.Message);
            }
        }

        /// <summary>
        /// A fresh table is created on every call, so rows do not build up across calls. On failure
        /// the empty table is returned.
        /// </summary>
        private DataTable GetTempPath()
        {
            //returns the temp path stored in the preferences table.

            WriteLog("CALLING GetTempPath()...");


            if (_ConnString == null)
            {
                InitiateConnection();
            }

            string sConnString = "";
            // The string is taken after InitiateConnection may have set it. It can still be null
            // if building it failed.
            sConnString = _ConnString;

            string sSQL = "";

            //this datatable will hold the preferences table's TempPath column content.
            dsDTempPath = new DataTable();

            //variable to build sql string
            try
            {
                //query to select the TempPath from the preferences table.

                sSQL = "Select [TempPath] from [Preferences]";

                WriteLog("QUERY - " + sSQL);

                //if database type is microsoft access.
                if (DBType == eDataBaseType.MDB)
                {
                    OleDbConnection objOLEConnection = new OleDbConnection(sConnString);

                    try
                    {
                        OleDbCommand objOLECommand = new OleDbCommand();

                        OleDbDataAdapter da = new OleDbDataAdapter();

                        objOLEConnection.Open();
                        //build the query
                        objOLECommand = new OleDbCommand(sSQL, objOLEConnection);
                        da.SelectCommand = objOLECommand;

                        //Fill the datatable
                        da.Fill(dsDTempPath);
                    }
                    catch (Exception ex)
                    {
                        WriteLog("Error in GetTempPath() - " + ex.Message);
                        objOLEConnection.Dispose();
                        objOLEConnection = null;
                    }

                }
                else if (DBType == eDataBaseType.MSSQL)//Microsoft SQL.
                {
                    //if database type is SQL server.

                    SqlConnection sqlConnection = new SqlConnection(sConnString);

                    try
                    {
                        SqlCommand sqlCommand = new SqlCommand();

                        SqlDataAdapter da = new SqlDataAdapter();

                        sqlConnection.Open();
                        //build the SQL query
                        sqlCommand = new SqlCommand(sSQL, sqlConnection);
                        da.SelectCommand = sqlCommand;

                        //fill the data table
                        da.Fill(dsDTempPath);
                    }
                    catch (Exception ex)
                    {
                        WriteLog("Error in GetTempPath() - " + ex.Message);
                        sqlConnection.Dispose();
                    }

                }

                return dsDTempPath;
            }
            catch (Exception ex)
            {
                WriteLog("Error in GetTempPath() - " + ex.Message);

                return dsDTempPath;
            }
        }
    }
}
