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
using diCrSysAPINet;
using Xceed.Zip;

#endregion

namespace Restore.UIControls
{
public partial class RestoreUIControl : UserControl
{
#region Private Fields

#region
private string                      strRedirect           = "";

private ManualResetEvent            mExitEvent            = new ManualResetEvent(false);

private string                      sMsg2                 = "";

public colRestore                   cRestoreList          = new colRestore();

public FileIDEventArgs              fCheckArgs            = new FileIDEventArgs();
#endregion

public colRestore    cColRest = new colRestore();
private frmLoading   fLoading = new frmLoading();
private cCryptoSys   disys    = new cCryptoSys();
private DESBytes.clsDESBytesClass desNEW = new DESBytes.clsDESBytesClass();

#endregion

#region Methods

private void InitializeControls()
{
    this.ftp1 = new Dart.PowerTCP.Ftp.Ftp();
    this.tmrRestore = new System.Windows.Forms.Timer();

    //
    // ftp1
    //
    this.ftp1.ClientDataPort    = "";
    this.ftp1.Connection.DoEvents = false;
    this.ftp1.Editor            = ftp1;
    this.ftp1.Password          = "";
    this.ftp1.Server            = "";
    this.ftp1.Username          = "";
    //
    // tmrRestore
    //
    this.tmrRestore.Tick += new EventHandler(tmrRestore_Tick);
}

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

    Manager.Is64Bit = false;
    RegistryKey regDevLog;
    if (IntPtr.Size == 8)
    {
        // On a 64-bit process the 32-bit client's settings sit under Wow6432Node; this open
        // returns null if the key is absent, and the next line then throws out of the constructor.
        regDevLog = Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Quantum Tech, Inc.\QuadaVio\Settings", false);
        Manager.sDEVLOG = regDevLog.GetValue("DLog", "False").ToString();
        Manager.Is64Bit = true;
    }
    else
    {
        regDevLog = Registry.LocalMachine.OpenSubKey(@"Software\Quantum Tech, Inc.\QuadaVio\Settings", false);
        Manager.sDEVLOG = regDevLog.GetValue("DLog", "False").ToString();
        Manager.Is64Bit = false;
    }

    // This second lookup always reads the key path without Wow6432Node, unlike the DLog lookup
    // above, so in a 64-bit process the two can see different registry views.
    RegistryKey regMachine = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
    RegistryKey regSettings = regMachine.OpenSubKey(@"Software\Quantum Tech, Inc.\QuadaVio\Settings");
    string strLogFolder = AppDomain.CurrentDomain.BaseDirectory;
    int iLogLevel = 0;
    // The retry count starts at 10 here, but a missing DownloadRetryCount value gives 5, and any
    // failure in the block below also forces 5.
    intDownloadRetryCount = 10;

    // Every step in this block, including the culture text, BindDateSearch, BindBackupLocation and
    // CleanUp, is skipped once an earlier registry value is missing, because GetValue returns null
    // and ToString then throws.
    try
    {
        strLogFolder = regSettings.GetValue("LogFolder").ToString();
        iLogLevel = Convert.ToInt32(regSettings.GetValue("LogLevel"));
        intDownloadRetryCount = Convert.ToInt32(regSettings.GetValue("DownloadRetryCount", 5));
        strRedirect = regSettings.GetValue("RestoreFolder").ToString();

        try
        {
            gCulture = regSettings.GetValue("Culture").ToString();
            // Only a culture other than "English US" looks up a language file; bLoadCustom becomes
            // true only when that file exists.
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
        intDBType = Convert.ToInt32(regSettings.GetValue("DBType"));
    }
    catch (Exception)
    {
        intDBType = 0;
    }

    try
    {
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

    // This read is outside any try block, so a missing Culture value throws out of the constructor
    // after the log settings have been read.
    gCulture = regSettings.GetValue("Culture").ToString();
    Manager.DBServer = sDBServer;
    Manager.DBName = sDBDatabase;
    Manager.DBUser = sDBUser;
    Manager.DBPass = sDBPass;
    Manager.DBType = intDBType;
    Manager.DBPath = _DBPath;

    try
    {
        // Manager.VERSION is forced to an empty string rather than null, so later code can use it
        // without a null check.
        Manager.VERSION = GetRegKeyValue(QUADAVIO_VERSION, "client", "");
        if (string.IsNullOrEmpty(Manager.VERSION))
        {
            Manager.VERSION = "";
        }
    }
    catch
    {
    }

    // The suffix uses the invariant culture and runs from month to second, so each start gets its
    // own log file, e.g. 03052024142530.log for 14:25:30 on 5 March 2024, whatever the user's
    // regional settings.
    string strLogSuffix = DateTime.Now.ToString("MMddyyyyHHmmss", CultureInfo.InvariantCulture) + ".log";
    Manager.LogFile = Path.Combine(strLogFolder, "RestoreLog.log_" + strLogSuffix);
    Manager.LogLevel = iLogLevel;
    Manager.WriteLog("WELCOME");
    // The XceedZip DLL is registered on every construction, after Manager.LogFile is set so that
    // the outcome gets logged.
    RegisterXceed();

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
        // Paths longer than 40 characters show only their first 19 characters plus "...", and the
        // full path goes into the tooltip.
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

    // An empty status is added once the labels are set.
    AddStatus("");
}

/// <summary>
/// Constructor used when the control is created with a silent flag and a restore path. It builds
/// only the FTP component and the timer, and does no language, date or location binding.
/// </summary>
public RestoreUIControl(bool bSilent, string strRedirectPath)
{
    try
    {
        InitializeControls();
    }
    catch (Exception)
    {
    }

    bSilentInterface = bSilent;
    RegistryKey regDevLog;
    if (IntPtr.Size == 8)
    {
        regDevLog = Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Quantum Tech, Inc.\QuadaVio\Settings", false);
        Manager.sDEVLOG = regDevLog.GetValue("DLog", "False").ToString();
        Manager.Is64Bit = true;
    }
    else
    {
        regDevLog = Registry.LocalMachine.OpenSubKey(@"Software\Quantum Tech, Inc.\QuadaVio\Settings", false);
        Manager.sDEVLOG = regDevLog.GetValue("DLog", "False").ToString();
        Manager.Is64Bit = false;
    }

    RegistryKey regMachine = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
    RegistryKey regSettings = regMachine.OpenSubKey(@"Software\Quantum Tech, Inc.\QuadaVio\Settings");
    string strLogFolder = AppDomain.CurrentDomain.BaseDirectory;
    int iLogLevel = 0;
    // This constructor starts the retry count at 5, unlike the other constructor, which starts at
    // 10.
    intDownloadRetryCount = 5;

    try
    {
        strLogFolder = regSettings.GetValue("LogFolder").ToString();
        iLogLevel = Convert.ToInt32(regSettings.GetValue("LogLevel"));
        intDownloadRetryCount = Convert.ToInt32(regSettings.GetValue("DownloadRetryCount", 5));
        strRedirect = regSettings.GetValue("RestoreFolder").ToString();
    }
    catch (Exception)
    {
        intDownloadRetryCount = 5;
    }

    try
    {
        intDBType = Convert.ToInt32(regSettings.GetValue("DBType"));
    }
    catch (Exception)
    {
        intDBType = 0;
    }

    try
    {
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

    string strLogSuffix = DateTime.Now.ToString("MMddyyyyHHmmss", CultureInfo.InvariantCulture) + ".log";
    Manager.LogFile = Path.Combine(strLogFolder, "RestoreLog.log_" + strLogSuffix);
    Manager.LogLevel = iLogLevel;
    Manager.WriteLog("Welcome1");
    RegisterXceed();
    // The passed path replaces any RestoreFolder value read from the registry above.
    strRedirect = strRedirectPath;
}

/// <summary>
/// Registers XceedZip.dll through the regsvr32 that matches the process bitness: SysWOW64 with the
/// x86 Common Files folder when Manager.Is64Bit is set, System32 otherwise. Failures are only
/// logged, never thrown.
/// </summary>
private void RegisterXceed()
{
    try
    {
        string strDllFolder;
        string strRegSvr32;

        if (Manager.Is64Bit)
        {
            strDllFolder = @"C:\Program Files (x86)\Common Files\RBS\";
            strRegSvr32 = Environment.GetEnvironmentVariable("windir") + @"\SysWOW64\regsvr32.exe";
        }
        else
        {
            strDllFolder = @"C:\Program Files\Common Files\RBS\";
            strRegSvr32 = Environment.GetEnvironmentVariable("windir") + @"\System32\regsvr32.exe";
        }

        if (File.Exists(strRegSvr32))
        {
            if (RunRegSvr32("XceedZip.dll", strDllFolder, strRegSvr32))
                Manager.WriteLog("XceedZip dll registered successfully.", 0);
            else
                Manager.WriteLog("XceedZip dll registeration failed.", 0);
        }
        else
        {
            Manager.WriteLog("File not exists - " + strRegSvr32, 0);
        }
    }
    catch (Exception ex)
    {
        Manager.WriteLog("Excp(RegisterXceed) - " + ex.Message, 0);
    }
}

/// <summary>
/// Runs regsvr32 silently on the quoted full path. It returns true once the process output has been
/// read to the end, whatever exit code regsvr32 returns, and false only when starting the process
/// throws.
/// </summary>
private bool RunRegSvr32(string sFileName, string sFilePath, string sRegSvr32ExePath)
{
    try
    {
        // sFilePath must end with a backslash, because it is joined to the file name directly,
        // e.g. "/s \"C:\Program Files\Common Files\RBS\XceedZip.dll\"".
        string strArgs = "/s \"" + sFilePath + sFileName + "\"";

        ProcessStartInfo psi = new ProcessStartInfo(sRegSvr32ExePath, strArgs);
        psi.CreateNoWindow = true;
        psi.RedirectStandardOutput = true;
        psi.UseShellExecute = false;
        if (Environment.OSVersion.Version.Major >= 6)
        {
            // Windows ignores the runas verb when UseShellExecute is false, so this does not
            // trigger elevation.
            psi.Verb = "runas";
        }

        Process proc = Process.Start(psi);
        // Reading to the end blocks until regsvr32 closes its output, which keeps registration
        // finished before the constructor continues.
        proc.StandardOutput.ReadToEnd();
        return true;
    }
    catch (Exception ex)
    {
        Manager.WriteLog("Excp(RunRegSvr32) - " + ex.Message, 0);
        return false;
    }
}

#region Events

public event CheckEventHandler Checked // Check event
{
    add
    {
        a += value;
    } 

    remove
    {
        a -= value;
    }
} // public event CheckEventHandler Checked
    
public event SearchEventHandler SearchStarted // Event search started
{
    add
    {
        b += value;
    } 

    remove
    {
        b -= value;
    }
} // public event SearchEventHandler SearchStarted

public event RestoreEventHandler RestoreStarted // Restore event started
{
    add
    {
        d += value;
    } 

    remove
    {
        d -= value;
    }
} // public event RestoreEventHandler RestoreStarted

public event EventHandler Cancelled //Cancel  event
{
    add
    {
        f += value;
    } 

    remove
    {
        f -= value;
    }
} // public event EventHandler Cancelled

public event FileInfoEventHandler FileInfoRequested //FileInfoRequest event
{
    add
    {
        g += value;
    } 

    remove
    {
        g -= value;
    }
} // public event FileInfoEventHandler FileInfoRequested

public event FileRestoreDoneEventHandler FileRestoreFinished //FileRestore event
{
    add
    {
        h += value;
    } 

    remove
    {
        h -= value;
    }
} // public event FileRestoreDoneEventHandler FileRestoreFinished

public event RestoreDoneEventHandler RestoreFinished //RestoreFinished event
{
    add
    {
        i += value;
    } 

    remove
    {
        i -= value;
    }
} // public event RestoreDoneEventHandler RestoreFinished

#endregion

#region Event Invokers

/// <summary>
/// Raises the same handler list as OnRestoreStarted, so RestoreStarted subscribers are also called
/// here.
/// </summary>
protected virtual void OnRestoreLoaded(EventArgs e)//Remote Restoration loaded event
{
    if (d != null) //Invokes when it starts to restore
        d(this,e);
}

protected virtual void OnRestoreStarted(EventArgs e)
{
    if( d != null) // Invokes when it starts to restore
     d(this,e);
}

protected virtual void OnChecked(FileIDEventArgs e)
{
    if( a != null) // Invokes when item checked in the tree view
     a(this,e);
}

protected virtual void OnFileRestoreFinished(FileIDEventArgs e)
{
    if(h != null) // Invokes when item restored
     h(this,e);
}

protected void OnRestoreFinished()
{
    if (i != null) { //Invokes when it finished restoring all items
        // Finished listeners always receive a new empty EventArgs.
        eTemp = new EventArgs();
        i(this,eTemp);
    }
}

protected virtual void onSearchStarted(SelectInfoEventArgs e)
{
    if (b != null) //Invokes when it starts searching items
        b(this,e);
}

protected virtual void OnCancelled(EventArgs e)
{
    if (f != null) //Invokes when the cancel button is clicked
        f(this,e);
}

protected virtual void OnFileInfoRequested(FileEventArgs e)
{
   if (g != null) //Invokes when file info is requested
      g(this, e);
}

#endregion

private void cmbDate_SelectedIndexChanged(object sender, EventArgs e)
{
    // Index 0 hides both date pickers; index 4 shows a from/to range; any other index shows a
    // single date. The indexes must match the order set in BindDateSearch.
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

        // Both pickers reset to now each time the option changes, so earlier picks are lost.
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

private void cmbBackupset_SelectedIndexChanged(object sender, EventArgs e)
{
    // Image and VM backup sets have no NTFS permission data, so both permission checkboxes are
    // hidden for them. The names are compared in lowercase.
    if (cmbBackupset.Text.ToLower() == "full image backup" || cmbBackupset.Text.ToLower() == "vmbackup")
    {
        chkRestorePermissionFile.Visible = false;
        chkShowPermission.Visible = false;
    }
    else 
    {
        chkRestorePermissionFile.Visible = true;
        chkShowPermission.Visible = true;
    }
    
}

private void cmbBackupLocation_SelectedIndexChanged(object sender, EventArgs e)
{
    // The "Have a Disk" text is compared as a fixed English string, so a translated item would not
    // match.
    if(cmbBackupLocation.Text == "Have a Disk")
    {
        if(DialogResult.OK == fldrRestore.ShowDialog())
        {
            Manager.strHaveDiskPath = fldrRestore.SelectedPath;
            lblHaveDiskLocation.Visible = true;
            txtHaveDiskLocation.Visible = true;
            txtHaveDiskLocation.Text = Manager.strHaveDiskPath;
        }
        else
        {
            // When the folder dialog is cancelled, the disk path is cleared so that no stale path
            // is used.
            Manager.strHaveDiskPath = "";
            lblHaveDiskLocation.Visible = false;
            txtHaveDiskLocation.Visible = false;
            txtHaveDiskLocation.Text = "";
        }
    }
    else
    {
        Manager.strHaveDiskPath = "";
        lblHaveDiskLocation.Visible = false;
        txtHaveDiskLocation.Visible = false;
        txtHaveDiskLocation.Text = "";
    }
}

private void chkLatest_CheckedChanged(object sender, EventArgs e)
{
}

private void chkRestorePermissionFile_CheckedChanged(object sender, EventArgs e)
{
    if (chkRestorePermissionFile.Checked)
    {
        if (bLoadCustom)
        {
            // With only an OK button, the box never returns Yes, so neither folder dialog below is
            // shown.
            if (DialogResult.Yes == MessageBox.Show(
                GetIniFileString(langfile, "restore", "NTFSMessage1", "NTFS permissions can only be restored and applied to the original backup location"),
                GetIniFileString(langfile, "restore", "NTFSMessage2", "Restore NTFS Permissions"), MessageBoxButtons.OK, MessageBoxIcon.Question))
            {
                if (DialogResult.OK == fldrRestore.ShowDialog())
                {
                }
            }
        }
        else 
        {
            if (DialogResult.Yes == MessageBox.Show("NTFS permissions can only be restored and applied to the original backup location", "Restore NTFS Permissions", MessageBoxButtons.OK, MessageBoxIcon.Question))
            {
                fldrRestore.ShowDialog();
            }
        }
                // While permissions are restored, changing the location is disabled, because
                // permissions apply only to the original location.
                btnChange.Enabled = false;
                chkShowPermission.Visible = true;
                if (strRedirect != "")
                {
                    UpdateRestoreLocation();
                }
    }
    else
    {
        chkShowPermission.Visible = false;
        btnChange.Enabled = true;
    }
}

private void btnSearch_Click(object sender, EventArgs e)
{
    // Every earlier selection, list and progress entry is cleared before searching, so no results
    // carry over from a previous search.
    Manager.strLPBSID = "";
    this.tvwSelection.Nodes.Clear();
    cRestoreList.Clear();
    this.lblFilesSelected.Text = "";
    this.lblBytesSelected.Text = "";
    this.EProgressGLList.Items.Clear();
    this.RProgressGLList.Items.Clear();

    String sSearchString = txtSearchString.Text;
    this.SearchFiles(sSearchString, 0);

    Manager.isVHDVolumeCompleted = false;
    bBMRItemSelected = false;
    intPluginFiles = 0;
    Manager.RestoreAll = false;

    if (chkRestoreAll.Checked)
    {
        Manager.RestoreAll = true;
    }

    // RestoreClick runs once after the search; with "restore all" checked it runs a second time
    // below, after the selection totals are shown, and then the timer starts the restore.
    RestoreClick(e);

    if (chkRestoreAll.Checked)
    {
        Manager.WriteLog("cRestoreList Count - " + cRestoreList.Count.ToString());
        lblFilesSelected.Text = cRestoreList.Count.ToString();
        lblBytesSelected.Text = Manager.FileSize(cRestoreList.RestoreSize);
        lblStatus.Text = "File(s) selected for restore : " + cRestoreList.Count.ToString() + " file(s).";
        this.Refresh();
        RestoreClick(e);
        tmrRestore.Enabled = true;
        OnRestoreStarted(e);
    }
}

private void btnList_Click(object sender, EventArgs e)
{
    this.tvwSelection.Nodes.Clear();
    cRestoreList.Clear();
    this.lblFilesSelected.Text = "";
    this.lblBytesSelected.Text = "";
    this.EProgressGLList.Items.Clear();
    this.RProgressGLList.Items.Clear();
}

#endregion

} // public class RestoreUIControl
} // namespace Restore.UIControls
