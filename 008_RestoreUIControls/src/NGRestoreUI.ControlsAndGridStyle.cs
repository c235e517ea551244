/*
 * Styles, sizes and enables the controls of the restore user control, sets up the sgFiles grid,
 * and builds the SQL filter text used to query the backup catalog. Grid_Add_Columns inserts the
 * grid columns and then calls GridStyle, which FillGrid also calls after reading catalog rows,
 * while ControlStyle applies the shared Colors scheme to the other controls. checkFilters reads
 * the search box, backup set, date and location inputs, turns each into a SQL predicate, keeps
 * each one in a Manager field and returns them joined with AND. Literal and function syntax in
 * those predicates depends on Manager.DBType. Most methods here catch their own exceptions, so a
 * failure can leave the UI partly updated without the caller knowing.
 */
namespace Restore.UIControls
{
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.Drawing;
    using System.IO;
    using System.Windows.Forms;
    using System.Data.OleDb;
    using System.Data;
    using ADODB;

    public partial class NGRestoreUI : UserControl
    {
        /// <summary>
        /// Enable/Disable controls when user paused restore
        /// </summary>
        public void EnableControls(bool bStatus)
        {
            // The requested state is logged before any control changes, so it appears in the log
            // even if a later assignment throws.
            Manager.WriteLog("Calling EnableControls() - " + bStatus);
            // Any exception below is caught and dropped, so controls set before the failure keep
            // the new state and later ones keep the old one.
            try
            {
                // btnRestore, btnRestoreAll, btnFileSearch, txtSearchFile and the batch buttons
                // are not in this list, so their Enabled state is left as it is; btnRestore only
                // has its font weight changed below.
                btnAdd.Enabled = bStatus;
                btnSearch.Enabled = bStatus;
                btnChange.Enabled = bStatus;
                chkLatest.Enabled = bStatus;
                chkShowPermission.Enabled = bStatus;
                chkRestorePermissionFile.Enabled = bStatus;
                chkOnlyPlugin.Enabled = bStatus;
                dtpFrom.Enabled = bStatus;
                dtpTo.Enabled = bStatus;
                cmbDate.Enabled = bStatus;
                cmbBackupset.Enabled = bStatus;
                cmbBackupLocation.Enabled = bStatus;

                txtSearchString.Enabled = bStatus;

                lblSearch.Enabled = bStatus;
                lblbackupset.Enabled = bStatus;
                lblBackupLocation.Enabled = bStatus;
                lblrestoreall.Enabled = bStatus;
                lblHaveDiskLocation.Enabled = bStatus;

                lblDate.Enabled = bStatus;
                lblDtFrom.Enabled = bStatus;
                lblDtTo.Enabled = bStatus;
                lblSearchFile.Enabled = bStatus;
                txtRedirectLocation.Enabled = bStatus;
                txtHaveDiskLocation.Enabled = bStatus;
                // With sgFiles disabled, the user cannot tick rows in the Select column while
                // bStatus is false.
                sgFiles.Enabled = bStatus;
                // Font weight follows the enabled state, Regular when disabled and Bold when
                // enabled. chkOnlyPlugin, the combo boxes, the date pickers, txtSearchString,
                // lblSearchFile and sgFiles change Enabled above but keep their font here.
                if (bStatus == false)
                {
                    // Each new Font is built from the control's current font, so family and size
                    // are kept and only the style is replaced.
                    btnAdd.Font = new System.Drawing.Font(btnAdd.Font, FontStyle.Regular);
                    btnSearch.Font = new System.Drawing.Font(btnSearch.Font, FontStyle.Regular);
                    btnChange.Font = new System.Drawing.Font(btnChange.Font, FontStyle.Regular);
                    btnRestore.Font = new System.Drawing.Font(btnRestore.Font, FontStyle.Regular);
                    chkLatest.Font = new System.Drawing.Font(chkLatest.Font, FontStyle.Regular);
                    chkRestorePermissionFile.Font = new System.Drawing.Font(chkRestorePermissionFile.Font, FontStyle.Regular);
                    chkShowPermission.Font = new System.Drawing.Font(chkShowPermission.Font, FontStyle.Regular);
                    lblSearch.Font = new System.Drawing.Font(lblSearch.Font, FontStyle.Regular);
                    lblbackupset.Font = new System.Drawing.Font(lblbackupset.Font, FontStyle.Regular);
                    lblBackupLocation.Font = new System.Drawing.Font(lblBackupLocation.Font, FontStyle.Regular);
                    lblrestoreall.Font = new System.Drawing.Font(lblrestoreall.Font, FontStyle.Regular);
                    txtRedirectLocation.Font = new System.Drawing.Font(txtRedirectLocation.Font, FontStyle.Regular);
                    lblHaveDiskLocation.Font = new System.Drawing.Font(lblHaveDiskLocation.Font, FontStyle.Regular);
                    txtHaveDiskLocation.Font = new System.Drawing.Font(txtHaveDiskLocation.Font, FontStyle.Regular);
                    lblDate.Font = new System.Drawing.Font(lblDate.Font, FontStyle.Regular);
                    lblDtFrom.Font = new System.Drawing.Font(lblDtFrom.Font, FontStyle.Regular);
                    lblDtTo.Font = new System.Drawing.Font(lblDtTo.Font, FontStyle.Regular);
                }
                else
                {
                    // The style passed here replaces the whole style, so any italic or underline
                    // on these fonts is dropped, not combined with Bold.
                    btnAdd.Font = new System.Drawing.Font(btnAdd.Font, FontStyle.Bold);
                    btnSearch.Font = new System.Drawing.Font(btnSearch.Font, FontStyle.Bold);
                    btnChange.Font = new System.Drawing.Font(btnChange.Font, FontStyle.Bold);
                    btnRestore.Font = new System.Drawing.Font(btnRestore.Font, FontStyle.Bold);
                    chkLatest.Font = new System.Drawing.Font(chkLatest.Font, FontStyle.Bold);
                    chkRestorePermissionFile.Font = new System.Drawing.Font(chkRestorePermissionFile.Font, FontStyle.Bold);
                    chkShowPermission.Font = new System.Drawing.Font(chkShowPermission.Font, FontStyle.Bold);
                    lblSearch.Font = new System.Drawing.Font(lblSearch.Font, FontStyle.Bold);
                    lblbackupset.Font = new System.Drawing.Font(lblbackupset.Font, FontStyle.Bold);
                    lblBackupLocation.Font = new System.Drawing.Font(lblBackupLocation.Font, FontStyle.Bold);
                    lblrestoreall.Font = new System.Drawing.Font(lblrestoreall.Font, FontStyle.Bold);
                    txtRedirectLocation.Font = new System.Drawing.Font(txtRedirectLocation.Font, FontStyle.Bold);
                    lblHaveDiskLocation.Font = new System.Drawing.Font(lblHaveDiskLocation.Font, FontStyle.Bold);
                    txtHaveDiskLocation.Font = new System.Drawing.Font(txtHaveDiskLocation.Font, FontStyle.Bold);
                    lblDate.Font = new System.Drawing.Font(lblDate.Font, FontStyle.Bold);
                    lblDtFrom.Font = new System.Drawing.Font(lblDtFrom.Font, FontStyle.Bold);
                    lblDtTo.Font = new System.Drawing.Font(lblDtTo.Font, FontStyle.Bold);
                }
            }
            catch (Exception excep)
            {
            }
        }

        /// <summary>
        /// Width reduced for non-english cultures
        /// </summary>
        private void Dynamiccontrolposistion_nonEnglish()
        {
            // Sets absolute pixel sizes and one position, replacing whatever layout the control
            // had; nothing here scales these numbers.
            try
            {
                this.Size = new System.Drawing.Size(1048, 657);
                sgFiles.Size = new System.Drawing.Size(755, 449);
                txtSearchFile.Size = new System.Drawing.Size(584, 23);
                btnRestore.Size = new System.Drawing.Size(159, 24);
                // At x=885 with width 159 the button ends at x=1044, inside the 1048-pixel control
                // width set above.
                btnRestore.Location = new System.Drawing.Point(885, 141);
                // The panel is 1047 pixels wide, one pixel narrower than the control.
                pnlInputControls.Size = new System.Drawing.Size(1047, 131);
            }
            catch (Exception excp)
            {
            }
        }
        /// <summary>
        /// Fill the gdBackupFile grid columns
        /// </summary>
        private void Grid_Add_Columns()
        {
            // Columns are inserted at fixed indices 0 to 6 in order, each index assuming the
            // previous inserts already happened; any columns already in sgFiles are pushed to the
            // right of these.
            try
            {
                //Select
                var oGCC_Select = new DataGridViewCheckBoxColumn();
                // Every column uses Fill mode, so the grid's width is shared among them by
                // FillWeight rather than by content.
                oGCC_Select.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                oGCC_Select.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
                // DataPropertyName binds the column to a source field of the same name when
                // sgFiles is data bound. No HeaderText is set for Select, CatID or PlugIn here.
                oGCC_Select.DataPropertyName = "Select";
                // Index 0 is the column whose header bounds Add_Header_CheckBox asks for when
                // placing the header checkbox.
                sgFiles.Columns.Insert(0, oGCC_Select);

                //CatID
                var oGCC_CatID = new DataGridViewTextBoxColumn();
                oGCC_CatID.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                oGCC_CatID.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
                oGCC_CatID.DataPropertyName = "CatID";
                sgFiles.Columns.Insert(1, oGCC_CatID);

                //Filename
                var oGCC_Filename = new DataGridViewTextBoxColumn();
                oGCC_Filename.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                oGCC_Filename.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
                oGCC_Filename.DataPropertyName = "Filename";
                // Header text comes from getcultureText with langfile, the NGRestore section and a
                // key; the last argument is English text for the same header.
                oGCC_Filename.HeaderText = getcultureText(langfile, "NGRestore", "gdColumn1", "FileName"); //FileName
                sgFiles.Columns.Insert(2, oGCC_Filename);

                //FilePath
                var oGCC_FilePath = new DataGridViewTextBoxColumn();
                oGCC_FilePath.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                oGCC_FilePath.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
                // This column reads the FullPath field.
                oGCC_FilePath.DataPropertyName = "FullPath";
                oGCC_FilePath.HeaderText = getcultureText(langfile, "NGRestore", "gdFilePath", "FilePath"); //FilePath
                sgFiles.Columns.Insert(3, oGCC_FilePath);

                //DateStamp
                var oGCC_DateStamp = new DataGridViewTextBoxColumn();
                oGCC_DateStamp.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                oGCC_DateStamp.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
                oGCC_DateStamp.DataPropertyName = "DateStamp";
                oGCC_DateStamp.HeaderText = getcultureText(langfile, "NGRestore", "gdDatestamp", "DateStamp"); //DateStamp
                sgFiles.Columns.Insert(4, oGCC_DateStamp);

                //Plugin
                var oGCC_PlugIn = new DataGridViewTextBoxColumn();
                oGCC_PlugIn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                oGCC_PlugIn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
                oGCC_PlugIn.DataPropertyName = "PlugIn";
                sgFiles.Columns.Insert(5, oGCC_PlugIn);

                //Filenames
                var oGCC_Files = new DataGridViewTextBoxColumn();
                oGCC_Files.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                oGCC_Files.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;
                oGCC_Files.DataPropertyName = "FILES";
                // The key gdColumn1 is also used for the Filename column at index 2, so both
                // columns get the same header text.
                oGCC_Files.HeaderText = getcultureText(langfile, "NGRestore", "gdColumn1", "FileName"); //FileName
                sgFiles.Columns.Insert(6, oGCC_Files);

                // GridStyle runs right after and sets the header height to 25 with resizing
                // disabled, so the 30 set here does not remain.
                sgFiles.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Raised;
                sgFiles.ColumnHeadersHeight = 30;
                // GridStyle rethrows its exceptions; the catch below drops them, so a styling
                // failure leaves the columns added but unstyled.
                GridStyle();
            }
            catch (Exception excp)
            {
            }
        }

        /// <summary>
        /// Reads the Catalog table from a Jet database at a fixed path and reapplies GridStyle only
        /// when at least one row comes back.
        /// </summary>
        private void FillGrid()
        {
            String strAccessConn;
            DataTable dtAccessTable;
            string SQLBackUpset;
            OleDbConnection OleDbConn;
            OleDbCommand OleDbCmd;
            OleDbDataAdapter sda;

            try
            {
                // The Jet 4.0 OLE DB provider is 32-bit only, so Open succeeds only in a 32-bit
                // process.
                strAccessConn = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=C:\\Program Files (x86)\\QuadaVio\\backup.mdb; Persist Security Info=False;";
                dtAccessTable = new DataTable();
                // The File column is returned under the name Filepath.
                SQLBackUpset = "Select [ID],DateStamp,[File] as [Filepath] From [Catalog]";
                OleDbConn = new OleDbConnection(strAccessConn);
                OleDbCmd = new OleDbCommand(SQLBackUpset, OleDbConn);
                OleDbConn.Open();
                sda = new OleDbDataAdapter(OleDbCmd);
                // Fill adds one DataTable row per Catalog record.
                sda.Fill(dtAccessTable);
                // With no rows GridStyle is skipped; an error opening or reading the database is
                // caught below and ignored.
                if ((dtAccessTable != null) && (dtAccessTable.Rows.Count > 0))
                {
                    GridStyle();
                }
            }
            catch (System.Exception excp)
            {
            }
        }

        /// <summary>
        /// Restore_UI: To Set Control's Style/Color/Fonts
        /// </summary>
        private void ControlStyle()
        {
            // Labels and checkboxes get white text on BACK_COLOR_RGB, input controls get black
            // text on white, and buttons use the inverse, a white background with BACK_COLOR_RGB
            // text. Exceptions are rethrown to the caller.
            try
            {
                lblSearch.ForeColor = Colors.FORE_COLOR_WHITE;
                lblSearch.Font = Colors.FONT_LABEL;
                lblSearch.BackColor = Colors.BACK_COLOR_RGB;

                txtSearchString.ForeColor = Colors.FORE_COLOR_BLACK;
                txtSearchString.Font = Colors.FONT_INPUT_CONTROLS;
                txtSearchString.BackColor = Colors.BACK_COLOR_WHITE;

                lblbackupset.ForeColor = Colors.FORE_COLOR_WHITE;
                lblbackupset.Font = Colors.FONT_LABEL;
                lblbackupset.BackColor = Colors.BACK_COLOR_RGB;

                cmbBackupset.ForeColor = Colors.FORE_COLOR_BLACK;
                cmbBackupset.Font = Colors.FONT_INPUT_CONTROLS;
                cmbBackupset.BackColor = Colors.BACK_COLOR_WHITE;

                lblBackupLocation.ForeColor = Colors.FORE_COLOR_WHITE;
                lblBackupLocation.Font = Colors.FONT_LABEL;
                lblBackupLocation.BackColor = Colors.BACK_COLOR_RGB;

                cmbBackupLocation.ForeColor = Colors.FORE_COLOR_BLACK;
                cmbBackupLocation.Font = Colors.FONT_INPUT_CONTROLS;
                cmbBackupLocation.BackColor = Colors.BACK_COLOR_WHITE;

                lblrestoreall.ForeColor = Colors.FORE_COLOR_WHITE;
                lblrestoreall.Font = Colors.FONT_LABEL;
                lblrestoreall.BackColor = Colors.BACK_COLOR_RGB;

                // The redirect and have-disk text boxes are styled like the labels around them,
                // using BACK_COLOR_WHITE as text color on BACK_COLOR_RGB.
                txtRedirectLocation.ForeColor = Colors.BACK_COLOR_WHITE;
                txtRedirectLocation.Font = Colors.FONT_LABEL;
                txtRedirectLocation.BackColor = Colors.BACK_COLOR_RGB;

                lblHaveDiskLocation.ForeColor = Colors.FORE_COLOR_WHITE;
                lblHaveDiskLocation.Font = Colors.FONT_LABEL;
                lblHaveDiskLocation.BackColor = Colors.BACK_COLOR_RGB;

                txtHaveDiskLocation.ForeColor = Colors.BACK_COLOR_WHITE;
                txtHaveDiskLocation.Font = Colors.FONT_LABEL;
                txtHaveDiskLocation.BackColor = Colors.BACK_COLOR_RGB;

                lblDate.ForeColor = Colors.FORE_COLOR_WHITE;
                lblDate.Font = Colors.FONT_LABEL;
                lblDate.BackColor = Colors.BACK_COLOR_RGB;

                cmbDate.ForeColor = Colors.FORE_COLOR_BLACK;
                cmbDate.Font = Colors.FONT_INPUT_CONTROLS;
                cmbDate.BackColor = Colors.BACK_COLOR_WHITE;

                lblDtFrom.ForeColor = Colors.FORE_COLOR_WHITE;
                lblDtFrom.Font = Colors.FONT_LABEL;
                lblDtFrom.BackColor = Colors.BACK_COLOR_RGB;

                dtpFrom.ForeColor = Colors.FORE_COLOR_BLACK;
                dtpFrom.Font = Colors.FONT_INPUT_CONTROLS;
                dtpFrom.BackColor = Colors.BACK_COLOR_WHITE;

                lblDtTo.ForeColor = Colors.FORE_COLOR_WHITE;
                lblDtTo.Font = Colors.FONT_LABEL;
                lblDtTo.BackColor = Colors.BACK_COLOR_RGB;

                dtpTo.ForeColor = Colors.FORE_COLOR_BLACK;
                dtpTo.Font = Colors.FONT_INPUT_CONTROLS;
                dtpTo.BackColor = Colors.BACK_COLOR_WHITE;

                chkLatest.ForeColor = Colors.FORE_COLOR_WHITE;
                chkLatest.Font = Colors.FONT_LABEL;
                chkLatest.BackColor = Colors.BACK_COLOR_RGB;

                chkRestorePermissionFile.ForeColor = Colors.FORE_COLOR_WHITE;
                chkRestorePermissionFile.Font = Colors.FONT_LABEL;
                chkRestorePermissionFile.BackColor = Colors.BACK_COLOR_RGB;

                chkRestorePermissionFile.ForeColor = Colors.FORE_COLOR_WHITE;
                chkRestorePermissionFile.Font = Colors.FONT_LABEL;
                chkRestorePermissionFile.BackColor = Colors.BACK_COLOR_RGB;

                chkOnlyPlugin.ForeColor = Colors.FORE_COLOR_WHITE;
                chkOnlyPlugin.Font = Colors.FONT_LABEL;
                chkOnlyPlugin.BackColor = Colors.BACK_COLOR_RGB;

                // The file, size and restore counter labels use FONT_LABEL_HEADER instead of
                // FONT_LABEL.
                lblFiles.ForeColor = Colors.FORE_COLOR_WHITE;
                lblFiles.Font = Colors.FONT_LABEL_HEADER;
                lblFiles.BackColor = Colors.BACK_COLOR_RGB;

                lblSize.ForeColor = Colors.FORE_COLOR_WHITE;
                lblSize.Font = Colors.FONT_LABEL_HEADER;
                lblSize.BackColor = Colors.BACK_COLOR_RGB;

                lblSelected.ForeColor = Colors.FORE_COLOR_WHITE;
                lblSelected.Font = Colors.FONT_LABEL_HEADER;
                lblSelected.BackColor = Colors.BACK_COLOR_RGB;

                lblFilesSelected.ForeColor = Colors.FORE_COLOR_WHITE;
                lblFilesSelected.Font = Colors.FONT_LABEL_HEADER;
                lblFilesSelected.BackColor = Colors.BACK_COLOR_RGB;

                lblBytesSelected.ForeColor = Colors.FORE_COLOR_WHITE;
                lblBytesSelected.Font = Colors.FONT_LABEL_HEADER;
                lblBytesSelected.BackColor = Colors.BACK_COLOR_RGB;

                lblRestored.ForeColor = Colors.FORE_COLOR_WHITE;
                lblRestored.Font = Colors.FONT_LABEL_HEADER;
                lblRestored.BackColor = Colors.BACK_COLOR_RGB;

                lblFilesRestored.ForeColor = Colors.FORE_COLOR_WHITE;
                lblFilesRestored.Font = Colors.FONT_LABEL_HEADER;
                lblFilesRestored.BackColor = Colors.BACK_COLOR_RGB;

                lblBytesRestored.ForeColor = Colors.FORE_COLOR_WHITE;
                lblBytesRestored.Font = Colors.FONT_LABEL_HEADER;
                lblBytesRestored.BackColor = Colors.BACK_COLOR_RGB;

                lblNotRestored.ForeColor = Colors.FORE_COLOR_WHITE;
                lblNotRestored.Font = Colors.FONT_LABEL_HEADER;
                lblNotRestored.BackColor = Colors.BACK_COLOR_RGB;

                lblFilesnotRestored.ForeColor = Colors.FORE_COLOR_WHITE;
                lblFilesnotRestored.Font = Colors.FONT_LABEL_HEADER;
                lblFilesnotRestored.BackColor = Colors.BACK_COLOR_RGB;

                lbtnBytesNotRestored.ForeColor = Colors.FORE_COLOR_WHITE;
                lbtnBytesNotRestored.Font = Colors.FONT_LABEL_HEADER;
                lbtnBytesNotRestored.BackColor = Colors.BACK_COLOR_RGB;

                // lblSearchFile uses the button scheme, with white background and BACK_COLOR_RGB
                // text, unlike the other labels.
                lblSearchFile.BackColor = Colors.FORE_COLOR_WHITE;
                lblSearchFile.Font = Colors.FONT_LABEL;
                lblSearchFile.ForeColor = Colors.BACK_COLOR_RGB;

                // The control's own background is white, while pnlInputControls below gets the
                // separate panel color.
                this.BackColor = Colors.BACK_COLOR_WHITE;

                btnChange.BackColor = Colors.FORE_COLOR_WHITE;
                btnChange.Font = Colors.FONT_LABEL;
                btnChange.ForeColor = Colors.BACK_COLOR_RGB;

                btnRestoreAll.BackColor = Colors.FORE_COLOR_WHITE;
                btnRestoreAll.Font = Colors.FONT_LABEL;
                btnRestoreAll.ForeColor = Colors.BACK_COLOR_RGB;

                btnAdd.BackColor = Colors.FORE_COLOR_WHITE;
                btnAdd.Font = Colors.FONT_LABEL;
                btnAdd.ForeColor = Colors.BACK_COLOR_RGB;

                btnSearch.BackColor = Colors.FORE_COLOR_WHITE;
                btnSearch.Font = Colors.FONT_LABEL;
                btnSearch.ForeColor = Colors.BACK_COLOR_RGB;

                btnFileSearch.BackColor = Colors.FORE_COLOR_WHITE;
                btnFileSearch.Font = Colors.FONT_LABEL;
                btnFileSearch.ForeColor = Colors.BACK_COLOR_RGB;

                btnRestore.BackColor = Colors.FORE_COLOR_WHITE;
                btnRestore.Font = Colors.FONT_LABEL;
                btnRestore.ForeColor = Colors.BACK_COLOR_RGB;

                btnPrevBatch.BackColor = Colors.FORE_COLOR_WHITE;
                btnPrevBatch.Font = Colors.FONT_LABEL;
                btnPrevBatch.ForeColor = Colors.BACK_COLOR_RGB;

                btnNextBatch.BackColor = Colors.FORE_COLOR_WHITE;
                btnNextBatch.Font = Colors.FONT_LABEL;
                btnNextBatch.ForeColor = Colors.BACK_COLOR_RGB;

                // panel color
                pnlInputControls.BackColor = Colors.PANEL_BACK_COLOR_RGB;
            }
            catch (System.Exception)
            {

                // throw without an argument keeps the original stack trace for the caller.
                throw;
            }
        }
        /// <summary>
        /// Restore_UI: Grid Style
        /// </summary>
        private void GridStyle()
        {
            try
            {
                // The header font is derived from the current header font, keeping family and size
                // and making it bold.
                sgFiles.ColumnHeadersDefaultCellStyle.Font = new System.Drawing.Font(sgFiles.ColumnHeadersDefaultCellStyle.Font, FontStyle.Bold);
                // Without the blank new-row line at the end, the grid's row count equals the
                // number of data rows.
                sgFiles.AllowUserToAddRows = false;
                // Header BackColor and selection colors set below only take effect when header
                // visual styles are off.
                sgFiles.EnableHeadersVisualStyles = false;
                // With resizing disabled the header stays at exactly 25 pixels, overriding the 30
                // set in Grid_Add_Columns.
                sgFiles.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
                sgFiles.ColumnHeadersHeight = 25;
                sgFiles.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft;

                sgFiles.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
                sgFiles.CellBorderStyle = DataGridViewCellBorderStyle.Raised;

                sgFiles.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Raised;
                sgFiles.RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.Raised;
                // Restore_UI:X Grid BackGround Color
                sgFiles.BackgroundColor = Colors.GRID_BACKGROUNDCOLOR;

                sgFiles.GridColor = Colors.GRID_COLOR;

                sgFiles.DefaultCellStyle.SelectionBackColor = Colors.GRID_SELECTION_BACKCOLOR;
                sgFiles.DefaultCellStyle.SelectionForeColor = Colors.GRID_SELECTION_FORECOLOR;
                // Rows alternate between this color and GRID_ALT_RDFS_BACKCOLOR set below, the
                // latter on odd-indexed rows.
                sgFiles.RowsDefaultCellStyle.BackColor = Colors.GRID_ROW_DCS_BACKCOLOR;

                sgFiles.ColumnHeadersDefaultCellStyle.SelectionBackColor = Colors.GRID_COLHEAD_DCS_SELECTION_BKCOLOR;
                sgFiles.RowHeadersDefaultCellStyle.SelectionBackColor = Colors.GRID_ROWHEAD_DCS_SELECTION_BKCOLOR;

                sgFiles.ColumnHeadersDefaultCellStyle.SelectionForeColor = Colors.GRID_COLHEAD_DCS_SELECTION_FCOLOR;
                sgFiles.RowHeadersDefaultCellStyle.SelectionForeColor = Colors.GRID_ROWHEAD_DCS_SELECTION_FCOLOR;


                sgFiles.AlternatingRowsDefaultCellStyle.BackColor = Colors.GRID_ALT_RDFS_BACKCOLOR;
                sgFiles.ColumnHeadersDefaultCellStyle.BackColor = Colors.GRID_COLHEAD_BACKCOLOR;

                sgFiles.RowHeadersDefaultCellStyle.BackColor = Colors.GRID_ROWHEAD_BACKCOLOR;
            }
            catch (System.Exception)
            {
                // Rethrows so callers such as Grid_Add_Columns and FillGrid decide what happens on
                // a styling failure.
                throw;
            }
        }

        /// <summary>
        /// Add a Header CheckBox
        /// </summary>
        private void Add_Header_CheckBox()
        {
            // Places the shared checkboxHeader in the header of the first grid column and wires
            // its CheckedChanged handler; errors are logged, not thrown.
            try
            {
                // Removes every child control of sgFiles, so a checkbox added by an earlier call
                // is gone before it is added again.
                sgFiles.Controls.Clear();
                //Get the column header cell bounds
                var rect = sgFiles.GetCellDisplayRectangle(0, -1, true);
                // X and Y are overwritten, so the checkbox always sits 8 pixels from the grid's
                // top-left corner whatever bounds were measured.
                rect.X = 8;
                rect.Y = 8;
                checkboxHeader.Name = "cbSelect";
                // The measured size is not used either; the checkbox is always 12 by 12 pixels.
                checkboxHeader.Size = new System.Drawing.Size(12, 12);
                checkboxHeader.Location = rect.Location;
                // The handler is added on each call and not removed here, so after n calls
                // checkboxHeader_CheckedChanged runs n times per toggle.
                checkboxHeader.CheckedChanged += checkboxHeader_CheckedChanged;
                // BeginInvoke queues the Add on the UI thread to run after the current message is
                // handled; it needs the control's window handle, and an InvalidOperationException
                // without one is logged by the catch.
                this.BeginInvoke(new System.Action(() => { sgFiles.Controls.Add(checkboxHeader); }));
            }
            catch (System.Exception ex)
            {
                Manager.WriteLog("Excp(Add_Header_CheckBox) - " + ex.Message, 0);
            }
        }
        /// <summary>
        /// Builds the WHERE text for the catalog query from the search box, backup set, date and
        /// location inputs, storing each part in a Manager field and returning them joined with
        /// AND; returns an empty string when no input adds a filter.
        /// </summary>
        private string checkFilters()
        {
            string strFilters = "";
            DateTime dtTo;
            // Despite their names, strSetName ends up as the end of the To day and strBkupLoc as
            // the end of the From day, both as date literals.
            string strDate="";
            string strSetName="";
            string strBkupLoc="";

            try
            {
                string dateFilter = "";
                string setFilter = "";
                string locFilter = "";
                string sql;
                string[] arr;
                string sqlCol="";
                // Only the whole text is trimmed, so "a; b" yields "a" and " b", and the second
                // piece keeps its leading space.
                string[] strsubstr = txtSearchString.Text.Trim().Split(';');
                int i;
                sql = "";
                arr = strsubstr;
                


                sql = "";                

                // [FileName] is the searched column for either database type.
                if (Manager.DBType == Manager.eDataBaseType.MDB) { sqlCol = "[FileName]"; }
                else
        { sqlCol = "[FileName]"; }

                // GetUpperBound(0) is Length - 1, so the loop visits every piece of the split
                // text.
                for (i = 0; i <= arr.GetUpperBound(0); i++)
                {
                    string searchItem;

                    searchItem = arr[i];

                    // Empty pieces, such as from ";;", and the match-all patterns "*.*" and "*"
                    // add no predicate.
                    if (!string.IsNullOrEmpty(searchItem) && searchItem != "*.*" && searchItem != "*")
                    {
                        // Stars are removed and the rest matched as a substring, so "rep*.doc"
                        // becomes LIKE '%rep.doc%'; a piece without a star gives the same kind of
                        // substring match.
                        if (searchItem.IndexOf('*') >= 0)
                        {
                            var searchWord = searchItem.Replace("*", "");
                            // Pieces are joined with OR, so "a;b" gives ([FileName] LIKE '%a%') OR
                            // ([FileName] LIKE '%b%').
                            if (!string.IsNullOrEmpty(sql)) { sql += " OR "; }
                            if (Manager.DBType == Manager.eDataBaseType.MDB)                            
                            { 
                                // Single quotes are doubled so a term like it's becomes it''s and
                                // the literal stays closed.
                                sql = sql + "(" + sqlCol + " LIKE '%" + searchWord.Replace("'", "''") + "%')";
                            }
                            else
                            { 
                                // For any database type other than MDB the pattern gets the N
                                // prefix, making it a Unicode string literal in SQL Server.
                                sql = sql + "(" + sqlCol + " LIKE " + "N'%" + searchWord.Replace("'", "''") + "%')"; 
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(sql)) { sql += " OR "; }
                            if (Manager.DBType == Manager.eDataBaseType.MDB)
                            { 
                                sql = sql + "(" + sqlCol + " LIKE " + "'%" + searchItem.Replace("'", "''") + "%')";
                            }
                            else
                            { 
                                sql = sql + "(" + sqlCol + " LIKE " + "N'%" + searchItem.Replace("'", "''") + "%')"; 
                            }
                        }
                    }
                }    

                // "All" sets lngSetID to 0; lngSetID is a field, so the chosen set stays available
                // to other members after this returns.
                if (cmbBackupset.Text.Trim() == "All") { lngSetID = 0; }
                else
                {
                    lngSetID = getBackupSetID(cmbBackupset.Text.Trim());
                }

                // Only an ID above zero adds the set filter, so a lookup yielding zero or less
                // also means no set filter.
                if (lngSetID > 0)
                {

                    setFilter = " ([SetNameID] = " + lngSetID + ")";
                }

                // get the from and to dates

                strDate = dtpFrom.Value.Date.ToString(cEnglishCulture);
                // The To date is moved to 23:59:59 of its day, so "Between Dates" includes every
                // row stamped on the last day.
                dtTo = dtpTo.Value.Date;
				dtTo = dtTo.AddHours(23);
				dtTo = dtTo.AddMinutes(59);
				dtTo = dtTo.AddSeconds(59);
				// Formatting with cEnglishCulture instead of the current culture keeps the literal
				// text independent of the user's regional settings.
				strSetName = dtTo.ToString(cEnglishCulture);
				// End of the From day, used as the upper bound of "On Date" so a single day spans
				// midnight to 23:59:59.
				var tempfrom = dtpFrom.Value.Date.AddHours(23);
				tempfrom = tempfrom.AddMinutes(59);
				tempfrom = tempfrom.AddSeconds(59);
				strBkupLoc = tempfrom.ToString(cEnglishCulture);
				// SQL Server takes quoted date strings while the Access branch uses # delimiters;
				// this test is on MSSQL, whereas the LIKE branches above test for MDB.
				if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    strDate = "'" + strDate + "'";
                    strSetName = "'" + strSetName + "'";
                    strBkupLoc = "'" + strBkupLoc + "'";
                }
                else
                { 
                    strDate = "#" + strDate + "#"; 
                    strSetName = "#" + strSetName + "#"; 
                    strBkupLoc = "#" + strBkupLoc + "#";
                }

                // Cases match the exact trimmed combo text; any other text leaves dateFilter
                // empty.
                switch (cmbDate.Text.Trim())
                {
                    case "On Date":
                        dateFilter = " (([DateStamp] >= " + strDate + ")  AND " +
                                     "([DateStamp] <= " + strBkupLoc + ")) ";
                        break;

                    case "Before Date":
                        // "Before Date" compares against midnight of the From day, so rows stamped
                        // later that same day are excluded.
                        dateFilter = " ([DateStamp] <= " + strDate + ") ";
                        break;

                    case "After Date":
                        // "After Date" compares against midnight, so rows from the whole From day
                        // are included.
                        dateFilter = " ([DateStamp] >=" + strDate + ") ";
                        break;

                    case "Between Dates":
                        dateFilter = " (([DateStamp] >=" + strDate + ") AND " +
                                     "([DateStamp] <= " + strSetName + "))";
                        break;

                    default:
                        dateFilter = "";
                        break;
                }

                string subStrFunc = "";
                if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    subStrFunc = "SUBSTRING";
                }
                else
                {
                    subStrFunc = "MID";
                }

                // BackupLocation is read as a string of flag characters, 1-based in both SUBSTRING
                // and MID: position 1 for Server, 2 for Local, 3 for Cloud. A value of "110"
                // matches Server and Local but not Cloud.
                switch (cmbBackupLocation.Text.Trim())
                {
                    case "Local":
                        locFilter = " (" + subStrFunc + "([BackupLocation],2,1)='1') ";
                        break;
                    case "Cloud":
                        locFilter = " (" + subStrFunc + "([BackupLocation],3,1)='1') ";
                        break;
                    case "Server":
                        locFilter = " (" + subStrFunc + "([BackupLocation],1,1)='1') ";
                        break;
                    default:
                        locFilter = "";
                        break;
                }

                // Each Manager filter field is reset before its check so a value from an earlier
                // call never survives when the input no longer adds that filter.
                Manager.Filters_Filename = "";
                if (!string.IsNullOrEmpty(sql))
                {
                    Manager.Filters_Filename = sql;

                    if (!string.IsNullOrEmpty(strFilters))
                    {
                        strFilters = strFilters + " AND " + sql;
                    }
                    else
                    {
                        strFilters = sql;
                    }
                }
                // Order of appending is name, set, date, location, so the returned text lists the
                // parts in that order.
                Manager.Filters_SetName = "";
                if (!string.IsNullOrEmpty(setFilter))
                {
                    Manager.Filters_SetName = setFilter;
                    if (!string.IsNullOrEmpty(strFilters))
                    {
                        strFilters = strFilters + " AND " + setFilter;
                    }
                    else
                    {
                        strFilters = setFilter;
                    }
                }
                Manager.Filters_Date = "";
                if (!string.IsNullOrEmpty(dateFilter))
                {
                    Manager.Filters_Date = dateFilter;
                    if (!string.IsNullOrEmpty(strFilters))
                    {
                        strFilters = strFilters + " AND " + dateFilter;
                    }
                    else
                    {
                        strFilters = dateFilter;
                    }
                }
                Manager.Filters_BkupLoc = "";
                if (!string.IsNullOrEmpty(locFilter))
                {
                    Manager.Filters_BkupLoc = locFilter;
                    if (!string.IsNullOrEmpty(strFilters))
                    {
                        strFilters = strFilters + " AND " + locFilter;
                    }
                    else
                    {
                        strFilters = locFilter;
                    }
                }

                // Every "[" gets a table alias, e.g. [DateStamp] becomes FC.[DateStamp] for MDB
                // and C.[DateStamp] otherwise, so the consuming query must use that alias; the
                // Manager filter fields were set earlier and keep the unprefixed form.
                if (Manager.ENH_RestoreAll)
                {
                    if(Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        strFilters = strFilters.Replace("[", "FC.[");
                    }
                    else
                    {
                        strFilters = strFilters.Replace("[", "C.[");
                    }
                }
            }
            catch (System.Exception excp)
            {
                // On an exception the message is logged and whatever strFilters held at that point
                // is returned.
                Manager.WriteLog("Excp(checkFilters) - " + excp.Message);
            }
            return strFilters;

        }

        /// <summary>
        /// Update the DB with the filenames retrieved from CD/Web/Rdisk etc
        /// </summary>
        public void Update_DB()
        {
            try
            {
                // Logs the call, then sets Manager.ENH_SubStatus, a status value held in Manager
                // where other code can read it.
                Manager.WriteLog("Calling Update_DB()...");
                Manager.ENH_SubStatus = "Start_Search Start";
            }
            catch (System.Exception excp)
            {
                Manager.WriteLog("Excp(Update_DB) - " + excp.Message);
            }
        }



        /// <summary>
        /// Makes sure the SetNames table has an RStatus column and reloads dtBackupSets with ID,
        /// NAME and RStatus ordered by name; does nothing when dtBackupSets is null or empty.
        /// </summary>
        private void AddColumn_RestoreStatus()
        {
            int results;
            string sql;
            try
            {
                Manager.WriteLog("Calling AddColumn_RestoreStatus()...");
                if (dtBackupSets != null && dtBackupSets.Rows.Count > 0)
                {
                    // The column check runs against the loaded DataTable, not the database, so it
                    // depends on dtBackupSets having been loaded with all columns of SetNames.
                    if (Manager.CheckColumnExists(dtBackupSets, "RStatus") == false)
                    {
                        Manager.AddColumnToTable("SetNames", "RStatus", "Number", "int");
                        // Every row gets RStatus 0; the table is reloaded only when the update
                        // reports at least one affected row, otherwise dtBackupSets keeps its old
                        // columns.
                        results = Manager.UpdateFieldsWithDefault("SetNames", "RStatus", 0);
                        if (results > 0)
                        {
                            Manager.WriteLog("RStatus column added sucessfully.");
                            sql = "Select [ID], [NAME], RStatus FROM SetNames ORDER BY [NAME]";
                            // get_Data replaces dtBackupSets with a new table, so code holding the
                            // previous table keeps the old data.
                            dtBackupSets = get_Data(sql);
                        }

                    }
                    else
                    {
                        sql = "Select [ID], [NAME], RStatus FROM SetNames ORDER BY [NAME]";
                        dtBackupSets = get_Data(sql);
                    }
                }
            }
            catch (System.Exception excp)
            {
                Manager.WriteLog("Excp(AddColumn_RestoreStatus) - " + excp.Message);
            }
        }
    }
}
