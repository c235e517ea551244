' Collects a SQL Server instance and an optional SQL login, takes its captions from a per-language
' INI file, and stores the instance with encrypted credentials for the current backup set. On load
' it lists the instances found by rbInstances, then restores any values already held in SQLConn
' and picks the authentication mode from them. The SelectedIndexChanged handler enables or clears
' the login boxes to match that mode. Save only stores the settings, while Connect first copies
' the entries into SQLConn, saves, and closes with an OK result.
Imports System.Drawing
Imports Microsoft.Win32
Imports QuadaVio.QuadaVio
Public Class frmSQLServerLogin
    Dim rm As New Resources.ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly)
    Dim RDAL As RBackupDAL.DataAccess
    Dim root As RegistryKey
    Private cLog As New ClientLog
    Shared bChangePassword As Boolean
    Dim ChangeStatus As Boolean
    Dim sLanguage As String
    Dim bLocked As Boolean = False
    Dim eLocked As Boolean = False
    Dim rbCrypto As New RBSysLibNet82.cCryptoSys
    Dim userPwd As String
    Public strLangPath As String
    Private Sub frmSQLServerLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ico As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("QuadaVio.sql_16.ico") 'retrieve resource as stream
        Me.Icon = New System.Drawing.Icon(ico) 'convert stream to icon
        ico.Close()
        ' Builds the language file path from the current language, e.g. Language en-US gives
        ' StartupPath\Culture\en-US\en-US.ini. strLangPath must be set before ChangeCulture and
        ' SaveSQLSettings read it.
        clsProperty.LanguagePath = Application.StartupPath & "\Culture\" & clsProperty.Language & "\" & clsProperty.Language & ".ini"
        strLangPath = clsProperty.LanguagePath
        Dim sName As String
        Dim sqlInstances As rbInstances.Instances
        Dim settingsKey As RegistryKey
        sqlInstances = New rbInstances.Instances
        Dim instanceNames As String() = sqlInstances.GetInstances()
        cmbInstances.Items.Clear()
        ' When instances are found, the first is preselected. With none, the list stays empty and
        ' the server box starts blank unless SQLConn supplies a name below.
        If instanceNames.Length > 0 Then
            For Each sName In instanceNames
                cmbInstances.Items.Add(sName)
            Next
            cmbInstances.SelectedIndex = 0
        End If
        rm = New Resources.ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly)
        ChangeCulture()

        If SQLConn.SQLInstanceName <> "" Then
            cmbInstances.Text = SQLConn.SQLInstanceName
            txtUsername.Text = SQLConn.SQLUserName
            txtPassword.Text = SQLConn.SQLPassword
            ' Index 1 is chosen only when both a username and a password are stored. For example,
            ' a stored username with an empty password falls to index 0, where the login boxes are
            ' disabled.
            If txtUsername.Text <> "" And txtPassword.Text <> "" Then
                cmbAuthentication.SelectedIndex = 1
                txtUsername.Enabled = True
                txtPassword.Enabled = True
            Else
                txtUsername.Enabled = False
                txtPassword.Enabled = False
                cmbAuthentication.SelectedIndex = 0
            End If
        Else
            cmbAuthentication.SelectedIndex = 0
        End If
        settingsKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings", True)
    End Sub
    ''' <summary>
    ''' Each caption is looked up in section SimpleInterface under the control's key, with the
    ''' English text passed as the default. The Save button uses key btnSaveExt rather than its own
    ''' name.
    ''' </summary>
    Private Sub ChangeCulture()
        Me.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "frmSQLServerLogin", "SQL Server Login")
        grpSQLServerLogin.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "grpSQLServerLogin", "SQL Server Connection Parameters")
        lblServer.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblServer", "Server")
        lblAuthentication.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblAuthentication", "Authentication")
        lblUserName.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblUserName", "Username")
        lblPassword.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblPassword", "Password")
        btnConnect.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnConnect", "Connect")
        btnSave.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnSaveExt", "Save")
        btnCancel.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnCancel", "Cancel")

    End Sub
    Private Function GetInstanceName() As String
        Dim root As RegistryKey
        Dim InstanceNames As String()
        Dim instanceName As String
        ' Only the first entry of InstalledInstances decides the result. MSSQLSERVER maps to the
        ' bare machine name, e.g. PC01, and any other name such as SQLEXPRESS gives
        ' PC01\SQLEXPRESS. An empty list yields String.Empty.
        root = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server")
        InstanceNames = root.GetValue("InstalledInstances")
        instanceName = String.Empty
        If InstanceNames.Length > 0 Then
            For Each item As String In InstanceNames
                If item = "MSSQLSERVER" Then
                    instanceName = Environment.MachineName
                    Exit For
                Else
                    instanceName = Environment.MachineName & "\" & item
                    Exit For
                End If
            Next item
        End If
        Return instanceName
    End Function

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim strMthdName As String = "QuadaVio.frmSettings.btnSave_Click"
        Try
            ' SaveSQLSettings logs its own failures inside its Try block, so this catch only sees
            ' errors raised outside it.
            SaveSQLSettings()
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & strMthdName & " : " & ex.Message)
        End Try
    End Sub
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        ' SQLConn is updated before saving, so the database lookup and a later reopening of this
        ' dialog see the values just entered. Because SaveSQLSettings logs rather than rethrows, a
        ' failed save does not by itself stop the dialog from closing with OK.
        SQLConn.SQLInstanceName = cmbInstances.Text
        SQLConn.SQLUserName = txtUsername.Text
        SQLConn.SQLPassword = txtPassword.Text
        SaveSQLSettings()
        Dim sDatabases As String() = SQLConn.GetSQLDatabaseName
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
    Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Dim objRBINIRW As New clsINIReadWrite
        Return objRBINIRW.INIRead(FilePath, Section, Key, DefaultValue)
    End Function
    Private Sub SaveSQLSettings()
        Dim strMthdName As String = "QuadaVio.frmSharePointLogin.SaveSQLSettings"
        Dim strEncSQLPass As String = ""
        Dim strEncSQLUser As String = ""
        Dim sdecSQLPass As String

        sdecSQLPass = "ENCRYPTION_KEY_PLACEHOLDER"
        Try
            RDAL = New RBackupDAL.DataAccess
            RDAL.RBackupDALVersion = clsProperty.ProductVersion
            RDAL.ConnectionString = clsProperty.ConnectionString
            RDAL.Provider = clsProperty.Provider
            ' A blank server shows a message and saves nothing. Otherwise an empty username or
            ' password is sent as an empty string, not encrypted, so index 0 saves the instance
            ' with no credentials. clsProperty is only updated for non-empty values, so an earlier
            ' value held there stays in place.
            If cmbInstances.Text <> "" Then
                If txtUsername.Text <> "" Then
                    strEncSQLUser = rbCrypto.stringEncrypt(txtUsername.Text, sdecSQLPass)
                    clsProperty.strEncSQLUser = strEncSQLUser
                End If
                If txtPassword.Text <> "" Then
                    strEncSQLPass = rbCrypto.stringEncrypt(txtPassword.Text, sdecSQLPass)
                    clsProperty.strEncSQLPass = strEncSQLPass
                End If
                ' The record is keyed by the current backup set ID. The instance name is trimmed,
                ' and the credentials are sent as encrypted text.
                RDAL.UpdateSQLDetails(clsProperty.IntBackupSetID, cmbInstances.Text.Trim, strEncSQLUser, strEncSQLPass)
            Else
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "ConnectionStringEmptyMsg", "Connection String cannot be empty"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "SQLConnectionString", "SQL Connection String"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & strMthdName & " : " & ex.Message)
        End Try
    End Sub

    Private Sub cmbAuthentication_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAuthentication.SelectedIndexChanged
        ' Index 0 blanks and disables the login boxes. Any other index refills them from SQLConn,
        ' so switching back restores the stored credentials rather than what was last typed.
        If cmbAuthentication.SelectedIndex = 0 Then
            txtUsername.Text = ""
            txtPassword.Text = ""
            txtUsername.Enabled = False
            txtPassword.Enabled = False
        Else

            txtUsername.Text = SQLConn.SQLUserName
            txtPassword.Text = SQLConn.SQLPassword
            txtUsername.Enabled = True
            txtPassword.Enabled = True
        End If
    End Sub

End Class
