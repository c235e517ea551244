<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmModifyDateSetting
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
        Me.lblSelectedPath = New System.Windows.Forms.Label
        Me.grpChangeTo = New System.Windows.Forms.GroupBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnChange = New System.Windows.Forms.Button
        Me.dtpTime = New System.Windows.Forms.DateTimePicker
        Me.dtpDate = New System.Windows.Forms.DateTimePicker
        Me.lblTime = New System.Windows.Forms.Label
        Me.lblDate = New System.Windows.Forms.Label
        Me.lblSourcePath = New System.Windows.Forms.Label
        Me.grpChangeTo.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblSelectedPath
        '
        Me.lblSelectedPath.BackColor = System.Drawing.Color.Transparent
        Me.lblSelectedPath.Location = New System.Drawing.Point(24, 66)
        Me.lblSelectedPath.Name = "lblSelectedPath"
        Me.lblSelectedPath.Size = New System.Drawing.Size(181, 21)
        Me.lblSelectedPath.TabIndex = 61
        Me.lblSelectedPath.Text = "Selected Path"
        Me.lblSelectedPath.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'grpChangeTo
        '
        Me.grpChangeTo.BackColor = System.Drawing.Color.White
        Me.grpChangeTo.Controls.Add(Me.btnCancel)
        Me.grpChangeTo.Controls.Add(Me.btnChange)
        Me.grpChangeTo.Controls.Add(Me.dtpTime)
        Me.grpChangeTo.Controls.Add(Me.dtpDate)
        Me.grpChangeTo.Controls.Add(Me.lblTime)
        Me.grpChangeTo.Controls.Add(Me.lblDate)
        Me.grpChangeTo.Location = New System.Drawing.Point(19, 102)
        Me.grpChangeTo.Name = "grpChangeTo"
        Me.grpChangeTo.Size = New System.Drawing.Size(502, 168)
        Me.grpChangeTo.TabIndex = 63
        Me.grpChangeTo.TabStop = False
        Me.grpChangeTo.Text = "Change To"
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnCancel.ForeColor = System.Drawing.Color.White
        Me.btnCancel.Location = New System.Drawing.Point(264, 111)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(138, 24)
        Me.btnCancel.TabIndex = 64
        Me.btnCancel.Text = "Close"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'btnChange
        '
        Me.btnChange.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnChange.ForeColor = System.Drawing.Color.White
        Me.btnChange.Location = New System.Drawing.Point(100, 111)
        Me.btnChange.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnChange.Name = "btnChange"
        Me.btnChange.Size = New System.Drawing.Size(156, 24)
        Me.btnChange.TabIndex = 63
        Me.btnChange.Text = "Change"
        Me.btnChange.UseVisualStyleBackColor = False
        '
        'dtpTime
        '
        Me.dtpTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpTime.Location = New System.Drawing.Point(100, 69)
        Me.dtpTime.Name = "dtpTime"
        Me.dtpTime.ShowUpDown = True
        Me.dtpTime.Size = New System.Drawing.Size(81, 21)
        Me.dtpTime.TabIndex = 0
        '
        'dtpDate
        '
        Me.dtpDate.Location = New System.Drawing.Point(100, 31)
        Me.dtpDate.Name = "dtpDate"
        Me.dtpDate.Size = New System.Drawing.Size(256, 21)
        Me.dtpDate.TabIndex = 0
        '
        'lblTime
        '
        Me.lblTime.BackColor = System.Drawing.Color.Transparent
        Me.lblTime.Location = New System.Drawing.Point(8, 69)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(86, 21)
        Me.lblTime.TabIndex = 62
        Me.lblTime.Text = "Time"
        Me.lblTime.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblDate
        '
        Me.lblDate.BackColor = System.Drawing.Color.Transparent
        Me.lblDate.Location = New System.Drawing.Point(11, 31)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(83, 21)
        Me.lblDate.TabIndex = 62
        Me.lblDate.Text = "Date"
        Me.lblDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblSourcePath
        '
        Me.lblSourcePath.BackColor = System.Drawing.Color.Transparent
        Me.lblSourcePath.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSourcePath.Location = New System.Drawing.Point(211, 66)
        Me.lblSourcePath.Name = "lblSourcePath"
        Me.lblSourcePath.Size = New System.Drawing.Size(310, 21)
        Me.lblSourcePath.TabIndex = 61
        Me.lblSourcePath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmModifyDateSetting
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = My.Resources.Resources.imgbg
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(533, 301)
        Me.Controls.Add(Me.lblSourcePath)
        Me.Controls.Add(Me.lblSelectedPath)
        Me.Controls.Add(Me.grpChangeTo)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Verdana", 8.25!)
        Me.Name = "frmModifyDateSetting"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.grpChangeTo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblSelectedPath As System.Windows.Forms.Label
    Friend WithEvents grpChangeTo As System.Windows.Forms.GroupBox
    Friend WithEvents dtpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtpTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnChange As System.Windows.Forms.Button
    Friend WithEvents lblSourcePath As System.Windows.Forms.Label
End Class
