/*
 * Builds the restore control's layout: a horizontal split with selection tree, file grid and
 * search controls above, and progress tabs with a status strip below.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using Dart.PowerTCP.Ftp;

using GlacialComponents.Controls;
using VssLibrary;

namespace Restore.UIControls
{
    public partial class RestoreUIControl : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// Layout is suspended and the navigator and grid are held in BeginInit until all
        /// properties and event handlers are set, then resumed together.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RestoreUIControl));
            this.imlList = new System.Windows.Forms.ImageList(this.components);
            this.tmrRestore = new System.Windows.Forms.Timer(this.components);
            this.fldrRestore = new System.Windows.Forms.FolderBrowserDialog();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.ftp1 = new Dart.PowerTCP.Ftp.Ftp(this.components);
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.lblStatus = new System.Windows.Forms.ToolStripStatusLabel();
            this.lblRedirect = new System.Windows.Forms.ToolStripStatusLabel();
            this.lblRedirectAction = new System.Windows.Forms.ToolStripStatusLabel();
            this.tabProgress = new System.Windows.Forms.TabControl();
            this.tabFileProgress = new System.Windows.Forms.TabPage();
            this.ProgressGLList = new GlacialComponents.Controls.GlacialList();
            this.tabRestoreProgress = new System.Windows.Forms.TabPage();
            this.RProgressGLList = new GlacialComponents.Controls.GlacialList();
            this.tabErrorProgress = new System.Windows.Forms.TabPage();
            this.EProgressGLList = new GlacialComponents.Controls.GlacialList();
            this.HorzsplitContainer = new System.Windows.Forms.SplitContainer();
            this.tvwSelection = new System.Windows.Forms.TreeView();
            this.lblDate = new System.Windows.Forms.Label();
            this.lblBackupLocation = new System.Windows.Forms.Label();
            this.cmbDate = new System.Windows.Forms.ComboBox();
            this.lblbackupset = new System.Windows.Forms.Label();
            this.cmbBackupLocation = new System.Windows.Forms.ComboBox();
            this.cmbBackupset = new System.Windows.Forms.ComboBox();
            this.btnAdd = new System.Windows.Forms.Button();
            this.btnSearch = new System.Windows.Forms.Button();
            this.lblStatusMessage = new System.Windows.Forms.Label();
            this.lblSearchFile = new System.Windows.Forms.Label();
            this.txtSearchFile = new System.Windows.Forms.TextBox();
            this.bindingNavigator1 = new System.Windows.Forms.BindingNavigator(this.components);
            this.bindingNavigatorCountItem = new System.Windows.Forms.ToolStripLabel();
            this.bindingNavigatorMoveFirstItem = new System.Windows.Forms.ToolStripButton();
            this.bindingNavigatorMovePreviousItem = new System.Windows.Forms.ToolStripButton();
            this.bindingNavigatorSeparator = new System.Windows.Forms.ToolStripSeparator();
            this.bindingNavigatorPositionItem = new System.Windows.Forms.ToolStripTextBox();
            this.bindingNavigatorSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.bindingNavigatorMoveNextItem = new System.Windows.Forms.ToolStripButton();
            this.bindingNavigatorMoveLastItem = new System.Windows.Forms.ToolStripButton();
            this.sgFiles = new SuperGrid();
            this.btnRestore = new System.Windows.Forms.Button();
            this.txtRedirectLocation = new System.Windows.Forms.TextBox();
            this.txtHaveDiskLocation = new System.Windows.Forms.TextBox();
            this.lblHaveDiskLocation = new System.Windows.Forms.Label();
            this.lblFilesSelected = new System.Windows.Forms.Label();
            this.lblBytesSelected = new System.Windows.Forms.Label();
            this.lblDBytesSelected = new System.Windows.Forms.Label();
            this.lblDFilesSelected = new System.Windows.Forms.Label();
            this.dtpTo = new System.Windows.Forms.DateTimePicker();
            this.dtpFrom = new System.Windows.Forms.DateTimePicker();
            this.txtSearchString = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.btnList = new System.Windows.Forms.Button();
            this.btnChange = new System.Windows.Forms.Button();
            this.chkRestoreAll = new System.Windows.Forms.CheckBox();
            this.chkShowPermission = new System.Windows.Forms.CheckBox();
            this.chkRestorePermissionFile = new System.Windows.Forms.CheckBox();
            this.chkLatest = new System.Windows.Forms.CheckBox();
            this.lblDtTo = new System.Windows.Forms.Label();
            this.lblDtFrom = new System.Windows.Forms.Label();
            this.lblSearch = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.tmrRetryRestore = new System.Windows.Forms.Timer(this.components);
            this.UICrashHandler = new System.ComponentModel.BackgroundWorker();
            this.statusStrip1.SuspendLayout();
            this.tabProgress.SuspendLayout();
            this.tabFileProgress.SuspendLayout();
            this.tabRestoreProgress.SuspendLayout();
            this.tabErrorProgress.SuspendLayout();
            this.HorzsplitContainer.Panel1.SuspendLayout();
            this.HorzsplitContainer.Panel2.SuspendLayout();
            this.HorzsplitContainer.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.bindingNavigator1)).BeginInit();
            this.bindingNavigator1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.sgFiles)).BeginInit();
            this.SuspendLayout();
            // 
            // imlList
            // 
            this.imlList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imlList.ImageStream")));
            this.imlList.TransparentColor = System.Drawing.Color.Transparent;
            this.imlList.Images.SetKeyName(0, "");
            this.imlList.Images.SetKeyName(1, "");
            this.imlList.Images.SetKeyName(2, "");
            this.imlList.Images.SetKeyName(3, "");
            this.imlList.Images.SetKeyName(4, "");
            this.imlList.Images.SetKeyName(5, "");
            this.imlList.Images.SetKeyName(6, "");
            this.imlList.Images.SetKeyName(7, "");
            this.imlList.Images.SetKeyName(8, "");
            this.imlList.Images.SetKeyName(9, "");
            this.imlList.Images.SetKeyName(10, "");
            this.imlList.Images.SetKeyName(11, "");
            this.imlList.Images.SetKeyName(12, "file.jpg");
            this.imlList.Images.SetKeyName(13, "lanrero.ico");
            this.imlList.Images.SetKeyName(14, "SPOffice16.ico");
            // 
            // tmrRestore
            // 
            this.tmrRestore.Tick += new System.EventHandler(this.tmrRestore_Tick);
            // 
            // fldrRestore
            // 
            this.fldrRestore.ShowNewFolderButton = false;
            // 
            // ftp1
            // 
            this.ftp1.ClientDataPort = "";
            this.ftp1.Connection.DoEvents = false;
            this.ftp1.Editor = this.ftp1;
            this.ftp1.Password = "";
            this.ftp1.Server = "";
            this.ftp1.Username = "";
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.lblStatus,
            this.lblRedirect,
            this.lblRedirectAction});
            this.statusStrip1.Location = new System.Drawing.Point(0, 166);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(1087, 22);
            this.statusStrip1.TabIndex = 0;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // lblStatus
            // 
            this.lblStatus.BackColor = System.Drawing.SystemColors.ScrollBar;
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new System.Drawing.Size(1056, 17);
            this.lblStatus.Spring = true;
            this.lblStatus.Text = "toolStripStatusLabel1";
            this.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblRedirect
            // 
            this.lblRedirect.BackColor = System.Drawing.SystemColors.ScrollBar;
            this.lblRedirect.ForeColor = System.Drawing.Color.Teal;
            this.lblRedirect.Name = "lblRedirect";
            this.lblRedirect.Size = new System.Drawing.Size(0, 17);
            this.lblRedirect.Click += new System.EventHandler(this.lblRedirect_Click);
            // 
            // lblRedirectAction
            // 
            this.lblRedirectAction.BackColor = System.Drawing.SystemColors.ScrollBar;
            this.lblRedirectAction.ForeColor = System.Drawing.Color.Black;
            this.lblRedirectAction.Name = "lblRedirectAction";
            this.lblRedirectAction.Size = new System.Drawing.Size(16, 17);
            this.lblRedirectAction.Text = "...";
            this.lblRedirectAction.Click += new System.EventHandler(this.lblRedirectAction_Click);
            // 
            // tabProgress
            // 
            this.tabProgress.Alignment = System.Windows.Forms.TabAlignment.Bottom;
            this.tabProgress.Controls.Add(this.tabFileProgress);
            this.tabProgress.Controls.Add(this.tabRestoreProgress);
            this.tabProgress.Controls.Add(this.tabErrorProgress);
            this.tabProgress.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabProgress.Location = new System.Drawing.Point(0, 0);
            this.tabProgress.Name = "tabProgress";
            this.tabProgress.SelectedIndex = 0;
            this.tabProgress.Size = new System.Drawing.Size(1087, 166);
            this.tabProgress.TabIndex = 1;
            // 
            // tabFileProgress
            // 
            this.tabFileProgress.Controls.Add(this.ProgressGLList);
            this.tabFileProgress.Location = new System.Drawing.Point(4, 4);
            this.tabFileProgress.Name = "tabFileProgress";
            this.tabFileProgress.Padding = new System.Windows.Forms.Padding(3);
            this.tabFileProgress.Size = new System.Drawing.Size(1079, 140);
            this.tabFileProgress.TabIndex = 0;
            this.tabFileProgress.Text = "File Progress";
            this.tabFileProgress.UseVisualStyleBackColor = true;
            // 
            // ProgressGLList
            // 
            this.ProgressGLList.AllowColumnResize = true;
            this.ProgressGLList.AllowMultiselect = false;
            this.ProgressGLList.AlternateBackground = System.Drawing.Color.DarkGreen;
            this.ProgressGLList.AlternatingColors = false;
            this.ProgressGLList.AutoHeight = true;
            this.ProgressGLList.BackColor = System.Drawing.SystemColors.ControlLightLight;
            this.ProgressGLList.BackgroundStretchToFit = true;
            this.ProgressGLList.ControlStyle = GlacialComponents.Controls.GLControlStyles.Normal;
            this.ProgressGLList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ProgressGLList.FullRowSelect = true;
            this.ProgressGLList.GridColor = System.Drawing.Color.LightGray;
            this.ProgressGLList.GridLines = GlacialComponents.Controls.GLGridLines.gridBoth;
            this.ProgressGLList.GridLineStyle = GlacialComponents.Controls.GLGridLineStyles.gridSolid;
            this.ProgressGLList.GridTypes = GlacialComponents.Controls.GLGridTypes.gridOnExists;
            this.ProgressGLList.HeaderHeight = 22;
            this.ProgressGLList.HeaderVisible = true;
            this.ProgressGLList.HeaderWordWrap = false;
            this.ProgressGLList.HotColumnTracking = false;
            this.ProgressGLList.HotItemTracking = false;
            this.ProgressGLList.HotTrackingColor = System.Drawing.Color.LightGray;
            this.ProgressGLList.HoverEvents = false;
            this.ProgressGLList.HoverTime = 1;
            this.ProgressGLList.ImageList = null;
            this.ProgressGLList.ItemHeight = 18;
            this.ProgressGLList.ItemWordWrap = false;
            this.ProgressGLList.Location = new System.Drawing.Point(3, 3);
            this.ProgressGLList.Name = "ProgressGLList";
            this.ProgressGLList.Selectable = true;
            this.ProgressGLList.SelectedTextColor = System.Drawing.Color.White;
            this.ProgressGLList.SelectionColor = System.Drawing.Color.DarkBlue;
            this.ProgressGLList.ShowBorder = true;
            this.ProgressGLList.ShowFocusRect = false;
            this.ProgressGLList.Size = new System.Drawing.Size(1073, 134);
            this.ProgressGLList.SortType = GlacialComponents.Controls.SortTypes.InsertionSort;
            this.ProgressGLList.SuperFlatHeaderColor = System.Drawing.Color.White;
            this.ProgressGLList.TabIndex = 1;
            this.ProgressGLList.Text = "glacialList1";
            this.ProgressGLList.Click += new System.EventHandler(this.ProgressGLList_Click);
            // 
            // tabRestoreProgress
            // 
            this.tabRestoreProgress.BackColor = System.Drawing.Color.Transparent;
            this.tabRestoreProgress.Controls.Add(this.RProgressGLList);
            this.tabRestoreProgress.Location = new System.Drawing.Point(4, 4);
            this.tabRestoreProgress.Name = "tabRestoreProgress";
            this.tabRestoreProgress.Padding = new System.Windows.Forms.Padding(3);
            this.tabRestoreProgress.Size = new System.Drawing.Size(1079, 140);
            this.tabRestoreProgress.TabIndex = 1;
            this.tabRestoreProgress.Text = "Restore Progress";
            this.tabRestoreProgress.UseVisualStyleBackColor = true;
            // 
            // RProgressGLList
            // 
            this.RProgressGLList.AllowColumnResize = true;
            this.RProgressGLList.AllowMultiselect = false;
            this.RProgressGLList.AlternateBackground = System.Drawing.Color.DarkGreen;
            this.RProgressGLList.AlternatingColors = false;
            this.RProgressGLList.AutoHeight = true;
            this.RProgressGLList.BackColor = System.Drawing.SystemColors.ControlLightLight;
            this.RProgressGLList.BackgroundStretchToFit = true;
            this.RProgressGLList.ControlStyle = GlacialComponents.Controls.GLControlStyles.Normal;
            this.RProgressGLList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.RProgressGLList.FullRowSelect = true;
            this.RProgressGLList.GridColor = System.Drawing.Color.LightGray;
            this.RProgressGLList.GridLines = GlacialComponents.Controls.GLGridLines.gridBoth;
            this.RProgressGLList.GridLineStyle = GlacialComponents.Controls.GLGridLineStyles.gridSolid;
            this.RProgressGLList.GridTypes = GlacialComponents.Controls.GLGridTypes.gridOnExists;
            this.RProgressGLList.HeaderHeight = 22;
            this.RProgressGLList.HeaderVisible = true;
            this.RProgressGLList.HeaderWordWrap = false;
            this.RProgressGLList.HotColumnTracking = false;
            this.RProgressGLList.HotItemTracking = false;
            this.RProgressGLList.HotTrackingColor = System.Drawing.Color.LightGray;
            this.RProgressGLList.HoverEvents = false;
            this.RProgressGLList.HoverTime = 1;
            this.RProgressGLList.ImageList = null;
            this.RProgressGLList.ItemHeight = 18;
            this.RProgressGLList.ItemWordWrap = false;
            this.RProgressGLList.Location = new System.Drawing.Point(3, 3);
            this.RProgressGLList.Name = "RProgressGLList";
            this.RProgressGLList.Selectable = true;
            this.RProgressGLList.SelectedTextColor = System.Drawing.Color.White;
            this.RProgressGLList.SelectionColor = System.Drawing.Color.DarkBlue;
            this.RProgressGLList.ShowBorder = true;
            this.RProgressGLList.ShowFocusRect = false;
            this.RProgressGLList.Size = new System.Drawing.Size(1073, 134);
            this.RProgressGLList.SortType = GlacialComponents.Controls.SortTypes.InsertionSort;
            this.RProgressGLList.SuperFlatHeaderColor = System.Drawing.Color.White;
            this.RProgressGLList.TabIndex = 2;
            this.RProgressGLList.Text = "glacialList1";
            // 
            // tabErrorProgress
            // 
            this.tabErrorProgress.BackColor = System.Drawing.Color.Transparent;
            this.tabErrorProgress.Controls.Add(this.EProgressGLList);
            this.tabErrorProgress.Location = new System.Drawing.Point(4, 4);
            this.tabErrorProgress.Name = "tabErrorProgress";
            this.tabErrorProgress.Padding = new System.Windows.Forms.Padding(3);
            this.tabErrorProgress.Size = new System.Drawing.Size(1079, 140);
            this.tabErrorProgress.TabIndex = 2;
            this.tabErrorProgress.Text = "Errors";
            this.tabErrorProgress.UseVisualStyleBackColor = true;
            // 
            // EProgressGLList
            // 
            this.EProgressGLList.AllowColumnResize = true;
            this.EProgressGLList.AllowMultiselect = false;
            this.EProgressGLList.AlternateBackground = System.Drawing.Color.DarkGreen;
            this.EProgressGLList.AlternatingColors = false;
            this.EProgressGLList.AutoHeight = true;
            this.EProgressGLList.BackColor = System.Drawing.SystemColors.ControlLightLight;
            this.EProgressGLList.BackgroundStretchToFit = true;
            this.EProgressGLList.ControlStyle = GlacialComponents.Controls.GLControlStyles.Normal;
            this.EProgressGLList.Dock = System.Windows.Forms.DockStyle.Fill;
            this.EProgressGLList.FullRowSelect = true;
            this.EProgressGLList.GridColor = System.Drawing.Color.LightGray;
            this.EProgressGLList.GridLines = GlacialComponents.Controls.GLGridLines.gridBoth;
            this.EProgressGLList.GridLineStyle = GlacialComponents.Controls.GLGridLineStyles.gridSolid;
            this.EProgressGLList.GridTypes = GlacialComponents.Controls.GLGridTypes.gridOnExists;
            this.EProgressGLList.HeaderHeight = 22;
            this.EProgressGLList.HeaderVisible = true;
            this.EProgressGLList.HeaderWordWrap = false;
            this.EProgressGLList.HotColumnTracking = false;
            this.EProgressGLList.HotItemTracking = false;
            this.EProgressGLList.HotTrackingColor = System.Drawing.Color.LightGray;
            this.EProgressGLList.HoverEvents = false;
            this.EProgressGLList.HoverTime = 1;
            this.EProgressGLList.ImageList = null;
            this.EProgressGLList.ItemHeight = 18;
            this.EProgressGLList.ItemWordWrap = false;
            this.EProgressGLList.Location = new System.Drawing.Point(3, 3);
            this.EProgressGLList.Name = "EProgressGLList";
            this.EProgressGLList.Selectable = true;
            this.EProgressGLList.SelectedTextColor = System.Drawing.Color.White;
            this.EProgressGLList.SelectionColor = System.Drawing.Color.DarkBlue;
            this.EProgressGLList.ShowBorder = true;
            this.EProgressGLList.ShowFocusRect = false;
            this.EProgressGLList.Size = new System.Drawing.Size(1073, 134);
            this.EProgressGLList.SortType = GlacialComponents.Controls.SortTypes.InsertionSort;
            this.EProgressGLList.SuperFlatHeaderColor = System.Drawing.Color.White;
            this.EProgressGLList.TabIndex = 2;
            this.EProgressGLList.Text = "glacialList1";
            // 
            // HorzsplitContainer
            // 
            this.HorzsplitContainer.BackColor = System.Drawing.SystemColors.ControlLight;
            this.HorzsplitContainer.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.HorzsplitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.HorzsplitContainer.Location = new System.Drawing.Point(0, 0);
            this.HorzsplitContainer.Name = "HorzsplitContainer";
            this.HorzsplitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // HorzsplitContainer.Panel1
            // 
            this.HorzsplitContainer.Panel1.Controls.Add(this.tvwSelection);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblDate);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblBackupLocation);
            this.HorzsplitContainer.Panel1.Controls.Add(this.cmbDate);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblbackupset);
            this.HorzsplitContainer.Panel1.Controls.Add(this.cmbBackupLocation);
            this.HorzsplitContainer.Panel1.Controls.Add(this.cmbBackupset);
            this.HorzsplitContainer.Panel1.Controls.Add(this.btnAdd);
            this.HorzsplitContainer.Panel1.Controls.Add(this.btnSearch);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblStatusMessage);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblSearchFile);
            this.HorzsplitContainer.Panel1.Controls.Add(this.txtSearchFile);
            this.HorzsplitContainer.Panel1.Controls.Add(this.sgFiles);
            this.HorzsplitContainer.Panel1.Controls.Add(this.bindingNavigator1);
            this.HorzsplitContainer.Panel1.Controls.Add(this.btnRestore);
            this.HorzsplitContainer.Panel1.Controls.Add(this.txtRedirectLocation);
            this.HorzsplitContainer.Panel1.Controls.Add(this.txtHaveDiskLocation);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblHaveDiskLocation);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblFilesSelected);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblBytesSelected);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblDBytesSelected);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblDFilesSelected);
            this.HorzsplitContainer.Panel1.Controls.Add(this.dtpTo);
            this.HorzsplitContainer.Panel1.Controls.Add(this.dtpFrom);
            this.HorzsplitContainer.Panel1.Controls.Add(this.txtSearchString);
            this.HorzsplitContainer.Panel1.Controls.Add(this.label1);
            this.HorzsplitContainer.Panel1.Controls.Add(this.btnList);
            this.HorzsplitContainer.Panel1.Controls.Add(this.btnChange);
            this.HorzsplitContainer.Panel1.Controls.Add(this.chkRestoreAll);
            this.HorzsplitContainer.Panel1.Controls.Add(this.chkShowPermission);
            this.HorzsplitContainer.Panel1.Controls.Add(this.chkRestorePermissionFile);
            this.HorzsplitContainer.Panel1.Controls.Add(this.chkLatest);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblDtTo);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblDtFrom);
            this.HorzsplitContainer.Panel1.Controls.Add(this.lblSearch);
            this.HorzsplitContainer.Panel1.Controls.Add(this.label2);
            this.HorzsplitContainer.Panel1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            // 
            // HorzsplitContainer.Panel2
            // 
            this.HorzsplitContainer.Panel2.Controls.Add(this.tabProgress);
            this.HorzsplitContainer.Panel2.Controls.Add(this.statusStrip1);
            this.HorzsplitContainer.Size = new System.Drawing.Size(1091, 679);
            this.HorzsplitContainer.SplitterDistance = 483;
            this.HorzsplitContainer.TabIndex = 0;
            // 
            // tvwSelection
            // 
            this.tvwSelection.CheckBoxes = true;
            this.tvwSelection.ImageIndex = 0;
            this.tvwSelection.ImageList = this.imlList;
            this.tvwSelection.Location = new System.Drawing.Point(14, 103);
            this.tvwSelection.Name = "tvwSelection";
            this.tvwSelection.SelectedImageIndex = 0;
            this.tvwSelection.Size = new System.Drawing.Size(306, 293);
            this.tvwSelection.TabIndex = 0;
            this.tvwSelection.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.tvwSelection_AfterCheck);
            this.tvwSelection.AfterCollapse += new System.Windows.Forms.TreeViewEventHandler(this.tvwSelection_AfterCollapse);
            this.tvwSelection.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.tvwSelection_AfterSelect);
            this.tvwSelection.AfterExpand += new System.Windows.Forms.TreeViewEventHandler(this.tvwSelection_AfterExpand);
            this.tvwSelection.Click += new System.EventHandler(this.tvwSelection_Click);
            // 
            // lblDate
            // 
            this.lblDate.AutoSize = true;
            this.lblDate.Location = new System.Drawing.Point(37, 84);
            this.lblDate.Name = "lblDate";
            this.lblDate.Size = new System.Drawing.Size(76, 13);
            this.lblDate.TabIndex = 3;
            this.lblDate.Text = "Date Search : ";
            // 
            // lblBackupLocation
            // 
            this.lblBackupLocation.AutoSize = true;
            this.lblBackupLocation.Location = new System.Drawing.Point(16, 51);
            this.lblBackupLocation.Name = "lblBackupLocation";
            this.lblBackupLocation.Size = new System.Drawing.Size(97, 13);
            this.lblBackupLocation.TabIndex = 15;
            this.lblBackupLocation.Text = "Backup Location : ";
            // 
            // cmbDate
            // 
            this.cmbDate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbDate.FormattingEnabled = true;
            this.cmbDate.Location = new System.Drawing.Point(119, 76);
            this.cmbDate.Name = "cmbDate";
            this.cmbDate.Size = new System.Drawing.Size(153, 21);
            this.cmbDate.TabIndex = 18;
            this.cmbDate.SelectedIndexChanged += new System.EventHandler(this.cmbDate_SelectedIndexChanged_1);
            // 
            // lblbackupset
            // 
            this.lblbackupset.AutoSize = true;
            this.lblbackupset.Location = new System.Drawing.Point(41, 29);
            this.lblbackupset.Name = "lblbackupset";
            this.lblbackupset.Size = new System.Drawing.Size(72, 13);
            this.lblbackupset.TabIndex = 20;
            this.lblbackupset.Text = "Backup Set : ";
            // 
            // cmbBackupLocation
            // 
            this.cmbBackupLocation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbBackupLocation.FormattingEnabled = true;
            this.cmbBackupLocation.Location = new System.Drawing.Point(119, 49);
            this.cmbBackupLocation.Name = "cmbBackupLocation";
            this.cmbBackupLocation.Size = new System.Drawing.Size(153, 21);
            this.cmbBackupLocation.TabIndex = 17;
            // 
            // cmbBackupset
            // 
            this.cmbBackupset.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbBackupset.FormattingEnabled = true;
            this.cmbBackupset.Location = new System.Drawing.Point(119, 22);
            this.cmbBackupset.Name = "cmbBackupset";
            this.cmbBackupset.Size = new System.Drawing.Size(153, 21);
            this.cmbBackupset.TabIndex = 16;
            // 
            // btnAdd
            // 
            this.btnAdd.Enabled = false;
            this.btnAdd.Location = new System.Drawing.Point(781, 44);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(299, 23);
            this.btnAdd.TabIndex = 10;
            this.btnAdd.Text = "Clear Search";
            this.btnAdd.UseVisualStyleBackColor = true;
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // btnSearch
            // 
            this.btnSearch.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnSearch.Location = new System.Drawing.Point(781, 19);
            this.btnSearch.Name = "btnSearch";
            this.btnSearch.Size = new System.Drawing.Size(299, 22);
            this.btnSearch.TabIndex = 11;
            this.btnSearch.Text = "Search";
            this.btnSearch.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnSearch.UseVisualStyleBackColor = true;
            this.btnSearch.Click += new System.EventHandler(this.btnSearch_Click);
            // 
            // lblStatusMessage
            // 
            this.lblStatusMessage.AutoSize = true;
            this.lblStatusMessage.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblStatusMessage.Location = new System.Drawing.Point(717, 241);
            this.lblStatusMessage.Name = "lblStatusMessage";
            this.lblStatusMessage.Size = new System.Drawing.Size(0, 13);
            this.lblStatusMessage.TabIndex = 50;
            this.lblStatusMessage.Visible = false;
            // 
            // lblSearchFile
            // 
            this.lblSearchFile.AutoSize = true;
            this.lblSearchFile.Location = new System.Drawing.Point(706, 72);
            this.lblSearchFile.Name = "lblSearchFile";
            this.lblSearchFile.Size = new System.Drawing.Size(69, 13);
            this.lblSearchFile.TabIndex = 49;
            this.lblSearchFile.Text = "Search File : ";
            this.lblSearchFile.Visible = false;
            // 
            // txtSearchFile
            // 
            this.txtSearchFile.Location = new System.Drawing.Point(781, 69);
            this.txtSearchFile.Name = "txtSearchFile";
            this.txtSearchFile.Size = new System.Drawing.Size(299, 20);
            this.txtSearchFile.TabIndex = 48;
            this.txtSearchFile.Visible = false;
            this.txtSearchFile.TextChanged += new System.EventHandler(this.txtSearchFile_TextChanged);
            this.txtSearchFile.KeyDown += new System.Windows.Forms.KeyEventHandler(this.txtSearchFile_KeyDown);
            // 
            // bindingNavigator1
            // 
            this.bindingNavigator1.AddNewItem = null;
            this.bindingNavigator1.AutoSize = false;
            this.bindingNavigator1.CanOverflow = false;
            this.bindingNavigator1.CountItem = this.bindingNavigatorCountItem;
            this.bindingNavigator1.DeleteItem = null;
            this.bindingNavigator1.Dock = System.Windows.Forms.DockStyle.None;
            this.bindingNavigator1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
            this.bindingNavigator1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.bindingNavigatorMoveFirstItem,
            this.bindingNavigatorMovePreviousItem,
            this.bindingNavigatorSeparator,
            this.bindingNavigatorPositionItem,
            this.bindingNavigatorCountItem,
            this.bindingNavigatorSeparator1,
            this.bindingNavigatorMoveNextItem,
            this.bindingNavigatorMoveLastItem});
            this.bindingNavigator1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow;
            this.bindingNavigator1.Location = new System.Drawing.Point(326, 410);
            this.bindingNavigator1.MoveFirstItem = this.bindingNavigatorMoveFirstItem;
            this.bindingNavigator1.MoveLastItem = this.bindingNavigatorMoveLastItem;
            this.bindingNavigator1.MoveNextItem = this.bindingNavigatorMoveNextItem;
            this.bindingNavigator1.MovePreviousItem = this.bindingNavigatorMovePreviousItem;
            this.bindingNavigator1.Name = "bindingNavigator1";
            this.bindingNavigator1.PositionItem = this.bindingNavigatorPositionItem;
            this.bindingNavigator1.Size = new System.Drawing.Size(245, 25);
            this.bindingNavigator1.TabIndex = 46;
            this.bindingNavigator1.Text = "bindingNavigator1";
            // 
            // bindingNavigatorCountItem
            // 
            this.bindingNavigatorCountItem.Name = "bindingNavigatorCountItem";
            this.bindingNavigatorCountItem.Size = new System.Drawing.Size(35, 22);
            this.bindingNavigatorCountItem.Text = "of {0}";
            this.bindingNavigatorCountItem.ToolTipText = "Total number of items";
            // 
            // bindingNavigatorMoveFirstItem
            // 
            this.bindingNavigatorMoveFirstItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.bindingNavigatorMoveFirstItem.Image = ((System.Drawing.Image)(resources.GetObject("bindingNavigatorMoveFirstItem.Image")));
            this.bindingNavigatorMoveFirstItem.Name = "bindingNavigatorMoveFirstItem";
            this.bindingNavigatorMoveFirstItem.RightToLeftAutoMirrorImage = true;
            this.bindingNavigatorMoveFirstItem.Size = new System.Drawing.Size(23, 22);
            this.bindingNavigatorMoveFirstItem.Text = "Move first";
            // 
            // bindingNavigatorMovePreviousItem
            // 
            this.bindingNavigatorMovePreviousItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.bindingNavigatorMovePreviousItem.Image = ((System.Drawing.Image)(resources.GetObject("bindingNavigatorMovePreviousItem.Image")));
            this.bindingNavigatorMovePreviousItem.Name = "bindingNavigatorMovePreviousItem";
            this.bindingNavigatorMovePreviousItem.RightToLeftAutoMirrorImage = true;
            this.bindingNavigatorMovePreviousItem.Size = new System.Drawing.Size(23, 22);
            this.bindingNavigatorMovePreviousItem.Text = "Move previous";
            // 
            // bindingNavigatorSeparator
            // 
            this.bindingNavigatorSeparator.Name = "bindingNavigatorSeparator";
            this.bindingNavigatorSeparator.Size = new System.Drawing.Size(6, 25);
            // 
            // bindingNavigatorPositionItem
            // 
            this.bindingNavigatorPositionItem.AccessibleName = "Position";
            this.bindingNavigatorPositionItem.AutoSize = false;
            this.bindingNavigatorPositionItem.Name = "bindingNavigatorPositionItem";
            this.bindingNavigatorPositionItem.Size = new System.Drawing.Size(50, 23);
            this.bindingNavigatorPositionItem.Text = "0";
            this.bindingNavigatorPositionItem.ToolTipText = "Current position";
            // 
            // bindingNavigatorSeparator1
            // 
            this.bindingNavigatorSeparator1.Name = "bindingNavigatorSeparator1";
            this.bindingNavigatorSeparator1.Size = new System.Drawing.Size(6, 25);
            // 
            // bindingNavigatorMoveNextItem
            // 
            this.bindingNavigatorMoveNextItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.bindingNavigatorMoveNextItem.Image = ((System.Drawing.Image)(resources.GetObject("bindingNavigatorMoveNextItem.Image")));
            this.bindingNavigatorMoveNextItem.Name = "bindingNavigatorMoveNextItem";
            this.bindingNavigatorMoveNextItem.RightToLeftAutoMirrorImage = true;
            this.bindingNavigatorMoveNextItem.Size = new System.Drawing.Size(23, 22);
            this.bindingNavigatorMoveNextItem.Text = "Move next";
            // 
            // bindingNavigatorMoveLastItem
            // 
            this.bindingNavigatorMoveLastItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.bindingNavigatorMoveLastItem.Image = ((System.Drawing.Image)(resources.GetObject("bindingNavigatorMoveLastItem.Image")));
            this.bindingNavigatorMoveLastItem.Name = "bindingNavigatorMoveLastItem";
            this.bindingNavigatorMoveLastItem.RightToLeftAutoMirrorImage = true;
            this.bindingNavigatorMoveLastItem.Size = new System.Drawing.Size(23, 22);
            this.bindingNavigatorMoveLastItem.Text = "Move last";
            // 
            // btnRestore
            // 
            this.btnRestore.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btnRestore.Location = new System.Drawing.Point(859, 444);
            this.btnRestore.Name = "btnRestore";
            this.btnRestore.Size = new System.Drawing.Size(203, 23);
            this.btnRestore.TabIndex = 30;
            this.btnRestore.Text = "Restore";
            this.btnRestore.UseVisualStyleBackColor = true;
            this.btnRestore.Click += new System.EventHandler(this.btnRestore_Click);
            // 
            // txtRedirectLocation
            // 
            this.txtRedirectLocation.Location = new System.Drawing.Point(586, 0);
            this.txtRedirectLocation.Name = "txtRedirectLocation";
            this.txtRedirectLocation.Size = new System.Drawing.Size(14, 20);
            this.txtRedirectLocation.TabIndex = 29;
            this.txtRedirectLocation.Visible = false;
            // 
            // txtHaveDiskLocation
            // 
            this.txtHaveDiskLocation.Location = new System.Drawing.Point(562, 0);
            this.txtHaveDiskLocation.Name = "txtHaveDiskLocation";
            this.txtHaveDiskLocation.Size = new System.Drawing.Size(18, 20);
            this.txtHaveDiskLocation.TabIndex = 28;
            this.txtHaveDiskLocation.Visible = false;
            this.txtHaveDiskLocation.TextChanged += new System.EventHandler(this.txtHaveDiskLocation_TextChanged);
            // 
            // lblHaveDiskLocation
            // 
            this.lblHaveDiskLocation.AutoSize = true;
            this.lblHaveDiskLocation.Location = new System.Drawing.Point(451, 3);
            this.lblHaveDiskLocation.Name = "lblHaveDiskLocation";
            this.lblHaveDiskLocation.Size = new System.Drawing.Size(105, 13);
            this.lblHaveDiskLocation.TabIndex = 27;
            this.lblHaveDiskLocation.Text = "lblHaveDiskLocation";
            this.lblHaveDiskLocation.Visible = false;
            // 
            // lblFilesSelected
            // 
            this.lblFilesSelected.AutoSize = true;
            this.lblFilesSelected.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblFilesSelected.ForeColor = System.Drawing.Color.Green;
            this.lblFilesSelected.Location = new System.Drawing.Point(116, 410);
            this.lblFilesSelected.Name = "lblFilesSelected";
            this.lblFilesSelected.Size = new System.Drawing.Size(96, 13);
            this.lblFilesSelected.TabIndex = 26;
            this.lblFilesSelected.Text = "lblFilesSelected";
            this.lblFilesSelected.Visible = false;
            // 
            // lblBytesSelected
            // 
            this.lblBytesSelected.AutoSize = true;
            this.lblBytesSelected.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblBytesSelected.ForeColor = System.Drawing.Color.Green;
            this.lblBytesSelected.Location = new System.Drawing.Point(116, 435);
            this.lblBytesSelected.Name = "lblBytesSelected";
            this.lblBytesSelected.Size = new System.Drawing.Size(101, 13);
            this.lblBytesSelected.TabIndex = 25;
            this.lblBytesSelected.Text = "lblBytesSelected";
            this.lblBytesSelected.Visible = false;
            // 
            // lblDBytesSelected
            // 
            this.lblDBytesSelected.AutoSize = true;
            this.lblDBytesSelected.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblDBytesSelected.ForeColor = System.Drawing.Color.Teal;
            this.lblDBytesSelected.Location = new System.Drawing.Point(15, 435);
            this.lblDBytesSelected.Name = "lblDBytesSelected";
            this.lblDBytesSelected.Size = new System.Drawing.Size(104, 13);
            this.lblDBytesSelected.TabIndex = 24;
            this.lblDBytesSelected.Text = "Bytes Selected : ";
            this.lblDBytesSelected.Visible = false;
            // 
            // lblDFilesSelected
            // 
            this.lblDFilesSelected.AutoSize = true;
            this.lblDFilesSelected.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblDFilesSelected.ForeColor = System.Drawing.Color.Teal;
            this.lblDFilesSelected.Location = new System.Drawing.Point(20, 410);
            this.lblDFilesSelected.Name = "lblDFilesSelected";
            this.lblDFilesSelected.Size = new System.Drawing.Size(99, 13);
            this.lblDFilesSelected.TabIndex = 23;
            this.lblDFilesSelected.Text = "Files Selected : ";
            this.lblDFilesSelected.Visible = false;
            // 
            // dtpTo
            // 
            this.dtpTo.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtpTo.Location = new System.Drawing.Point(330, 63);
            this.dtpTo.Name = "dtpTo";
            this.dtpTo.Size = new System.Drawing.Size(121, 20);
            this.dtpTo.TabIndex = 22;
            // 
            // dtpFrom
            // 
            this.dtpFrom.Format = System.Windows.Forms.DateTimePickerFormat.Short;
            this.dtpFrom.Location = new System.Drawing.Point(330, 40);
            this.dtpFrom.Name = "dtpFrom";
            this.dtpFrom.Size = new System.Drawing.Size(121, 20);
            this.dtpFrom.TabIndex = 21;
            // 
            // txtSearchString
            // 
            this.txtSearchString.Location = new System.Drawing.Point(898, -2);
            this.txtSearchString.Name = "txtSearchString";
            this.txtSearchString.Size = new System.Drawing.Size(12, 20);
            this.txtSearchString.TabIndex = 19;
            this.txtSearchString.Visible = false;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.ForeColor = System.Drawing.Color.Teal;
            this.label1.Location = new System.Drawing.Point(11, 454);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(108, 13);
            this.label1.TabIndex = 14;
            this.label1.Text = "Restore Location:";
            this.label1.Visible = false;
            // 
            // btnList
            // 
            this.btnList.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnList.Location = new System.Drawing.Point(898, 39);
            this.btnList.Name = "btnList";
            this.btnList.Size = new System.Drawing.Size(84, 23);
            this.btnList.TabIndex = 13;
            this.btnList.Text = "Clear Search";
            this.btnList.UseVisualStyleBackColor = true;
            this.btnList.Visible = false;
            this.btnList.Click += new System.EventHandler(this.btnList_Click);
            // 
            // btnChange
            // 
            this.btnChange.Location = new System.Drawing.Point(859, 412);
            this.btnChange.Name = "btnChange";
            this.btnChange.Size = new System.Drawing.Size(203, 23);
            this.btnChange.TabIndex = 12;
            this.btnChange.Text = "Change Location";
            this.btnChange.UseVisualStyleBackColor = true;
            this.btnChange.Click += new System.EventHandler(this.btnChange_Click);
            // 
            // chkRestoreAll
            // 
            this.chkRestoreAll.AutoSize = true;
            this.chkRestoreAll.Location = new System.Drawing.Point(698, 19);
            this.chkRestoreAll.Name = "chkRestoreAll";
            this.chkRestoreAll.Size = new System.Drawing.Size(77, 17);
            this.chkRestoreAll.TabIndex = 9;
            this.chkRestoreAll.Text = "Restore All";
            this.chkRestoreAll.UseVisualStyleBackColor = true;
            this.chkRestoreAll.CheckedChanged += new System.EventHandler(this.chkRestoreAll_CheckedChanged_1);
            // 
            // chkShowPermission
            // 
            this.chkShowPermission.AutoSize = true;
            this.chkShowPermission.Location = new System.Drawing.Point(470, 63);
            this.chkShowPermission.Name = "chkShowPermission";
            this.chkShowPermission.Size = new System.Drawing.Size(136, 17);
            this.chkShowPermission.TabIndex = 8;
            this.chkShowPermission.Text = "Show Permission File(s)";
            this.chkShowPermission.UseVisualStyleBackColor = true;
            this.chkShowPermission.Visible = false;
            // 
            // chkRestorePermissionFile
            // 
            this.chkRestorePermissionFile.AutoSize = true;
            this.chkRestorePermissionFile.Location = new System.Drawing.Point(470, 39);
            this.chkRestorePermissionFile.Name = "chkRestorePermissionFile";
            this.chkRestorePermissionFile.Size = new System.Drawing.Size(152, 17);
            this.chkRestorePermissionFile.TabIndex = 7;
            this.chkRestorePermissionFile.Text = "Restore NTFS Permissions";
            this.chkRestorePermissionFile.UseVisualStyleBackColor = true;
            this.chkRestorePermissionFile.Visible = false;
            // 
            // chkLatest
            // 
            this.chkLatest.AutoSize = true;
            this.chkLatest.Location = new System.Drawing.Point(288, 17);
            this.chkLatest.Name = "chkLatest";
            this.chkLatest.Size = new System.Drawing.Size(149, 17);
            this.chkLatest.TabIndex = 6;
            this.chkLatest.Text = "Only Most Recent Version";
            this.chkLatest.UseVisualStyleBackColor = true;
            // 
            // lblDtTo
            // 
            this.lblDtTo.AutoSize = true;
            this.lblDtTo.Location = new System.Drawing.Point(295, 63);
            this.lblDtTo.Name = "lblDtTo";
            this.lblDtTo.Size = new System.Drawing.Size(29, 13);
            this.lblDtTo.TabIndex = 5;
            this.lblDtTo.Text = "To : ";
            // 
            // lblDtFrom
            // 
            this.lblDtFrom.AutoSize = true;
            this.lblDtFrom.Location = new System.Drawing.Point(285, 44);
            this.lblDtFrom.Name = "lblDtFrom";
            this.lblDtFrom.Size = new System.Drawing.Size(39, 13);
            this.lblDtFrom.TabIndex = 4;
            this.lblDtFrom.Text = "From : ";
            // 
            // lblSearch
            // 
            this.lblSearch.AutoSize = true;
            this.lblSearch.Location = new System.Drawing.Point(778, -2);
            this.lblSearch.Name = "lblSearch";
            this.lblSearch.Size = new System.Drawing.Size(114, 13);
            this.lblSearch.TabIndex = 2;
            this.lblSearch.Text = "All or part of filename : ";
            this.lblSearch.Visible = false;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.Location = new System.Drawing.Point(4, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(156, 13);
            this.label2.TabIndex = 1;
            this.label2.Text = "Search for files to Restore\r\n";
            this.label2.Visible = false;
            // 
            // tmrRetryRestore
            // 
            this.tmrRetryRestore.Tick += new System.EventHandler(this.tmrRetryRestore_Tick);
            // 
            // UICrashHandler
            // 
            this.UICrashHandler.DoWork += new System.ComponentModel.DoWorkEventHandler(this.UICrashHandler_DoWork);
            this.UICrashHandler.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.UICrashHandler_RunWorkerCompleted);
            // 
            // sgFiles
            // 
            this.sgFiles.AllowUserToAddRows = false;
            this.sgFiles.AllowUserToDeleteRows = false;
            this.sgFiles.AllowUserToResizeRows = false;
            this.sgFiles.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.sgFiles.Location = new System.Drawing.Point(326, 103);
            this.sgFiles.Name = "sgFiles";
            this.sgFiles.PageSize = 10;
            this.sgFiles.RowHeadersVisible = false;
            this.sgFiles.Size = new System.Drawing.Size(754, 293);
            this.sgFiles.TabIndex = 47;
            this.sgFiles.CellValueChanged += new System.Windows.Forms.DataGridViewCellEventHandler(this.sgFiles_CellValueChanged);
            this.sgFiles.CellToolTipTextNeeded += new System.Windows.Forms.DataGridViewCellToolTipTextNeededEventHandler(this.sgFiles_CellToolTipTextNeeded);
            this.sgFiles.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.sgFiles_CellContentClick);
            // 
            // RestoreUIControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Controls.Add(this.HorzsplitContainer);
            this.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.Name = "RestoreUIControl";
            this.Size = new System.Drawing.Size(1091, 679);
            this.Load += new System.EventHandler(this.RestoreUIControl_Load);
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.tabProgress.ResumeLayout(false);
            this.tabFileProgress.ResumeLayout(false);
            this.tabRestoreProgress.ResumeLayout(false);
            this.tabErrorProgress.ResumeLayout(false);
            this.HorzsplitContainer.Panel1.ResumeLayout(false);
            this.HorzsplitContainer.Panel1.PerformLayout();
            this.HorzsplitContainer.Panel2.ResumeLayout(false);
            this.HorzsplitContainer.Panel2.PerformLayout();
            this.HorzsplitContainer.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.bindingNavigator1)).EndInit();
            this.bindingNavigator1.ResumeLayout(false);
            this.bindingNavigator1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.sgFiles)).EndInit();
            this.ResumeLayout(false);

        }
    }
}
