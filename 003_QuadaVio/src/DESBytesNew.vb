''' <summary>
''' The encryption of the catalogue's stored secrets (the preferences row, the encryption key):
''' handed on to the maker's DESBytes library.
''' </summary>
Public Class DESBytesNew
    Public Shared Function EncryptStringNew(ByVal plain As String) As String
        If String.IsNullOrEmpty(plain) Then Return ""
        Return New DESBytes.clsDESBytes().EncryptBYTES(plain)
    End Function

    ''' <summary>The plain text of a stored value; "" for an empty or unreadable one.</summary>
    Public Shared Function DecryptStringNew(ByVal cipher As Object) As String
        Dim s As String = If(cipher Is Nothing OrElse IsDBNull(cipher), "", CStr(cipher))
        If s = "" Then Return ""
        Try
            Return New DESBytes.clsDESBytes().DecryptBYTES(s)
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class

''' <summary>Encrypts a value for the preferences row and checks that it reads back.</summary>
Public Class clsEncrypt
    ''' <summary>The encrypted text, or "" when it would not decrypt to the same value.</summary>
    Public Function EncryptAndCheck(ByVal plain As String) As String
        Dim cipher As String = DESBytesNew.EncryptStringNew(plain)
        If DESBytesNew.DecryptStringNew(cipher) <> plain Then Return ""
        Return cipher
    End Function

    Public Function DecryptString(ByVal cipher As String) As String
        Return DESBytesNew.DecryptStringNew(cipher)
    End Function
End Class
