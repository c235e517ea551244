' Reads and writes string values under HKEY_LOCAL_MACHINE. Two methods use the managed Registry
' class under SOFTWARE\<Key>. Get64LocalMachineRegSetting calls advapi32 directly with
' KEY_WOW64_64KEY to read from the 64-bit registry view, and returns a caller-given default on any
' failure.
Imports Microsoft.Win32

Module modRegistry
#Region "Private Functions"
    Private Declare Function RegOpenKeyEx Lib "advapi32" Alias "RegOpenKeyExA" _
    (ByVal hKey As Long, _
    ByVal lpSubKey As String, _
    ByVal ulOptions As Long, _
    ByVal samDesired As Long, _
    ByRef phkResult As Long) As Long

    Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" _
    (ByVal hKey As Long, _
    ByVal lpValueName As String, _
    ByVal lpReserved As Long, _
    ByRef lpType As Long, _
    ByVal lpData As String, _
    ByRef lpcbData As Long) As Long

    Private Declare Function RegCloseKey Lib "advapi32.dll" Alias "RegCloseKey" (ByVal hKey As Long) As Long

#End Region

#Region "Private Constants"
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const KEY_WOW64_64KEY As Integer = &H100
    Private Const STANDARD_RIGHTS_ALL As Integer = &H1F0000
    Private Const KEY_QUERY_VALUE As Integer = &H1
    Private Const KEY_SET_VALUE As Integer = &H2
    Private Const KEY_CREATE_SUB_KEY As Integer = &H4
    Private Const KEY_ENUMERATE_SUB_KEYS As Integer = &H8
    Private Const KEY_NOTIFY As Integer = &H10
    Private Const KEY_CREATE_LINK As Integer = &H20
    Private Const SYNCHRONIZE As Integer = &H100000

    ''' <summary>
    ''' Evaluates to &amp;H1F003F with bit &amp;H100000 removed, i.e. &amp;H0F003F; with
    ''' KEY_WOW64_64KEY added the request is &amp;H0F013F.
    ''' </summary>
    Private Const KEY_ALL_ACCESS As Integer = _
      ((STANDARD_RIGHTS_ALL Or KEY_QUERY_VALUE Or _
        KEY_SET_VALUE Or KEY_CREATE_SUB_KEY Or _
        KEY_ENUMERATE_SUB_KEYS Or KEY_NOTIFY Or _
        KEY_CREATE_LINK) And _
       (Not SYNCHRONIZE))

#End Region
    ''' <summary>
    ''' Writes Data as a string value; a missing or read-only key raises inside Try and is
    ''' swallowed, so nothing is written and no error reaches the caller.
    ''' </summary>
    Public Sub SaveLocalMachineRegSetting(ByVal Key As String, ByVal Value As String, ByVal Data As String)
        Dim rkey As RegistryKey = Nothing

        Try
            rkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\" & Key, True)
            rkey.SetValue(Value, Data)
        Catch ex As Exception

        Finally
            If rkey IsNot Nothing Then rkey.Close()
        End Try

    End Sub
    ''' <summary>
    ''' A missing key returns Nothing; a missing value makes ToString fail, which returns ""
    ''' instead.
    ''' </summary>
    Public Function GetLocalMachineRegSetting(ByVal Key As String, ByVal Value As String) As String
        Dim rkey As RegistryKey = Nothing
        Dim data As String = Nothing

        Try
            rkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\" & Key, True)
            If rkey IsNot Nothing Then data = rkey.GetValue(Value).ToString
        Catch ex As Exception
            Return ""
        Finally
            If rkey IsNot Nothing Then rkey.Close()
        End Try

        Return data

    End Function

    ''' <summary>
    ''' Unlike the other two methods, Key is used as given, without a "SOFTWARE\" prefix.
    ''' </summary>
    Public Function Get64LocalMachineRegSetting(ByVal Key As String, ByVal value As String, ByVal sDefault As String) As String

        Dim ret As Long
        Dim hKey As Long
        Dim lDataBufferSize As Long
        Dim sValue As String

        ' The default stays the result unless both queries below succeed.
        Get64LocalMachineRegSetting = sDefault
        ret = RegOpenKeyEx(HKEY_LOCAL_MACHINE, Key, 0, KEY_ALL_ACCESS Or KEY_WOW64_64KEY, hKey)
        If ret = 0 Then
            sValue = 1
            ' The first query passes a zero size only to learn the needed byte count, which
            ' includes the terminating null.
            ret = RegQueryValueEx(hKey, value, 0, 1, sValue, lDataBufferSize)
            If lDataBufferSize Then
                ' The buffer is one character shorter than the reported byte count, leaving room
                ' for that null.
                sValue = New String("0", lDataBufferSize - 1)
                ret = RegQueryValueEx(hKey, value, 0, 1, sValue, lDataBufferSize)
                If ret = 0 Then Get64LocalMachineRegSetting = StripNulls(sValue)
            End If
        End If

        ' Errors from closing the handle are ignored so the result already set is still returned.
        On Error Resume Next
        RegCloseKey(hKey)

    End Function
End Module
