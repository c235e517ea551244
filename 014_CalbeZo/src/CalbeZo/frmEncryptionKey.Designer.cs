using System.Runtime.InteropServices;
using System.Text;
using Xceed.FileSystem;

namespace CalbeZo
{
    /// <summary>
    /// What the recovery steps of frmEncryptionKey use and its piece does not hold. Nothing opens the form (it comes
    /// from another version, with no constructor or handler), so this is only what those steps need to compile.
    /// </summary>
    public partial class frmEncryptionKey : System.Windows.Forms.Form
    {
        private Dart.PowerTCP.Ftp.Ftp ftpClnt;
        private frmMyServer frmMyServer;
        private bool bCancelled, bsNewSambaDR;
        private string sFTPDirectory, sUnZipFile;
        private int SambaRetryCNT;

        private int ProgressMax { get; set; }

        [DllImport("KERNEL32.DLL", EntryPoint = "GetPrivateProfileStringW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, StringBuilder lpReturnedString, int nSize, string lpFileName);

        private Dart.PowerTCP.Ftp.Listing DoFTPListing(string sListSpec) => ftpClnt.List(sListSpec, true);
        private Dart.PowerTCP.Ftp.Listing DoFTPListing_New(string sListSpec) => ftpClnt.List(sListSpec, true);
        private void setDisplayText(string sText) { }
        private void IncrementProgress(int iStep) { }
        private void zEvents_ByteProgression(object sender, ByteProgressionEventArgs e) { }
        private void zEvents_ItemProgression(object sender, ItemProgressionEventArgs e) { }
        private void zEvents_ItemException(object sender, ItemExceptionEventArgs e) { }
    }
}
