<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRunNow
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
        Me.btnRunNow = New System.Windows.Forms.Button
        Me.lstBSname = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'btnRunNow
        '
        Me.btnRunNow.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnRunNow.ForeColor = System.Drawing.Color.White
        Me.btnRunNow.Location = New System.Drawing.Point(26, 154)
        Me.btnRunNow.Name = "btnRunNow"
        Me.btnRunNow.Size = New System.Drawing.Size(233, 22)
        Me.btnRunNow.TabIndex = 13
        Me.btnRunNow.UseVisualStyleBackColor = False
        '
        'lstBSname
        '
        Me.lstBSname.BackColor = System.Drawing.Color.White
        Me.lstBSname.FormattingEnabled = True
        Me.lstBSname.Location = New System.Drawing.Point(16, 32)
        Me.lstBSname.Name = "lstBSname"
        Me.lstBSname.Size = New System.Drawing.Size(259, 108)
        Me.lstBSname.TabIndex = 14
        '
        'frmRunNow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = My.Resources.Resources.imgbg
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(288, 198)
        Me.Controls.Add(Me.lstBSname)
        Me.Controls.Add(Me.btnRunNow)
        Me.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRunNow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnRunNow As System.Windows.Forms.Button
    Friend WithEvents lstBSname As System.Windows.Forms.ListBox
End Class
