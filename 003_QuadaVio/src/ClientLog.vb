Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The client's log: one line per entry, "date [version] message", appended to QuadaVio.log in
''' the log folder of the settings (LogFolder), else in the program's folder.
''' </summary>
Public Class ClientLog
    Private Shared ReadOnly gate As New Object

    Public Shared Function LogFile() As String
        Dim folder As String = Nothing
        Try
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(QuadaVio.clsProperty.SettingsKey)
            If key IsNot Nothing Then
                folder = CStr(key.GetValue("LogFolder", Nothing))
                key.Close()
            End If
        Catch ex As Exception
        End Try
        If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then folder = Application.StartupPath
        Return modClient.AppendBS(folder) & "QuadaVio.log"
    End Function

    Public Sub WriteLog(ByVal sMessage As String)
        WriteLog(Date.Now.ToString, QuadaVio.clsProperty.ProductVersion, sMessage)
    End Sub

    Public Sub WriteLog(ByVal sDate As String, ByVal sVersion As String, ByVal sMessage As String)
        Try
            SyncLock gate
                File.AppendAllText(LogFile, sDate & " [" & sVersion & "] " & sMessage & Environment.NewLine)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
End Class
