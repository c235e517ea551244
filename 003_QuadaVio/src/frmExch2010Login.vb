' Shows a login dialog for Exchange server connection settings and tests them before accepting. On
' load it builds the language file path, fills the captions from that file, and prefills the
' fields from ExchServer's stored values. Connect calls Exch2010Connect, which fills the shared
' gExch2010Session object and treats a non-empty server list as success. On success the
' credentials are written to the local machine registry, the shared connection flags are set, and
' the dialog closes with OK. Errors are either logged or shown in a message box, depending on
' bSupressErrors.
Imports RBSysLibNet82.cCryptoSys
Imports System.IO
Imports Microsoft.Win32
Imports QuadaVio.QuadaVio

Public Class frmExch2010Login
    Private _showoptions As Integer = 0
    Private clog As New ClientLog()
    Dim rm As System.Resources.ResourceManager
    Public strLangPath As String

    Private Sub frmExch2010Login_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set the Resource Manager.
        rm = New System.Resources.ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly())
        ' The path is built from the selected language, so a language value of "fr" gives
        ' StartupPath\Culture\fr\fr.ini.
        clsProperty.LanguagePath = Application.StartupPath & "\Culture\" & clsProperty.Language & "\" & clsProperty.Language & ".ini"
        strLangPath = clsProperty.LanguagePath
        ' ChangeCulture reads strLangPath, so it must run only after strLangPath is assigned on
        ' the line above.
        ChangeCulture()
        _showoptions = 0


        'Set Icon for the form
        If File.Exists(AppendBS(Application.StartupPath) + "rbicon.ico") Then
            Me.Icon = New Icon(Application.StartupPath & "\RBIcon.ico")
        End If


        Try
            ' The fields are prefilled only when stored parameters load. An exception is logged,
            ' and the form still opens with empty fields.
            If ExchServer.LoadExchangeParams() = True Then
                txtServerName.Text = ExchServer.ServerName
                txtUsername.Text = ExchServer.Username
                txtPassword.Text = ExchServer.Password
                clog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "Exchange Plugins Login Loaded")
            End If
        Catch ex As Exception
            clog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: frmExchange2010Login : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This is to change the culture. The captions are read from the
    ''' language file of the selected language.
    ''' </summary>
    Private Sub ChangeCulture()
        Me.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "frmExchange2010Login", "Exchange Server Connection Parameters:")
        lblServerName.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblExchServerName", "Server Name")
        lblUsername.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblExchUserName", "Username")
        lblPassword.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblPassword", "Password")
        btnConnect.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnConnect", "Connect")
        btnCancel.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnCancel", "Cancel")
    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        ' Settings are saved inside Exch2010Connect through its default bSaveSettings. On failure
        ' the error has already been reported, and the dialog stays open for another try.
        If Exch2010Connect(txtServerName.Text, txtUsername.Text, txtPassword.Text) = True Then
            exchServer.ExchangeConnected = True
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' All four values go under one registry key. The username and password pass through
    ''' stringEncrypt, and EncryptionMethod records "1" beside them. Any exception returns False
    ''' without writing to the log.
    ''' </summary>
    Private Function SaveSettings() As Boolean
        SaveSettings = True
        Dim crypt As New RBSysLibNet82.cCryptoSys()
        Try
            SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "ServerName", txtServerName.Text)
            SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "Username", crypt.stringEncrypt(txtUsername.Text, "ENCRYPTION_KEY_PLACEHOLDER"))
            SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "Password", crypt.stringEncrypt(txtPassword.Text, "ENCRYPTION_KEY_PLACEHOLDER"))
            SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\Exchange Server", "EncryptionMethod", "1")
            clog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "Exchange Login : Settings Saved")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the session reports at least one server. Both outcomes update the
    ''' shared gExch2010Connected and gExch2010ConnectFailed flags, and the cursor is restored on
    ''' every exit path.
    ''' </summary>
    Public Function Exch2010Connect(ByVal Servername As String, _
                                  ByVal strUser As String, _
                                  ByVal strPass As String, _
                                  Optional ByVal bSupressErrors As Boolean = False, _
                                  Optional ByVal bSaveSettings As Boolean = True) As Boolean
        On Error GoTo L0

        Dim strServers As String
        Dim strError As String
        Dim counter As Integer

        clog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "Connecting....")
        Me.Cursor = Cursors.Hand

        ' The session object is created once and then reused by later calls, while its connection
        ' properties are overwritten on each call.
        If gExch2010Session Is Nothing Then
            gExch2010Session = New RBExch2010.session
        End If

        gExch2010Session.ExchServername = Servername
        gExch2010Session.ExchUsername = strUser
        gExch2010Session.exchpassword = strPass
        gExch2010Session.ExchTemp = AppendBS(clsProperty.TempPath) & "Exchange Server"
        gExch2010Session.LogLevel = 2
        gExch2010Session.Version = clsProperty.ProductVersion
        gExch2010Session.SessionLog = Application.StartupPath & "\SessionLog.txt"
        ' The returned server string is the only test of success. An empty string sends control to
        ' the else branch, which reads the session's Messages for the error text.
        strServers = gExch2010Session.GetExchangeServers()

        If strServers <> "" Then
            ' Settings are saved only after a successful connection, so credentials that fail
            ' never replace the stored ones.
            If bSaveSettings = True Then
                SaveSettings()
            End If

            gExch2010Connected = True
            gExch2010ConnectFailed = False
            Exch2010Connect = True
        Else
            strError = gExch2010Session.Messages()
            If bSupressErrors = True Then
                clog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "Error in connecting to Exchange Server. Error: " & strError)
            Else
                MsgBox("Error: " & strError)
            End If

            gExch2010Connected = False
            gExch2010ConnectFailed = True
            Me.Cursor = Cursors.Default
            Return False
        End If

        Me.Cursor = Cursors.Default
        Exit Function

L0:
        ' Error 429 is Visual Basic's "ActiveX component can't create object". Here it means the
        ' session component could not be created or used.
        If Err.Number = 429 Then
            If counter < 3 Then
                Call RegNetDLL(counter, AppendBS(Application.StartupPath) & "RBExch2010")
                counter += 1
                ' Resume reruns the statement that failed. counter rises 0, 1, 2 across the three
                ' RegNetDLL calls, so a fourth 429 falls through to the registration message.
                Resume
            End If
            If bSupressErrors = True Then
                clog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "Error in Registering TLB File, please contact your Service Provider")
            Else : MsgBox("Error in Registering TLB File, please contact your Service Provider", MsgBoxStyle.Information, "Exchange Plugin Registration")
            End If
        Else
            If bSupressErrors = True Then
                clog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "Error in connecting to Exchange Server. Error: " & Err.Description)
            Else
                MsgBox("Error occured: " & Err.Description, MsgBoxStyle.Critical)
            End If
        End If

        ' The error handler leaves the same state as the empty-server branch: both flags show
        ' failure, the cursor is reset, and False is returned.
        gExch2010Connected = False
        gExch2010ConnectFailed = True
        Me.Cursor = Cursors.Default
        Return False
    End Function

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Creates the shared session if needed and then reads ExchUsername from it. Any failure in
    ''' creating or accessing the object therefore goes to L0, which reports the error number and
    ''' description.
    ''' </summary>
    Private Sub setExchSession(Optional ByVal bSupressErrors As Boolean = False)
        On Error GoTo L0
        If gExch2010Session Is Nothing Then
            gExch2010Session = New RBExch2010.session
        End If

        Dim n As String
        n = gExch2010Session.ExchUsername
        Exit Sub

L0:
        If bSupressErrors = True Then
            clog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "Error occured in creating Exchange Object " & Err.Number & " " & Err.Description)
        Else
            MsgBox("Error occured in creating Exchange Object " & Err.Number & " " & Err.Description, MsgBoxStyle.Critical)
        End If
    End Sub
    ''' <summary>
    ''' It will return the value from the INI file
    ''' </summary>
    Public Function GetLanguageValues(ByVal FilePath As String, _
                                      ByVal Section As String, _
                                      ByVal Key As String, _
                                      ByVal DefaultValue As String) As String
        ' A new reader is created for each caption, and the caller's fallback text is passed
        ' straight to INIRead.
        Dim objINI As clsINIReadWrite = New clsINIReadWrite
        Return objINI.INIRead(FilePath, Section, Key, DefaultValue)
    End Function
End Class
