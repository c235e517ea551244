/*
 * Sets up a restore control by reading machine-wide settings from the registry and copying them
 * into static Manager properties before the first log entry is written. The settings cover the log
 * folder and level, the download retry count, the restore folder, the culture and the database
 * connection. When a culture other than "English US" is set and its language file exists, captions
 * come from that INI-style file. The rest of the constructor fills the redirect label. The date
 * combo handler shows or hides the date pickers, and a helper runs regsvr32 silently on a file.
 */
#region

using System;
using System.ComponentModel;
using System.Data.OleDb;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Windows.Forms;

using GlacialComponents.Controls;
using Microsoft.Win32;
using RBSysLibNet82;
using VssLibrary;
using Xceed.Zip;

#endregion

namespace Restore.UIControls
{
public partial class RestoreUIControl : UserControl
{
private DESBytes.clsDESBytesClass desNEW = new DESBytes.clsDESBytesClass();

public RestoreUIControl()
{
    try
    {
        InitializeComponent();
    }
    catch (Exception ex)
    {
        MessageBox.Show(ex.ToString());
    }

    // A process with 8-byte pointers is 64-bit, so it reads the DLog flag from the Wow6432Node
    // copy of the settings key.
    Manager.Is64Bit = false;
    RegistryKey regDevLog;
    if (IntPtr.Size == 8)
    {
        regDevLog = Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings", false);
        Manager.sDEVLOG = regDevLog.GetValue("DLog", "False").ToString();
        Manager.Is64Bit = true;
    }
    else
    {
        regDevLog = Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings", false);
        Manager.sDEVLOG = regDevLog.GetValue("DLog", "False").ToString();
        Manager.Is64Bit = false;
    }

    RegistryKey regMachine = Registry.LocalMachine;
    // This key is opened at the non-Wow path whatever the bitness.
    RegistryKey regSettings = regMachine.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
    string strLogFolder = AppDomain.CurrentDomain.BaseDirectory;
    int iLogLevel = 0;
    // This starts at 10, but it becomes 5 when the registry value is absent or when anything in
    // the block below throws. For example, a missing LogFolder makes ToString throw, which skips
    // culture loading, the bindings and CleanUp and leaves the log folder at the application base
    // directory.
    intDownloadRetryCount = 10;

    try
    {
        strLogFolder = regSettings.GetValue("LogFolder").ToString();
        // Convert.ToInt32(null) returns 0, so a missing LogLevel gives level 0.
        iLogLevel = Convert.ToInt32(regSettings.GetValue("LogLevel"));
        intDownloadRetryCount = Convert.ToInt32(regSettings.GetValue("DownloadRetryCount", 5));
        strRedirect = regSettings.GetValue("RestoreFolder").ToString();

        // Culture errors are caught here so that the date and location bindings below still run.
        try
        {
            gCulture = regSettings.GetValue("Culture").ToString();
            // bLoadCustom turns true only when a non-English culture has a language file that
            // exists on disk.
            if (gCulture != null && gCulture != "English US")
            {
                langfile = GetLangFilePath(gCulture);
                bLoadCustom = langfile != null && File.Exists(langfile);
            }

            if (bLoadCustom)
            {
                LoadCustomizedText();
            }
        }
        catch (Exception)
        {
        }

        BindDateSearch();
        BindBackupLocation();
        CleanUp();
    }
    catch (Exception)
    {
        intDownloadRetryCount = 5;
    }

    try
    {
        // A missing value converts to 0; a non-numeric one throws and also falls back to 0.
        intDBType = Convert.ToInt32(regSettings.GetValue("DBType"));
    }
    catch (Exception)
    {
        intDBType = 0;
    }

    try
    {
        // If any one of these four values is missing, all four are reset to empty strings.
        sDBDatabase = regSettings.GetValue("DBName").ToString();
        sDBServer = regSettings.GetValue("DBServer").ToString();
        sDBUser = regSettings.GetValue("DBUser").ToString();
        sDBPass = regSettings.GetValue("DBPass").ToString();
    }
    catch
    {
        sDBDatabase = "";
        sDBServer = "";
        sDBUser = "";
        sDBPass = "";
    }

    gCulture = regSettings.GetValue("Culture").ToString();
    Manager.DBServer = sDBServer;
    Manager.DBName = sDBDatabase;
    Manager.DBUser = sDBUser;
    Manager.DBPass = sDBPass;
    Manager.DBType = intDBType;
    Manager.DBPath = _DBPath;

    try
    {
        // Reads the "client" value under the version key, and turns a null or empty result into
        // "".
        Manager.VERSION = GetRegKeyValue(QUADAVIO_VERSION, "client", "");
        if (string.IsNullOrEmpty(Manager.VERSION))
        {
            Manager.VERSION = "";
        }
    }
    catch
    {
    }

    // The suffix is month, day, four-digit year, then 24-hour time, formatted with the invariant
    // culture so that each run gets its own log file name.
    string strLogSuffix = DateTime.Now.ToString("MMddyyyyHHmmss", CultureInfo.InvariantCulture) + ".log";
    Manager.LogFile = Path.Combine(strLogFolder, "RestoreLog.log_" + strLogSuffix);
    Manager.LogLevel = iLogLevel;
    // The log file and level must be set before this first write.
    Manager.WriteLog("WELCOME");
    RegisterXceed();

    // An empty restore folder means files go back to their original locations.
    if (strRedirect == "")
    {
        if (bLoadCustom)
        {
            lblRedirect.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
            txtRedirectLocation.Text = GetIniFileString(langfile, "restore", "txtRedirectLocation", "Original Location");
        }
        else
        {
            lblRedirect.Text = "Restore to: Original Location";
            txtRedirectLocation.Text = "Original Location";
        }
    }
    else
    {
        txtRedirectLocation.Text = strRedirect;
        // Paths longer than 40 characters are cut: a 50-character path shows its first 19
        // characters plus "..." and the full path in the tooltip.
        if (strRedirect.Length > 40)
        {
            if (bLoadCustom)
            {
                lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19) + "...";
            }
            else
            {
                lblRedirect.Text = "Restore to: " + strRedirect.Substring(0, 19) + "...";
            }
            lblRedirect.ToolTipText = strRedirect;
        }
        else if (bLoadCustom)
        {
            lblRedirect.Text = GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect;
        }
        else
        {
            lblRedirect.Text = "Restore to: " + strRedirect;
        }
    }

    AddStatus("");
}

private void cmbDate_SelectedIndexChanged(object sender, EventArgs e)
{
    // Index 0 hides both pickers, index 4 shows a from/to pair, and any other index shows a single
    // "Date:" picker.
    if (cmbDate.SelectedIndex == 0) //If the date option is "All"
    {
        lblDtFrom.Visible = false;
        lblDtTo.Visible = false;
        dtpFrom.Visible = false;
        dtpTo.Visible = false;
        return;
    }

    if (cmbDate.SelectedIndex == 4) // If the date option is "Between"
    {
        lblDtFrom.Visible = true; 
        lblDtTo.Visible = true;
        dtpFrom.Visible = true;
        dtpTo.Visible = true;

        if (bLoadCustom)
        {
            lblDtFrom.Text = GetIniFileString(langfile, "restore", "lblDtFrom", "Date From:");
        }
        else 
        {
            lblDtFrom.Text = "Date From:";
        }

        // Both pickers are reset to the current time whenever the option changes.
        dtpFrom.Text = DateTime.Now.ToString();
        dtpTo.Text = DateTime.Now.ToString();
    }
    else
    {
        lblDtFrom.Visible = true;
        lblDtTo.Visible = false;
        dtpFrom.Visible = true;
        dtpTo.Visible = false;
        if (bLoadCustom)
        {
            lblDtFrom.Text = GetIniFileString(langfile, "restore", "Date", "Date:");
        }
        else 
        {
            lblDtFrom.Text = "Date:";
        }
        dtpFrom.Text = DateTime.Now.ToString();
    }
}

private bool RunRegSvr32(string sFileName, string sFilePath, string sRegSvr32ExePath)
{
    try
    {
        // The path and file name are joined directly, so sFilePath must end with a directory
        // separator; /s suppresses regsvr32 dialogs.
        string strArgs = "/s \"" + sFilePath + sFileName + "\"";

        ProcessStartInfo psi = new ProcessStartInfo(sRegSvr32ExePath, strArgs);
        psi.CreateNoWindow = true;
        psi.RedirectStandardOutput = true;
        psi.UseShellExecute = false;
        if (Environment.OSVersion.Version.Major >= 6)
        {
            psi.Verb = "runas";
        }

        Process proc = Process.Start(psi);
        // This blocks until the process closes its output. The method returns true once the
        // process has started, whatever regsvr32 reports.
        proc.StandardOutput.ReadToEnd();
        return true;
    }
    catch (Exception ex)
    {
        // Start failures are logged at level 0 and reported as false.
        Manager.WriteLog("Excp(RunRegSvr32) - " + ex.Message, 0);
        return false;
    }
}


} // public class RestoreUIControl
} // namespace Restore.UIControls
