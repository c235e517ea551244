using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using rbManager = Restore.UIControls.Manager;

namespace CalbeZo
{
    /// <summary>
    /// The rest of the catalogue-recovery form: its layout (status text, progress, Cancel), the FTP connection
    /// that it lists the server with, its state and the helpers that its recovery steps call.
    /// </summary>
    public partial class frmEncryptionKey : System.Windows.Forms.Form
    {
        private IContainer components = null;
        private Label lblStatus;
        private ProgressBar pbProgress;
        private Button btnCancel;
        /// <summary>The connection to the backup server; the caller sets its server and logon.</summary>
        public Dart.PowerTCP.Ftp.Ftp ftpClnt;
        /// <summary>The server form whose method choice the typed key is fitted to.</summary>
        private frmMyServer frmMyServer;

        private bool bCancelled = false;
        /// <summary>The user's root folder on the server, where the catalogue folders lie.</summary>
        public string sFTPDirectory = "/";
        /// <summary>True where the server keeps each backup set's catalogues in its own folder (Samba layout).</summary>
        public bool bsNewSambaDR = false;
        private int SambaRetryCNT = 0;
        private string sUnZipFile = null;

        [DllImport("KERNEL32.DLL", EntryPoint = "GetPrivateProfileStringW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, StringBuilder lpReturnedString, int nSize, string lpFileName);

        public frmEncryptionKey(frmMyServer server)
        {
            frmMyServer = server;
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            this.components = new Container();
            this.lblStatus = new Label();
            this.pbProgress = new ProgressBar();
            this.btnCancel = new Button();
            this.ftpClnt = new Dart.PowerTCP.Ftp.Ftp(this.components);
            this.SuspendLayout();
            this.lblStatus.Location = new System.Drawing.Point(12, 12);
            this.lblStatus.Size = new System.Drawing.Size(416, 20);
            this.lblStatus.Name = "lblStatus";
            this.pbProgress.Location = new System.Drawing.Point(12, 40);
            this.pbProgress.Size = new System.Drawing.Size(416, 20);
            this.pbProgress.Name = "pbProgress";
            this.btnCancel.Location = new System.Drawing.Point(353, 72);
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Text = "Cancel";
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            this.ClientSize = new System.Drawing.Size(440, 107);
            this.Controls.Add(this.lblStatus);
            this.Controls.Add(this.pbProgress);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Name = "frmEncryptionKey";
            this.Text = "Recover Catalog";
            this.ResumeLayout(false);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            bCancelled = true;
        }

        private void setDisplayText(string sText)
        {
            lblStatus.Text = sText;
            rbManager.WriteLog(sText, 3);
            Application.DoEvents();
        }

        private int ProgressMax
        {
            get { return pbProgress.Maximum; }
            set
            {
                pbProgress.Value = 0;
                pbProgress.Maximum = value;
            }
        }

        private void IncrementProgress(int iStep)
        {
            pbProgress.Increment(iStep);
            Application.DoEvents();
        }

        /// <summary>Lists the server; null when the listing fails.</summary>
        private Dart.PowerTCP.Ftp.Listing DoFTPListing(string sListSpec)
        {
            try
            {
                return ftpClnt.List(sListSpec, true);
            }
            catch (Exception ex)
            {
                rbManager.WriteLog("Error in DoFTPListing(" + sListSpec + "): " + ex.Message, 0);
                return null;
            }
        }

        /// <summary>Lists the server as a Samba share answers it, trying up to three times; null when all fail.</summary>
        private Dart.PowerTCP.Ftp.Listing DoFTPListing_New(string sListSpec)
        {
            while (true)
            {
                try
                {
                    return ftpClnt.List(sListSpec, true);
                }
                catch (Exception ex)
                {
                    rbManager.WriteLog("Error in DoFTPListing_New(" + sListSpec + "), try " + (SambaRetryCNT + 1) + ": " + ex.Message, 0);
                    if (++SambaRetryCNT >= 3)
                        return null;
                }
            }
        }

        private void zEvents_ByteProgression(object sender, Xceed.FileSystem.ByteProgressionEventArgs e)
        {
            Application.DoEvents();
        }

        private void zEvents_ItemProgression(object sender, Xceed.FileSystem.ItemProgressionEventArgs e)
        {
            if (e.TargetItem != null)
                setDisplayText("Decompressing " + e.TargetItem.Name + " ...");
        }

        private void zEvents_ItemException(object sender, Xceed.FileSystem.ItemExceptionEventArgs e)
        {
            // A read-only catalogue in the way is made writable and the item is tried again.
            if (e.Exception is Xceed.FileSystem.ItemIsReadOnlyException)
            {
                e.TargetItem.Attributes &= ~System.IO.FileAttributes.ReadOnly;
                e.Action = Xceed.FileSystem.ItemExceptionAction.Retry;
            }
            rbManager.WriteLog("Error in decompress - ItemException, Exception: " + e.Exception.Message, 0);
        }
    }
}
