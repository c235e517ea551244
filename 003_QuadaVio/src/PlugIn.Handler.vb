' Lists the application's plug-ins and resolves each one to a login form. PluginHandler.Init reads
' the registry Plugins subkey and creates one PlugIn per value, with the value name as class name
' and the value data as friendly name, and stores it in a Collection keyed by friendly name. A
' PlugIn stays empty until Description, Version, Author or PluginObject is read. Those getters
' call CreatePlugObject, which reads version strings from the class's DLL in the application
' folder and picks a form by class name, so PlugIn.Init must run before any of them.
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.Win32

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class PlugIn

    ''' <summary>
    ''' eok is returned only once the version block and its translation table were both read; each
    ''' earlier failure yields eNoVersion.
    ''' </summary>
    Friend Enum VerisonReturnValue
        eok = 1
        eNoVersion = 2

    End Enum
    ''' <summary>
    ''' GetFileVersionInformation resets every field to an empty string before each lookup, so a
    ''' failed lookup leaves all fields empty.
    ''' </summary>
    Friend Structure FILEINFO
        Dim CompanyName As String
        Dim FileDescription As String
        Dim FileVersion As String
        Dim InternalName As String
        Dim LegalCopyright As String
        Dim originalFilename As String
        Dim ProductName As String
        Dim ProductVersion As String
    End Structure


    Private mFriendlyName As String
    Private mClassName As String
    Private mForm As Form
    Private mAuthor As String
    Private mVersion As String
    Private mDescription As String
    Private mPlugObject As Object

    'Small helper API for getting the file information
    Private Declare Function GetFileVersionInfo Lib "Version.dll" Alias "GetFileVersionInfoA" _
(ByVal lptstrFilename As String, _
 ByVal dwhandle As Integer, _
 ByVal dwlen As Integer, _
 ByRef lpData As Byte) As Integer

    Private Declare Function GetFileVersionInfoSize Lib "Version.dll" Alias "GetFileVersionInfoSizeA" _
 (ByVal lptstrFilename As String, _
 ByVal lpdwHandle As Integer) As Integer

    Private Declare Function VerQueryValue Lib "Version.dll" Alias "VerQueryValueA" _
 (ByRef pBlock As Byte, _
 ByVal lpSubBlock As String, _
 ByRef lplpBuffer As Integer, _
 ByRef puLen As Integer) As Integer

    Private Declare Sub MoveMemory Lib "kernel32" Alias "RtlMoveMemory" _
 (ByRef dest As Byte, _
 ByVal Source As Integer, _
 ByVal Length As Integer)

    Private Declare Function lstrcpy Lib "kernel32" Alias "lstrcpyA" _
 (ByVal lpString1 As String, _
 ByVal lpString2 As Integer) As Integer


    Friend Property ClassName() As String
        Get
            Return mClassName
        End Get
        Set(ByVal Value As String)
            mClassName = Value
        End Set
    End Property
    Friend Property FriendlyName() As String
        Get
            Return mFriendlyName
        End Get
        Set(ByVal Value As String)
            mFriendlyName = Value
        End Set
    End Property

    Friend Property PluginObject() As Object
        Get
            If mPlugObject Is Nothing Then
                CreatePlugObject()
            End If
            Return mPlugObject
        End Get
        Set(ByVal Value As Object)

        End Set
    End Property
    Friend Property Description() As String
        Get
            ' The test is on mForm, not on the text field, so while no form is found (e.g. an
            ' unmatched class name) each read of these getters repeats the whole DLL lookup.
            If mForm Is Nothing Then CreatePlugObject()
            Return mDescription
        End Get
        Set(ByVal Value As String)
            mDescription = Value
        End Set
    End Property
    Friend Property Version() As String
        Get
            If mForm Is Nothing Then CreatePlugObject()
            Return mVersion
        End Get
        Set(ByVal Value As String)
            mVersion = Value
        End Set
    End Property

    Friend Property Author() As String
        Get

            If mForm Is Nothing Then CreatePlugObject()

            Return mAuthor
        End Get
        Set(ByVal Value As String)
            mAuthor = Value
        End Set
    End Property

    Friend Property PluginForm() As Form
        Get
            Return mForm
        End Get
        Set(ByVal Value As Form)
            mForm = Value
        End Set
    End Property
    Friend Sub Init(ByVal ClassName As String, ByVal FriendlyName As String)
        mClassName = ClassName
        mFriendlyName = FriendlyName
    End Sub
    ''' <summary>
    ''' The class name is compared in lower case, so "SQLBackupAgent" matches too; the "ofa" branch
    ''' and any unmatched name both end with the function's default value, Nothing.
    ''' </summary>
    Friend Function getPluginObject(ByVal strClass As String) As Form
        On Error Resume Next


        If LCase(strClass) = "lanrero exchangebackup" Then
            ' Which Exchange login form is returned depends on bExch2010 at the moment of the
            ' call.
            If bExch2010 Then
                Return frmExch2010Login
            Else
                Return frmExchangeLogin
            End If
        ElseIf LCase(strClass) = "sqlbackupagent" Then
            Return frmSQLServerLogin
        ElseIf LCase(strClass) = "ofa" Then

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Loads the version text and the form in one step, guarded by mForm so a found form is not
    ''' fetched again.
    ''' </summary>
    Friend Function CreatePlugObject() As Boolean

        On Error GoTo PluginObject_Error
        If mForm Is Nothing Then
            Dim Info As FILEINFO
            ' For class name sqlbackupagent this points at sqlbackupagent.dll in the application
            ' folder.
            Dim file As String = modClient.AppendBS(QuadaVio.clsProperty.AppFolder) & mClassName & ".dll"

            ' When the DLL has no readable version resource, Version, Author and Description keep
            ' whatever values they had before.
            If GetFileVersionInformation(file, Info) = VerisonReturnValue.eok Then
                mVersion = Info.FileVersion
                mAuthor = Info.CompanyName
                mDescription = Info.FileDescription
            End If

            mForm = getPluginObject(mClassName)

        End If
        Return True

' A runtime error jumps here and falls through to End Function without a Return, so the caller
' gets False.
PluginObject_Error:
    End Function

    ''' <summary>
    ''' Reads the first language/code-page pair from the translation table, then fetches eight fixed
    ''' string-table entries under that pair.
    ''' </summary>
    Friend Function GetFileVersionInformation( _
                ByRef pstrFieName As String, ByRef tFileInfo As FILEINFO) As VerisonReturnValue
        Dim lSize As Long
        Dim iPos As Integer
        Dim strBuffer As String
        Dim Translation As Long
        Dim TranslationStr As String
        Dim b() As Byte
        Dim VariantInfo() As String
        Dim lLangCodePage As Long
        Dim UnManagedData() As Byte
        Dim l As Long

        tFileInfo.CompanyName = ""
        tFileInfo.FileDescription = ""
        tFileInfo.FileVersion = ""
        tFileInfo.InternalName = ""
        tFileInfo.LegalCopyright = ""
        tFileInfo.originalFilename = ""
        tFileInfo.ProductName = ""
        tFileInfo.ProductVersion = ""

        ' A result below 1 means the file is missing or has no version resource.
        lSize = GetFileVersionInfoSize(pstrFieName, lSize)
        If lSize < 1 Then
            GetFileVersionInformation = VerisonReturnValue.eNoVersion
            Exit Function
        End If

        ' ReDim takes the upper bound, so the array holds lSize + 1 bytes, one more than the API
        ' asked for.
        ReDim UnManagedData(lSize)
        l = GetFileVersionInfo(pstrFieName, 0, lSize, UnManagedData(0))

        If l = 0 Then
            GetFileVersionInformation = VerisonReturnValue.eNoVersion
            Exit Function
        End If
        ' get version 
        Dim ret As Long = VerQueryValue(UnManagedData(0), "\VarFileInfo\Translation", Translation, lSize)
        ' On success Translation holds the address of the translation table and lSize its length
        ' in bytes.
        If ret = 0 Then
            GetFileVersionInformation = VerisonReturnValue.eNoVersion
            Exit Function
        End If
        ReDim b(255)
        ' The table is copied into a 256-byte array; only its first four bytes, the first pair,
        ' are used below.
        MoveMemory(b(0), Translation, lSize)
        ' Puts the first word in the high half and the second word in the low half, e.g. bytes 09
        ' 04 B0 04 give &H040904B0, hex "40904B0".
        lLangCodePage = b(2) + b(3) * 256 + b(0) * 256 * 256 + b(1) * 256 * 256 * 256
        TranslationStr = Hex(lLangCodePage)
        ' Hex drops leading zeros, so "40904B0" is padded to "040904B0" to form the eight-digit
        ' string-table key.
        Do While Len(TranslationStr) < 8
            TranslationStr = "0" & TranslationStr
        Loop
        ReDim VariantInfo(7)
        VariantInfo(0) = "CompanyName"
        VariantInfo(1) = "FileDescription"
        VariantInfo(2) = "FileVersion"
        VariantInfo(3) = "InternalName"
        VariantInfo(4) = "LegalCopyright"
        VariantInfo(5) = "OriginalFileName"
        VariantInfo(6) = "ProductName"
        VariantInfo(7) = "ProductVersion"
        For iPos = 0 To 7
            strBuffer = New String(CChar("0"), 255)
            ' E.g. "\StringFileInfo\040904B0\CompanyName"; VerQueryValue writes the text's address
            ' into Translation.
            Dim x As String = "\StringFileInfo\" & TranslationStr & "\" & VariantInfo(iPos)

            Dim res As Long = VerQueryValue(UnManagedData(0), x, Translation, lSize)

            ' The Declare passes strBuffer as an ANSI buffer whose changes come back, so lstrcpy
            ' copies the text at that address into it.
            lstrcpy(strBuffer, Translation)
            ' Keeps the part before the first null, dropping the terminator and the rest of the
            ' fill characters.
            strBuffer = Mid(strBuffer, 1, InStr(strBuffer, Chr(0)) - 1)
            Select Case iPos
                Case 0
                    tFileInfo.CompanyName = strBuffer
                Case 1
                    tFileInfo.FileDescription = strBuffer
                Case 2
                    tFileInfo.FileVersion = strBuffer
                Case 3
                    tFileInfo.InternalName = strBuffer
                Case 4
                    tFileInfo.LegalCopyright = strBuffer
                Case 5
                    tFileInfo.originalFilename = strBuffer
                Case 6
                    tFileInfo.ProductName = strBuffer
                Case 7
                    tFileInfo.ProductVersion = strBuffer
            End Select

        Next iPos
        ' The result of each single field query is not checked; once the translation table was
        ' read the outcome is eok.
        GetFileVersionInformation = VerisonReturnValue.eok
    End Function

End Class

Public Class PluginHandler

    Private rkey As RegistryKey
    Private mPlugIns As Collection

    Public Sub New()
        mPlugIns = New Collection()
    End Sub
    Friend Property Plugins() As Collection
        Get
            Return mPlugIns
        End Get
        Set(ByVal Value As Collection)

        End Set
    End Property

    ''' <summary>
    ''' UserSpecificPlugIns selects HKEY_CURRENT_USER over HKEY_LOCAL_MACHINE; AppRegistryKey is
    ''' relative to that root.
    ''' </summary>
    Friend Sub Init(ByVal AppRegistryKey As String, ByVal UserSpecificPlugIns As Boolean)
        Dim oPlugin As New PlugIn()
        Dim strName As String
        Dim strValue As String

        'Get the HKey
        If UserSpecificPlugIns Then
            rkey = Registry.CurrentUser.OpenSubKey(AppRegistryKey & "\Plugins")
        Else
            rkey = Registry.LocalMachine.OpenSubKey(AppRegistryKey & "\Plugins")
        End If

        'Now get the plug-ins
        If rkey.ValueCount > 0 Then
            Dim objArr() As String = rkey.GetValueNames()
            ' Each registry value name becomes a class name and its data the friendly name shown
            ' for the plug-in.
            For iPos As Integer = 0 To rkey.ValueCount - 1
                strName = objArr(iPos)
                strValue = rkey.GetValue(strName).ToString

                ' A new PlugIn per value is needed because the Collection stores the object
                ' itself.
                oPlugin = New PlugIn()
                oPlugin.Init(objArr(iPos), strValue)
                ' The friendly name is the collection key, so two values with equal data make Add
                ' raise an error.
                mPlugIns.Add(oPlugin, strValue, Nothing, Nothing)

            Next
        End If
        rkey.Close()


    End Sub
End Class
