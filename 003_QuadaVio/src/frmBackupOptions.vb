' Holds a dialog for advanced backup settings. It reads on/off flags and a priority from a
' writable registry key and two folder paths from the Preferences table, and it fills all captions
' from an INI language file. Load has to localize, bind the combo items, load the values and then
' reset btnMode, in that order. Every edit handler switches btnMode to "Apply", so the one button
' either saves and reverts to Ok or closes the form. The handlers for CopyStuff's Successful and
' Failed events store an outcome in MoveStatus and MoveMsg, then pass control to CloseForm, which
' reports the outcome and closes the dialog.
Option Explicit On

Imports System.Windows.Forms
Imports System.Environment
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Resources
Imports RBackupDAL
Imports RBSysLibNet82
Imports QuadaVio.QuadaVio
Partial Public Class frmBackupOptions
    Dim rm As ResourceManager
    Dim RDAL As New DataAccess
    ''' <summary>
    ''' Settings key opened for writing in Load and read by GetBackupOptions; it stays Nothing if
    ''' the key cannot be opened.
    ''' </summary>
    Dim root As Microsoft.Win32.RegistryKey = Nothing
    Private cCrypto As clsEncrypt
    Dim rbCrypto As New cCryptoSys
    Dim bEncryptionChanged As Boolean = False
    Dim encKeyLength As Integer = 0
    Private BitBackupPath, TempPath As String
    Private nFileCount As Long
    Public Shared nFilesCopied As Long
    Private WithEvents estimateFile As cEstimator
    Private SourceDir, DestDir As String
    Public cLog As New ClientLog
    ''' <summary>
    ''' Holds "Ok" when nothing has been edited and "Apply" after any edit; btnApply_Click and
    ''' ChangeButtonCaption branch on it.
    ''' </summary>
    Public btnMode As String
    Dim thrdCopyFiles As Thread
    Private WithEvents CopyStuff As New CopyFiles
    Private MoveMsg As String
    ''' <summary>
    ''' Outcome of the folder copy, set by CompletedCopying or FailedCopying; CloseForm uses it to
    ''' choose the message icon and caption.
    ''' </summary>
    Private MoveStatus As Boolean = True
    Public strLangPath As String

    Private Sub btnTempPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTempPath.Click
        ' Only an OK result with a non-empty SelectedPath is copied, because both browse buttons
        ' share this dialog and it can still hold the folder picked earlier.
        If folderbrowserDlg.ShowDialog() = DialogResult.OK AndAlso Not folderbrowserDlg.SelectedPath = "" Then
            txtTempPath.Text = folderbrowserDlg.SelectedPath
            btnMode = "Apply"
            ChangeButtonCaption()
        End If
    End Sub

    Private Sub btnBitBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBitBackup.Click
        If folderbrowserDlg.ShowDialog() = DialogResult.OK AndAlso Not folderbrowserDlg.SelectedPath = "" Then
            txtBitBackupPath.Text = folderbrowserDlg.SelectedPath
            btnMode = "Apply"
            ChangeButtonCaption()
        End If
    End Sub

    ''' <summary>
    ''' If root is Nothing, the first GetValue throws into the Catch, so the Preferences query below
    ''' is also skipped and only a log entry remains.
    ''' </summary>
    Private Sub GetBackupOptions()
        Dim rdr As IDataReader = Nothing
        Try


            ' Any stored value other than the text "True" selects index 0 ("At End"); "True"
            ' selects index 1 ("File by File"), matching the order in BindTransferValues.
            If root.GetValue("VerifyEach") = "True" Then
                cmbTransferVerfication.SelectedIndex = 1
            Else
                cmbTransferVerfication.SelectedIndex = 0
            End If
            ' CBool on a missing value (Nothing) gives False, so an absent flag leaves its box
            ' unchecked.
            chkRunSchedule.Checked = CBool(root.GetValue("RunSchedule"))
            chkStoreCatalog.Checked = CBool(root.GetValue("SaveCat"))
            chkQuietMode.Checked = CBool(root.GetValue("QuietMode"))
            chkStealthMode.Checked = CBool(root.GetValue("StealthMode"))
            ' Stored priority is one-based against the three items from BindPriorityValues, e.g. a
            ' stored 2 becomes index 1, "Normal".
            cmbPriority.SelectedIndex = CInt(root.GetValue("Priority")) - 1

            RDAL.ConnectionString = clsProperty.ConnectionString
            RDAL.Provider = clsProperty.Provider

            ' Only TempPath and PatchRefPath are used from the query; if several rows come back,
            ' the last one read sets both boxes, and with no rows the boxes keep their earlier
            ' text.
            rdr = RDAL.GetReader("Select EncryptMethod, EncryptPW, TempPath, PatchRefPath From Preferences")
            While rdr.Read
                ' CStr on a database null throws, which lands in the Catch and leaves the
                ' remaining paths unset.
                TempPath = CStr(rdr("TempPath"))
                txtTempPath.Text = TempPath
                BitBackupPath = CStr(rdr("PatchRefPath"))
                txtBitBackupPath.Text = BitBackupPath
            End While
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, _
                          "[Failure] in Module : frmBackupOptions.GetBackupOptions : " & ex.Message)
        Finally
            ' The reader is closed in Finally so a failed read does not leave it open.
            If rdr IsNot Nothing Then rdr.Close()
        End Try
    End Sub

    Private Sub frmBackupOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            rm = New ResourceManager("QuadaVio.resource", Assembly.GetExecutingAssembly())

            ' For a Language of "en" this gives StartupPath\Culture\en\en.ini; it must be set
            ' before ChangeCulture and the Bind methods, which all read strLangPath.
            clsProperty.LanguagePath = Application.StartupPath + "\Culture\" + clsProperty.Language + "\" + clsProperty.Language + ".ini"

            strLangPath = clsProperty.LanguagePath

            ChangeCulture()
            cCrypto = New clsEncrypt()
            ' Opened writable (second argument True) so the same key can be used later for saving;
            ' it returns Nothing when the key does not exist.
            root = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings", True)
            ' Items must exist before GetBackupOptions sets SelectedIndex, or those index
            ' assignments would fail.
            BindTransferValues()
            BindPriorityValues()
            GetBackupOptions()
            ' Loading values fires the CheckedChanged, TextChanged and SelectedIndexChanged
            ' handlers, which set "Apply"; resetting here makes a freshly opened form show Ok.
            btnMode = "Ok"
            ChangeButtonCaption()
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, _
                          "[Failure] in Module : frmBackupOptions.Load : " & ex.Message)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub


    ''' <summary>
    ''' The same button saves when there are pending edits and closes otherwise; after a save it
    ''' switches back to Ok so the next click closes.
    ''' </summary>
    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        If btnMode = "Apply" Then
            SaveBackupOptions()
            btnMode = "Ok"
            ChangeButtonCaption()
        Else
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Each lookup passes the English text as DefaultValue, and any exception is only logged, so
    ''' controls set before a failure keep their new captions.
    ''' </summary>
    Private Sub ChangeCulture()
        Try
            lblTransferVerfication.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblTransferVerfication", "Transfer Verfication")
            chkRunSchedule.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkRunSchedule", "Run Schedule on Startup")
            chkStoreCatalog.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkStoreCatalog", "Always Store Catalog")
            chkQuietMode.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkQuietMode", "Hide The Backup Progress Screen During Scheduled Backups")
            chkStealthMode.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkStealthMode", "Stealth Mode")
            lblProcessingPriority.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblProcessingPriority", "Processing Priority")
            lblTempFilePath.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblTempFilePath", "Temporary File Path")
            lblBitBackupPath.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBitBackupPath", "Bit Backup Ref. Path")
            ' Starts with the Ok caption, the state the form is in after Load; ChangeButtonCaption
            ' changes it later.
            btnApply.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnOk", "Ok")
            btnCancel.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnCancel", "Cancel")
            Me.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "frmBackupOptions", "Advanced Backup Options")
            ToolTip1.SetToolTip(lblTransferVerfication, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblTransferVerficationToolTip", "Transfer Verification Mode (File-By-File)"))
            ToolTip1.SetToolTip(chkRunSchedule, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkRunScheduleToolTip", "Run backup scheduler when windows starts."))
            ToolTip1.SetToolTip(chkStoreCatalog, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkStoreCatalogToolTip", "If checked, catalog will always be sent on schedule, even if 0 files are backed up."))
            ToolTip1.SetToolTip(chkQuietMode, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkQuietModeToolTip", "Insure the progress screen is hidden during schedules backups."))
            ToolTip1.SetToolTip(chkStealthMode, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkStealthModeToolTip", "If checked, prevents the Tray Icon and other screens from showing."))
            ToolTip1.SetToolTip(lblProcessingPriority, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblProcessingPriorityToolTip", "Select Windows Processing Priority (Default=Normal)"))
            ToolTip1.SetToolTip(lblTempFilePath, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblTempFilePathToolTip", "Designate Where to create work files"))
            ToolTip1.SetToolTip(lblBitBackupPath, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBitBackupPathToolTip", "Designate Where to store patch files"))
            ToolTip1.SetToolTip(btnTempPath, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnTempPathToolTip", "Click to browse the folder"))
            ToolTip1.SetToolTip(btnBitBackup, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnTempPathToolTip", "Click to browse the folder"))
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, _
                         "[Failure] in Module : frmBackupOptions.ChangeCulture : " & ex.Message)
        End Try
    End Sub

    Private Sub cmbTransferVerfication_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbTransferVerfication.SelectedIndexChanged
        btnMode = "Apply"
        ChangeButtonCaption()

    End Sub
    ''' <summary>
    ''' Called after every change to btnMode so the button caption always matches what a click will
    ''' do.
    ''' </summary>
    Private Sub ChangeButtonCaption()
        If btnMode = "Ok" Then
            btnApply.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnOk", "Ok")
        Else
            btnApply.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnApply", "Apply")
        End If
    End Sub

    Private Sub chkRunSchedule_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRunSchedule.CheckedChanged
        btnMode = "Apply"
        ChangeButtonCaption()
    End Sub

    Private Sub chkStoreCatalog_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkStoreCatalog.CheckedChanged
        btnMode = "Apply"
        ChangeButtonCaption()
    End Sub

    Private Sub chkQuietMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkQuietMode.CheckedChanged
        btnMode = "Apply"
        ChangeButtonCaption()
    End Sub


    Private Sub chkStealthMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkStealthMode.CheckedChanged
        btnMode = "Apply"
        ChangeButtonCaption()
    End Sub
    Private Sub cmbPriority_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPriority.SelectedIndexChanged
        btnMode = "Apply"
        ChangeButtonCaption()
    End Sub

    Private Sub txtTempPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTempPath.TextChanged
        btnMode = "Apply"
        ChangeButtonCaption()
    End Sub

    Private Sub txtBitBackupPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBitBackupPath.TextChanged
        btnMode = "Apply"
        ChangeButtonCaption()
    End Sub


    ''' <summary>
    ''' The source folder is deleted only after the copy reports success. If the delete throws, the
    ''' error is logged and reported as a failure through CloseForm.
    ''' </summary>
    Private Sub CompletedCopying() Handles CopyStuff.Successful
        Try
            Dim SourceFolder As New DirectoryInfo(SourceDir)
            SourceFolder.Delete(True)
            ' The log line is always in English, while MoveMsg below is assembled from translated
            ' pieces around the two folder paths.
            cLog.WriteLog(Now, clsProperty.ProductVersion, "BitBackup Folder Moved Sucessfully From " + SourceDir + " To " + DestDir)
            MoveStatus = True
            MoveMsg = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BitBackupMoved", "BitBackup Folder Moved Sucessfully") + " " + GetLanguageValues(strLangPath.ToString, "SimpleInterface", "From", "From") + " " + SourceDir + " " + GetLanguageValues(strLangPath.ToString, "SimpleInterface", "To", "To") + DestDir
            CloseForm()
        Catch ex As Exception
            cLog.WriteLog(Now, clsProperty.ProductVersion, "Failed To Delete BitBackup Source Dir :" + ex.Message)
            MoveMsg = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "FailedToDeleteBitBackupSourceMsg", "Failed To Delete BitBackup Source Dir") + " " + SourceDir + ":" + ex.Message
            MoveStatus = False
            CloseForm()
        End Try
    End Sub

    ''' <summary>
    ''' Reason comes from CopyStuff and is added to both the log entry and the message shown to the
    ''' user.
    ''' </summary>
    Private Sub FailedCopying(ByVal Reason As String) Handles CopyStuff.Failed
        cLog.WriteLog(Now, clsProperty.ProductVersion, "Failed To Move BitBackup Folder From " + SourceDir + " To " + DestDir + ":" + Reason)
        MoveMsg = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "FailedToMoveBitBackupMsg", "Failed To Move BitBackup Folder ") + " " + GetLanguageValues(strLangPath.ToString, "SimpleInterface", "From", "From") + " " + SourceDir + " " + GetLanguageValues(strLangPath.ToString, "SimpleInterface", "To", "To") + " " + DestDir + ":" + Reason
        MoveStatus = False
        CloseForm()
    End Sub

    ''' <summary>
    ''' CopyStuff's events may be raised off the UI thread; Invoke re-runs this method on the form's
    ''' thread, where the else branch can safely touch controls and show a message box.
    ''' </summary>
    Private Sub CloseForm()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf CloseForm))
        Else
            ' Both branches stop the spinner and set the same height; only the label text, the
            ' caption key and the icon depend on MoveStatus.
            If MoveStatus = True Then
                Me.moveSpinProgress.Enabled = False
                Me.Height = 319
                lblMove.Text = "Completed"
                MessageBox.Show(MoveMsg, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Information", "Information"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Me.moveSpinProgress.Enabled = False
                Me.Height = 319
                lblMove.Text = "Move Failed"
                MessageBox.Show(MoveMsg, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Failure", "Failure"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            ' The form closes after the user dismisses the message, whatever the outcome.
            Me.Close()
        End If
    End Sub


    ''' <summary>
    ''' Item order sets the index mapping used in GetBackupOptions: index 0 Low, 1 Normal, 2 High.
    ''' </summary>
    Private Sub BindPriorityValues()
        cmbPriority.Items.Clear()
        cmbPriority.Items.Add(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "cmbLow", "Low"))
        cmbPriority.Items.Add(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "cmbNormal", "Normal"))
        cmbPriority.Items.Add(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "cmbHigh", "High"))
    End Sub

    ''' <summary>
    ''' Index 0 is "At End" and index 1 is "File by File", the order GetBackupOptions relies on for
    ''' the VerifyEach value.
    ''' </summary>
    Private Sub BindTransferValues()
        cmbTransferVerfication.Items.Clear()
        cmbTransferVerfication.Items.Add(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "cmbAtEnd", "At End"))
        cmbTransferVerfication.Items.Add(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "cmbFilebyfile", "File by File"))
    End Sub

    ''' <summary>
    ''' Creates a new clsINIReadWrite for every lookup and returns whatever INIRead gives for the
    ''' section and key, with DefaultValue passed through.
    ''' </summary>
    Public Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Dim clsLangPack As New clsINIReadWrite
        Return clsLangPack.INIRead(FilePath, Section, Key, DefaultValue)
    End Function

End Class
