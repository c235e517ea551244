Imports System.IO

''' <summary>
''' The encryption key and the account details that the emergency key file and the printout of
''' the key (PrintForm) carry.
''' </summary>
Public Class clsEscrow
    Public Shared EncryptMethod As Object = 0
    Public Shared EncryptPW As String = ""
    Public Shared InHexadecimal As String = ""
    Public Shared UserName As String = ""
    Public Shared Password As String = ""
    Public Shared AccountGroup As String = ""
    Public Shared Port As String = ""
    Public Shared ServerURL As String = ""
    Public Shared OverridePW As String = ""
    Public Shared pfrmsFirstName, pfrmsLastName, pfrmsCompany, pfrmsAddress, pfrmsCity, pfrmsState As String
    Public Shared pfrmsZipCode, pfrmsCountry, pfrmsTelephone, pfrmsFax, pfrmsEmail As String

    ''' <summary>
    ''' Writes the emergency key file (RBKey.ini) into a folder: the encryption method and the key,
    ''' the key encrypted as the catalogue stores it. False when the folder cannot be written.
    ''' </summary>
    Public Shared Function CreateRecoveryDisk(ByVal folder As String) As Boolean
        Try
            If folder = "" OrElse Not Directory.Exists(folder) Then Return False
            Dim ini As New clsINIReadWrite
            Dim file As String = modClient.AppendBS(folder) & "RBKey.ini"
            ini.INIWrite(file, "Encryption", "EncryptMethod", CStr(EncryptMethod))
            ini.INIWrite(file, "Encryption", "EncryptPW", DESBytesNew.EncryptStringNew(EncryptPW))
            ini.INIWrite(file, "Account", "UserName", UserName)
            ini.INIWrite(file, "Account", "AccountGroup", AccountGroup)
            ini.INIWrite(file, "Account", "ServerURL", ServerURL)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Shows the printable page with the encryption key and the account, from which the user prints it.</summary>
    Public Shared Sub ShowPrintForm()
        Dim f As New PrintForm
        f.lblEncryptionMethod.Text = CStr(EncryptMethod)
        f.lblEncryptionKey.Text = EncryptPW
        f.lblHexadecimal.Text = InHexadecimal
        f.lblUserName.Text = UserName
        f.lblPassword.Text = Password
        f.lblAccountGroup.Text = AccountGroup
        f.ShowDialog()
    End Sub
End Class
