' Reacts to the option controls on the backup set form. It sets tooltips on the include and
' exclude buttons, sends the include button to its menu handler, renames a set, and keeps the
' patch and bit-backup controls in line with the chosen radio buttons. A rename reloads the set
' list, reselects the entry at comboPosition, saves the schedule and then removes the scheduled
' task named after the old name. The diff-mode checkbox writes directly into the shared
' ScheduleOptions.PatchMode.
Option Explicit On 

Imports System.Threading
Imports CalbeZo
Imports rbBackupCRE
Imports System.Security.Cryptography
Imports RBSysLibNet82.RBFunctions
Imports RBSysLibNet82
Imports RBackupDAL

Namespace QuadaVio
Partial Public Class frmBackupSet
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Native call into Schedule.dll that removes a scheduled task by its name; the rename handler
    ''' uses it to drop the task of the set's old name.
    ''' </summary>
    Private Declare Function deleteTask Lib "Schedule.dll" Alias "DeleteTask" (ByVal TaskName As String) As Integer

#End Region

#Region "Backuptype"


    Private Sub btnUExclude_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUExclude.MouseHover
        ToolTip1.SetToolTip(btnUExclude, "Exclude")
    End Sub

    Private Sub btnUInclude_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUInclude.Click
        ' Forwards to the menu handler only when the list has items and one is focused, so the
        ' include action always has an item to act on.
        If lvUserTypes.Items.Count > 0 AndAlso Not IsNothing(lvUserTypes.FocusedItem) Then
            mnuUInclude_Click(sender, e)
        End If
    End Sub

    Private Sub btnUInclude_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUInclude.MouseHover
        ToolTip1.SetToolTip(btnUInclude, "Include")
    End Sub
#End Region

#Region "Edit Schedule"
    Private Sub btnRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRename.Click
        Dim x As New frmEditSetName(RDAL.BUSetID, cmbBSName.Text)
        ' The old name is read before the dialog and the list reload, because the task to delete
        ' is named from it; for example, a set named Daily gives the task rb-Daily.
        Dim oldName As String = cmbBSName.Text
        If x.ShowDialog() = Windows.Forms.DialogResult.OK Then
            PopulateBackupSet()
            cmbBSName.SelectedIndex = comboPosition
            SaveSchedule()
            Dim myTask As String = "rb-" & oldName
            deleteTask(myTask)
        End If
    End Sub
#End Region

    Private Sub rbRollForwardThreshold_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbRollForwardThreshold.CheckedChanged
        ' CheckedChanged also fires on the button that is being cleared, so only the newly checked
        ' button acts; together the two handlers enable either the patch count or the size
        ' threshold, never both.
        If rbRollForwardThreshold.Checked = True Then

            nudPatchNumber.Enabled = True
            cmbPatchThreshold.Enabled = False
        End If
    End Sub

    Private Sub rbThresholdSize_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbThresholdSize.CheckedChanged
        If rbThresholdSize.Checked = True Then

            nudPatchNumber.Enabled = False
            cmbPatchThreshold.Enabled = True
        End If
    End Sub

    Private Sub rbBitbackup_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbBitbackup.CheckedChanged
        ' Keeps the bit backup options group enabled exactly while this button is checked.
        If rbBitbackup.Checked = True Then
            gbBitBackupOptions.Enabled = True
        Else
            gbBitBackupOptions.Enabled = False
        End If

    End Sub
    Private Sub chkDiffMode_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDiffMode.CheckedChanged
        ' Checked selects DiffMode; unchecked falls back to Rollforwards.
        If chkDiffMode.Checked = True Then
            ScheduleOptions.PatchMode = PatchModeEnum.DiffMode
        Else
            ScheduleOptions.PatchMode = PatchModeEnum.Rollforwards
        End If

    End Sub

    Private Sub lvUserTypes_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lvUserTypes.ItemCheck

    End Sub

    Private Sub lvUserTypes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvUserTypes.SelectedIndexChanged
        ' Any change of selection enables the edit button, and nothing in these handlers disables
        ' it again.
        btnAutoEdit.Enabled = True
    End Sub

    Public Delegate Sub ThreadStart()
End Class
End Namespace
