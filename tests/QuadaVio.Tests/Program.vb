Imports System.IO
Imports Microsoft.Win32
Imports TestSupport

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the program needs around it in a test: the catalogue on the SQL Server stand-in, its
''' files beside it, and an application folder whose rbclient.exe only records its arguments.
''' </summary>
Public Module Program
    Public ReadOnly Property Sql As SqlServerStandIn
        Get
            Return SqlServerStandIn.Shared
        End Get
    End Property

    Public ReadOnly AppFolder As String = Path.Combine(Path.GetTempPath(), "quadavio-app-" & Guid.NewGuid().ToString("N"))
    ''' <summary>Where the scheduler's stand-in keeps the tasks of this run.</summary>
    Public ReadOnly TaskFolder As String = Path.Combine(AppFolder, "Tasks")

    ''' <summary>Starts the stand-in, points the settings at it and opens the main window.</summary>
    Public Function StartClient() As Global.QuadaVio.frmClient
        ProgramFolder.Prepare()
        Dim s = Sql
        If Not Directory.Exists(AppFolder) Then
            Directory.CreateDirectory(AppFolder)
            File.WriteAllText(Path.Combine(AppFolder, "rbclient.exe"), "#!/bin/sh" & vbLf & "echo ""$@"" > """ & Path.Combine(AppFolder, "args.txt") & """" & vbLf)
            Process.Start("chmod", "+x """ & Path.Combine(AppFolder, "rbclient.exe") & """").WaitForExit()
        End If
        Settings.SetValue("ApplicationFolder", AppFolder)
        Environment.SetEnvironmentVariable("SCHEDULE_TASKS", TaskFolder)
        Dim f = Global.QuadaVio.My.MyProject.Forms.frmClient
        f.Show()
        ProgramFolder.Pump(200)
        Return f
    End Function

    Public ReadOnly Property Settings As RegistryKey
        Get
            Return Registry.LocalMachine.CreateSubKey(SqlServerStandIn.SettingsKey)
        End Get
    End Property

    Public Function NewSet(ByVal prefix As String) As String
        Dim name As String = prefix & " " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Sql.Execute("INSERT INTO SetNames ([Name], BUType, AutoSelect) VALUES (@p0, 3, 0)", name)
        Return name
    End Function

    ''' <summary>The arguments rbclient.exe was last started with.</summary>
    Public Function RbclientArguments() As String
        Dim file As String = Path.Combine(AppFolder, "args.txt")
        Dim until As DateTime = DateTime.Now.AddSeconds(10)
        While Not IO.File.Exists(file) AndAlso DateTime.Now < until
            Threading.Thread.Sleep(50)
        End While
        Dim text As String = IO.File.ReadAllText(file).Trim()
        IO.File.Delete(file)
        Return text
    End Function
End Module
