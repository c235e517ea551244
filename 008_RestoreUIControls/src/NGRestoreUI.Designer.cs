using System.Windows.Forms;

namespace Restore.UIControls
{
    public partial class NGRestoreUI : System.Windows.Forms.UserControl
    {
        private LinkLabel lblFilesnotRestored;
        private Label lblBytesRestored;
        private Timer tmrRestore;
        private Label lblBytesSelected;
        private CheckBox chkLatest;
        private FolderBrowserDialog fldrRestore;
        private CheckBox chkRestorePermissionFile;
        private Label txtRedirectLocation;
        private ComboBox cmbBackupset;
        internal Button btnSearch;
        private Label lblFilesRestored;
        private Label lblFilesSelected;
        private Label lblNotRestored;
        private Label lblRestored;
        internal Button btnRestore;
    }
}
