' Form that edits the account used for SharePoint backup. On load it decrypts the stored username,
' password and domain from local-machine registry values, localizes its captions from an INI
' language file and picks either the logged-in-account mode or explicit credentials. Save either
' blanks all three values or stores each field encrypted with the same key used on load; both
' buttons then close the form. The checkbox only toggles whether the three text boxes are
' editable.
Imports System.Reflection
Imports System.Resources
Imports RBSysLibNet82

Public Class frmSharePointLogin

    ''' <summary>
    ''' Decrypted registry values, read once in Load to choose the mode and fill the text boxes.
    ''' </summary>
    Private strUserName As String
    Private strPassword As String
    Private strDomain As String
    Private ccrypto As New cCryptoSys
    Dim rm As ResourceManager
    Public strLangPath As String

    Private Sub frmSharePointLogin_Load(ByVal sender As Object, _
        ByVal e As EventArgs) Handles Me.Load

        rm = New ResourceManager("QuadaVio.resource", _
                         Assembly.GetExecutingAssembly())
        ' The key passed here must match the one used in btnSave_Click, or the stored values will
        ' not decrypt back to what was saved.
        strUserName = ccrypto.stringDecrypt(GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Username"), "SECRET_KEY_PLACEHOLDER")
        strPassword = ccrypto.stringDecrypt(GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Password"), "SECRET_KEY_PLACEHOLDER")
        strDomain = ccrypto.stringDecrypt(GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Domain"), "SECRET_KEY_PLACEHOLDER")

        ' Builds StartupPath\Culture\<Language>\<Language>.ini, for example Culture\en\en.ini when
        ' Language is "en". This must run before ChangeCulture, which reads strLangPath.
        Global.QuadaVio.QuadaVio.clsProperty.LanguagePath = Application.StartupPath & "\Culture\" & Global.QuadaVio.QuadaVio.clsProperty.Language & "\" & Global.QuadaVio.QuadaVio.clsProperty.Language & ".ini"
        strLangPath = Global.QuadaVio.QuadaVio.clsProperty.LanguagePath

        Call ChangeCulture()

        ' Only username and password decide the mode; a stored domain alone does not switch to
        ' explicit credentials.
        If strUserName = "" And strPassword = "" Then
            chkUseLoggedAccount.Checked = True
            ' Setting Checked raises CheckedChanged only when the value actually changes, so the
            ' explicit EnableControls call keeps the text boxes in step either way.
            EnableControls(False)
        Else
            chkUseLoggedAccount.Checked = False
            EnableControls(True)
            txtUsername.Text = strUserName
            txtPassword.Text = strPassword
            txtDomain.Text = strDomain
        End If
    End Sub

    Private Sub ChangeCulture()
        Try
            ' Each caption passes its built-in English text as the fallback to the INI lookup
            ' under section SimpleInterface.
            Me.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "frmSharePointLogin", "Admin Credentials")
            lblInfo1.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblSPInfo1", "The Windows account used to run the SharePoint Backup must be a member of the Administrators group on the local computer, as well as a member of the dbowner fixed database role in SQL Server.")
            lblInfo2.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblSPInfo2", "If the client software is running under such an account, check 'Use logged in account' option below and click OK. Otherwise, please enter a username and password.")
            grpCredentials.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "grpCredentials", "Credentials")
            lblUsername.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblUserName", "Username")
            lblPassword.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblPassword", "Password")
            lblDomain.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblDomain", "Domain")
            chkUseLoggedAccount.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "chkUseLoggedAccount", "Use Logged in Account")
            btnSave.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnSave", "Save")
            btnCancel.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnCancel", "Cancel")
        Catch ex As Exception
            ' One exception ends the whole block, so every caption after the failing one keeps its
            ' designer text.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles btnSave.Click

        ' Logged-in mode writes plain empty strings, not encrypted ones, whatever the text boxes
        ' still hold.
        If chkUseLoggedAccount.Checked = True Then
            SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Username", "")
            SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Password", "")
            SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Domain", "")
        Else
            SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Username", ccrypto.stringEncrypt(txtUsername.Text, "SECRET_KEY_PLACEHOLDER"))
            SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Password", ccrypto.stringEncrypt(txtPassword.Text, "SECRET_KEY_PLACEHOLDER"))
            SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "Domain", ccrypto.stringEncrypt(txtDomain.Text, "SECRET_KEY_PLACEHOLDER"))
        End If
        ' The form closes right after the three writes, and no result value is set for the caller.
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub EnableControls(ByVal bEnable As Boolean)
        txtUsername.Enabled = bEnable
        txtPassword.Enabled = bEnable
        txtDomain.Enabled = bEnable
    End Sub

    Private Sub chkUseLoggedAccount_CheckedChanged(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles chkUseLoggedAccount.CheckedChanged
        ' Disabling only blocks editing; the text boxes keep their contents, which Save ignores
        ' while the box is checked.
        If chkUseLoggedAccount.Checked = True Then
            EnableControls(False)
        Else
            EnableControls(True)
        End If
    End Sub

    Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        ' A new INI reader is created for every lookup, so the ten captions in ChangeCulture use
        ' ten reader objects.
        Dim objIniFile As New clsINIReadWrite
        GetLanguageValues = objIniFile.INIRead(FilePath, Section, Key, DefaultValue)
    End Function

End Class
