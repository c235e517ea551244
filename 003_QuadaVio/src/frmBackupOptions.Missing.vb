Imports System.IO
Imports System.Threading
Imports QuadaVio.QuadaVio

Partial Public Class frmBackupOptions
    ''' <summary>
    ''' Saves the options: the transfer verification, schedule, catalogue, quiet, stealth and
    ''' priority settings to the registry, the paths to the preferences row. When the BitBackup
    ''' folder changes and the old one exists, its files are moved on a thread (CopyStuff) and the
    ''' form closes when the move reports back.
    ''' </summary>
    Private Sub SaveBackupOptions()
        Try
            root.SetValue("VerifyEach", If(cmbTransferVerfication.SelectedIndex = 1, "True", "False"))
            root.SetValue("RunSchedule", chkRunSchedule.Checked.ToString)
            root.SetValue("SaveCat", chkStoreCatalog.Checked.ToString)
            root.SetValue("QuietMode", chkQuietMode.Checked.ToString)
            root.SetValue("StealthMode", chkStealthMode.Checked.ToString)
            root.SetValue("Priority", CStr(cmbPriority.SelectedIndex + 1))

            RDAL.UpdateCommand("Update Preferences Set TempPath=@p0, PatchRefPath=@p1", txtTempPath.Text, txtBitBackupPath.Text)
            clsProperty.TempPath = txtTempPath.Text
            TempPath = txtTempPath.Text

            If BitBackupPath <> "" AndAlso txtBitBackupPath.Text <> "" AndAlso
               String.Compare(BitBackupPath, txtBitBackupPath.Text, True) <> 0 AndAlso Directory.Exists(BitBackupPath) Then
                SourceDir = BitBackupPath
                DestDir = txtBitBackupPath.Text
                BitBackupPath = DestDir
                nFilesCopied = 0
                lblMove.Visible = True
                moveSpinProgress.Visible = True
                moveSpinProgress.Enabled = True
                Me.Height = 600
                CopyStuff.FromPath = SourceDir
                CopyStuff.ToPath = DestDir
                thrdCopyFiles = New Thread(AddressOf CopyStuff.StartCopying)
                thrdCopyFiles.Start()
            Else
                BitBackupPath = txtBitBackupPath.Text
            End If
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module : frmBackupOptions.SaveBackupOptions : " & ex.Message)
        End Try
    End Sub
End Class
