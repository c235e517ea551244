' Preferences window that loads the log level and lock flags from a machine-wide registry key, and
' decrypts connection settings from the Preferences table into text boxes. Load fills every
' control and then clears ChangeStatus, so the edit handlers that fire while filling do not count
' as user edits. Each edit handler sets ChangeStatus and relabels the single button from Cancel to
' Save Settings. Its click either returns to the client window, or validates the input, writes
' registry values, stores re-encrypted fields through the data access layer and applies a new
' language. Locked fields and admin menus open only after a login dialog succeeds, which is
' tracked in bLocked, eLocked and shared flags.
#Region "Imports"

Imports System
Imports System.Data
Imports System.IO
Imports System.DirectoryServices
Imports System.Resources
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Net.Sockets
Imports ADODB
Imports System.Reflection
imports System.runtime.interopservices.marshal
Imports System.Diagnostics
Imports QuadaVio.com.base22
Imports Microsoft.Win32

#End Region

Namespace QuadaVio

Public Class frmSettings

#Region " Global Declarations "

    Dim rm As New ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly)
    ''' <summary>
    ''' Data access object created fresh in Load and in the save handler, then set to Nothing when
    ''' each is done.
    ''' </summary>
    Private RDAL As RBackupDAL.DataAccess
    ''' <summary>
    ''' Settings registry key opened once in Load and reused by the save and advanced-mode handlers.
    ''' Those handlers assume Load opened it.
    ''' </summary>
    Private root As RegistryKey
    Dim cLog As New ClientLog
    ''' <summary>
    ''' Shared so it outlives one form instance. Load resets it to False, and it becomes True once
    ''' the user agrees to change the logon password, which suppresses the repeated prompt.
    ''' </summary>
    Shared bChangePassword As Boolean
    ''' <summary>
    ''' Set True by any edit handler. It decides whether the save button really saves or just
    ''' cancels back to the client window.
    ''' </summary>
    Dim ChangeStatus As Boolean
    ''' <summary>
    ''' Language in effect when the form loaded. Save compares it with the drop-down to decide
    ''' whether to reapply the culture.
    ''' </summary>
    Dim sLanguage As String
    ''' <summary>
    ''' Decrypted override password copied from the text box in Load. It is passed to every login
    ''' dialog this form opens.
    ''' </summary>
    Public Shared sOverridePW As String = Nothing
    ''' <summary>
    ''' True means the login group is open. It is set from the OverrideLocks registry value or after
    ''' a successful login on the lock picture.
    ''' </summary>
    Dim bLocked As Boolean = False
    ''' <summary>
    ''' True means the encryption key dialog may open without another login prompt.
    ''' </summary>
    Dim eLocked As Boolean = False
    ''' <summary>
    ''' Loaded from the OverrideUserLock registry value. When True, the unlock login also receives
    ''' the stored user password.
    ''' </summary>
    Public Shared bOverrideUserLock As Boolean = False
    Dim rbCrypto As RBSysLibNet82.cCryptoSys = New RBSysLibNet82.cCryptoSys
    Public strLangPath As String
    ''' <summary>
    ''' User password as decrypted in Load, handed to login dialogs.
    ''' </summary>
    Dim userPwd As String
    ''' <summary>
    ''' Shared flag read and cleared after an unlock login. When it is already True at that point,
    ''' the login group and field masks are left unchanged.
    ''' </summary>
    Public Shared bUserUnlocked As Boolean = False
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Builds the form from the registry and database, then applies edition and customization
    ''' limits to the menus. On failure it logs the error, and closes the form only when the
    ''' registry key was never opened.
    ''' </summary>
    Private Sub frmSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

#Region " Variables "

        Dim myEncrypt As clsEncrypt
        ''Imports recordset into the class
        Dim IDr As System.Data.IDataReader = Nothing

#End Region

        Dim sFuncName As String = "QuadaVio.frmSettings.frmSettings_Load"
        Dim ico As System.Drawing.Icon
        Dim unlockImage As System.Drawing.Image
        cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "[Loading] : Preferences")

        Try
            RDAL = New RBackupDAL.DataAccess
            RDAL.RBackupDALVersion = clsProperty.ProductVersion

            ' Builds the language file path from the current language. For example, "English US"
            ' gives StartupPath\Culture\English US\English US.ini.
            clsProperty.LanguagePath = Application.StartupPath + "\Culture\" + clsProperty.Language + "\" + clsProperty.Language + ".ini"
            strLangPath = clsProperty.LanguagePath

            sLanguage = clsProperty.Language
            ' Runs before the log level is selected, because changeCulture clears and refills the
            ' log level list.
            changeCulture()
            bChangePassword = False
            
            ''Assign icon to the form
            ico = New System.Drawing.Icon(Application.StartupPath & "\RBIcon.ico")
            Me.Icon = ico
            ' Fills the language list from culture.ini before the current language is shown in it.
            PopulateLanguage()
            ddlLanguage.Text = clsProperty.Language
            lblLang.Text = clsProperty.Language
            ddlLanguage.Visible = True
            lblLang.Visible = True
            ddlLogLevel.SelectedIndex = 0

            ' Opened writable because the save and advanced-mode handlers write through root. If
            ' the key does not exist, root is Nothing and the next line throws. The Catch then
            ' reports the error and closes the form.
            root = Registry.LocalMachine.OpenSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings", True)
            ' Trace is stored apart from LogLevel. Trace "True" selects list entry 3, whatever
            ' LogLevel holds. Otherwise LogLevel is used as the list index, for example "2"
            ' selects the third entry.
            If Not root.GetValue("LogLevel") Is Nothing Then
                If Not root.GetValue("Trace") Is Nothing Then
                    If root.GetValue("Trace") = "True" Then
                        ddlLogLevel.SelectedIndex = 3
                    Else
                        ddlLogLevel.SelectedIndex = Int(root.GetValue("LogLevel"))
                    End If
                Else
                    ddlLogLevel.SelectedIndex = Int(root.GetValue("LogLevel"))

                End If
            End If
            If Not root.GetValue("OverrideUserLock") Is Nothing Then
                ' Convert.ToBoolean accepts "True" or "False" text here. Any other text raises an
                ' exception that the Catch below logs.
                bOverrideUserLock = Convert.ToBoolean(root.GetValue("OverrideUserLock"))
            End If
            RDAL.ConnectionString = clsProperty.ConnectionString
            RDAL.Provider = clsProperty.Provider

            ' Reads every row of Preferences. Each pass overwrites the same fields, so the last
            ' row read is the one shown.
            IDr = RDAL.ExecReader("*", "Preferences", "")
            myEncrypt = New clsEncrypt
            While IDr.Read()
                ' A DBNull column becomes an empty string before decryption, so a missing column
                ' yields an empty field rather than an exception.
                clsEscrow.Port = IIf(IDr("FtpPort") IsNot DBNull.Value, IDr("FtpPort"), "")
                clsEscrow.UserName = DESBytesNew.DecryptStringNew(IIf(IDr("FtpLogin") IsNot DBNull.Value, IDr("FtpLogin"), ""))
                clsEscrow.Password = DESBytesNew.DecryptStringNew(IIf(IDr("FtpPassword") IsNot DBNull.Value, IDr("FtpPassword"), ""))
                clsEscrow.ServerURL = DESBytesNew.DecryptStringNew(IIf(IDr("ServerURL") IsNot DBNull.Value, IDr("ServerURL"), ""))
                clsEscrow.AccountGroup = DESBytesNew.DecryptStringNew(IIf(IDr("Authentication") IsNot DBNull.Value, IDr("Authentication"), ""))
                clsEscrow.OverridePW = DESBytesNew.DecryptStringNew(IIf(IDr("OverridePW") IsNot DBNull.Value, IDr("OverridePW"), ""))

                txtPort.Text = clsEscrow.Port
                txtUserName.Text = clsEscrow.UserName
                txtPassword.Text = clsEscrow.Password
                ' The password is kept separately and copied into the confirm box, so the two
                ' boxes match and the confirm box starts disabled.
                userPwd = txtPassword.Text
                txtConfirmPassword.Text = txtPassword.Text
                txtServerURL.Text = clsEscrow.ServerURL
                txtAuthentication.Text = clsEscrow.AccountGroup
                txtOverridePW.Text = clsEscrow.OverridePW
                sOverridePW = ""
                sOverridePW = txtOverridePW.Text
            End While

            ' IDr is set to Nothing after disposal, so the Finally block does not dispose it and
            ' close the connection a second time.
            If IDr IsNot Nothing Then
                IDr.Dispose()
                RDAL.CloseConnection()
                IDr = Nothing
            End If

            ''Initialise valriables.
            txtConfirmPassword.Enabled = False
            ChangeStatus = False
            btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnCancel", "Cancel")

            ' The registry value is converted implicitly to Boolean. A missing value gives False,
            ' which keeps the login group disabled and shows the locked picture.
            bLocked = root.GetValue("OverrideLocks")
            If bLocked = False Then
                unlockImage = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\Locked.jpg"))
                gbLoginInfo.Enabled = False
            Else
                unlockImage = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\UnLocked.jpg"))
                bLocked = True
                gbLoginInfo.Enabled = True
                pbUnLock.Image = unlockImage
                mnuAdmin.Visible = True
                ' When locks are overridden from the registry, the encryption key menu also skips
                ' its login prompt.
                eLocked = True
            End If
            pbUnLock.Image = unlockImage

            ''Modify menu security for Client Locks
            If clsProperty.CustomizeClientLOCK = True Then
                mnuClientLocks.Visible = False
            Else
                mnuClientLocks.Visible = True
            End If

            If clsProperty.ClientEdition = "0" Then
                btnSwitchAdvanced.Enabled = False
                mnuAdvanced.Enabled = False
                mnuClientLocks.Enabled = False
            End If
            cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "[Loaded] : Preferences")
            RDAL = Nothing
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & sFuncName & " : " & ex.Message)
            ' Only a failure before the registry key opened closes the form. Later failures are
            ' logged and leave a partly filled form open.
            If root Is Nothing Then
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.Close()
            End If
        Finally
            ' Runs on the exception path too, and releases a reader that the normal path did not
            ' reach.
            If IDr IsNot Nothing Then
                IDr.Dispose()
                RDAL.CloseConnection()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Acts as Cancel while ChangeStatus is False. Otherwise it requires a non-empty override
    ''' password and matching password boxes. Only then does it write the registry values and, if
    ''' isPreferencesChanged reports a difference, store the fields.
    ''' </summary>
    Private Sub btnSaveSettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveSettings.Click
        Dim bReturn As Boolean = False
        If ChangeStatus = True Then
            Dim myEncrypt As clsEncrypt
            Dim sFuncName As String = "QuadaVio.frmSettings.btnSaveSettings_Click"

            Dim sUserName As String = Nothing
            Dim sPassWord As String = Nothing
            Dim sAccountGroup As String = Nothing
            Dim sPort As String = Nothing
            ' This local holds the encrypted override password sent to the database. It hides the
            ' shared sOverridePW, which this handler leaves as it was.
            Dim sOverridePW As String = Nothing
            Dim sServerURL As String = Nothing


            Try
                RDAL = New RBackupDAL.DataAccess
                RDAL.RBackupDALVersion = clsProperty.ProductVersion
                RDAL.ConnectionString = clsProperty.ConnectionString
                RDAL.Provider = clsProperty.Provider

                If Not txtOverridePW.Text = "" Then
                    If txtPassword.Text = txtConfirmPassword.Text Then

                        ' Mirrors the Load mapping. Trace (index 3) is written as LogLevel "1"
                        ' with Trace "True", and index 2 is written as LogLevel "2" with Trace
                        ' "False". Reopening the form therefore selects the same entry.
                        If (ddlLogLevel.SelectedIndex = 3) Then
                            root.SetValue("LogLevel", "1")
                            root.SetValue("Trace", "True")
                        Else
                            root.SetValue("LogLevel", ddlLogLevel.SelectedIndex.ToString())
                            root.SetValue("Trace", "False")
                        End If
                        ' Registry values are written on every valid save, even when the database
                        ' fields have not changed.
                        root.SetValue("Culture", ddlLanguage.Text)

                        ''Validate global app settings
                        If isPreferencesChanged() Then
                            bReturn = True
                            myEncrypt = New clsEncrypt

                            ''Verify fields
                            If Not txtUserName.Text = "" Then
                                clsEscrow.UserName = txtUserName.Text
                                sUserName = myEncrypt.EncryptAndCheck(txtUserName.Text)
                            End If

                            If Not txtPassword.Text = "" Then
                                clsEscrow.Password = txtPassword.Text
                                sPassWord = myEncrypt.EncryptAndCheck(txtPassword.Text)
                            End If

                            If Not txtOverridePW.Text = "" Then
                                clsEscrow.OverridePW = txtOverridePW.Text
                                sOverridePW = myEncrypt.EncryptAndCheck(txtOverridePW.Text)
                            End If

                            If Not txtAuthentication.Text = "" Then
                                clsEscrow.AccountGroup = txtAuthentication.Text
                                sAccountGroup = myEncrypt.EncryptAndCheck(txtAuthentication.Text)
                            End If

                            If Not txtPort.Text = "" Then
                                clsEscrow.Port = txtPort.Text
                                sPort = txtPort.Text
                            End If

                            If Not txtServerURL.Text = "" Then
                                clsEscrow.ServerURL = txtServerURL.Text
                                sServerURL = myEncrypt.EncryptAndCheck(txtServerURL.Text)
                            End If

                            RDAL.UpdatePreferences(sUserName, sPassWord, sAccountGroup, sPort, sServerURL, sOverridePW)
                        End If

                        ' Cleared so the button behaves as Cancel again if the form stays open.
                        ChangeStatus = False
                        cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "Preferences Updated Sucessfully")
                        ' Re-reads the language file and relabels both this form and the client
                        ' window only when the language selection differs from the one at load.
                        If Not sLanguage = ddlLanguage.Text Then

                            clsProperty.Language = ddlLanguage.Text
                            clsProperty.LanguagePath = Application.StartupPath & "\Culture\" & clsProperty.Language & "\" & clsProperty.Language & ".ini"
                            strLangPath = clsProperty.LanguagePath
                            changeCulture()
                            ''Set the culture on the client form
                            frmClient.SetCulture()
                        End If
                        MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "PreferencesSavedMsg", "Preferences Saved Successfully"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "Settings", "Settings"), MessageBoxButtons.OK, MessageBoxIcon.Warning)

                        If (bReturn = True) Then
                            ' The prompt appears only when pfonly holds exactly "False". A missing
                            ' value compares as empty text and skips it.
                            If root.GetValue("pfonly") = "False" Then
                                If MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "EncryptionChangedMsg", "Your encryption Key or other settings have been changed.  Would you like to create an updated emergency key File?"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "CreateKeyFile", "Create Key File"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                                    If folderbrowserDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                        Dim ret As Boolean = clsEscrow.CreateRecoveryDisk(folderbrowserDlg.SelectedPath.ToString)
                                    End If

                                End If
                            End If
                            ' GetValue defaults to True here, so a missing ShowPrintForm value
                            ' still shows the print form. Only an explicit "False" suppresses it.
                            If Not root.GetValue("ShowPrintForm", True) = "False" Then
                                clsEscrow.ShowPrintForm()
                            End If

                            bReturn = False
                        End If

                        frmClient.Show()

                        'reset the variable
                        RDAL = Nothing
                        Me.Dispose()
                    Else
                        MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "PasswordNotSameMsg", "Password and Confirm Password should be same"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "InvalidPassword1", "Invalid Password"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Else
                    MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "OverridePasswordEmptyMsg", "Override Password Cannot Be Empty"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "Invalid", "Invalid"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Catch ex As Exception
                cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & sFuncName & " : " & ex.Message)
            End Try
        Else
            ' Cancel path. No registry or database writes take place.
            frmClient.Show()
            Me.Dispose(True)
        End If

    End Sub

    'Sub confirm password for match
    Private Sub txtConfirmPassword_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtConfirmPassword.LostFocus
        ' Only warns. Focus is not kept and nothing is blocked, because the save handler repeats
        ' this check before writing.
        If Not txtPassword.Text = txtConfirmPassword.Text Then
            MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "PasswordNotSameMsg", "Password and Confirm Password should be same"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "InvalidPassword1", "Invalid Password"))
        End If
    End Sub

    ''' <summary>
    ''' Shows a new client window instance whenever this form closes.
    ''' </summary>
    Private Sub frmSettings_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Dim f As frmClient
        f = New frmClient
        f.Show()
    End Sub

    ''' <summary>
    ''' Enables the confirm box only while the two boxes differ. Typing in the confirm box does not
    ''' run this handler, so the box stays enabled until the password is edited again.
    ''' </summary>
    Private Sub txtPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged
        ChangeStatus = True
        If Not txtPassword.Text = txtConfirmPassword.Text Then
            txtConfirmPassword.Enabled = True
            btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSaveSettings", "Save Settings")
        Else
            txtConfirmPassword.Enabled = False

        End If

    End Sub

    ''' <summary>
    ''' Prompts once before a non-empty password is edited. Declining moves focus to the server URL
    ''' box, so the password box cannot keep focus without confirmation. An empty password skips the
    ''' prompt.
    ''' </summary>
    Private Sub txtPassword_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.Enter
        If Not txtPassword.Text = "" Then
            If bChangePassword = False Then
                Dim myResult As DialogResult = DialogResult.None

                myResult = MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "ConfirmChangePasswordMsg", "You are about to change your logon password,") + " " + GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "Doyouwishtocontinue", "Do you wish to continue?"), "Change Logon Password", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If myResult = Windows.Forms.DialogResult.Yes Then
                    bChangePassword = True
                    btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSaveSettings", "Save Settings")
                Else
                    txtServerURL.Focus()
                    bChangePassword = False
                End If
            End If
        End If
    End Sub

    Private Sub ddlLanguage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlLanguage.SelectedIndexChanged
        ChangeStatus = True
        btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSaveSettings", "Save Settings")
    End Sub

    Private Sub ddlLogLevel_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlLogLevel.SelectedIndexChanged
        ChangeStatus = True
        btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSaveSettings", "Save Settings")
    End Sub

    Private Sub txtUserName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUserName.TextChanged
        ChangeStatus = True
        btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSaveSettings", "Save Settings")
    End Sub

    Private Sub txtServerURL_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtServerURL.TextChanged
        ChangeStatus = True
        btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSaveSettings", "Save Settings")
    End Sub

    Private Sub txtAuthentication_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAuthentication.TextChanged
        ChangeStatus = True
        btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSaveSettings", "Save Settings")
    End Sub

    Private Sub txtPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPort.TextChanged
        ChangeStatus = True
        btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSaveSettings", "Save Settings")
    End Sub

    Private Sub txtOverridePW_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtOverridePW.TextChanged
        ChangeStatus = True
        btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSaveSettings", "Save Settings")
    End Sub

    ''' <summary>
    ''' Each line of culture.ini becomes one language entry. Without the file the list stays empty,
    ''' but the current language is still shown as text.
    ''' </summary>
    Private Sub PopulateLanguage()

        Dim strFilePath As String
        Dim LanguageFile As System.IO.FileInfo = Nothing
        strFilePath = ""
        Dim line As Integer = 0

        strFilePath = Application.StartupPath & "\culture.ini"
        LanguageFile = New System.IO.FileInfo(strFilePath)

        If LanguageFile.Exists Then
            Dim sr As StreamReader = New StreamReader(strFilePath)
            While sr.EndOfStream = False
                ddlLanguage.Items.Add(sr.ReadLine())
            End While
            sr.Close()
        End If
    End Sub

    ''' <summary>
    ''' Relabels every control from the language file, with built-in English defaults for missing
    ''' keys. Errors are logged and leave the remaining labels unchanged.
    ''' </summary>
    Private Sub changeCulture()
        Try
            Me.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblHeadSettings", "Preferences")
            lblLanguage.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblLanguage", "Language")
            lblLogLevel.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblLogLevel", "Log Level")
            gbLoginInfo.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "gbLoginInfo", "Login Information")
            lblUserName.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblUserName", "Username")
            lblPassword.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblPassword", "Password")
            lblConfirmPassword.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblConfirmPassword", "Confirm Password")
            lblBackupURL.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblBackupURL", "Backup URL")
            lblAccountGroup.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblAccountGroup", "Account Group")
            lblPort.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblPort", "Port")
            lblOverridePW.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblOverridePW", "Override Password")
            btnSwitchAdvanced.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "chkSwitchInterface", "Switch to Advanced Interface")
            ' Resets the button to Cancel, so calling this after a save also restores the
            ' unchanged-state label.
            btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnCancel", "Cancel")

            ' The list is rebuilt in fixed order, so index 0 to 3 stays Standard, Detailed,
            ' Verbose, Trace in every language. The registry mapping relies on those indexes.
            ddlLogLevel.Items.Clear()
            Dim Level0 As String = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "ddlLogLevel0", "Standard")
            Dim Level1 As String = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "ddlLogLevel1", "Detailed")
            Dim Level2 As String = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "ddlLogLevel2", "Verbose")
            Dim Level3 As String = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "ddlLogLevel3", "Trace")
            For idx As Integer = 0 To 3
                If idx = 0 Then
                    ddlLogLevel.Items.Add(Level0)
                ElseIf idx = 1 Then
                    ddlLogLevel.Items.Add(Level1)
                ElseIf idx = 2 Then
                    ddlLogLevel.Items.Add(Level2)
                ElseIf idx = 3 Then
                    ddlLogLevel.Items.Add(Level3)
                End If
            Next
            ToolTip1.SetToolTip(lblBackupURL, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblBackupURLToolTip", "Server Host Address (DNS, IP, Domain)"))
            ToolTip1.SetToolTip(lblPort, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblPortToolTip", "Command Port of Server"))
            ToolTip1.SetToolTip(lblAccountGroup, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblAccountGroupToolTip", "Account Group"))
            ToolTip1.SetToolTip(lblOverridePW, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblOverridePWToolTip", "Administrator Override Password (Default: Admin). Used for modifications through the Client's Override Password."))
            ToolTip1.SetToolTip(btnSwitchAdvanced, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnSwitchAdvancedToolTip", "To view the client interface in Advanced mode"))
            ToolTip1.SetToolTip(lblLogLevel, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "loglevelToolTip", "Sets the log level mode on the client. (Default:Standard)"))

            ''Set the text and culture for the menu items
            mnuEncryption.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "mnuEncryption", "Encryption")
            mnuEncryptionKey.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "mnuEncryptionKey", "Change Encryption Key")
            mnuAdmin.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "mnuAdmin", "Admin")
            mnuAdvanced.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "tabClientLocks2", "Advanced Options")
            mnuBackupOptions.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "gbBackupOptions", "Backup Options")
            mnuBackupExclusions.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "mnuBackupExclusions", "Backup Exclusions")
            mnuClientLocks.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "tabClientLocks1", "Client Locks")

            ' sLanguage holds the language set at load, so this override follows that value rather
            ' than a newly chosen one.
            If sLanguage = "English US" Then
                lblUserName.Text = "Login"
                lblAccountGroup.Text = "Group"
            End If

        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "frmSettings.ChangeCulture:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up key c in the "Culture Info" section of cinfo.ini in the startup folder.
    ''' </summary>
    Private Function GetCultureCode(ByVal c As String) As String
        Dim sFilePath As String
        Dim IniRW As New clsINIReadWrite
        sFilePath = Application.StartupPath

        Dim LanguageFile As System.IO.FileInfo
        LanguageFile = New System.IO.FileInfo(sFilePath & "/cinfo.ini")

        Return IniRW.INIRead(LanguageFile.FullName, "Culture Info", c)
    End Function

#Region " Advanced Administrative Features "
    ''Handle the advanced interface menu item
    Private Sub btnSwitchAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSwitchAdvanced.Click
        ' Stores advanced mode in the registry before launching the other executable, then exits
        ' this application.
        Me.Hide()
        root.SetValue("AdvancedMode", "True")
        Process.Start(clsProperty.AppFolder & "\rbclient.exe")
        Application.Exit()
    End Sub
    ''' <summary>
    ''' Replaces every occurrence of StringToReplace and returns the new string.
    ''' </summary>
    Private Function FixString(ByVal SourceString As String, ByVal StringToReplace As String, ByVal StringReplacement As String) As String

        SourceString = SourceString.Replace(StringToReplace, StringReplacement)
        Return SourceString
    End Function
#End Region

    ''' <summary>
    ''' Case-sensitive, field by field comparison of the text boxes against the clsEscrow values. It
    ''' returns True at the first difference, for example a port changed from "21" to "2121".
    ''' </summary>
    Public Function isPreferencesChanged() As Boolean

        If Not (String.Compare(clsEscrow.Port, txtPort.Text) = 0) Then
            Return True
        End If

        If Not (String.Compare(clsEscrow.UserName, txtUserName.Text) = 0) Then
            Return True
        End If

        If Not (String.Compare(clsEscrow.Password, txtPassword.Text) = 0) Then
            Return True
        End If

        If Not (String.Compare(clsEscrow.ServerURL, txtServerURL.Text) = 0) Then
            Return True
        End If

        If Not (String.Compare(clsEscrow.AccountGroup, txtAuthentication.Text) = 0) Then
            Return True
        End If

        If Not (String.Compare(clsEscrow.OverridePW, txtOverridePW.Text) = 0) Then
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Works only while the login group is locked. A successful login opens the group, shows the
    ''' admin menu and the unlocked picture, and relabels the button to Cancel.
    ''' </summary>
    Private Sub pbUnLock_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbUnLock.DoubleClick
        If bLocked = False Then
            Dim frmL As frmLogin
            If bOverrideUserLock = True Then
                ' With OverrideUserLock set, the stored user password is also handed to the login
                ' dialog. Otherwise an empty string is passed.
                frmL = New frmLogin(sOverridePW, userPwd)
            Else
                frmL = New frmLogin(sOverridePW, "")
            End If
            Dim res As Windows.Forms.DialogResult = frmL.ShowDialog
            If res = Windows.Forms.DialogResult.OK Then
                bLocked = True
                Dim unlockImage As System.Drawing.Image = Image.FromStream(IO.File.OpenRead(Application.StartupPath & "\Img\UnLocked.jpg"))
                btnSaveSettings.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnCancel", "Cancel")
                mnuAdmin.Visible = True
                pbUnLock.Image = unlockImage
                If bUserUnlocked = False Then
                    gbLoginInfo.Enabled = True
                    ' Assigning Nothing sets the mask character to the null character, which shows
                    ' these fields as plain text.
                    txtUserName.PasswordChar = Nothing
                    txtServerURL.PasswordChar = Nothing
                    txtPort.PasswordChar = Nothing
                    txtAuthentication.PasswordChar = Nothing
                End If

                bUserUnlocked = False
            End If
        End If
    End Sub

    Private Sub mnuEncryptionKey_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEncryptionKey.Click
        ' Asks for a login the first time when neither lock flag is set. Success sets eLocked, so
        ' later clicks open the encryption dialog directly.
        If bLocked = False And eLocked = False Then
            Dim f As New frmLogin(sOverridePW, userPwd)
            Dim rslt As DialogResult = f.ShowDialog()
            If rslt = Windows.Forms.DialogResult.OK Then
                eLocked = True
                frmEncryption.ShowDialog()
            End If
        Else
            frmEncryption.ShowDialog()
        End If
    End Sub

    Private Sub mnuBackup_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        frmBackupOptions.ShowDialog()
    End Sub

    Private Sub mnuAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAdvanced.Click
        ' The tab is chosen on the default form instance before it is shown. Afterwards the client
        ' window reloads and reapplies its lock settings.
        frmClientLocks.tabClientLocks.SelectedIndex = 1
        frmClientLocks.ShowDialog()
        frmClient.SetClientLockValue()
        frmClient.SetClientLocks()
    End Sub

    Private Sub mnuClientLocks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClientLocks.Click
        frmClientLocks.tabClientLocks.SelectedIndex = 0
        frmClientLocks.ShowDialog()
        frmClient.SetClientLockValue()
        frmClient.SetClientLocks()
    End Sub

    ''' <summary>
    ''' Opens a new backup options dialog instance on each click.
    ''' </summary>
    Private Sub mnuBackupOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBackupOptions.Click
        Dim fb As New frmBackupOptions
        fb.ShowDialog()
    End Sub

    Private Sub mnuBackupExclusions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBackupExclusions.Click
        ' Opens the shared lock dialog on its third tab, then refreshes the client window's locks
        ' as the other lock menus do.
        frmClientLocks.tabClientLocks.SelectedIndex = 2
        frmClientLocks.ShowDialog()
        frmClient.SetClientLockValue()
        frmClient.SetClientLocks()
    End Sub

    Private Sub pbUnLock_Click(sender As Object, e As EventArgs) Handles pbUnLock.Click

    End Sub

    ''To get the language values
    Public Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        ' Reads Key from Section of the INI file and returns DefaultValue when it cannot be found.
        Dim objRW As New clsINIReadWrite
        Return objRW.INIRead(FilePath, Section, Key, DefaultValue)
    End Function

End Class
End Namespace
