Imports System.IO
Imports System.Windows.Forms
Imports Xunit

Public Class JobsTests
    <Fact>
    Public Sub LogFolderIsRefusedEmptyAndSavedToTheSettings()
        Dim client = StartClient()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "qv-log-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Using w As New DialogWatcher(Sub(f)
                                         Dim d = CType(f, Global.QuadaVio.frmEditLogFolder)
                                         d.txtLogFolderPath.Text = ""
                                         d.btnApply.PerformClick()
                                         d.txtLogFolderPath.Text = folder
                                         d.btnApply.PerformClick()
                                     End Sub)
            client.btnLogFolder.PerformClick()
            Assert.Equal({"Log Folder: LogFolder Path Cannot Be Empty, select a valid path", "Log Folder: Log Folder Path Changed !"}, w.Messages)
        End Using
        Assert.Equal(folder, Settings.GetValue("LogFolder"))
        Settings.DeleteValue("LogFolder")
    End Sub

    <Fact>
    Public Sub RunNowStartsTheClientWithTheChosenSet()
        Dim name As String = NewSet("RunNow")
        Dim client = StartClient()
        Using w As New DialogWatcher(Sub(f)
                                         Dim d = CType(f, Global.QuadaVio.frmRunNow)
                                         d.lstBSname.SelectedItem = name
                                         d.btnRunNow.PerformClick()
                                     End Sub)
            client.btnRunNow.PerformClick()
        End Using
        Assert.Equal("runSIM " & name, RbclientArguments())
        Assert.True(client.Timer1.Enabled)
    End Sub

    <Fact>
    Public Sub FileDatesAreSetOnEveryFileOfTheChosenFolder()
        Dim client = StartClient()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "qv-dates-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        File.WriteAllText(Path.Combine(folder, "a.txt"), "a")
        File.WriteAllText(Path.Combine(folder, "sub", "b.txt"), "b")
        Dim stamp As New DateTime(2020, 5, 6, 7, 8, 0)
        Using w As New DialogWatcher(Sub(f)
                                         If TypeOf f Is Global.QuadaVio.frmModifyDateSetting Then
                                             Dim d = CType(f, Global.QuadaVio.frmModifyDateSetting)
                                             d.dtpDate.Value = stamp.Date
                                             d.dtpTime.Value = New DateTime(2000, 1, 1) + stamp.TimeOfDay
                                             d.btnChange.PerformClick()
                                         Else
                                             client.dlgFolder.SelectedPath = folder
                                             f.DialogResult = DialogResult.OK
                                         End If
                                     End Sub)
            client.btnFileDates.PerformClick()
            Assert.Single(w.Messages)
        End Using
        Assert.Equal(stamp, File.GetLastWriteTime(Path.Combine(folder, "a.txt")))
        Assert.Equal(stamp, File.GetLastWriteTime(Path.Combine(folder, "sub", "b.txt")))
    End Sub
End Class
