Imports System.IO
Imports System.ServiceProcess
Imports Microsoft.Win32

''' <summary>The program's shared helpers and the state that its forms share.</summary>
Public Module modClient
    ''' <summary>The catalogue connection the wizard's loaders share.</summary>
    Public DBConnection As New RBackupDAL.DataAccess
    Public gstrWinVersion As String = ""

    ' The Exchange sessions of the plug-in tree and whether they are connected.
    Public gExchSession As Object
    Public gExchConnected As Boolean
    Public gExch2010Session As RBExch2010.session
    Public gExch2010Connected As Boolean
    Public gExch2010ConnectFailed As Boolean

    ''' <summary>The icon a node takes: 1 included, 2 excluded, 3 (the universal symbol) cleared.</summary>
    Public Enum iNodeIcon
        Include = 1
        Exclude = 2
        UniversalSymbol = 3
    End Enum

    ''' <summary>A path with one backslash at its end.</summary>
    Public Function AppendBS(ByVal sPath As String) As String
        If sPath Is Nothing Then Return "\"
        If sPath.EndsWith("\") Then Return sPath
        Return sPath & "\"
    End Function

    ''' <summary>The text up to its first NUL character.</summary>
    Public Function StripNulls(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim i As Integer = s.IndexOf(ChrW(0))
        If i >= 0 Then Return s.Substring(0, i)
        Return s
    End Function

    ''' <summary>A value stored encrypted in the registry, decrypted with its key.</summary>
    Public Function DecryptStr(ByVal value As String, ByVal key As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Return New RBSysLibNet82.cCryptoSys().stringDecrypt(value, key)
    End Function

    ''' <summary>Fills a table from the catalogue with the settings' connection.</summary>
    Public Function FillTable(ByVal sql As String) As DataTable
        Dim dal As New RBackupDAL.DataAccess
        dal.ConnectionString = QuadaVio.clsProperty.ConnectionString
        dal.Provider = QuadaVio.clsProperty.Provider
        Dim t As New DataTable
        Try
            Using r As IDataReader = dal.GetReader(sql)
                t.Load(r)
            End Using
        Finally
            dal.CloseConnection()
        End Try
        Return t
    End Function

    Public Function IsVista() As Boolean
        Return Environment.OSVersion.Platform <> PlatformID.Win32NT OrElse Environment.OSVersion.Version.Major >= 6
    End Function

    Public Function is64BitOperatingSystem() As Boolean
        Return Environment.Is64BitOperatingSystem
    End Function

    ''' <summary>Whether a Windows service of this name runs; False where there is no service manager.</summary>
    Public Function isServiceRunning(ByVal serviceName As String) As Boolean
        Try
            Using sc As New ServiceController(serviceName)
                Return sc.Status = ServiceControllerStatus.Running
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Registers a .NET library of the program for COM with regasm (Windows only; a failure is logged).</summary>
    Public Sub RegNetDLL(ByVal attempt As Integer, ByVal dllPath As String)
        Try
            Dim regasm As String = Path.Combine(Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory(), "regasm.exe")
            Process.Start(regasm, """" & dllPath & ".dll"" /codebase /silent").WaitForExit()
        Catch ex As Exception
            Dim cLog As New ClientLog
            cLog.WriteLog(Date.Now.ToString, QuadaVio.clsProperty.ProductVersion, "[Failure] RegNetDLL (" & attempt & ") " & dllPath & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>A random password of the given length from letters and digits, in the given case.</summary>
    Public Function RandomPassword(ByVal length As Integer, ByVal caseType As eCaseType) As String
        Const chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        Dim bytes(length - 1) As Byte
        Using rng As New Security.Cryptography.RNGCryptoServiceProvider
            rng.GetBytes(bytes)
        End Using
        Dim sb As New Text.StringBuilder
        For Each b As Byte In bytes
            sb.Append(chars(b Mod chars.Length))
        Next
        Select Case caseType
            Case eCaseType.ecaseLowercase : Return sb.ToString.ToLower
            Case eCaseType.ecaseUppercase : Return sb.ToString.ToUpper
            Case Else : Return sb.ToString
        End Select
    End Function

    ''' <summary>The index of a plug-in node's icon in the tree: the program's icon for the plug-in, added once.</summary>
    Public Function GetPluginIconIndex(ByVal pluginName As String, ByVal fv As LogicNP.FolderViewControl.FolderView, ByVal nodeName As String) As Short
        Dim resource As String
        Select Case pluginName
            Case "SQL Server" : resource = "QuadaVio.sql_16.ico"
            Case "Exchange Error" : resource = "QuadaVio.redx3216.ico"
            Case "SharePoint" : resource = "QuadaVio.SPOffice16.ico"
            Case Else : resource = "QuadaVio.ExcServer.ico"
        End Select
        Dim st As Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resource)
        If st Is Nothing Then Return 0
        Using st
            Return CShort(fv.AddCustomIcon(New Icon(st)))
        End Using
    End Function

    ' Each plug-in keeps its work files in a cache folder under the temporary path.
    Private Sub CheckCacheFolder(ByVal folderName As String)
        Try
            Directory.CreateDirectory(AppendBS(QuadaVio.clsProperty.TempPath) & folderName)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub CheckVSSCacheFolder(ByVal friendlyName As String)
        CheckCacheFolder(friendlyName)
    End Sub

    Public Sub CheckADCacheFolder(ByVal friendlyName As String)
        CheckCacheFolder("Active Directory")
    End Sub

    Public Sub CheckSysCacheFolder(ByVal friendlyName As String)
        CheckCacheFolder("System State")
    End Sub

    Public Sub CheckSQLCacheFolder(ByVal friendlyName As String)
        CheckCacheFolder("SQL Server")
    End Sub

    Public Sub CheckExchCacheFolder(ByVal friendlyName As String)
        CheckCacheFolder("Exchange Server")
    End Sub
End Module

''' <summary>The state and helpers of the backup runs that this program starts.</summary>
Public Module modRBackup
    ''' <summary>Whether the Exchange plug-in talks to Exchange 2010 and later.</summary>
    Public bExch2010 As Boolean

    ''' <summary>Waits until no other backup run (rbclient) is working, so that only one runs at a time.</summary>
    Public Sub CheckClientProcess()
        For Each p As Process In Process.GetProcessesByName("rbclient")
            Try
                p.WaitForExit(60000)
            Catch ex As Exception
            End Try
        Next
    End Sub
End Module
