// Stand-in for the maker's BMR (bare-metal recovery / volume image) library. Imaging a volume is
// a host program's work (rdll.exe) that does not exist here: BackupProcess starts the imaging
// program the settings name and returns its exit code, or -1 when it cannot be started; the
// image's progress then comes from the program's status ini, as the caller reads it.
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace rbsBMR
{
    public class BMRAction
    {
        public int BackupProcess(string sExePath, string sSourceVolume, string sImageFile, string sImageType, string sPartitioning, string sMode)
        {
            if (string.IsNullOrEmpty(sExePath) || !File.Exists(sExePath)) return -1;
            try
            {
                ProcessStartInfo psi = new ProcessStartInfo(sExePath, "-backup \"" + sSourceVolume + "\" \"" + sImageFile + "\" " + sImageType + " " + sPartitioning + " " + sMode);
                psi.UseShellExecute = false;
                using (Process p = Process.Start(psi))
                {
                    p.WaitForExit();
                    return p.ExitCode;
                }
            }
            catch (System.Exception)
            {
                return -1;
            }
        }
    }

    public class clsDiskInfoEx
    {
        /// <summary>One entry a fixed drive: "drive=label=type=format=size".</summary>
        public string[] GetAllLocalDrives()
        {
            List<string> drives = new List<string>();
            foreach (DriveInfo d in DriveInfo.GetDrives())
            {
                try
                {
                    if (d.DriveType != DriveType.Fixed || !d.IsReady) continue;
                    drives.Add(d.Name + "=" + d.VolumeLabel + "=" + d.DriveType + "=" + d.DriveFormat + "=" + d.TotalSize);
                }
                catch (System.Exception)
                {
                }
            }
            return drives.ToArray();
        }
    }
}
