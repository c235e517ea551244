Imports Microsoft.Win32

''' <summary>
''' The login to Exchange 2007 for the Exchange plug-in: server (FQDN), domain controller, user
''' and password. It opens the session through the Exchange agent client (RemoteExchClient) and
''' keeps the details, encrypted, under the plug-in's registry key.
''' </summary>
Public Class frmExchangeLogin
    Inherits Form

    ''' <summary>
    ''' The plug-in's registry path under SOFTWARE. It is also the encryption key for the stored
    ''' user name and password, so those values can only be decrypted with this same text as the
    ''' key.
    ''' </summary>
    Private Const PluginKey As String = "FennoVik, Inc.\QuadaVio\Plugins\Exchange Server"
    Friend WithEvents txtFQDN As New TextBox With {.Location = New Point(130, 12), .Width = 200}
    Friend WithEvents txtDomain As New TextBox With {.Location = New Point(130, 40), .Width = 200}
    Friend WithEvents txtUserName As New TextBox With {.Location = New Point(130, 68), .Width = 200}
    Friend WithEvents txtPassword As New TextBox With {.Location = New Point(130, 96), .Width = 200, .UseSystemPasswordChar = True}
    Friend WithEvents btnConnect As New Button With {.Text = "Connect", .Location = New Point(174, 130)}
    ''' <summary>
    ''' Setting DialogResult on the button makes it close the modal dialog with Cancel without a
    ''' Click handler.
    ''' </summary>
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(255, 130), .DialogResult = DialogResult.Cancel}
    Private cLog As New ClientLog

    Public Sub New()
        Text = "Exchange Server Login"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False : MinimizeBox = False
        ClientSize = New Size(342, 165)
        ' Captions start at y 15 and step by 28, which puts each one 3 pixels below its text box
        ' (12, 40, 68, 96) in the order of the array.
        Dim y As Integer = 15
        For Each caption As String In New String() {"Server (FQDN)", "Domain Server", "User Name", "Password"}
            Controls.Add(New Label With {.Text = caption, .Location = New Point(12, y), .AutoSize = True})
            y += 28
        Next
        Controls.AddRange(New Control() {txtFQDN, txtDomain, txtUserName, txtPassword, btnConnect, btnCancel})
        ' Enter runs Connect and Escape runs Cancel.
        AcceptButton = btnConnect : CancelButton = btnCancel
    End Sub

    Private Sub frmExchangeLogin_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The boxes are filled only when the stored details load; otherwise they stay empty.
        If ExchServer.LoadExchangeParams() Then
            txtFQDN.Text = ExchServer.FQDN
            txtDomain.Text = ExchServer.DomainServer
            txtUserName.Text = ExchServer.Username
            txtPassword.Text = ExchServer.Password
        End If
    End Sub

    Private Sub btnConnect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConnect.Click
        ' The details are saved and errors are shown. On failure the dialog stays open so the user
        ' can correct the entries.
        If ExchConnect(txtFQDN.Text, txtDomain.Text, txtUserName.Text, txtPassword.Text, True, False) Then
            DialogResult = DialogResult.OK
        End If
    End Sub

    ''' <summary>Opens the Exchange session; True when it is connected. The details are saved when asked.</summary>
    Public Function ExchConnect(ByVal fqdn As String, ByVal domain As String, ByVal user As String, ByVal password As String,
                                ByVal bSaveSettings As Boolean, ByVal bSupressErrors As Boolean) As Boolean
        Try
            ' One shared session is made once and reused on later calls, while CreateConn runs
            ' before every Open.
            If gExchSession Is Nothing Then gExchSession = New RemoteExchClient.ExchangeClient()
            gExchSession.CreateConn()
            gExchSession.Open(fqdn, domain, user, password)
            ' The connected state is whatever the session reports after Open, not just the absence
            ' of an exception.
            gExchConnected = gExchSession.isOpened
        Catch ex As Exception
            ' Any exception clears the shared flag and returns at once, so ExchServer and the
            ' registry keep their previous details.
            gExchConnected = False
            cLog.WriteLog(Date.Now.ToString, QuadaVio.clsProperty.ProductVersion, "Error in connecting to Exchange Server. Error: " & ex.Message)
            If Not bSupressErrors Then MsgBox("Error: " & ex.Message)
            Return False
        End Try
        If gExchConnected Then
            ' ExchServer takes the new details only after a connection succeeds.
            ExchServer.FQDN = fqdn : ExchServer.DomainServer = domain
            ExchServer.Username = user : ExchServer.Password = password
            If bSaveSettings Then
                Dim crypto As New RBSysLibNet82.cCryptoSys
                ' This block lies outside the Try, so an exception while writing reaches the
                ' caller with gExchConnected already True.
                Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\" & PluginKey)
                ' Server and domain are stored as typed; only the user name and password are
                ' encrypted, both with PluginKey.
                key.SetValue("FQDN", fqdn)
                key.SetValue("Domain", domain)
                key.SetValue("Username", crypto.stringEncrypt(user, PluginKey))
                key.SetValue("Password", crypto.stringEncrypt(password, PluginKey))
                key.Close()
            End If
        ElseIf Not bSupressErrors Then
            ' This branch is reached when Open threw nothing but the session is not open; the
            ' session's own error text is shown.
            MsgBox("Error: " & CStr(gExchSession.sessionerror))
        End If
        Return gExchConnected
    End Function
End Class
