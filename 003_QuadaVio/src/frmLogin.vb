''' <summary>
''' Asks for the administrator's override password before locked settings open. OK when the
''' typed password is the override password, or the user's own password where one is given.
''' </summary>
Public Class frmLogin
    Inherits Form

    Friend WithEvents txtPassword As New TextBox With {.UseSystemPasswordChar = True, .Location = New Point(12, 32), .Width = 260}
    Friend WithEvents lblPassword As New Label With {.Text = "Password", .Location = New Point(12, 12), .AutoSize = True}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Location = New Point(116, 64)}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(197, 64), .DialogResult = DialogResult.Cancel}
    Private ReadOnly overridePassword As String
    Private ReadOnly userPassword As String

    Public Sub New(ByVal overridePW As String, ByVal userPW As String)
        ' Nothing becomes an empty string, so the comparisons in btnOK_Click never meet Nothing.
        ' An empty override password then accepts an empty entry.
        overridePassword = If(overridePW, "")
        userPassword = If(userPW, "")
        Text = "Login"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False : MinimizeBox = False
        ClientSize = New Size(284, 99)
        Controls.AddRange(New Control() {lblPassword, txtPassword, btnOK, btnCancel})
        AcceptButton = btnOK : CancelButton = btnCancel
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        ' The override password is always accepted, but the user's password only when one was
        ' given. For example, with override "admin" and no user password, an empty entry fails.
        If txtPassword.Text = overridePassword OrElse (userPassword <> "" AndAlso txtPassword.Text = userPassword) Then
            DialogResult = DialogResult.OK
        Else
            MessageBox.Show("Invalid Password", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' After a wrong password the dialog stays open with the text selected for retyping.
            txtPassword.SelectAll()
        End If
    End Sub
End Class
