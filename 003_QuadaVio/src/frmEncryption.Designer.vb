<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEncryption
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
        Me.components = New System.ComponentModel.Container
        Me.gbEncryptionOptions = New System.Windows.Forms.GroupBox
        Me.lblStatus = New System.Windows.Forms.Label
        Me.txtEncryptionKey = New System.Windows.Forms.TextBox
        Me.btnGenerateKey = New System.Windows.Forms.Button
        Me.lblEncryptionKey = New System.Windows.Forms.Label
        Me.btnCreateKeyFile = New System.Windows.Forms.Button
        Me.lblInHex = New System.Windows.Forms.Label
        Me.txtInHex = New System.Windows.Forms.TextBox
        Me.lblEncryptionMethod = New System.Windows.Forms.Label
        Me.cmbEncryptionMethod = New System.Windows.Forms.ComboBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnApply = New System.Windows.Forms.Button
        Me.folderbrowserDlg = New System.Windows.Forms.FolderBrowserDialog
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.gbEncryptionOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbEncryptionOptions
        '
        Me.gbEncryptionOptions.Controls.Add(Me.lblStatus)
        Me.gbEncryptionOptions.Controls.Add(Me.txtEncryptionKey)
        Me.gbEncryptionOptions.Controls.Add(Me.btnGenerateKey)
        Me.gbEncryptionOptions.Controls.Add(Me.lblEncryptionKey)
        Me.gbEncryptionOptions.Controls.Add(Me.btnCreateKeyFile)
        Me.gbEncryptionOptions.Controls.Add(Me.lblInHex)
        Me.gbEncryptionOptions.Controls.Add(Me.txtInHex)
        Me.gbEncryptionOptions.Controls.Add(Me.lblEncryptionMethod)
        Me.gbEncryptionOptions.Controls.Add(Me.cmbEncryptionMethod)
        Me.gbEncryptionOptions.Location = New System.Drawing.Point(17, 46)
        Me.gbEncryptionOptions.Name = "gbEncryptionOptions"
        Me.gbEncryptionOptions.Size = New System.Drawing.Size(527, 227)
        Me.gbEncryptionOptions.TabIndex = 65
        Me.gbEncryptionOptions.TabStop = False
        '
        'lblStatus
        '
        Me.lblStatus.ForeColor = System.Drawing.Color.Red
        Me.lblStatus.Location = New System.Drawing.Point(6, 203)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(441, 21)
        Me.lblStatus.TabIndex = 90
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtEncryptionKey
        '
        Me.txtEncryptionKey.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtEncryptionKey.Font = New System.Drawing.Font("Verdana", 8.0!)
        Me.txtEncryptionKey.Location = New System.Drawing.Point(169, 63)
        Me.txtEncryptionKey.Name = "txtEncryptionKey"
        Me.txtEncryptionKey.Size = New System.Drawing.Size(246, 20)
        Me.txtEncryptionKey.TabIndex = 88
        '
        'btnGenerateKey
        '
        Me.btnGenerateKey.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnGenerateKey.ForeColor = System.Drawing.Color.White
        Me.btnGenerateKey.Location = New System.Drawing.Point(422, 61)
        Me.btnGenerateKey.Name = "btnGenerateKey"
        Me.btnGenerateKey.Size = New System.Drawing.Size(98, 24)
        Me.btnGenerateKey.TabIndex = 89
        Me.ToolTip1.SetToolTip(Me.btnGenerateKey, "Click to generate key for the selected encryption method.")
        Me.btnGenerateKey.UseVisualStyleBackColor = False
        '
        'lblEncryptionKey
        '
        Me.lblEncryptionKey.Location = New System.Drawing.Point(10, 64)
        Me.lblEncryptionKey.Name = "lblEncryptionKey"
        Me.lblEncryptionKey.Size = New System.Drawing.Size(152, 25)
        Me.lblEncryptionKey.TabIndex = 87
        Me.lblEncryptionKey.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnCreateKeyFile
        '
        Me.btnCreateKeyFile.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnCreateKeyFile.ForeColor = System.Drawing.Color.White
        Me.btnCreateKeyFile.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCreateKeyFile.Location = New System.Drawing.Point(280, 164)
        Me.btnCreateKeyFile.Name = "btnCreateKeyFile"
        Me.btnCreateKeyFile.Size = New System.Drawing.Size(239, 26)
        Me.btnCreateKeyFile.TabIndex = 86
        Me.btnCreateKeyFile.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ToolTip1.SetToolTip(Me.btnCreateKeyFile, "Click to create key file.")
        Me.btnCreateKeyFile.UseVisualStyleBackColor = False
        '
        'lblInHex
        '
        Me.lblInHex.Location = New System.Drawing.Point(9, 103)
        Me.lblInHex.Name = "lblInHex"
        Me.lblInHex.Size = New System.Drawing.Size(151, 31)
        Me.lblInHex.TabIndex = 83
        Me.lblInHex.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtInHex
        '
        Me.txtInHex.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtInHex.Font = New System.Drawing.Font("Verdana", 8.0!)
        Me.txtInHex.Location = New System.Drawing.Point(169, 100)
        Me.txtInHex.Multiline = True
        Me.txtInHex.Name = "txtInHex"
        Me.txtInHex.Size = New System.Drawing.Size(350, 48)
        Me.txtInHex.TabIndex = 84
        '
        'lblEncryptionMethod
        '
        Me.lblEncryptionMethod.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblEncryptionMethod.Location = New System.Drawing.Point(13, 25)
        Me.lblEncryptionMethod.Name = "lblEncryptionMethod"
        Me.lblEncryptionMethod.Size = New System.Drawing.Size(150, 24)
        Me.lblEncryptionMethod.TabIndex = 82
        Me.lblEncryptionMethod.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.lblEncryptionMethod, "Default Encryption Method (Default:Blowfish)")
        '
        'cmbEncryptionMethod
        '
        Me.cmbEncryptionMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbEncryptionMethod.Items.AddRange(New Object() {"DES (8.2 Compatible)", "DES (8.3 Standard)", "TDES (Triple-DES)", "Blowfish (Variable-Key)", "AES 128-bit", "AES 192-bit", "AES 256-bit (Most Secure but slowest)"})
        Me.cmbEncryptionMethod.Location = New System.Drawing.Point(169, 25)
        Me.cmbEncryptionMethod.Name = "cmbEncryptionMethod"
        Me.cmbEncryptionMethod.Size = New System.Drawing.Size(351, 21)
        Me.cmbEncryptionMethod.TabIndex = 81
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnCancel.ForeColor = System.Drawing.Color.White
        Me.btnCancel.Location = New System.Drawing.Point(297, 279)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(110, 24)
        Me.btnCancel.TabIndex = 67
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'btnApply
        '
        Me.btnApply.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnApply.ForeColor = System.Drawing.Color.White
        Me.btnApply.Location = New System.Drawing.Point(175, 279)
        Me.btnApply.Name = "btnApply"
        Me.btnApply.Size = New System.Drawing.Size(116, 24)
        Me.btnApply.TabIndex = 66
        Me.btnApply.UseVisualStyleBackColor = False
        '
        'frmEncryption
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = My.Resources.Resources.imgbg
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(552, 330)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnApply)
        Me.Controls.Add(Me.gbEncryptionOptions)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmEncryption"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.gbEncryptionOptions.ResumeLayout(False)
        Me.gbEncryptionOptions.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gbEncryptionOptions As System.Windows.Forms.GroupBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents txtEncryptionKey As System.Windows.Forms.TextBox
    Friend WithEvents btnGenerateKey As System.Windows.Forms.Button
    Friend WithEvents lblEncryptionKey As System.Windows.Forms.Label
    Friend WithEvents btnCreateKeyFile As System.Windows.Forms.Button
    Friend WithEvents lblInHex As System.Windows.Forms.Label
    Friend WithEvents txtInHex As System.Windows.Forms.TextBox
    Friend WithEvents lblEncryptionMethod As System.Windows.Forms.Label
    Friend WithEvents cmbEncryptionMethod As System.Windows.Forms.ComboBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnApply As System.Windows.Forms.Button
    Friend WithEvents folderbrowserDlg As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

End Class
