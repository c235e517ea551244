Namespace QuadaVio
    ''' <summary>
    ''' The advanced options of the backup set being edited in the wizard: how long and how many
    ''' backups stay on the server, compression and the session quota. OK writes them into
    ''' ScheduleOptions, which the wizard saves with the set's schedule.
    ''' </summary>
    Public Class frmAdvanced
        Inherits Form

        Friend WithEvents rbPurgeDays As New RadioButton With {.Text = "Keep backups for (days)", .Location = New Point(12, 12), .AutoSize = True}
        Friend WithEvents nudPurgeDays As New NumericUpDown With {.Location = New Point(220, 10), .Maximum = 36500, .Minimum = 1}
        Friend WithEvents rbPurgeSets As New RadioButton With {.Text = "Keep backup sets on server", .Location = New Point(12, 40), .AutoSize = True}
        Friend WithEvents nudPurgeSets As New NumericUpDown With {.Location = New Point(220, 38), .Maximum = 1000, .Minimum = 1}
        Friend WithEvents chkKeepOnline As New CheckBox With {.Text = "Keep latest version online", .Location = New Point(12, 68), .AutoSize = True}
        Friend WithEvents chkPurgeDeleted As New CheckBox With {.Text = "Purge files deleted from the computer", .Location = New Point(12, 92), .AutoSize = True}
        Friend WithEvents lblCompression As New Label With {.Text = "Compression level (0-9)", .Location = New Point(12, 122), .AutoSize = True}
        Friend WithEvents nudCompression As New NumericUpDown With {.Location = New Point(220, 120), .Maximum = 9}
        Friend WithEvents lblQuota As New Label With {.Text = "Session quota (MB, 0 = none)", .Location = New Point(12, 150), .AutoSize = True}
        Friend WithEvents nudQuota As New NumericUpDown With {.Location = New Point(220, 148), .Maximum = Integer.MaxValue}
        Friend WithEvents btnOK As New Button With {.Text = "OK", .Location = New Point(182, 184)}
        Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(263, 184), .DialogResult = DialogResult.Cancel}

        Public Sub New()
            Text = "Advanced Options"
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MaximizeBox = False : MinimizeBox = False
            ClientSize = New Size(350, 219)
            Controls.AddRange(New Control() {rbPurgeDays, nudPurgeDays, rbPurgeSets, nudPurgeSets, chkKeepOnline, chkPurgeDeleted,
                                             lblCompression, nudCompression, lblQuota, nudQuota, btnOK, btnCancel})
            AcceptButton = btnOK : CancelButton = btnCancel
            rbPurgeDays.Checked = ScheduleOptions.PurgeMethod = PurgeMethod.Days
            rbPurgeSets.Checked = Not rbPurgeDays.Checked
            nudPurgeDays.Value = Math.Max(1, ScheduleOptions.PurgeDays)
            nudPurgeSets.Value = Math.Max(1, ScheduleOptions.NumberOfBackupSetsToKeepOnline)
            ' Any nonzero value ticks the box, so both the -1 written by OK and a stored 1 show as
            ' checked.
            chkKeepOnline.Checked = ScheduleOptions.KeepLatestVersionOnline <> 0
            chkPurgeDeleted.Checked = ScheduleOptions.PurgeIfDeleted <> 0
            nudCompression.Value = Math.Min(9, Math.Max(0, ScheduleOptions.CompressionLevel))
            nudQuota.Value = Math.Max(0, ScheduleOptions.SessionQuota)
        End Sub

        Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
            ScheduleOptions.PurgeMethod = If(rbPurgeDays.Checked, PurgeMethod.Days, PurgeMethod.Sets)
            ScheduleOptions.PurgeDays = If(rbPurgeDays.Checked, CInt(nudPurgeDays.Value), 0)
            ScheduleOptions.NumberOfBackupSetsToKeepOnline = CInt(nudPurgeSets.Value)
            ScheduleOptions.KeepLatestVersionOnline = If(chkKeepOnline.Checked, -1, 0)
            ScheduleOptions.PurgeIfDeleted = If(chkPurgeDeleted.Checked, 1, 0)
            ScheduleOptions.CompressionLevel = CInt(nudCompression.Value)
            ScheduleOptions.SessionQuota = CInt(nudQuota.Value)
            DialogResult = DialogResult.OK
        End Sub
    End Class
End Namespace
