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


} // public class RestoreUIControl
} // namespace Restore.UIControls
