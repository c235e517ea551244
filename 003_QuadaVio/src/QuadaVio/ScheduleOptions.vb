' Holds backup schedule, retention, compression and power settings as Shared fields with starting
' defaults, so all code in the process reads and writes one copy without creating an instance.
Namespace QuadaVio
Public Class ScheduleOptions
    Public Shared Frequency As Integer = 0
    Public Shared Window As Integer = 6
    Public Shared StoreMethod As Integer = 1
    ''' <summary>
    ''' StartDate and ServerTime have no initializer and start at Date's default value, while
    ''' StartTime, RollForwardOption, wUsername and wPassword start as Nothing.
    ''' </summary>
    Public Shared StartDate As Date
    Public Shared StartTime As String
    Public Shared ServerTime As Date
    Public Shared KeepLatestVersionOnline As Integer = 0
    Public Shared PurgeDays As Integer = 365
    Public Shared SessionQuota As Integer = 0
    Public Shared NumberOfBackupSetsToKeepOnline As Integer = 1
    Public Shared CompressionLevel As Integer = 6
    Public Shared EncryptionMethod As Integer = 4
    Public Shared PatchNumber As Integer = 1
    Public Shared PatchThreshold As Integer = 0
    Public Shared wUsername, wPassword As String
    Public Shared UseTaskScheduler As Integer = 1
    Public Shared PowerOptions As String = "000"
    Public Shared FileSelection As Byte = 0
    Public Shared PurgeIfDeleted As Integer = 0
    Public Shared PurgeMethod As Integer = 0            '0 PURGE BY DAYS 1 PURGE BY VERSION
    Public Shared LogoffOrShutDown As Integer = 0
    ''' <summary>
    ''' PatchMode has no initializer, so it starts at 0 like the fields set to 0 explicitly.
    ''' </summary>
    Public Shared PatchMode As Integer
    Public Shared RollForwardOption As String
    Public Shared RollForwardThreshold As Integer = 2
    Public Shared ThresholdSize As Integer = 25
    Public Shared NETReady As String = "0"
    Public Shared bsuspend As String = ""

End Class
End Namespace
