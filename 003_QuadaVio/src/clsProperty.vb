' Holds the settings and wizard state that the forms share as Shared fields with built-in
' defaults. Load replaces those defaults with values from the registry. It also picks the
' catalogue provider and builds the connection string that modClient.FillTable hands to the data
' layer. Until Load has run, ConnectionString stays "" and ProductVersion stays "". The other
' fields are plain shared values that the forms read and write as the wizard moves between its
' steps.
Imports Microsoft.Win32
Imports System.Globalization

Namespace QuadaVio
    ''' <summary>
    ''' The settings shared by every form of the simple interface: read from the registry key
    ''' HKLM\SOFTWARE\FennoVik, Inc.\QuadaVio\Settings by Load when the main window opens, and
    ''' the state the wizard hands between its steps.
    ''' </summary>
    Public Class clsProperty
        ''' <summary>
        ''' ClientLog.LogFile also opens this key under HKLM to find LogFolder, and Load reads every
        ''' other setting from the same key.
        ''' </summary>
        Public Const SettingsKey As String = "SOFTWARE\FennoVik, Inc.\QuadaVio\Settings"

        ' Program and machine
        Public Shared AppFolder As String = Application.StartupPath
        Public Shared ProductName As String = "QuadaVio"
        ''' <summary>
        ''' ClientLog.WriteLog stamps this value into every log line, so any entry written before
        ''' Load shows empty brackets, "[]".
        ''' </summary>
        Public Shared ProductVersion As String = ""
        Public Shared CustomVersion As String = ""
        Public Shared ClientEdition As String = "1"
        Public Shared OSVersion As String = ""
        Public Shared Is64BitOS As Boolean
        Public Shared gbServerOS As Boolean
        Public Shared CurrentUserName As String = Environment.UserName
        Public Shared TempPath As String = IO.Path.GetTempPath()
        Public Shared DLog As String = "False"

        ' Language
        Public Shared Language As String = "English US"
        Public Shared LanguagePath As String = ""
        Public Shared CInfo As CultureInfo = CultureInfo.CurrentCulture
        Public Shared strStep As String = "Step"
        Public Shared strOf As String = "of"

        ' Catalogue database
        Public Shared ConnectionString As String = ""
        ''' <summary>
        ''' SQL is the default provider even though ConnectionString is still "", so a FillTable
        ''' call made before Load gives the data layer an empty connection string.
        ''' </summary>
        Public Shared Provider As RBackupDAL.EnumProviders = RBackupDAL.EnumProviders.SQL
        Public Shared dtSetNames As DataTable
        Public Shared dtBackupset As DataTable
        Public Shared dtSchedule As DataTable
        Public Shared dtPreferences As DataTable
        Public Shared bDSLoaded As Boolean

        ' Client locks: the 25-character lock string and the features it locks
        Public Shared arrayLock As Byte()
        Public Shared noLOCK As Boolean = True
        Public Shared OverrideLOCKS As Boolean
        Public Shared SchedulerLOCK, FileSelectionLOCK, NewBackupSetLOCK, FileMenuLOCK, AutoSelectLOCK As Boolean
        Public Shared CustomizeClientLOCK, BitBackupLOCK, NETReadyLOCK, RunNowLOCK, CopyToDiskLOCK As Boolean
        Public Shared MapNetworkDriveLOCK, DeleteFilesLOCK, SystemStateLOCK, ActiveDirectoryLOCK As Boolean
        Public Shared SQLServerLOCK, ExchangeServerLOCK, SharePointLOCK As Boolean
        Public Shared gOverrideAD As String = ""
        Public Shared gOverrideSQL As String = ""
        Public Shared gOverrideExch As String = ""

        ' Wizard state
        Public Shared AutoMode As String = "Add"
        Public Shared bFinish As Boolean
        Public Shared sKey As String = ""
        Public Shared bSelectFileSet As Boolean
        Public Shared RootNode As Integer
        Public Shared BackupSetSettingsLoaded As Boolean
        Public Shared IntBackupSetID As Integer
        Public Shared strEncSQLUser As String = ""
        Public Shared strEncSQLPass As String = ""
        Public Shared AdWriterId As String = ""
        Public Shared ExchWriterId As String = ""
        Public Shared strc2dPath As String = ""
        Public Shared FileList As New ArrayList
        Public Shared TotalFiles As Long
        Public Shared TotalSize As Long
        ' The node and status that the wizard's overlay walk starts from.
        Public Shared fNode As LogicNP.FolderViewControl.FOVTreeNode
        Public Shared cStatus As Integer
        Public Shared SyncBackupSource As Boolean = True

        ''' <summary>
        ''' Reads the settings from the registry. DBType 1 opens the catalogue on SQL Server
        ''' (DBServer, DBName, DBUser, DBPass), else the Access catalogue backup.mdb beside the program.
        ''' </summary>
        Public Shared Sub Load()
            ' When the key is missing, Load returns at once and every field keeps its default,
            ' including the empty connection string.
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(SettingsKey)
            If key Is Nothing Then Exit Sub
            Try
                ' Falls back to the startup folder when the value is missing or names a folder
                ' that does not exist; the Access catalogue path is built from this folder further
                ' down.
                AppFolder = CStr(key.GetValue("ApplicationFolder", Application.StartupPath))
                If Not IO.Directory.Exists(AppFolder) Then AppFolder = Application.StartupPath
                ProductName = CStr(key.GetValue("ProductName", ProductName))
                ProductVersion = CStr(key.GetValue("ProductVersion", Application.ProductVersion))
                CustomVersion = CStr(key.GetValue("CustomVersion", ""))
                ClientEdition = CStr(key.GetValue("PType", ClientEdition))
                DLog = CStr(key.GetValue("DLog", "False"))
                Language = CStr(key.GetValue("Culture", Language))
                ' The path is built from the startup folder, not from AppFolder. For example,
                ' Culture "English US" gives <startup>\Culture\English US\English US.ini.
                LanguagePath = Application.StartupPath & "\Culture\" & Language & "\" & Language & ".ini"
                strc2dPath = CStr(key.GetValue("C2DPath", ""))
                ' Only the text "true", in any letter case, sets this flag; values such as "1" or
                ' "yes" read as False.
                gbServerOS = CStr(key.GetValue("ServerOS", "False")).ToLower = "true"
                Is64BitOS = Environment.Is64BitOperatingSystem
                OSVersion = Environment.OSVersion.VersionString
                ' DBType is compared as text. Only "1" selects SQL Server, and a missing value or
                ' any other value selects Access.
                If CStr(key.GetValue("DBType", "0")) = "1" Then
                    Provider = RBackupDAL.EnumProviders.SQL
                    Dim user As String = CStr(key.GetValue("DBUser", ""))
                    ' For example, DBServer "srv" with no DBName gives "Data Source=srv;Initial
                    ' Catalog=RBBACKUP".
                    ConnectionString = "Data Source=" & CStr(key.GetValue("DBServer", "")) & ";Initial Catalog=" & CStr(key.GetValue("DBName", "RBBACKUP"))
                    ' A non-empty DBUser means a SQL login that uses DBPass exactly as it is
                    ' stored. An empty DBUser means Windows authentication.
                    If user <> "" Then
                        ConnectionString &= ";User ID=" & user & ";Password=" & CStr(key.GetValue("DBPass", ""))
                    Else
                        ConnectionString &= ";Integrated Security=SSPI"
                    End If
                Else
                    Provider = RBackupDAL.EnumProviders.OleDb
                    ' AppendBS adds the backslash only when it is missing, so "C:\Prog" and
                    ' "C:\Prog\" both give "C:\Prog\backup.mdb".
                    ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Data Source=" & modClient.AppendBS(AppFolder) & "backup.mdb"
                End If
            Finally
                ' The key is closed even when a read or a conversion throws. There is no Catch, so
                ' the exception still reaches the caller, and fields assigned before the failure
                ' keep their new values.
                key.Close()
            End Try
        End Sub
    End Class
End Namespace
