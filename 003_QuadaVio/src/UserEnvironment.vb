Imports System.Runtime.InteropServices

''' <summary>
''' Looks up the paths of special folders through shell32.
''' </summary>
Public Class UserEnvironment
    ''' <summary>
    ''' ANSI SHGetFolderPathA. hwndOwner and hToken are 0, so the lookup is for the current
    ''' user, and dwFlags 0 asks for the folder's current path. The API writes into lpszPath, so
    ''' that buffer must be allocated first.
    ''' </summary>
    Private Declare Function SHELL32_GetFolderPath Lib "shell32.dll" Alias "SHGetFolderPathA" (ByVal hwndOwner As Integer, ByVal nFolder As Integer, ByVal hToken As Integer, ByVal dwFlags As Integer, ByVal lpszPath As String) As Integer
    ' The following contstants are used for GetSpecialFolderPath() function ====
    Const CSIDL_DESKTOP = &H0
    Const CSIDL_INTERNET = &H1
    Const CSIDL_PROGRAMS = &H2
    Const CSIDL_CONTROLS = &H3
    Const CSIDL_PRINTERS = &H4
    Const CSIDL_PERSONAL = &H5
    Const CSIDL_FAVORITES = &H6
    Const CSIDL_STARTUP = &H7
    Const CSIDL_RECENT = &H8
    Const CSIDL_SENDTO = &H9
    Const CSIDL_BITBUCKET = &HA
    Const CSIDL_STARTMENU = &HB
    ''' <summary>
    ''' This is the only Public constant, so it is the only one callers outside the class can
    ''' pass by name.
    ''' </summary>
    Public Const CSIDL_DESKTOPDIRECTORY = &H10  ' COMMENT: Used for shortcut when backing up desktop shortcut.
    Const CSIDL_DRIVES = &H11
    Const CSIDL_NETWORK = &H12
    Const CSIDL_NETHOOD = &H13  ' COMMENT: Network Neighborhood
    Const CSIDL_FONTS = &H14
    Const CSIDL_TEMPLATES = &H15
    Const CSIDL_COMMON_STARTMENU = &H16
    Const CSIDL_COMMON_PROGRAMS = &H17
    Const CSIDL_COMMON_STARTUP = &H18
    Const CSIDL_COMMON_DESKTOPDIRECTORY = &H19
    Const CSIDL_APPDATA = &H1A
    Const CSIDL_PRINTHOOD = &H1B
    Const CSIDL_LOCAL_APPDATA = &H1C
    Const CSIDL_ALTSTARTUP = &H1D
    Const CSIDL_COMMON_ALTSTARTUP = &H1E
    Const CSIDL_COMMON_FAVORITES = &H1F
    Const CSIDL_INTERNET_CACHE = &H20
    Const CSIDL_COOKIES = &H21
    Const CSIDL_HISTORY = &H22
    'Win2k
    Const CSIDL_COMMON_APPDATA = &H23
    Const CSIDL_WINDOWS = &H24
    Const CSIDL_SYSTEM = &H25
    Const CSIDL_PROGRAM_FILES = &H26
    Const CSIDL_MYPICTURES = &H27
    Const CSIDL_PROFILE = &H28                 '  XP 
    Const CSIDL_SYSTEMX86 = &H29               ' x86 system directory on RISC
    Const CSIDL_PROGRAM_FILESX86 = &H2A        ' x86 C:\Program Files on RISC
    Const CSIDL_PROGRAM_FILES_COMMON = &H2B
    Const CSIDL_PROGRAM_FILES_COMMONX86 = &H2C '  x86 Program Files\Common on RISC
    Const CSIDL_COMMON_TEMPLATES = &H2D
    Const CSIDL_COMMON_DOCUMENTS = &H2E
    Const CSIDL_COMMON_ADMINTOOLS = &H2F       '  Start Menu\Programs\Administrative Tools for all users 
    ''' <summary>
    ''' Pass a CSIDL value from the constants above. Returns an empty string whenever the API
    ''' reports failure.
    ''' </summary>
    Public Function GetSpecialFolderPath(ByVal aSpecialFolder As Integer) As String
        ' aSpecialfolder should be one of the constants ====
        ' listed above in function declarations...
        ' RETURNS:  special folder path or empty string on error.

        Dim rc As Integer
        Dim aPath As String

        ' 260 characters is MAX_PATH, the buffer size SHGetFolderPath expects to write into.
        aPath = Space(260)
        rc = SHELL32_GetFolderPath(0, aSpecialFolder, 0, 0, aPath)
        ' Any nonzero HRESULT counts as failure.
        If rc <> 0 Then
            GetSpecialFolderPath = ""
        Else
            ' The API ends the path with a NUL, and everything after it is leftover padding.
            ' For example, "C:\Data" + NUL + 252 spaces becomes "C:\Data".
            rc = InStr(aPath, vbNullChar)
            If rc > 0 Then
                GetSpecialFolderPath = Left(aPath, rc - 1)
            Else
                ' With no NUL found, the whole 260-character buffer is returned, trailing
                ' spaces included.
                GetSpecialFolderPath = aPath
            End If
        End If
    End Function
End Class
Public Enum ProcessState
    Running
    Completed
End Enum
