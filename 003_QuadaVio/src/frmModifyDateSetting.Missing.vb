Partial Public Class frmModifyDateSetting
    ''' <summary>Takes the date and the time chosen and stamps them on the files of the folder.</summary>
    Private Sub btnChange_Click(ByVal sender As Object, ByVal e As EventArgs)
        dtModified = dtpDate.Value.Date + dtpTime.Value.TimeOfDay
        ModifyDateAndTime()
    End Sub
End Class
