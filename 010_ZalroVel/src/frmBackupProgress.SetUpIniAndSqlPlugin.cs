/*
 * Loads backup settings from an INI file, animates the status bar text, reads and writes registry
 * values, runs and kills processes, compacts an Access database and backs up a SQL Server database
 * through the SQL plugin. get_BackupSetUpINI_Info first sets defaults, then overrides them key by
 * key from the NGClient section. Its results land in shared state (BackupSetUp_INI_Info, RKey,
 * DBConn and form fields) that the rest of the form reads. Process_SQL_Plugin_Files opens an ADO
 * connection by trying providers in turn and picks full or differential. It backs the database up
 * to a file under Preferences.TempPath, verifies it, and retries once as a full backup when a
 * differential fails. It then passes the file to the catalog or to the bit-backup path. AppendBS
 * is the shared helper that joins the path pieces.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Data;
using System.Data.OleDb; 
using System.Drawing;
using System.Windows.Forms;
using System.Globalization;
using System.Diagnostics;
using System.Reflection;
using System.Windows.Forms.VisualStyles;
using System.Linq;
using ADODB;
using Microsoft.Win32;
using SQLBackupAgent;
namespace ZalroVel
{    
    public partial class frmBackupProgress : System.Windows.Forms.Form
    {  
        /// <summary>
        /// Fills the INI-driven settings; call it before anything reads BackupSetUp_INI_Info, the
        /// retry counters or the free-space and temp-space thresholds, since it sets their defaults
        /// as well as their overrides.
        /// </summary>
        public void get_BackupSetUpINI_Info()
        {            
            try
            {
                log.WriteLog("calling get_BackupSetUpINI_Info()...", LOG3, SESSION_LOG, "S");

                // Defaults are assigned before the file check, so a missing INI file still leaves
                // every one of these values set.
                BackupSetUp_INI_Info.BackupThreshold = 5000;
                BackupSetUp_INI_Info.ScanMod = "50,150,650,1650";
                BackupSetUp_INI_Info.TempSpaceThreshold = 20480;
                BackupSetUp_INI_Info.TempSpaceThreshold_Bytes = 20480 * 1024;
                BackupSetUp_INI_Info.FastScan = false;
                // The default cut-off is midnight at the start of yesterday, because .Date drops
                // the time part.
                BackupSetUp_INI_Info.DisableFirstFull_ModifiedDate = System.DateTime.Now.AddDays(-1).Date;

                lngMAXMDBFileSize = 1879048192;
                intFTPFileRetry = 1;
                intFTPFileRetryTimeout = 2;
                intIntegrityMaxRetry = 0;
                bNewExt = true;      
                // AppendBS ensures one separator between folder and name, e.g. "C:\Cfg" and
                // "Setup.ini" give "C:\Cfg\Setup.ini".
                string sPath = AppendBS(BackupSetUp_INI_Info.BackupSetUpINI_Path) + BackupSetUp_INI_Info.BackupSetUpINI_Name;

                // When the file is missing none of the block below runs, so the TSThresholdTimeOut
                // fallback of 10 and the temp-space timer are not applied either.
                if (System.IO.File.Exists(sPath))
                {
                    try
                    {
                        // sTemp is a shared field that each key read below overwrites in turn.
                        sTemp = "";
                        INIFile ini = new INIFile(sPath);

                        try
                        {
                            // Each key sits in its own try so a bad value only loses that one key
                            // and keeps its default or previous value.
                            sTemp = ini.IniReadValue("NGClient", "ScanMod");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                BackupSetUp_INI_Info.ScanMod = sTemp;
                            }
                        }
                        catch
                        {
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "BackupThreshold");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                // A non-numeric value makes Convert.ToInt32 throw; the empty catch
                                // then keeps the default of 5000.
                                BackupSetUp_INI_Info.BackupThreshold = Convert.ToInt32(sTemp);
                            }
                        }
                        catch
                        {
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "OverrideTransfer");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                // Convert.ToBoolean accepts "true" or "false" in any case; values
                                // such as "1" or "yes" throw and leave bOverrideTransfer
                                // unchanged.
                                bOverrideTransfer = Convert.ToBoolean(sTemp);
                            }
                        }
                        catch
                        {
                        }
                        
                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "TSThresholdTimeOut");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                // A non-numeric value throws before the log line, so the field
                                // keeps whatever it already held rather than falling back to 10.
                                intMaxTSThresholdTimeOut = Convert.ToInt32(sTemp);
                            }
                            else
                            {
                                intMaxTSThresholdTimeOut = 10;
                            }

                            log.WriteLog("TempSpaceThreshold Timeout Value : " + intMaxTSThresholdTimeOut + " Min", LOG0, SESSION_LOG, "S");
                        }
                        catch
                        {
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "Trace");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                bTraceLog = Convert.ToBoolean(sTemp);
                            }
                        }
                        catch
                        {
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "TRetryCount");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                // An exact "5" is mapped to a single retry; any other number is
                                // used as given, e.g. "3" gives 3.
                                if (sTemp == "5")
                                {
                                    intFTPFileRetry = 1;
                                }
                                else
                                {
                                    intFTPFileRetry = Convert.ToInt32(sTemp);
                                }

                            }
                        }
                        catch
                        {
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "IntegrityMaxRetry");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                intIntegrityMaxRetry = Convert.ToInt32(sTemp);

                            }
                        }
                        catch
                        {
                            // Unlike most keys, a non-numeric IntegrityMaxRetry resets the count
                            // to 0 instead of keeping the earlier value.
                            intIntegrityMaxRetry = 0;
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "TRetryTimeout");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                intFTPFileRetryTimeout = Convert.ToInt32(sTemp);
                            }
                        }
                        catch
                        {
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "NewExt");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                // Only "false" in any case turns the new extension off; an empty,
                                // missing or other value such as "no" or "0" keeps it on.
                                if (sTemp.ToLower() == "false")
                                {
                                    bNewExt = false;
                                }
                                else
                                {
                                    bNewExt = true;
                                }
                            }
                            else
                            {
                                bNewExt = true;
                            }

                        }
                        catch
                        {
                            bNewExt = true;
                        }

                        // The cap runs after TRetryTimeout is read, so an INI value of 45 ends up
                        // as 30 while 20 is kept.
                        if (intFTPFileRetryTimeout > 30)
                        {
                            intFTPFileRetryTimeout = 30;
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "MaxMDBSize");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                lngMAXMDBFileSize = Convert.ToInt64(sTemp);
                            }
                            else
                            {
                                // A missing key resets the limit to the same value the method set
                                // as its default above.
                                lngMAXMDBFileSize = 1879048192;
                            }
                        }
                        catch
                        {
                        }

                        try
                        {                           
                            // The raw value is logged before validation, so an empty or
                            // non-numeric entry still shows up in the session log.
                            sTemp = ini.IniReadValue("NGClient", "FreeSpaceThreshold"); //in MB
                            log.WriteLog("FreeSpaceThreshold value from BackupSetup.ini : " + sTemp + " MB", LOG0, SESSION_LOG, "S");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                int intFreeSpaceMB = 0;
                                // TryParse means a non-numeric value does not throw here; it is
                                // handled by the else branch and turns the check off.
                                if (int.TryParse(sTemp, out intFreeSpaceMB))
                                {
                                    if (intFreeSpaceMB != 0)
                                    {
                                        // The 1024L factors make the product long, e.g. 4096 MB
                                        // gives 4294967296 bytes, which would not fit in an int.
                                        lngMAXFreeSpaceThreshold = Convert.ToInt64(intFreeSpaceMB * 1024L * 1024L);
                                        BackupSetUp_INI_Info.FreeSpaceThreshold = Convert.ToInt32(sTemp); //MB
                                        // The byte figure is kept as a double, e.g. 500 MB gives
                                        // 524288000.
                                        BackupSetUp_INI_Info.FreeSpaceThreshold_Bytes = BackupSetUp_INI_Info.FreeSpaceThreshold * 1024d * 1024d; //bytes
                                    }
                                    else //To bypass Free Space check while scanning local volume-- set 0 in Backupsetup.ini FreeSpaceThreshold
                                    {                                        
                                        // An empty, non-numeric or zero value all lead to the same
                                        // result: a threshold of 0 and isSkipFreeSpaceThreshold
                                        // set to true.
                                        log.WriteLog("FreeSpaceThreshold Skipped - 1 ", LOG0, SESSION_LOG, "S");
                                        lngMAXFreeSpaceThreshold = 0;
                                        isSkipFreeSpaceThreshold = true;
                                    }
                                }
                                else
                                {                                    
                                    log.WriteLog("FreeSpaceThreshold Skipped - 2 ", LOG0, SESSION_LOG, "S");
                                    lngMAXFreeSpaceThreshold = 0;
                                    isSkipFreeSpaceThreshold = true;
                                }
                            }
                            else
                            {                                
                                log.WriteLog("FreeSpaceThreshold Skipped - 3 ", LOG0, SESSION_LOG, "S");
                                lngMAXFreeSpaceThreshold = 0;
                                isSkipFreeSpaceThreshold = true;
                            }
                        }
                        catch
                        {
                        }

                        //TempSpaceThreshold
                        try
                        {                            
                            sTemp = ini.IniReadValue("NGClient", "TempSpaceThreshold"); //in MB
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                // Only a present, numeric value replaces the MB and byte figures;
                                // otherwise the defaults set at the top remain.
                                BackupSetUp_INI_Info.TempSpaceThreshold = Convert.ToInt32(sTemp); //MB
                                BackupSetUp_INI_Info.TempSpaceThreshold_Bytes = BackupSetUp_INI_Info.TempSpaceThreshold * 1024 * 1024; //bytes
                            }                           
                        }
                        catch
                        {
                        }

                        #region "Temp Space Threshold Checking - Timer"
                        {
                            // This block only ever enables the timer; a zero byte threshold leaves
                            // the timer in whatever state it was already in.
                            if (BackupSetUp_INI_Info.TempSpaceThreshold_Bytes != 0)
                            {
                                tmrCheckTempDirectory.Enabled = true;
                            }
                        }
                        #endregion
                        
                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "FastScan");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                // Only "true" in any case switches fast scan on; any other value
                                // keeps the default of false.
                                if (sTemp.ToLower() == "true")
                                {
                                    BackupSetUp_INI_Info.FastScan = true;
                                }
                            }
                        }
                        catch
                        {
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "MaxFileSizeLimit"); //MB - Added for large files exceptions
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                // The INI value is in MB and is turned into bytes only when
                                // positive, e.g. 100 becomes 104857600, while 0 or a negative
                                // number is stored unchanged.
                                RKey.MaxFileSizeLimit = Convert.ToInt64(sTemp);
                                if (RKey.MaxFileSizeLimit > 0)
                                {
                                    RKey.MaxFileSizeLimit = RKey.MaxFileSizeLimit * 1024 * 1024;    //bytes
                                }
                            }
                        }
                        catch (Exception)
                        {
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "Command_Timeout");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                // Command_Timeout and Connection_Timeout are only overridden when
                                // present, so a missing key leaves DBConn's existing value in
                                // place.
                                DBConn.Command_Timeout = Convert.ToInt32(sTemp);
                            }
                        }
                        catch (Exception)
                        {
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "Connection_Timeout");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                DBConn.Connection_Timeout = Convert.ToInt32(sTemp);
                            }
                        }
                        catch (Exception)
                        {
                        }

                        try
                        {
                            sTemp = ini.IniReadValue("NGClient", "OverrideNGTransfer");
                            if (!string.IsNullOrEmpty(sTemp))
                            {
                                if (sTemp.ToLower() == "true")
                                {
                                    // This method can only switch OverrideNGTransfer on; no value
                                    // read here turns it back off.
                                    DBConn.OverrideNGTransfer = true;
                                }
                            }
                        }
                        catch
                        {
                        }

                        //ModifiedDate for Disable First Full 
                        try
                        {
                            // ModifiedDate is read only when RKey.DisableFirstFull is set, so RKey
                            // must already be loaded before this method runs.
                            if (RKey.DisableFirstFull)
                            {
                                sTemp = ini.IniReadValue("NGClient", "ModifiedDate");

                                if (!string.IsNullOrEmpty(sTemp))
                                {
                                    DateTime tDT;

                                    try
                                    {
                                        // en-US is tried first and reads dates month-first, so an
                                        // ambiguous string such as 03/04 is taken as March 4th.
                                        // fr-FR only handles strings that en-US rejects, e.g. a
                                        // first number above 12.
                                        tDT = DateTime.Parse(sTemp, new System.Globalization.CultureInfo("en-US", true));
                                    }
                                    catch
                                    {
                                        tDT = DateTime.Parse(sTemp, new System.Globalization.CultureInfo("fr-FR", true));
                                    }

                                    // If both parses throw, the outer catch logs the format error
                                    // and the default of yesterday stays in place.
                                    BackupSetUp_INI_Info.DisableFirstFull_ModifiedDate = tDT.Date;
                                }


                                log.WriteLog("DisableFirstFull_ModifiedDate : " + BackupSetUp_INI_Info.DisableFirstFull_ModifiedDate.ToString(), LOG0, SESSION_LOG, "S");
                            }
                        }
                        catch
                        {
                            log.WriteLog("ModifiedDate is not in correct format in BackupSetUp.ini", LOG0, BACKUP_LOG, "S");
                        }
                    }
                    catch (Exception) { }

                }

            }
            catch (Exception ex)
            {
                // Errors raised before the INI file is opened, for example from AppendBS on a null
                // path, are logged here and the defaults already set remain.
                log.WriteLog("Error(get_BackupSetUpINI_Info) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }

        }
      

        /// <summary>
        /// Each call advances the status text by one frame: "Scanning in progress" becomes the
        /// message, then the message gains ".", "..", "..." and drops back to no dots. Any other
        /// label text is left unchanged.
        /// </summary>
        private void ShowStatus()
        {
            try
            {                 
                if (toolStripStatuslblBackup.Text == "Scanning in progress")
                {                   
                    UpdateToolStripStatus(NewStatusMessage);
                }
                else if (toolStripStatuslblBackup.Text == NewStatusMessage)
                {
                    UpdateToolStripStatus(NewStatusMessage + ".");
                }
                else if (toolStripStatuslblBackup.Text == NewStatusMessage + ".")
                {
                    UpdateToolStripStatus(NewStatusMessage + "..");
                }
                else if (toolStripStatuslblBackup.Text == NewStatusMessage + "..")
                {
                    UpdateToolStripStatus(NewStatusMessage + "...");
                }
                else if (toolStripStatuslblBackup.Text == NewStatusMessage + "...")
                {
                    UpdateToolStripStatus(NewStatusMessage);
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(ShowStatus) - " + ex.Message, LOG0, SESSION_LOG, "S");
            }
        }


        #region "Registry - Functions"

        /// <summary>
        /// Reads a value from HKLM\SOFTWARE\Path, and when that comes back empty tries the same
        /// path under Wow6432Node; an exception yields an empty string.
        /// </summary>
        public string GetRegKeyValue(string Path, string Key, string sDefault = "")
        {
            string Reshult = "";

            try
            {
                Reshult = ReadRegistry(Registry.LocalMachine, @"SOFTWARE\" + Path,
                    Key, sDefault);

                if (Reshult == "" || Reshult == null)
                {
                    Reshult = ReadRegistry(Registry.LocalMachine, @"SOFTWARE\Wow6432Node\" + Path,
                       Key, sDefault);
                }
            }
            catch (Exception)
            {
                Reshult = "";
            }

            return Reshult;
        }

        /// <summary>
        /// A missing subkey makes OpenSubKey return null and GetValue throw, which is caught. A
        /// missing value gives null, which Convert.ToString turns into "". Both cases return
        /// sDefault.
        /// </summary>
        public static string ReadRegistry(RegistryKey node, string nodepath,
                     string keyname, string sDefault)
        {
            string Result = "";
            try
            {
                RegistryKey rkey = node.OpenSubKey(nodepath);
                Result = Convert.ToString(rkey.GetValue(keyname));
            }
            catch
            {
                Result = "";
            }

            if (string.IsNullOrEmpty(Result))
            {
                Result = sDefault;
            }
            return Result;
        }

        /// <summary>
        /// Opens the subkey for writing and stores the value as a string. It does not create
        /// missing keys; a null subkey makes SetValue throw to the caller.
        /// </summary>
        public void WriteRegistry(RegistryKey node, string nodepath,
                      string keyname, string nodevalue)
        {
            RegistryKey rkey = node.OpenSubKey(nodepath, true);
            rkey.SetValue(keyname, nodevalue);
        }

        /// <summary>
        /// Any exception from the first write, such as a missing key or no write access, triggers
        /// one attempt under Wow6432Node; a failure there propagates to the caller.
        /// </summary>
        public void SetRegKeyValue(string Path, string Key, string nodevalue)
        {
            try
            {
                WriteRegistry(Registry.LocalMachine, @"SOFTWARE\" + Path, Key,
                        nodevalue);
            }
            catch (Exception)
            {
                WriteRegistry(Registry.LocalMachine, @"SOFTWARE\Wow6432Node\" + Path, Key,
                        nodevalue);
            }
        }
        #endregion

        #region "Helper Methods"
        /// <summary>
        /// Adds a trailing backslash only when absent, e.g. "C:\Temp" gives "C:\Temp\" and
        /// "C:\Temp\" is returned unchanged; a null argument throws.
        /// </summary>
        public static string AppendBS(string s)
        {
            {
                if (!s.EndsWith(@"\")) s += @"\";
            }
            return s; 
        }


        /// <summary>
        /// Kills a matching process first, then runs FilePath without the shell, so FilePath must
        /// name an executable. WaitForExit blocks the caller until that process ends.
        /// </summary>
        protected void StartProcess(string FilePath)
        {
            FindAndKillProcess("cmd.exe");

            Process process = new Process();
            process.StartInfo.FileName = FilePath;
            process.StartInfo.UseShellExecute = false;
            process.Start();
            process.WaitForExit();

        }
                
        /// <summary>
        /// Matches by prefix of the process name and kills only the first match, e.g. "note" would
        /// match "notepad"; it returns false when nothing matches.
        /// </summary>
        public bool FindAndKillProcess(String name)
        {
            foreach (Process clsProcess in Process.GetProcesses())
            {
                if (clsProcess.ProcessName.StartsWith(name))
                {
                    clsProcess.Kill();
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Opens the INI file on each call and returns the raw string; exceptions from INIFile are
        /// not caught here.
        /// </summary>
        protected string ReadCustomINIValues(string path, string section, string Key)
        {
            INIFile ini = new INIFile(path);
            return ini.IniReadValue(section, Key);

        }

        #region "Compact Access DB"
        /// <summary>
        /// Compacts the database named by connectionString into a temporary file and then moves
        /// that file onto mdwfilename. The output of compacting connectionString's database is what
        /// ends up at mdwfilename. File sizes before and after are logged.
        /// </summary>
        public void Compact_DB(string connectionString, string mdwfilename)
        {
            try
            {                
                System.IO.FileInfo fi = new FileInfo(mdwfilename);                 
                log.WriteLog("Compacting Access DB... (Actual Size - " + fi.Length + " Bytes).", LOG0, SESSION_LOG, ""); 

                // JRO.JetEngine is created through its ProgID and called by reflection, so no COM
                // interop reference is needed at build time.
                object jetEngine = Activator.CreateInstance(Type.GetTypeFromProgID("JRO.JetEngine"));

                // The second argument is the destination connection string; the compacted copy is
                // always written to the fixed path C:\tempdb.mdb.
                object[] args = new object[]
                    { 
                        connectionString,
                        "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\\tempdb.mdb;Jet OLEDB:Engine Type=5"
                    };

                jetEngine.GetType().InvokeMember("CompactDatabase", BindingFlags.InvokeMethod, null, jetEngine, args);
                // The original is deleted before the move because File.Move throws when the target
                // file already exists.
                File.Delete(mdwfilename);
                File.Move("C:\\tempdb.mdb", mdwfilename);

                // The COM object is released only on the success path.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(jetEngine);
                jetEngine = null;
                log.WriteLog("Compacting DB completed.", LOG0, SESSION_LOG, "");

                System.IO.FileInfo fi2 = new FileInfo(mdwfilename);                 
                log.WriteLog("Compacting Access DB... (Size after Compact - " + fi2.Length + " Bytes).", LOG0, SESSION_LOG, ""); 
            }
            catch (Exception ex)
            {
                // InvokeMember wraps errors raised inside the COM call in a
                // TargetInvocationException, so the inner message is logged when there is one.
                log.WriteLog("Error(CompactAccessDB) - " + (ex.InnerException ?? ex).Message, LOG0, SESSION_LOG, "");
            }
        }
        #endregion
        #endregion

        #region "SQL - Functions"
        /// <summary>
        /// Backs up one SQL Server database to a temp file, verifies it, and then catalogs it or
        /// hands it to the bit-backup path. It changes a differential into a full backup when the
        /// differential fails, fails verification or does not match the stored full-backup stamp.
        /// </summary>
        private void Process_SQL_Plugin_Files(string sFilepath)
        {
            SQLBackupAgent.SQLBackup a = new SQLBackupAgent.SQLBackup();
            SQLPlugin objSQLPlugin = new SQLPlugin();

            string sDepFolder = "";
            string sFullBackupStamp = "";
            string sMasterFile = "";
            string bCheckpoint_ERROR = "";
            bool bFirstFull = true;

            try
            {                
                // Only the file name of the argument is kept, e.g. "D:\x\Sales.bak" becomes
                // TempPath\SQL Server\Sales.bak.
                sFilepath = AppendBS(Preferences.TempPath) + AppendBS("SQL Server") + System.IO.Path.GetFileName(sFilepath);
               
                objSQLPlugin.FilePath = sFilepath;
                objSQLPlugin.FileName = System.IO.Path.GetFileName(objSQLPlugin.FilePath);
                objSQLPlugin.FileExt = new System.IO.FileInfo(objSQLPlugin.FilePath).Extension;
                // The extension is removed with Replace, e.g. "Sales.bak" gives "Sales", which is
                // later passed as the database name to BackupDatabase.
                objSQLPlugin.FileName = objSQLPlugin.FileName.Replace(objSQLPlugin.FileExt, "");
                objSQLPlugin.FirstFull = bFirstFull;

                #region "Create Connection"
                // Trusted_Auth steps through the providers SQLOLEDB ("0"), SQLNCLI ("1", which
                // falls to the final else), SQLNCLI10 ("2") and SQLNCLI11 ("3"). It stops at the
                // first one that opens.
                ADODB.Connection adoConn = new ADODB.Connection();
                string Trusted_Auth = "0";
                string sConnString = "";
                try
                {
                    while ((true))
                    {
                        if (Trusted_Auth == "0")
                        {
                            sConnString = "Provider=SQLOLEDB.1;Data Source=" + BackupSet_Info.SQL_Instance + ";Initial Catalog=master;Integrated Security=SSPI;Persist Security Info=False;";
                            // In this first string, a user and password replace Integrated
                            // Security; the later providers append the credentials to the
                            // trusted-connection string instead.
                            if (!string.IsNullOrEmpty(BackupSet_Info.SQL_User) && (!string.IsNullOrEmpty(BackupSet_Info.SQL_Pass)))
                            {
                                sConnString = "Provider=SQLOLEDB.1;Data Source=" + BackupSet_Info.SQL_Instance
                                     + ";User ID=" + BackupSet_Info.SQL_User + ";Password=" + BackupSet_Info.SQL_Pass
                                     + ";Initial Catalog=master;";
                            }
                        }
                        else if (Trusted_Auth == "2")
                        {
                            sConnString = "Provider=SQLNCLI10;" + "Server=" + BackupSet_Info.SQL_Instance +
                                ";Database=master;Trusted_Connection=yes;";

                            if (!string.IsNullOrEmpty(BackupSet_Info.SQL_User) && (!string.IsNullOrEmpty(BackupSet_Info.SQL_Pass)))
                            {
                                sConnString += "User Id=" + BackupSet_Info.SQL_User + ";password=" + BackupSet_Info.SQL_Pass + ";";
                            }
                        }
                        else if (Trusted_Auth == "3")
                        {
                            sConnString = "Provider=SQLNCLI11;" + "Server=" + BackupSet_Info.SQL_Instance +
                                ";Database=master;Trusted_Connection=yes;";

                            if (!string.IsNullOrEmpty(BackupSet_Info.SQL_User) && (!string.IsNullOrEmpty(BackupSet_Info.SQL_Pass)))
                            {
                                sConnString += "User Id=" + BackupSet_Info.SQL_User + ";password=" + BackupSet_Info.SQL_Pass + ";";
                            }
                        }
                        else
                        {
                            sConnString = "Provider=SQLNCLI;" + "Server=" + BackupSet_Info.SQL_Instance + ";Integrated security=SSPI;database=master;";

                            if (!string.IsNullOrEmpty(BackupSet_Info.SQL_User) && (!string.IsNullOrEmpty(BackupSet_Info.SQL_Pass)))
                            {
                                sConnString += "User Id=" + BackupSet_Info.SQL_User + ";password=" + BackupSet_Info.SQL_Pass + ";";
                            }
                        }

                        // The password is replaced with asterisks before the connection string is
                        // logged.
                        log.WriteLog("SQL-Conn - " + (string.IsNullOrEmpty(BackupSet_Info.SQL_Pass) ? sConnString : sConnString.Replace(BackupSet_Info.SQL_Pass, "****")), LOG0, SESSION_LOG, "S");
                        log.WriteLog("SQL-Timeout - " + RKey.SQL_Timeout, LOG0, SESSION_LOG, "S");

                        try
                        {
                            adoConn.ConnectionString = sConnString;
                            // RKey.SQL_Timeout is used for both the connection and the command
                            // timeouts.
                            adoConn.ConnectionTimeout = RKey.SQL_Timeout;
                            adoConn.CommandTimeout = RKey.SQL_Timeout;
                            adoConn.CursorLocation = CursorLocationEnum.adUseClient;
                            adoConn.Open("", "", "", -1);
                            // Only a successful Open hands the connection to the backup agent and
                            // leaves the loop.
                            a.ADO_SQLConnection = adoConn;
                            break;
                        }
                        catch
                        {
                            // Each failed Open moves to the next provider; after the SQLNCLI11
                            // attempt fails the loop ends without assigning a.ADO_SQLConnection.
                            if (Trusted_Auth == "0")
                            {
                                Trusted_Auth = "1";
                            }
                            else if (Trusted_Auth == "1")
                            {
                                Trusted_Auth = "2";
                            }
                            else if (Trusted_Auth == "2")
                            {
                                Trusted_Auth = "3";
                            }
                            else if (Trusted_Auth == "3")
                            {
                                break;
                            }
                        }       
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(Process_SQL_Plugin_Files) - " + ex.Message, LOG0, BACKUP_LOG, "S");
                }             
                #endregion   
           
                try
                {
                    #region "*** -  Determine of Manual Full or Differential"
                    // BackupType 3 makes this a full backup without consulting the plugin history,
                    // though the policy check below can still run.
                    if (BackupSet_Info.BackupType == 3)
                    {
                        objSQLPlugin.DepFolder = "Full";
                        objSQLPlugin.PluginBkupType = "Full";
                        objSQLPlugin.FullBackupStamp = sFullBackupStamp;
                        objSQLPlugin.SQLBackupType = 0;
                    }
                    else
                    {
                        // get_Plugin_Backup_Type supplies the backup type string and, through out
                        // parameters, the dependency folder, the stored full-backup stamp and the
                        // first-full flag.
                        objSQLPlugin.PluginBkupType = get_Plugin_Backup_Type(objSQLPlugin.FilePath, out sDepFolder, out sFullBackupStamp, out bFirstFull);
                        objSQLPlugin.DepFolder = sDepFolder;
                        objSQLPlugin.FullBackupStamp = sFullBackupStamp;
                        objSQLPlugin.FirstFull = bFirstFull;
                    }

                    // AllowDifferential set to false or ForceFull set to true override whatever
                    // type was chosen above and force a full backup.
                    if (!RKey.SQL_AllowDifferential || (RKey.SQL_ForceFull))
                    {
                        if (!RKey.SQL_AllowDifferential)
                            log.WriteLog("Full Backup Routine(AllowDifferential - False)", LOG0, SESSION_LOG, "S");
                        if (RKey.SQL_ForceFull)
                            log.WriteLog("Full Backup Routine(ForceFull - True)", LOG0, SESSION_LOG, "S");

                        objSQLPlugin.DepFolder = "Full";
                        objSQLPlugin.PluginBkupType = "Full";
                        objSQLPlugin.FullBackupStamp = sFullBackupStamp;
                        objSQLPlugin.SQLBackupType = 0;                       
                    }
                    else
                    {
                        if (objSQLPlugin.PluginBkupType == "Full")
                        {
                            objSQLPlugin.DepFolder = "Full"; 
                            objSQLPlugin.PluginBkupType = "Full"; 
                            objSQLPlugin.SQLBackupType = 0;
                        }
                        else if (objSQLPlugin.PluginBkupType == "Differential")
                        {
                            // A differential needs the stamp of its base full backup; without one
                            // it falls back to a full backup.
                            if (!string.IsNullOrEmpty(sFullBackupStamp))
                            {
                                log.WriteLog("Differential Backup Routine(FullBackupStamp - (" + sFullBackupStamp + ")", LOG0, SESSION_LOG, "S");
                                objSQLPlugin.SQLBackupType = 1;   //diff
                            }
                            else
                            {
                                log.WriteLog("Checkpoint log sequence not found for the sql database, Perform full backup", LOG0, SESSION_LOG, "S");
                                objSQLPlugin.SQLBackupType = 0; // If failed full backup initiate again
                                objSQLPlugin.DepFolder = "Full"; // If failed full backup initiate again
                                objSQLPlugin.PluginBkupType = "Full"; // If failed full backup initiate again
                            }
                        }
                        else
                        {
                            // Any other type string gets a differential SQLBackupType but keeps
                            // its PluginBkupType, so the "Differential" retry branches below do
                            // not apply to it.
                            log.WriteLog("Differential Backup Routine", LOG0, SESSION_LOG, "S");
                            objSQLPlugin.SQLBackupType = 1;   //diff
                        }
                    }
                    #endregion
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(Process_SQL_Plugin_Files) - " + ex.Message, LOG0, BACKUP_LOG, "S");
                }
                #region "Perform Backup"
                //While Statement for new Validation Implementation

                while (true)
                {
                    // The loop runs at most twice: every retry path sets PluginBkupType to "Full",
                    // and a full attempt always reaches one of the break statements.
                    log.WriteLog("Performing Backup - Database: " + objSQLPlugin.FileName, LOG3, SESSION_LOG, "S");
                    log.WriteLog("SQL - step 1 - " + objSQLPlugin.SQLBackupType, LOG3, SESSION_LOG, "S");

                    #region "Delete temp backup files"
                    try
                    {
                        // A leftover file from an earlier run is removed so the backup and its
                        // verification work on a fresh file.
                        if (System.IO.File.Exists(objSQLPlugin.FilePath))
                        {
                            System.IO.File.Delete(objSQLPlugin.FilePath);
                        }
                    }
                    catch
                    {
                    }

                    #endregion


                    // SQLBackupType is used as an index into Enum.GetValues(typeof(BackupTypes)),
                    // so 0 and 1 select the first and second entries of that array.
                    if ((a.BackupDatabase(objSQLPlugin.FileName, objSQLPlugin.FilePath, (BackupTypes)Enum.GetValues(typeof(BackupTypes)).GetValue(objSQLPlugin.SQLBackupType))))
                    {   
                        log.WriteLog("Verifying SQL Server Backup. Database: " + objSQLPlugin.FileName, LOG1, BACKUP_LOG, "S");
                        if (!(a.VerifyBackup(objSQLPlugin.FilePath)))
                        {
                            log.WriteLog("SQL Server Backup Verfication Failed. Database: " + objSQLPlugin.FileName + " The Backup may still be Successful", LOG0, BACKUP_LOG, "S");
                            // Only a differential is retried after a failed verification; a full
                            // backup that fails verification falls through to the size, date and
                            // catalog steps below.
                            if (objSQLPlugin.PluginBkupType == "Differential")
                            {
                                log.WriteLog("Retry full backup", LOG3, SESSION_LOG, "S");
                                objSQLPlugin.FullBackupStamp = "";
                                objSQLPlugin.DepFolder = "Full";
                                objSQLPlugin.PluginBkupType = "Full";
                                #region "Delete temp backup files"
                                try
                                {
                                    if (System.IO.File.Exists(objSQLPlugin.FilePath))
                                    {
                                        System.IO.File.Delete(objSQLPlugin.FilePath);
                                    }
                                }
                                catch
                                {
                                }

                                #endregion
                                objSQLPlugin.SQLBackupType = 0;
                                continue; // try to reinitiate backup once more with full backup
                            }
                        }
                        else
                        {
                            log.WriteLog("SQL - step 2 - Successfully verified.", LOG3, SESSION_LOG, "S");
                            if (objSQLPlugin.PluginBkupType == "Differential")
                            {
                                // The backup file's last-full LSN must equal the stamp read from
                                // history, or the differential would not chain onto the recorded
                                // full backup.
                                sMasterFile = (a.GetBackupFileProperty(objSQLPlugin.FilePath, BackupFileProperties.sbkLastFullBackupLSN));
                                if (sMasterFile != sFullBackupStamp)
                                {
                                    log.WriteLog("Differential integrity of the database failed, Perform full backup", LOG0, BACKUP_LOG, "S");
                                    objSQLPlugin.FullBackupStamp = "";                                    
                                    objSQLPlugin.DepFolder = ""; // If failed full backup initiate again
                                    objSQLPlugin.PluginBkupType = "Full"; // If failed full backup initiate again
                                    #region "Delete temp backup files"
                                    try
                                    {
                                        if (System.IO.File.Exists(objSQLPlugin.FilePath))
                                        {
                                            System.IO.File.Delete(objSQLPlugin.FilePath);
                                        }
                                    }
                                    catch
                                    {
                                    }

                                    #endregion
                                    objSQLPlugin.SQLBackupType = 0;
                                    continue; // try to reinitiate backup once more with full backup
                                }
                                log.WriteLog("SQL - step 2.1 ", LOG3, SESSION_LOG, "S");
                                // A verified, matching differential clears the stamp on the plugin
                                // record.
                                objSQLPlugin.FullBackupStamp = "";
                            }
                            else
                            {
                                log.WriteLog("SQL - step 2.2 ", LOG3, SESSION_LOG, "S");
                                // A verified full backup records its checkpoint LSN as the stamp,
                                // which later differentials compare against.
                                objSQLPlugin.FullBackupStamp = (a.GetBackupFileProperty(objSQLPlugin.FilePath, BackupFileProperties.sbkCheckPointLSN));
                            }
                        }

                        log.WriteLog("SQL - step 3 - " + objSQLPlugin.FilePath, LOG3, SESSION_LOG, "S");
                        log.WriteLog("FullBackupStamp - " + objSQLPlugin.FullBackupStamp, LOG3, SESSION_LOG, "S");

                        // Size and modified time are read from sFilepath, which at this point is
                        // the same temp path as objSQLPlugin.FilePath.
                        objSQLPlugin.FileSize = (new FileInfo(sFilepath).Length);
                        // The modified time is taken in UTC.
                        objSQLPlugin.ModifiedDate = System.IO.File.GetLastWriteTimeUtc(sFilepath);

                        // Bit-backup sets go to process_BB_Plugins, whose third argument is true
                        // for a full backup; every other set type is appended to the catalog.
                        if (BackupSet_Info.BackupType != (int)BPCentral_BackupType.BitBackup)
                        {
                            Append_Catalog_SQL_Plugin(objSQLPlugin);
                        }
                        else
                        {
                            if (objSQLPlugin.SQLBackupType == 0)
                            {
                                process_BB_Plugins(sFilepath, objSQLPlugin.DepFolder, true, objSQLPlugin.FirstFull);
                            }
                            else
                            {
                                process_BB_Plugins(sFilepath, objSQLPlugin.DepFolder, false, objSQLPlugin.FirstFull);
                            }

                        }

                        break;
                    }
                    else
                    {
                        log.WriteLog("SQL - step 4 ", LOG3, SESSION_LOG, "S");
                        // A failed differential is retried as a full backup after logging the
                        // agent's error text; a failed full backup skips this block.
                        if (objSQLPlugin.PluginBkupType == "Differential")
                        {
                            bCheckpoint_ERROR = a.GetErrors(true);
                            log.WriteLog("SQL Server Backup Failed. Database: " + objSQLPlugin.FileName + ", Reason: " + bCheckpoint_ERROR, LOG0, BACKUP_LOG, "S");
                            log.WriteLog("Retry full backup", LOG3, SESSION_LOG, "S");
                            objSQLPlugin.FullBackupStamp = "";                            
                            objSQLPlugin.DepFolder = "Full";
                            objSQLPlugin.PluginBkupType = "Full";
                            #region "Delete temp backup files"
                            try
                            {
                                if (System.IO.File.Exists(objSQLPlugin.FilePath))
                                {
                                    System.IO.File.Delete(objSQLPlugin.FilePath);
                                }
                            }
                            catch//try to prevent exceptions for missing private backup file
                            {
                            }
                            #endregion
                            objSQLPlugin.SQLBackupType = 0;
                            continue; // try to reinitiate backup once more with full backup
                        }
                    }
                    // Reached only when a non-differential backup fails; the exception counter is
                    // bumped and the agent's error text is logged once.
                    log.WriteLog("SQL - step 5 ", LOG3, SESSION_LOG, "S");
                    bCheckpoint_ERROR = a.GetErrors(true);
                    Counter.Files_Inserted_Excp++;
                    log.WriteLog("SQL Server Backup Failed. Database: " + objSQLPlugin.FileName + ", Reason: " + bCheckpoint_ERROR, LOG0, BACKUP_LOG, "S");
                    break;
                }
                #endregion
                // The connection is closed after the loop, whether the backup succeeded or failed.
                adoConn.Close();
            }
            catch (Exception ex)
            {
                // Exceptions not handled by the inner blocks end the method here and are written
                // to the backup log.
                log.WriteLog("Excp(Process_SQL_Plugin_Files) - " + ex.Message, LOG0, BACKUP_LOG, "S");
            }
        }
        #endregion

    }
}
