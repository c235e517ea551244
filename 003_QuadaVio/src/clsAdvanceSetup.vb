''' <summary>
''' The defaults of a new backup set (read from rbackup.ini, section Schedule and Exclusions) and
''' the set's wildcard and virtual exclusions, shared by the wizard's steps.
''' </summary>
Public Class clsAdvanceSetup
    Public Shared KeepOnline As Boolean = True
    Public Shared PurgeMethod As Integer = 0
    Public Shared PurgeDays As Integer = 365
    Public Shared PurgeSets As Integer = 3
    Public Shared StartTime As String = "12:00"
    Public Shared Window As String = "6"
    Public Shared AutoSelect As Boolean
    Public Shared BUType As Integer = 3
    Public Shared Frequency As Integer = 1
    Public Shared CompressionLevel As Integer = 6
    Public Shared RollForwardOption As String = "0"
    Public Shared RollForwardThreshold As Integer = 2
    Public Shared ThresholdSize As Integer = 25
    Public Shared FileSelection As Byte = 0
    Public Shared SessionQuota As Integer = 0
    Public Shared PurgeDeleted As Byte = 0
    Public Shared WildCardFileExclusions As String = ""
    Public Shared WildCardFolderExclusions As String = ""
    Public Shared WildCardVirtualExclusions As String = ""
    ''' <summary>Seven 0/1 flags, one per virtual exclusion of frmBackup.SaveBackupExclusions.</summary>
    Public Shared VirtualExclusionsIndex As String = "0000000"
End Class
