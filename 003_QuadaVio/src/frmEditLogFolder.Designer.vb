<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditLogFolder
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtLogFolderPath = New System.Windows.Forms.TextBox
        Me.lblLogFolderPath = New System.Windows.Forms.Label
        Me.btnOpenFolderDialog = New System.Windows.Forms.Button
        Me.btnApply = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.folderbrowserDlg = New System.Windows.Forms.FolderBrowserDialog
        Me.SuspendLayout()
        '
        'txtLogFolderPath
        '
        Me.txtLogFolderPath.Location = New System.Drawing.Point(109, 21)
        Me.txtLogFolderPath.Name = "txtLogFolderPath"
        Me.txtLogFolderPath.Size = New System.Drawing.Size(330, 21)
        Me.txtLogFolderPath.TabIndex = 0
        '
        'lblLogFolderPath
        '
        Me.lblLogFolderPath.AutoSize = True
        Me.lblLogFolderPath.Location = New System.Drawing.Point(12, 24)
        Me.lblLogFolderPath.Name = "lblLogFolderPath"
        Me.lblLogFolderPath.Size = New System.Drawing.Size(91, 13)
        Me.lblLogFolderPath.TabIndex = 1
        Me.lblLogFolderPath.Text = "LogFolder Path"
        '
        'btnOpenFolderDialog
        '
        Me.btnOpenFolderDialog.Location = New System.Drawing.Point(445, 19)
        Me.btnOpenFolderDialog.Name = "btnOpenFolderDialog"
        Me.btnOpenFolderDialog.Size = New System.Drawing.Size(27, 23)
        Me.btnOpenFolderDialog.TabIndex = 2
        Me.btnOpenFolderDialog.Text = "..."
        Me.btnOpenFolderDialog.UseVisualStyleBackColor = True
        '
        'btnApply
        '
        Me.btnApply.Location = New System.Drawing.Point(286, 48)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(75, 23)
        Me.btnApply.TabIndex = 3
        Me.btnApply.Text = "Apply"
        Me.btnApply.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(367, 48)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 4
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'frmEditLogFolder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(480, 87)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.btnOpenFolderDialog)
        Me.Controls.Add(Me.lblLogFolderPath)
        Me.Controls.Add(Me.txtLogFolderPath)
        Me.Font = New System.Drawing.Font("Verdana", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmEditLogFolder"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Log Folder Location"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtLogFolderPath As System.Windows.Forms.TextBox
    Friend WithEvents lblLogFolderPath As System.Windows.Forms.Label
    Friend WithEvents btnOpenFolderDialog As System.Windows.Forms.Button
    Friend WithEvents btnApply As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents folderbrowserDlg As System.Windows.Forms.FolderBrowserDialog
End Class
