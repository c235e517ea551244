/*
 * Builds the backup progress window, with one row each for the selected, prepared and transferred
 * stages, plus an overall progress line, a close-on-finish checkbox, pause and cancel buttons and
 * a status strip. Each row holds a file count, a byte count, a progress bar and a percent label.
 * All seven timers are created inside components, so Dispose frees them with the form.
 */
using System.Windows.Forms;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        /// <summary>
        /// Owns the timers, so disposing it stops and releases them together.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label lblBackupSetName;
        private System.Windows.Forms.Label lblFileSelected;
        private System.Windows.Forms.Label lblBytesSelected;
        private System.Windows.Forms.ProgressBar pgBarScanning;
        private System.Windows.Forms.Label lblFileSelectedPerct;
        private System.Windows.Forms.Label lblFilePrepared;
        private System.Windows.Forms.Label lblBytesPrepared;
        private System.Windows.Forms.ProgressBar pgBarPrepared;
        private System.Windows.Forms.Label lblFilePreparedPerct;
        private System.Windows.Forms.Label lblFileTransferred;
        private System.Windows.Forms.Label lblBytesTransferred;
        private System.Windows.Forms.ProgressBar pgBarTransferred;
        private System.Windows.Forms.Label lblFileTransferredPerct;
        private System.Windows.Forms.Label lblProgress;
        private System.Windows.Forms.ProgressBar progressBar;
        private System.Windows.Forms.CheckBox chkCloseBackupFinish;
        private System.Windows.Forms.Button btnPause;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Timer tmrStartScan;
        private System.Windows.Forms.Timer tmr_Progress;
        private System.Windows.Forms.Timer tmrTransfer;
        private System.Windows.Forms.Timer tmrPrep;
        private System.Windows.Forms.Timer tmrSynch;
        private System.Windows.Forms.Timer tmrExeExists;
        private System.Windows.Forms.Timer tmrCheckTempDirectory;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatuslblBackup;

        /// <summary>
        /// tmrPrep is the only timer created enabled. It ticks every 1000 ms on the UI thread once
        /// the form is shown.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lblBackupSetName = new System.Windows.Forms.Label { Name = "lblBackupSetName", Location = new System.Drawing.Point(12, 12), Size = new System.Drawing.Size(360, 20), Text = "" };
            var lblSelectedCaption = new System.Windows.Forms.Label { Location = new System.Drawing.Point(12, 48), Size = new System.Drawing.Size(80, 20), Text = "Selected" };
            this.lblFileSelected = new System.Windows.Forms.Label { Name = "lblFileSelected", Location = new System.Drawing.Point(95, 48), Size = new System.Drawing.Size(70, 20), Text = "0" };
            this.lblBytesSelected = new System.Windows.Forms.Label { Name = "lblBytesSelected", Location = new System.Drawing.Point(170, 48), Size = new System.Drawing.Size(90, 20), Text = "0.0 bytes" };
            this.pgBarScanning = new System.Windows.Forms.ProgressBar { Name = "pgBarScanning", Location = new System.Drawing.Point(265, 48), Size = new System.Drawing.Size(160, 18) };
            this.lblFileSelectedPerct = new System.Windows.Forms.Label { Name = "lblFileSelectedPerct", Location = new System.Drawing.Point(430, 48), Size = new System.Drawing.Size(50, 20), Text = "0%" };
            var lblPreparedCaption = new System.Windows.Forms.Label { Location = new System.Drawing.Point(12, 84), Size = new System.Drawing.Size(80, 20), Text = "Prepared" };
            this.lblFilePrepared = new System.Windows.Forms.Label { Name = "lblFilePrepared", Location = new System.Drawing.Point(95, 84), Size = new System.Drawing.Size(70, 20), Text = "0" };
            this.lblBytesPrepared = new System.Windows.Forms.Label { Name = "lblBytesPrepared", Location = new System.Drawing.Point(170, 84), Size = new System.Drawing.Size(90, 20), Text = "0.0 bytes" };
            this.pgBarPrepared = new System.Windows.Forms.ProgressBar { Name = "pgBarPrepared", Location = new System.Drawing.Point(265, 84), Size = new System.Drawing.Size(160, 18) };
            this.lblFilePreparedPerct = new System.Windows.Forms.Label { Name = "lblFilePreparedPerct", Location = new System.Drawing.Point(430, 84), Size = new System.Drawing.Size(50, 20), Text = "0%" };
            var lblTransferredCaption = new System.Windows.Forms.Label { Location = new System.Drawing.Point(12, 120), Size = new System.Drawing.Size(80, 20), Text = "Transferred" };
            this.lblFileTransferred = new System.Windows.Forms.Label { Name = "lblFileTransferred", Location = new System.Drawing.Point(95, 120), Size = new System.Drawing.Size(70, 20), Text = "0" };
            this.lblBytesTransferred = new System.Windows.Forms.Label { Name = "lblBytesTransferred", Location = new System.Drawing.Point(170, 120), Size = new System.Drawing.Size(90, 20), Text = "0.0 bytes" };
            this.pgBarTransferred = new System.Windows.Forms.ProgressBar { Name = "pgBarTransferred", Location = new System.Drawing.Point(265, 120), Size = new System.Drawing.Size(160, 18) };
            this.lblFileTransferredPerct = new System.Windows.Forms.Label { Name = "lblFileTransferredPerct", Location = new System.Drawing.Point(430, 120), Size = new System.Drawing.Size(50, 20), Text = "0%" };
            this.lblProgress = new System.Windows.Forms.Label { Name = "lblProgress", Location = new System.Drawing.Point(12, 156), Size = new System.Drawing.Size(470, 20), Text = "" };
            this.progressBar = new System.Windows.Forms.ProgressBar { Name = "progressBar", Location = new System.Drawing.Point(12, 180), Size = new System.Drawing.Size(470, 14) };
            this.chkCloseBackupFinish = new System.Windows.Forms.CheckBox { Name = "chkCloseBackupFinish", Location = new System.Drawing.Point(12, 204), Size = new System.Drawing.Size(260, 22), Text = "Close when the backup finishes" };
            this.btnPause = new System.Windows.Forms.Button { Name = "btnPause", Location = new System.Drawing.Point(300, 202), Size = new System.Drawing.Size(88, 26), Text = "Pause" };
            this.btnPause.Click += new System.EventHandler(this.btnPause_Click);
            this.btnCancel = new System.Windows.Forms.Button { Name = "btnCancel", Location = new System.Drawing.Point(392, 202), Size = new System.Drawing.Size(88, 26), Text = "Cancel" };
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            this.tmrStartScan = new System.Windows.Forms.Timer(this.components) { Interval = 1000 };
            this.tmrStartScan.Tick += new System.EventHandler(this.tmrStartScan_Tick);
            this.tmr_Progress = new System.Windows.Forms.Timer(this.components) { Interval = 500 };
            this.tmr_Progress.Tick += new System.EventHandler(this.tmr_Progress_Tick);
            this.tmrTransfer = new System.Windows.Forms.Timer(this.components) { Interval = 1000 };
            this.tmrTransfer.Tick += new System.EventHandler(this.tmrTransfer_Tick);
            this.tmrPrep = new System.Windows.Forms.Timer(this.components) { Interval = 1000, Enabled = true };
            this.tmrPrep.Tick += new System.EventHandler(this.tmrPrep_Tick);
            this.tmrSynch = new System.Windows.Forms.Timer(this.components) { Interval = 1000 };
            this.tmrSynch.Tick += new System.EventHandler(this.tmrSynch_Tick);
            this.tmrExeExists = new System.Windows.Forms.Timer(this.components) { Interval = 1000 };
            this.tmrCheckTempDirectory = new System.Windows.Forms.Timer(this.components) { Interval = 5000 };
            this.tmrCheckTempDirectory.Tick += new System.EventHandler(this.tmrCheckTempDirectory_Tick);
            this.toolStripStatuslblBackup = new System.Windows.Forms.ToolStripStatusLabel { Name = "toolStripStatuslblBackup", Text = "" };
            this.statusStrip1 = new System.Windows.Forms.StatusStrip { Name = "statusStrip1" };
            this.statusStrip1.Items.Add(this.toolStripStatuslblBackup);
            this.SuspendLayout();
            this.Controls.Add(this.lblBackupSetName);
            this.Controls.Add(lblSelectedCaption);
            this.Controls.Add(this.lblFileSelected);
            this.Controls.Add(this.lblBytesSelected);
            this.Controls.Add(this.pgBarScanning);
            this.Controls.Add(this.lblFileSelectedPerct);
            this.Controls.Add(lblPreparedCaption);
            this.Controls.Add(this.lblFilePrepared);
            this.Controls.Add(this.lblBytesPrepared);
            this.Controls.Add(this.pgBarPrepared);
            this.Controls.Add(this.lblFilePreparedPerct);
            this.Controls.Add(lblTransferredCaption);
            this.Controls.Add(this.lblFileTransferred);
            this.Controls.Add(this.lblBytesTransferred);
            this.Controls.Add(this.pgBarTransferred);
            this.Controls.Add(this.lblFileTransferredPerct);
            this.Controls.Add(this.lblProgress);
            this.Controls.Add(this.progressBar);
            this.Controls.Add(this.chkCloseBackupFinish);
            this.Controls.Add(this.btnPause);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.statusStrip1);
            this.ClientSize = new System.Drawing.Size(494, 262);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "frmBackupProgress";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Backup Progress";
            this.Load += new System.EventHandler(this.frmBackupProgress_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmBackupProgress_FormClosing);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        protected override void Dispose(bool disposing)
        {
            // components is null only when InitializeComponent never ran.
            if (disposing && components != null) components.Dispose();
            base.Dispose(disposing);
        }
    }
}
