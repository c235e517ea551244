/*
 * Registers or unregisters a fixed set of COM components by running the Windows regsvr32 and .NET
 * regasm tools once per file, and updates a service description along the way. Main decides the
 * mode from the first argument, locates both tools, and resolves a base folder from a registry
 * value or the executable's own folder. It then runs the per-file helpers in a fixed order. All
 * methods share static fields for the tool paths, the base folder and the mode, and every step
 * appends its command line, result or error to rbregconsole-output.txt in the base folder.
 */
using System;
using System.Diagnostics;
using Microsoft.Win32;
using System.IO;
using System.ServiceProcess;
using System.Runtime.InteropServices;
using System.Linq;

namespace rbregconsole
{
    /// <summary>
    /// Everything is static and runs once per process, so the fields below act as shared state that
    /// Main fills in before calling the helpers.
    /// </summary>
    class Program
    {
        /// <summary>
        /// Stays null until Main resolves it. Once set, it ends with a backslash because it passes
        /// through AppendBS, which lets file names be concatenated directly onto it.
        /// </summary>
        static string sBasePath = null;
        /// <summary>
        /// Holds the last candidate path Main tried, even if that file does not exist. RunReg only
        /// runs when Main's local flag confirmed it.
        /// </summary>
        static string strRegAsmPath;
        static string strRegSvr32Path;
        /// <summary>
        /// Only getInstallPath sets this, so it is valid only after that call. Main reads it to
        /// choose between the two RBS folders.
        /// </summary>
        static bool is64Bit = false;
        static string strFilePath32RBS = @"C:\Program Files\Common Files\RBS\";
        static string strFilePath64RBS = @"C:\Program Files (x86)\Common Files\RBS\";
        /// <summary>
        /// Set in Main when either regsvr32 candidate exists. The whole regsvr32 block is skipped
        /// otherwise.
        /// </summary>
        static bool bRegsvr32Exists = false;
        /// <summary>
        /// Read directly by RunRegSvr32, while RunReg receives the same value as a parameter.
        /// </summary>
        static bool bUninstall = false;

        static void Main(string[] args)
        {
            try
            {
                bool bRegAsmExists = false;
                // With no arguments nothing runs at all, and no log file is written or deleted.
                if (args.Length > 0)
                {
                    // The match ignores case, and only the first argument is checked. Any other
                    // value, such as "install", means install mode.
                    if (args[0].ToLower() == "uninstall") //uninstall
                    { bUninstall = true; }

                    // Server detection writes a registry value, so it happens only when
                    // installing. It runs before sBasePath is set, and it does not log.
                    if (!bUninstall)
                    SetServerOs();

                    string windir = System.Environment.GetEnvironmentVariable("windir");
                    strRegSvr32Path = windir + @"\System32\regsvr32.exe";
                    // System32 is tried first and SysWOW64 second. If neither exists, the regsvr32
                    // section is skipped.
                    if (File.Exists(strRegSvr32Path))
                    {
                        bRegsvr32Exists = true;
                    }
                    else
                    {
                        strRegSvr32Path = windir + @"\SysWOW64\regsvr32.exe";
                        if (File.Exists(strRegSvr32Path))
                        {
                            bRegsvr32Exists = true;
                        }
                    }

                    // regasm is looked for first in the 32-bit v2.0.50727 folder, then in the
                    // 64-bit one, then in the directory of the runtime this process is using.
                    // bRegAsmExists stays false if all three are missing.
                    strRegAsmPath = windir + @"\microsoft.net\Framework\v2.0.50727\regasm.exe";
                    if (File.Exists(strRegAsmPath))
                    {
                        bRegAsmExists = true;
                    }
                    else
                    {
                        strRegAsmPath = windir + @"\microsoft.net\Framework64\v2.0.50727\regasm.exe";
                        if (File.Exists(strRegAsmPath))
                        {
                            bRegAsmExists = true;
                        }
                        else
                        {
                            string frameworkDir = RuntimeEnvironment.GetRuntimeDirectory();
                            strRegAsmPath = AppendBS(frameworkDir) + "regasm.exe";
                            if (File.Exists(strRegAsmPath))
                            {
                                bRegAsmExists = true;
                            }
                        }
                    }

                    // sBasePath starts null, so this branch runs on each start. getInstallPath
                    // also sets is64Bit, and the regsvr32 block below depends on that, so this
                    // lookup must come first.
                    if (sBasePath == null)
                    {
                        sBasePath=AppendBS(getInstallPath());//normal install path

                        // AppendBS returns null for a null or empty ClientDB value, so a missing
                        // registry value falls back to the folder holding this executable.
                        if (sBasePath == null) //For User App Data Folder
                            sBasePath = AppendBS(AppDomain.CurrentDomain.BaseDirectory);
                    }

                    //delete old output file
                    if (File.Exists(sBasePath + "rbregconsole-output.txt"))
                    {
                        // If the delete fails, the error is ignored and new lines are appended
                        // after the previous run's content.
                        try
                        {
                            File.Delete(sBasePath + "rbregconsole-output.txt");
                        }
                        catch (Exception) { }
                    }
                    

                    // This runs after the old log is removed, so its entries go into the fresh
                    // file. It runs in both install and uninstall mode.
                    UpdateServiceDes();
                    ///////////regsvr32
                    if (bRegsvr32Exists)
                    {
                        File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n RegSvr32 Files - Start");

                        // The shared components come from one of the two fixed RBS folders. Which
                        // one depends on whether the settings key was found only under
                        // Wow6432Node.
                        if(is64Bit)
                        {
                            RunRegSvr32("DartSock.dll", strFilePath64RBS);
                            RunRegSvr32("XceedZip.dll", strFilePath64RBS);
                            RunRegSvr32("rbCryptoAES.dll", strFilePath64RBS);
                            RunRegSvr32("DESBytes.dll", strFilePath64RBS);
                            RunRegSvr32("DartService.dll", strFilePath64RBS);
                            RunRegSvr32("DartFtp.dll", strFilePath64RBS);
                            RunRegSvr32("fldrvw71.ocx", strFilePath64RBS);
                            RunRegSvr32("filevw71.ocx", strFilePath64RBS);
                        }
                        else
                        {
                            RunRegSvr32("DartSock.dll", strFilePath32RBS);
                            RunRegSvr32("XceedZip.dll", strFilePath32RBS);
                            RunRegSvr32("rbCryptoAES.dll", strFilePath32RBS);
                            RunRegSvr32("DESBytes.dll", strFilePath32RBS);
                            RunRegSvr32("DartService.dll", strFilePath32RBS);
                            RunRegSvr32("DartFtp.dll", strFilePath32RBS);
                            RunRegSvr32("fldrvw71.ocx", strFilePath32RBS);
                            RunRegSvr32("filevw71.ocx", strFilePath32RBS);
                        }

                        // These files are taken from the resolved base folder rather than from the
                        // RBS folders. Each call is independent: a failure is logged and the next
                        // file still runs.
                        RunRegSvr32("TLTVw2.ocx", sBasePath);
                        RunRegSvr32("filev012.ocx", sBasePath);
                        RunRegSvr32("fldrv012.ocx", sBasePath);
                        RunRegSvr32("mras32.ocx", sBasePath);
                        RunRegSvr32("NTSVC.ocx", sBasePath);
                        RunRegSvr32("rbAutoSel.ocx", sBasePath);
                        RunRegSvr32("TList7.ocx", sBasePath);
                        RunRegSvr32("TLTVw2.ocx", sBasePath);

                        //Dynamic Dll
                        RunRegSvr32("rbcontrol.dll", sBasePath);
                        RunRegSvr32("FAMCOM.dll", sBasePath);
                        RunRegSvr32("rbCryptoAES.dll", sBasePath);
                        RunRegSvr32("rbregwiz.dll", sBasePath);
                        RunRegSvr32("rbSplash.dll", sBasePath);
                        RunRegSvr32("rbstam.dll", sBasePath);
                        RunRegSvr32("SQLBackupAgent.dll", sBasePath);
                        RunRegSvr32("XceedZip.dll", sBasePath);

                        File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n\n RegSvr32 Files - End");
                    }

                    // These lines are logged even when regasm was not found, so the log shows
                    // which path was tried last.
                    File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n Start");
                    File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n Framework:" + strRegAsmPath);

                    // The argument passed for each file is the same mode flag used by the regsvr32
                    // calls, so both tools either register or unregister.
                    if (bRegAsmExists)
                    {                        
                        RunReg("ScanLibrary.dll", "ScanLibrary.tlb", bUninstall);
                        RunReg("VssLibrary.dll", "VssLibrary.tlb", bUninstall);
                        RunReg("RemoteExchClient.dll", "RemoteExchClient.tlb", bUninstall);
                        RunReg("rbstoken.dll", "rbstoken.tlb", bUninstall);
                        RunReg("RBS ExchangeBackup.dll", "RBS ExchangeBackup.tlb", bUninstall);
                        RunReg("CalbeZo.dll", "CalbeZo.tlb", bUninstall);
                        RunReg("RBExch2010.dll", "RBExch2010.tlb", bUninstall);
                        RunReg("rbEvents.dll", "rbEvents.tlb", bUninstall);
                        RunReg("JalriLin.dll", "JalriLin.tlb", bUninstall);
                        RunReg("VMBackup.dll", "VMBackup.tlb", bUninstall);
                        RunReg("rbsBMR.dll", "rbsBMR.tlb", bUninstall);
                        RunReg("getDiskPartition.dll", "getDiskPartition.tlb", bUninstall);
                        RunReg("RBSLongFileName.dll", "RBSLongFileName.tlb", bUninstall);
                        RunReg("RBHyperv.dll", "RBHyperv.tlb", bUninstall);
                        RunReg("RBDBModule.dll", "RBDBModule.tlb", bUninstall);
                        RunReg("ShrinkDBCL.dll", "ShrinkDBCL.tlb", bUninstall);
                        RunReg("rbInstances.dll", "rbInstances.tlb", bUninstall);
                    }
                }
            }
            catch (Exception ex)
            {
                // If the failure happens before sBasePath is set, null concatenates as an empty
                // string. The message then goes to rbregconsole-output.txt in the current working
                // directory.
                File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n Exception:" + ex.Message);
            }
        }

        /// <summary>
        /// Builds regasm arguments from sBasePath and the two file names, runs strRegAsmPath and
        /// logs its standard output. It returns false and logs the message if starting or reading
        /// fails.
        /// </summary>
        public static bool RunReg(string dllname, string tlbname,bool bUninstall)
        {
            try
            {
                string arguments;
                // For example, with sBasePath "C:\App\" and "rbEvents.dll", install mode gives
                // "C:\App\rbEvents.dll" /tlb: "C:\App\rbEvents.tlb" /codebase, while uninstall
                // mode gives "C:\App\rbEvents.dll" /unregister. Both paths are quoted so names
                // with spaces, such as "RBS ExchangeBackup.dll", stay single arguments.
                if (!bUninstall)//install
                {arguments = @"""" + sBasePath + dllname + @""" /tlb: """ + sBasePath + tlbname + @""" /codebase"; }
                else//uninstall
                {arguments = @"""" + sBasePath + dllname + @""" /unregister";}
                               
                File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n Attributes: " + arguments);
                ProcessStartInfo processStartInfo = new ProcessStartInfo(strRegAsmPath, arguments);
                processStartInfo.CreateNoWindow = true;
                processStartInfo.RedirectStandardOutput = true;
                processStartInfo.UseShellExecute = false;
                // The verb is set only when the OS major version is 6 or higher.
                if (Environment.OSVersion.Version.Major >= 6)
                {
                    processStartInfo.Verb = "runas";
                }

                Process process = Process.Start(processStartInfo);
                // ReadToEnd blocks until regasm closes its output, so registrations run one after
                // another and the log keeps the same order as the calls.
                string result = process.StandardOutput.ReadToEnd();
                File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n Result:" + result);
                process.Close();
                return true;
            }
            catch (Exception ex)
            {
                File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n Exception:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Reads the product name, version and build from the registry into one string. When it
        /// looks like a server, it writes ServerOS="True" into the application's settings key.
        /// Every failure is swallowed.
        /// </summary>
        public static void SetServerOs()
        {
            string OperatingSys="";
            try
            {
                RegistryKey oReg = default(RegistryKey);
                oReg = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion");
                string tmpos = (string)oReg.GetValue("ProductName");
                // For example, ProductName "Windows Server 2008 R2 Standard", CurrentVersion "6.1"
                // and build "7601" give "Windows Server 2008 R2 Standard_6.1.7601". If the key is
                // missing, oReg is null and the exception resets the text to empty.
                tmpos += "_" + (string)oReg.GetValue("CurrentVersion") + "." + (string)oReg.GetValue("CurrentBuildNumber");

                OperatingSys = tmpos;
            }
            catch (Exception)
            {
                OperatingSys = "";
            }
            
            try
            {
                if (!string.IsNullOrEmpty(OperatingSys))
                {
                    // The check ignores case and matches either the word "server" or the literal
                    // "5.2.3790" anywhere in the combined text.
                    if (OperatingSys.ToLower().Contains("server") || OperatingSys.ToLower().Contains("5.2.3790"))
                    {
                        RegistryKey oUpdKey = null;
                        // The key is opened writable, first at the native path and then under
                        // Wow6432Node. If neither exists, nothing is written.
                        oUpdKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\FennoVik, Inc.\\QuadaVio\\Settings", true);
                        if (oUpdKey==null)
                        oUpdKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\FennoVik, Inc.\\QuadaVio\\Settings", true);

                        if (oUpdKey != null)
                        {
                            oUpdKey.SetValue("ServerOS", "True");
                        }
                    }
                }
                
            }
            catch (Exception)
            { }
        }
        /// <summary>
        /// Returns the ClientDB string from the settings key, or null if the key, the value or the
        /// read is missing or fails. Main passes the result through AppendBS.
        /// </summary>
        public static string getInstallPath()
        {
            string strpath = null;
            try
            {
                RegistryKey settingsKey = null;
                settingsKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\FennoVik, Inc.\\QuadaVio\\Settings", true);
                if (settingsKey == null)
                {
                    settingsKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\FennoVik, Inc.\\QuadaVio\\Settings", true);
                    // This is set whenever the native key is missing, even if the Wow6432Node key
                    // is also absent.
                    is64Bit = true;
                }
                if (settingsKey != null)
                {
                    // A value that is not a string makes the cast throw. The empty catch then
                    // leaves strpath null.
                    strpath = (string)settingsKey.GetValue("ClientDB");
                }
            }
            catch (Exception)
            { }

            return strpath;
        }
        
        /// <summary>
        /// Checks for the service under two spellings of its name, each in its own try block, so a
        /// failure on the first does not skip the second. Both get the same description.
        /// </summary>
        public static void UpdateServiceDes()
        {
            try
            {
                ServiceController service = ServiceController.GetServices()
   .FirstOrDefault(s => s.ServiceName == "Exchange Backup Agent");

                if (service != null)
                {
                    File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n UpdateServiceDes Service Name: Exchange Backup Agent");
                    UpdateServiceDesc("Exchange Backup Agent", "Open File Backup Agent for Online Backup Service");
                }
            }
            catch (Exception ex)
            {
                File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n UpdateServiceDes Error: " + ex.Message.ToString());
            }

            try
            {
                ServiceController service = ServiceController.GetServices()
  .FirstOrDefault(s => s.ServiceName == "ExchangeBackupAgent");

                if (service != null)
                {
                    File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n UpdateServiceDes Service Name: ExchangeBackupAgent");
                    UpdateServiceDesc("ExchangeBackupAgent", "Open File Backup Agent for Online Backup Service");
                }
            }
            catch (Exception ex)
            {
                File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n UpdateServiceDes Error: " + ex.Message.ToString());
            }
        }

        /// <summary>
        /// Writes a one-line batch file running "sc description" into the base folder, runs it
        /// hidden, logs its output, then deletes the file. The two catch blocks tag errors
        /// differently so the log shows whether the delete or an earlier step failed.
        /// </summary>
        public static void UpdateServiceDesc(string ServiceName, string Description)
        {
            string strBatchFileName = "ChangeServiceDec.bat"; //for Setups

            try
            {
                Process batchProcess = new Process();

                //Update Service Description
                string commandline = @"sc description " + @"""" + ServiceName + @""" " + @"""" + Description + @"""";
                File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n Commad Line: " + commandline);

                //Create bat file.
                StreamWriter sw = new StreamWriter(AppendBS(sBasePath) + strBatchFileName);
                sw.WriteLine(@"@ECHO OFF");
                sw.WriteLine(commandline);
                sw.Flush();
                sw.Close();
                sw.Dispose();

                batchProcess.StartInfo.UseShellExecute = false;
                batchProcess.StartInfo.RedirectStandardOutput = true;
                batchProcess.StartInfo.CreateNoWindow = true;
                batchProcess.StartInfo.FileName = AppendBS(sBasePath) + strBatchFileName;
                batchProcess.Start();
                // Output is read fully before WaitForExit so the child cannot stall on a full
                // output buffer while this process waits for it to exit.
                string result = batchProcess.StandardOutput.ReadToEnd();

                /////// wait until the process is finished before continuing
                batchProcess.WaitForExit();
                File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n UpdateServiceDesc Result: " + result);

                try
                {
                    // The batch file is removed only after the command has finished. A failed
                    // delete is logged but does not count as a failure of the update.
                    File.Delete(AppendBS(sBasePath) + strBatchFileName);
                }
                catch (Exception ex) 
                {
                    File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n UpdateServiceDesc Error: " + ex.Message.ToString());
                }
            }
            catch (Exception ex)
            {
                File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n UpdateServiceDesc Error2: " + ex.Message.ToString());
            }
        }

        /// <summary>
        /// Ensures a trailing backslash: "C:\App" becomes "C:\App\", "C:\App\" is returned
        /// unchanged, and null or "" yields null. Main relies on that null to detect a missing
        /// install path.
        /// </summary>
        public static string AppendBS(string strInput)
        {
            string strresult = null;
            try
            {
                if (strInput != null && strInput != "")
                {
                    if (!(strInput.EndsWith(@"\")))
                    {
                        strresult = strInput + @"\";
                    }
                    else
                    {
                        strresult = strInput;
                    }
                }
            }
            catch (Exception)
            {
            }    
            
            return strresult;
        }

        /// <summary>
        /// Runs regsvr32 silently on one file, adding /u in uninstall mode. It returns false after
        /// logging if the process cannot start.
        /// </summary>
        public static bool RunRegSvr32(string sFileName, string sFilePath)
        {
            try
            {
                string arguments="";
                // For example, sFilePath "C:\App\" and "NTSVC.ocx" give /s "C:\App\NTSVC.ocx" in
                // install mode and /s /u "C:\App\NTSVC.ocx" in uninstall mode.
                if (bUninstall == false)
                {arguments = "/s" + " " + @"""" + sFilePath + sFileName + @"""";}
                else
                { arguments = "/s" + " " + "/u" + " " + @"""" + sFilePath + sFileName + @""""; }
                
                File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n CommadLine: " + arguments);
                ProcessStartInfo processStartInfo = new ProcessStartInfo(strRegSvr32Path, arguments);
                processStartInfo.CreateNoWindow = true;
                processStartInfo.RedirectStandardOutput = true;
                processStartInfo.UseShellExecute = false;
                if (Environment.OSVersion.Version.Major >= 6)
                {
                    processStartInfo.Verb = "runas";
                }

                Process process = Process.Start(processStartInfo);
                // The output is read only to wait for regsvr32 to finish. Unlike RunReg, it is not
                // written to the log, so only the command line appears there.
                process.StandardOutput.ReadToEnd();
                return true;
            }
            catch (Exception ex)
            {
                File.AppendAllText(sBasePath + "rbregconsole-output.txt", "\r\n Exception:" + ex.Message);
                return false;
            }
        }
    }
}
