/*
 * Installs or removes a service by running batch scripts kept beside the executable, then writes
 * or deletes the registry values that go with it. Main picks the mode from the first argument.
 * Install first runs the stop and uninstall scripts when the driver file is present, then runs the
 * install and start scripts, writes the service's parameter values and adds the
 * compatibility-layer entries. Uninstall runs the stop and uninstall scripts, then deletes those
 * layer entries. Each helper does its work inside a try block and returns false if an exception is
 * thrown, and Main uses only UninstallOFA's result.
 */
using System;
using System.Diagnostics;
using Microsoft.Win32;
using System.IO;

namespace _4BitConsole
{
    class Program
    {
        static void Main(string[] args)
        {
            // Errors that reach this level are discarded, so the process ends without reporting
            // them.
            try
            {
                Boolean uninstall = false;
                // Only the first argument is checked, case-insensitively. Anything else, or no
                // argument, means install.
                //Check if user has passed Uninstall parameter
                if (args.Length > 0)
                    if (args[0].ToLower() == "uninstall")
                        uninstall = true;

                if (uninstall)
                {
                    UninstallOFA();
                    // This runs whatever UninstallOFA returned, because Main ignores that result
                    // here.
                    RemoveDEPEntry();
                }
                else
                {
                    //if FAMv4.sys file is existing and uninstallation is unsuccessful, OFA is not uninstalled properly
                    //So try to stop the OFA service
                    if (File.Exists(@"C:\Windows\System32\Drivers\FamV4.sys"))
                        if (!UninstallOFA())
                            StopOFA();

                    // CreateOFARegistry opens an existing key with OpenSubKey, so it depends on
                    // this step having produced that key. If the key is absent, OpenSubKey returns
                    // null, the SetValue call throws, and the method returns false.
                    InstallandStartOFA();
                    CreateOFARegistry();
                    CreateDEPEntry();


                }
            }
            catch (Exception ex)
            {

            }
        }


        /// <summary>
        /// Start OFA
        /// </summary>
        public static bool InstallandStartOFA()
        {
            bool install = false;
            try
            {
                // One Process object is reused. Close frees the first run's handle, so the same
                // StartInfo, with only FileName changed, can start the second script. WaitForExit
                // makes the install script finish before the start script begins.
                Process p = new Process();
                ProcessStartInfo startinfo = new ProcessStartInfo();
                startinfo.CreateNoWindow = true;
                startinfo.FileName = AppDomain.CurrentDomain.BaseDirectory+"OFAInstall.cmd";
                p.StartInfo = startinfo;
                p.Start();
                p.WaitForExit();
                p.Close(); 
                startinfo.FileName = AppDomain.CurrentDomain.BaseDirectory + "OFAStart.cmd";
                p.StartInfo = startinfo;
                p.Start();
                p.WaitForExit();
                p.Close();
                // True means both scripts were launched and finished. Their exit codes are not
                // read.
                install = true;
            }
            catch (Exception ex)
            { }
            return install;
        }


        /// <summary>
        /// Stop OFA
        /// </summary>
        public static bool StopOFA()
        {
            bool stopped = false;
            try
            {
                Process p = new Process();
                ProcessStartInfo startinfo = new ProcessStartInfo();
                startinfo.CreateNoWindow = true;
                startinfo.FileName = AppDomain.CurrentDomain.BaseDirectory + "OFAStop.cmd";
                p.StartInfo = startinfo;
                p.Start();
                p.WaitForExit();
                p.Close();
            }
            catch (Exception ex)
            { }
            return stopped;
        }

        /// <summary>
        /// Uninstall OFA
        /// </summary>
        public static bool UninstallOFA()
        {
            bool uninstall = false;
            try
            {
                Process p = new Process();
                ProcessStartInfo startinfo = new ProcessStartInfo();
                startinfo.CreateNoWindow = true;
                // The stop script runs before the uninstall script, so the service is stopped
                // before it is removed.
                startinfo.FileName = AppDomain.CurrentDomain.BaseDirectory + "OFAStop.cmd";
                p.StartInfo = startinfo;
                p.Start();
                p.WaitForExit();
                p.Close();
                startinfo.FileName = AppDomain.CurrentDomain.BaseDirectory + "OFAUninstall.cmd";
                p.StartInfo = startinfo;
                p.Start();
                p.WaitForExit();
                p.Close();
                uninstall = true;
            }
            catch (Exception ex)
            { }
            return uninstall;
        }

        /// <summary>
        /// Add DEP exceptions
        /// </summary>
        public static bool CreateDEPEntry()
        {
            bool created = false;
            try
            {
                RegistryKey regKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers", true);
                // Each value name is the full executable path, formed by joining the base
                // directory with a file name, and each value's data is the layer string. SetValue
                // overwrites an entry that already exists, so running install twice leaves a
                // single value per executable.
                regKey.SetValue(AppDomain.CurrentDomain.BaseDirectory + "rbclient.exe", "DisableNXShowUI");
                regKey.SetValue(AppDomain.CurrentDomain.BaseDirectory + "rbackup.exe", "DisableNXShowUI");
                regKey.SetValue(AppDomain.CurrentDomain.BaseDirectory + "rbsupdate.exe", "DisableNXShowUI");
                
                created = true;
            }
            catch (Exception ex)
            { }
            return created;
        }

        /// <summary>
        /// Remove DEP exceptions
        /// </summary>
        public static bool RemoveDEPEntry()
        {
            bool removed = false;
            try
            {
                RegistryKey regKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\AppCompatFlags\Layers", true);
                // DeleteValue throws when the value is missing. If an earlier entry is absent, the
                // later deletions are skipped and the method returns false.
                regKey.DeleteValue(AppDomain.CurrentDomain.BaseDirectory + "rbclient.exe");
                regKey.DeleteValue(AppDomain.CurrentDomain.BaseDirectory + "rbackup.exe");
                regKey.DeleteValue(AppDomain.CurrentDomain.BaseDirectory + "rbsupdate.exe");
                removed = true;
            }
            catch (Exception ex)
            { }
            return removed;
        }

        /// <summary>
        /// Create registry after OFA installation.
        /// Update the friendly processes and igonore folders.
        /// </summary>
        public static bool CreateOFARegistry()
        {
            bool created = false;
            try
            {
                // FriendProcesses receives only two of the three executables listed in
                // CreateDEPEntry.
                string[] proc = { AppDomain.CurrentDomain.BaseDirectory + @"rbclient.exe", AppDomain.CurrentDomain.BaseDirectory + @"rbackup.exe" };
                string[] ignoreFolder = { AppDomain.CurrentDomain.BaseDirectory};

                RegistryKey regKey = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Services\FAMv4\CParameters", true);
                // Both values are written as REG_MULTI_SZ, with one array element per string.
                // IgnoreCompletelyFolders holds the single application folder.
                regKey.SetValue("FriendProcesses", proc, RegistryValueKind.MultiString);
                regKey.SetValue("IgnoreCompletelyFolders", ignoreFolder, RegistryValueKind.MultiString);
                created = true;
            }
            catch (Exception ex)
            { }
            return created;
        }
    }
}
