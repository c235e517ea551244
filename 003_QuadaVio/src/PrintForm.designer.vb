<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrintForm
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
        Me.btnPrint = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.lblEncKeyInformation = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblHexadecimal = New System.Windows.Forms.Label
        Me.lblEncryptionKey = New System.Windows.Forms.Label
        Me.lblEncryptionMethod = New System.Windows.Forms.Label
        Me.lblAccountGroup = New System.Windows.Forms.Label
        Me.lblPassword = New System.Windows.Forms.Label
        Me.lblUserName = New System.Windows.Forms.Label
        Me.lblToday = New System.Windows.Forms.Label
        Me.lblDateTime = New System.Windows.Forms.Label
        Me.lblInHex = New System.Windows.Forms.Label
        Me.lblEncKey = New System.Windows.Forms.Label
        Me.lblEncMethod = New System.Windows.Forms.Label
        Me.lblAccountGroup1 = New System.Windows.Forms.Label
        Me.lblPassword1 = New System.Windows.Forms.Label
        Me.lblUsername1 = New System.Windows.Forms.Label
        Me.lblPrintNotes = New System.Windows.Forms.Label
        Me.PrintDialog1 = New System.Windows.Forms.PrintDialog
        Me.lblCompany = New System.Windows.Forms.Label
        Me.picIcon = New System.Windows.Forms.PictureBox
        Me.pnlUserInformation = New System.Windows.Forms.Panel
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label37 = New System.Windows.Forms.Label
        Me.Label34 = New System.Windows.Forms.Label
        Me.Label31 = New System.Windows.Forms.Label
        Me.Label28 = New System.Windows.Forms.Label
        Me.Label25 = New System.Windows.Forms.Label
        Me.Label19 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.lblEmail = New System.Windows.Forms.Label
        Me.lblEmail1 = New System.Windows.Forms.Label
        Me.lblFax = New System.Windows.Forms.Label
        Me.lblFax1 = New System.Windows.Forms.Label
        Me.lblTelephone = New System.Windows.Forms.Label
        Me.lblTelephone1 = New System.Windows.Forms.Label
        Me.lblCountry = New System.Windows.Forms.Label
        Me.lblCountry1 = New System.Windows.Forms.Label
        Me.lblZipCode = New System.Windows.Forms.Label
        Me.lblZipCode1 = New System.Windows.Forms.Label
        Me.lblState = New System.Windows.Forms.Label
        Me.lblState1 = New System.Windows.Forms.Label
        Me.lblCity = New System.Windows.Forms.Label
        Me.lblCity1 = New System.Windows.Forms.Label
        Me.lblAddress = New System.Windows.Forms.Label
        Me.lblAddress1 = New System.Windows.Forms.Label
        Me.lblCompanyName = New System.Windows.Forms.Label
        Me.lblCompany1 = New System.Windows.Forms.Label
        Me.lblLastName = New System.Windows.Forms.Label
        Me.lblLastName1 = New System.Windows.Forms.Label
        Me.lblFirstName = New System.Windows.Forms.Label
        Me.lblFirstName1 = New System.Windows.Forms.Label
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.lblCopyClip = New System.Windows.Forms.Label
        Me.Panel1.SuspendLayout()
        CType(Me.picIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlUserInformation.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnPrint
        '
        Me.btnPrint.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnPrint.ForeColor = System.Drawing.Color.White
        Me.btnPrint.Location = New System.Drawing.Point(195, 703)
        Me.btnPrint.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(123, 24)
        Me.btnPrint.TabIndex = 0
        Me.btnPrint.UseVisualStyleBackColor = False
        '
        'btnClose
        '
        Me.btnClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(55, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.btnClose.ForeColor = System.Drawing.Color.White
        Me.btnClose.Location = New System.Drawing.Point(326, 703)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(119, 24)
        Me.btnClose.TabIndex = 1
        Me.btnClose.UseVisualStyleBackColor = False
        '
        'lblEncKeyInformation
        '
        Me.lblEncKeyInformation.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblEncKeyInformation.Font = New System.Drawing.Font("Verdana", 9.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEncKeyInformation.ForeColor = System.Drawing.Color.Black
        Me.lblEncKeyInformation.Location = New System.Drawing.Point(0, 65)
        Me.lblEncKeyInformation.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblEncKeyInformation.Name = "lblEncKeyInformation"
        Me.lblEncKeyInformation.Size = New System.Drawing.Size(634, 30)
        Me.lblEncKeyInformation.TabIndex = 2
        Me.lblEncKeyInformation.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.Label9)
        Me.Panel1.Controls.Add(Me.Label8)
        Me.Panel1.Controls.Add(Me.Label7)
        Me.Panel1.Controls.Add(Me.Label6)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.lblHexadecimal)
        Me.Panel1.Controls.Add(Me.lblEncryptionKey)
        Me.Panel1.Controls.Add(Me.lblEncryptionMethod)
        Me.Panel1.Controls.Add(Me.lblAccountGroup)
        Me.Panel1.Controls.Add(Me.lblPassword)
        Me.Panel1.Controls.Add(Me.lblUserName)
        Me.Panel1.Controls.Add(Me.lblToday)
        Me.Panel1.Controls.Add(Me.lblDateTime)
        Me.Panel1.Controls.Add(Me.lblInHex)
        Me.Panel1.Controls.Add(Me.lblEncKey)
        Me.Panel1.Controls.Add(Me.lblEncMethod)
        Me.Panel1.Controls.Add(Me.lblAccountGroup1)
        Me.Panel1.Controls.Add(Me.lblPassword1)
        Me.Panel1.Controls.Add(Me.lblUsername1)
        Me.Panel1.Controls.Add(Me.lblPrintNotes)
        Me.Panel1.Location = New System.Drawing.Point(-57, 95)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(701, 346)
        Me.Panel1.TabIndex = 4
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(321, 83)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(12, 14)
        Me.Label9.TabIndex = 3
        Me.Label9.Text = ":"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(321, 111)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(12, 14)
        Me.Label8.TabIndex = 3
        Me.Label8.Text = ":"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(321, 139)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(12, 14)
        Me.Label7.TabIndex = 3
        Me.Label7.Text = ":"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(321, 167)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(12, 14)
        Me.Label6.TabIndex = 3
        Me.Label6.Text = ":"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(322, 194)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(12, 14)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = ":"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(321, 313)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(12, 14)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = ":"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(322, 248)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(12, 14)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = ":"
        '
        'lblHexadecimal
        '
        Me.lblHexadecimal.Location = New System.Drawing.Point(339, 248)
        Me.lblHexadecimal.Name = "lblHexadecimal"
        Me.lblHexadecimal.Size = New System.Drawing.Size(339, 57)
        Me.lblHexadecimal.TabIndex = 2
        '
        'lblEncryptionKey
        '
        Me.lblEncryptionKey.Location = New System.Drawing.Point(339, 194)
        Me.lblEncryptionKey.Name = "lblEncryptionKey"
        Me.lblEncryptionKey.Size = New System.Drawing.Size(339, 39)
        Me.lblEncryptionKey.TabIndex = 2
        '
        'lblEncryptionMethod
        '
        Me.lblEncryptionMethod.Location = New System.Drawing.Point(339, 167)
        Me.lblEncryptionMethod.Name = "lblEncryptionMethod"
        Me.lblEncryptionMethod.Size = New System.Drawing.Size(339, 16)
        Me.lblEncryptionMethod.TabIndex = 2
        '
        'lblAccountGroup
        '
        Me.lblAccountGroup.Location = New System.Drawing.Point(339, 139)
        Me.lblAccountGroup.Name = "lblAccountGroup"
        Me.lblAccountGroup.Size = New System.Drawing.Size(339, 16)
        Me.lblAccountGroup.TabIndex = 2
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(339, 111)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(339, 16)
        Me.lblPassword.TabIndex = 2
        '
        'lblUserName
        '
        Me.lblUserName.Location = New System.Drawing.Point(339, 83)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(339, 16)
        Me.lblUserName.TabIndex = 2
        '
        'lblToday
        '
        Me.lblToday.Location = New System.Drawing.Point(339, 313)
        Me.lblToday.Name = "lblToday"
        Me.lblToday.Size = New System.Drawing.Size(339, 16)
        Me.lblToday.TabIndex = 1
        '
        'lblDateTime
        '
        Me.lblDateTime.Location = New System.Drawing.Point(71, 313)
        Me.lblDateTime.Name = "lblDateTime"
        Me.lblDateTime.Size = New System.Drawing.Size(243, 16)
        Me.lblDateTime.TabIndex = 1
        Me.lblDateTime.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblInHex
        '
        Me.lblInHex.Location = New System.Drawing.Point(71, 248)
        Me.lblInHex.Name = "lblInHex"
        Me.lblInHex.Size = New System.Drawing.Size(243, 16)
        Me.lblInHex.TabIndex = 1
        Me.lblInHex.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblEncKey
        '
        Me.lblEncKey.Location = New System.Drawing.Point(71, 194)
        Me.lblEncKey.Name = "lblEncKey"
        Me.lblEncKey.Size = New System.Drawing.Size(243, 16)
        Me.lblEncKey.TabIndex = 1
        Me.lblEncKey.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblEncMethod
        '
        Me.lblEncMethod.Location = New System.Drawing.Point(71, 167)
        Me.lblEncMethod.Name = "lblEncMethod"
        Me.lblEncMethod.Size = New System.Drawing.Size(243, 16)
        Me.lblEncMethod.TabIndex = 1
        Me.lblEncMethod.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblAccountGroup1
        '
        Me.lblAccountGroup1.Location = New System.Drawing.Point(71, 139)
        Me.lblAccountGroup1.Name = "lblAccountGroup1"
        Me.lblAccountGroup1.Size = New System.Drawing.Size(243, 16)
        Me.lblAccountGroup1.TabIndex = 1
        Me.lblAccountGroup1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPassword1
        '
        Me.lblPassword1.Location = New System.Drawing.Point(71, 111)
        Me.lblPassword1.Name = "lblPassword1"
        Me.lblPassword1.Size = New System.Drawing.Size(243, 16)
        Me.lblPassword1.TabIndex = 1
        Me.lblPassword1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblUsername1
        '
        Me.lblUsername1.Location = New System.Drawing.Point(71, 83)
        Me.lblUsername1.Name = "lblUsername1"
        Me.lblUsername1.Size = New System.Drawing.Size(243, 16)
        Me.lblUsername1.TabIndex = 1
        Me.lblUsername1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblPrintNotes
        '
        Me.lblPrintNotes.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPrintNotes.Location = New System.Drawing.Point(69, 2)
        Me.lblPrintNotes.Name = "lblPrintNotes"
        Me.lblPrintNotes.Size = New System.Drawing.Size(609, 74)
        Me.lblPrintNotes.TabIndex = 0
        '
        'PrintDialog1
        '
        Me.PrintDialog1.UseEXDialog = True
        '
        'lblCompany
        '
        Me.lblCompany.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCompany.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblCompany.Location = New System.Drawing.Point(59, 32)
        Me.lblCompany.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCompany.Name = "lblCompany"
        Me.lblCompany.Size = New System.Drawing.Size(344, 24)
        Me.lblCompany.TabIndex = 2
        Me.lblCompany.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'picIcon
        '
        Me.picIcon.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.picIcon.Location = New System.Drawing.Point(12, 28)
        Me.picIcon.Name = "picIcon"
        Me.picIcon.Size = New System.Drawing.Size(40, 28)
        Me.picIcon.TabIndex = 5
        Me.picIcon.TabStop = False
        '
        'pnlUserInformation
        '
        Me.pnlUserInformation.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlUserInformation.Controls.Add(Me.Label4)
        Me.pnlUserInformation.Controls.Add(Me.Label15)
        Me.pnlUserInformation.Controls.Add(Me.Label11)
        Me.pnlUserInformation.Controls.Add(Me.Label37)
        Me.pnlUserInformation.Controls.Add(Me.Label34)
        Me.pnlUserInformation.Controls.Add(Me.Label31)
        Me.pnlUserInformation.Controls.Add(Me.Label28)
        Me.pnlUserInformation.Controls.Add(Me.Label25)
        Me.pnlUserInformation.Controls.Add(Me.Label19)
        Me.pnlUserInformation.Controls.Add(Me.Label16)
        Me.pnlUserInformation.Controls.Add(Me.Label13)
        Me.pnlUserInformation.Controls.Add(Me.Label3)
        Me.pnlUserInformation.Controls.Add(Me.lblEmail)
        Me.pnlUserInformation.Controls.Add(Me.lblEmail1)
        Me.pnlUserInformation.Controls.Add(Me.lblFax)
        Me.pnlUserInformation.Controls.Add(Me.lblFax1)
        Me.pnlUserInformation.Controls.Add(Me.lblTelephone)
        Me.pnlUserInformation.Controls.Add(Me.lblTelephone1)
        Me.pnlUserInformation.Controls.Add(Me.lblCountry)
        Me.pnlUserInformation.Controls.Add(Me.lblCountry1)
        Me.pnlUserInformation.Controls.Add(Me.lblZipCode)
        Me.pnlUserInformation.Controls.Add(Me.lblZipCode1)
        Me.pnlUserInformation.Controls.Add(Me.lblState)
        Me.pnlUserInformation.Controls.Add(Me.lblState1)
        Me.pnlUserInformation.Controls.Add(Me.lblCity)
        Me.pnlUserInformation.Controls.Add(Me.lblCity1)
        Me.pnlUserInformation.Controls.Add(Me.lblAddress)
        Me.pnlUserInformation.Controls.Add(Me.lblAddress1)
        Me.pnlUserInformation.Controls.Add(Me.lblCompanyName)
        Me.pnlUserInformation.Controls.Add(Me.lblCompany1)
        Me.pnlUserInformation.Controls.Add(Me.lblLastName)
        Me.pnlUserInformation.Controls.Add(Me.lblLastName1)
        Me.pnlUserInformation.Controls.Add(Me.lblFirstName)
        Me.pnlUserInformation.Controls.Add(Me.lblFirstName1)
        Me.pnlUserInformation.Location = New System.Drawing.Point(-6, 440)
        Me.pnlUserInformation.Name = "pnlUserInformation"
        Me.pnlUserInformation.Size = New System.Drawing.Size(645, 258)
        Me.pnlUserInformation.TabIndex = 7
        '
        'Label4
        '
        Me.Label4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label4.Font = New System.Drawing.Font("Verdana", 9.5!, System.Drawing.FontStyle.Bold)
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(5, -1)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(634, 30)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "User Information"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(269, 238)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(12, 13)
        Me.Label15.TabIndex = 11
        Me.Label15.Text = ":"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(269, 220)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(12, 13)
        Me.Label11.TabIndex = 11
        Me.Label11.Text = ":"
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label37.Location = New System.Drawing.Point(269, 202)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(12, 13)
        Me.Label37.TabIndex = 11
        Me.Label37.Text = ":"
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label34.Location = New System.Drawing.Point(269, 184)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(12, 13)
        Me.Label34.TabIndex = 11
        Me.Label34.Text = ":"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label31.Location = New System.Drawing.Point(269, 166)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(12, 13)
        Me.Label31.TabIndex = 11
        Me.Label31.Text = ":"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label28.Location = New System.Drawing.Point(269, 148)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(12, 13)
        Me.Label28.TabIndex = 11
        Me.Label28.Text = ":"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label25.Location = New System.Drawing.Point(269, 130)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(12, 13)
        Me.Label25.TabIndex = 11
        Me.Label25.Text = ":"
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.Location = New System.Drawing.Point(269, 87)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(12, 13)
        Me.Label19.TabIndex = 11
        Me.Label19.Text = ":"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(269, 69)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(12, 13)
        Me.Label16.TabIndex = 11
        Me.Label16.Text = ":"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(269, 51)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(12, 13)
        Me.Label13.TabIndex = 11
        Me.Label13.Text = ":"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(269, 33)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(12, 13)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = ":"
        '
        'lblEmail
        '
        Me.lblEmail.Location = New System.Drawing.Point(294, 238)
        Me.lblEmail.Name = "lblEmail"
        Me.lblEmail.Size = New System.Drawing.Size(307, 16)
        Me.lblEmail.TabIndex = 10
        '
        'lblEmail1
        '
        Me.lblEmail1.Location = New System.Drawing.Point(19, 238)
        Me.lblEmail1.Name = "lblEmail1"
        Me.lblEmail1.Size = New System.Drawing.Size(244, 16)
        Me.lblEmail1.TabIndex = 9
        Me.lblEmail1.Text = "Email ID"
        Me.lblEmail1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblFax
        '
        Me.lblFax.Location = New System.Drawing.Point(294, 220)
        Me.lblFax.Name = "lblFax"
        Me.lblFax.Size = New System.Drawing.Size(307, 16)
        Me.lblFax.TabIndex = 10
        '
        'lblFax1
        '
        Me.lblFax1.Location = New System.Drawing.Point(19, 220)
        Me.lblFax1.Name = "lblFax1"
        Me.lblFax1.Size = New System.Drawing.Size(243, 16)
        Me.lblFax1.TabIndex = 9
        Me.lblFax1.Text = "Fax"
        Me.lblFax1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTelephone
        '
        Me.lblTelephone.Location = New System.Drawing.Point(294, 202)
        Me.lblTelephone.Name = "lblTelephone"
        Me.lblTelephone.Size = New System.Drawing.Size(307, 16)
        Me.lblTelephone.TabIndex = 10
        '
        'lblTelephone1
        '
        Me.lblTelephone1.Location = New System.Drawing.Point(19, 202)
        Me.lblTelephone1.Name = "lblTelephone1"
        Me.lblTelephone1.Size = New System.Drawing.Size(243, 16)
        Me.lblTelephone1.TabIndex = 9
        Me.lblTelephone1.Text = "Telephone"
        Me.lblTelephone1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblCountry
        '
        Me.lblCountry.Location = New System.Drawing.Point(294, 184)
        Me.lblCountry.Name = "lblCountry"
        Me.lblCountry.Size = New System.Drawing.Size(307, 16)
        Me.lblCountry.TabIndex = 10
        '
        'lblCountry1
        '
        Me.lblCountry1.Location = New System.Drawing.Point(19, 184)
        Me.lblCountry1.Name = "lblCountry1"
        Me.lblCountry1.Size = New System.Drawing.Size(243, 16)
        Me.lblCountry1.TabIndex = 9
        Me.lblCountry1.Text = "Country"
        Me.lblCountry1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblZipCode
        '
        Me.lblZipCode.Location = New System.Drawing.Point(294, 166)
        Me.lblZipCode.Name = "lblZipCode"
        Me.lblZipCode.Size = New System.Drawing.Size(307, 16)
        Me.lblZipCode.TabIndex = 10
        '
        'lblZipCode1
        '
        Me.lblZipCode1.Location = New System.Drawing.Point(19, 166)
        Me.lblZipCode1.Name = "lblZipCode1"
        Me.lblZipCode1.Size = New System.Drawing.Size(243, 16)
        Me.lblZipCode1.TabIndex = 9
        Me.lblZipCode1.Text = "Zip Code"
        Me.lblZipCode1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblState
        '
        Me.lblState.Location = New System.Drawing.Point(294, 148)
        Me.lblState.Name = "lblState"
        Me.lblState.Size = New System.Drawing.Size(307, 16)
        Me.lblState.TabIndex = 10
        '
        'lblState1
        '
        Me.lblState1.Location = New System.Drawing.Point(19, 148)
        Me.lblState1.Name = "lblState1"
        Me.lblState1.Size = New System.Drawing.Size(243, 16)
        Me.lblState1.TabIndex = 9
        Me.lblState1.Text = "State"
        Me.lblState1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblCity
        '
        Me.lblCity.Location = New System.Drawing.Point(294, 130)
        Me.lblCity.Name = "lblCity"
        Me.lblCity.Size = New System.Drawing.Size(307, 16)
        Me.lblCity.TabIndex = 10
        '
        'lblCity1
        '
        Me.lblCity1.Location = New System.Drawing.Point(19, 130)
        Me.lblCity1.Name = "lblCity1"
        Me.lblCity1.Size = New System.Drawing.Size(243, 16)
        Me.lblCity1.TabIndex = 9
        Me.lblCity1.Text = "City"
        Me.lblCity1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblAddress
        '
        Me.lblAddress.Location = New System.Drawing.Point(294, 87)
        Me.lblAddress.Name = "lblAddress"
        Me.lblAddress.Size = New System.Drawing.Size(307, 41)
        Me.lblAddress.TabIndex = 10
        '
        'lblAddress1
        '
        Me.lblAddress1.Location = New System.Drawing.Point(19, 87)
        Me.lblAddress1.Name = "lblAddress1"
        Me.lblAddress1.Size = New System.Drawing.Size(243, 16)
        Me.lblAddress1.TabIndex = 9
        Me.lblAddress1.Text = "Address"
        Me.lblAddress1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblCompanyName
        '
        Me.lblCompanyName.Location = New System.Drawing.Point(294, 69)
        Me.lblCompanyName.Name = "lblCompanyName"
        Me.lblCompanyName.Size = New System.Drawing.Size(307, 16)
        Me.lblCompanyName.TabIndex = 10
        '
        'lblCompany1
        '
        Me.lblCompany1.Location = New System.Drawing.Point(19, 69)
        Me.lblCompany1.Name = "lblCompany1"
        Me.lblCompany1.Size = New System.Drawing.Size(243, 16)
        Me.lblCompany1.TabIndex = 9
        Me.lblCompany1.Text = "Company"
        Me.lblCompany1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblLastName
        '
        Me.lblLastName.Location = New System.Drawing.Point(294, 51)
        Me.lblLastName.Name = "lblLastName"
        Me.lblLastName.Size = New System.Drawing.Size(307, 16)
        Me.lblLastName.TabIndex = 10
        '
        'lblLastName1
        '
        Me.lblLastName1.Location = New System.Drawing.Point(19, 51)
        Me.lblLastName1.Name = "lblLastName1"
        Me.lblLastName1.Size = New System.Drawing.Size(243, 16)
        Me.lblLastName1.TabIndex = 9
        Me.lblLastName1.Text = "Last Name"
        Me.lblLastName1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblFirstName
        '
        Me.lblFirstName.Location = New System.Drawing.Point(294, 33)
        Me.lblFirstName.Name = "lblFirstName"
        Me.lblFirstName.Size = New System.Drawing.Size(307, 16)
        Me.lblFirstName.TabIndex = 10
        '
        'lblFirstName1
        '
        Me.lblFirstName1.Location = New System.Drawing.Point(19, 33)
        Me.lblFirstName1.Name = "lblFirstName1"
        Me.lblFirstName1.Size = New System.Drawing.Size(243, 16)
        Me.lblFirstName1.TabIndex = 9
        Me.lblFirstName1.Text = "First Name"
        Me.lblFirstName1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(634, 24)
        Me.MenuStrip1.TabIndex = 8
        Me.MenuStrip1.Text = "Options"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(41, 20)
        Me.ToolStripMenuItem1.Text = "Print"
        '
        'lblCopyClip
        '
        Me.lblCopyClip.Font = New System.Drawing.Font("Verdana", 9.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCopyClip.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.lblCopyClip.Location = New System.Drawing.Point(433, 32)
        Me.lblCopyClip.Name = "lblCopyClip"
        Me.lblCopyClip.Size = New System.Drawing.Size(176, 24)
        Me.lblCopyClip.TabIndex = 9
        Me.lblCopyClip.Text = "Text Copied to Clipboard"
        '
        'PrintForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(634, 732)
        Me.Controls.Add(Me.lblCopyClip)
        Me.Controls.Add(Me.picIcon)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblCompany)
        Me.Controls.Add(Me.lblEncKeyInformation)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnPrint)
        Me.Controls.Add(Me.pnlUserInformation)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MaximizeBox = False
        Me.Name = "PrintForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.picIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlUserInformation.ResumeLayout(False)
        Me.pnlUserInformation.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnPrint As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lblEncKeyInformation As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblPrintNotes As System.Windows.Forms.Label
    Friend WithEvents lblDateTime As System.Windows.Forms.Label
    Friend WithEvents lblInHex As System.Windows.Forms.Label
    Friend WithEvents lblEncKey As System.Windows.Forms.Label
    Friend WithEvents lblEncMethod As System.Windows.Forms.Label
    Friend WithEvents lblAccountGroup1 As System.Windows.Forms.Label
    Friend WithEvents lblPassword1 As System.Windows.Forms.Label
    Friend WithEvents lblUsername1 As System.Windows.Forms.Label
    Friend WithEvents lblHexadecimal As System.Windows.Forms.Label
    Friend WithEvents lblEncryptionKey As System.Windows.Forms.Label
    Friend WithEvents lblEncryptionMethod As System.Windows.Forms.Label
    Friend WithEvents lblAccountGroup As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents PrintDialog1 As System.Windows.Forms.PrintDialog
    Friend WithEvents lblCompany As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents picIcon As System.Windows.Forms.PictureBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblToday As System.Windows.Forms.Label
    Friend WithEvents pnlUserInformation As System.Windows.Forms.Panel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblEmail As System.Windows.Forms.Label
    Friend WithEvents lblEmail1 As System.Windows.Forms.Label
    Friend WithEvents lblFax As System.Windows.Forms.Label
    Friend WithEvents lblFax1 As System.Windows.Forms.Label
    Friend WithEvents lblTelephone As System.Windows.Forms.Label
    Friend WithEvents lblTelephone1 As System.Windows.Forms.Label
    Friend WithEvents lblCountry As System.Windows.Forms.Label
    Friend WithEvents lblCountry1 As System.Windows.Forms.Label
    Friend WithEvents lblZipCode As System.Windows.Forms.Label
    Friend WithEvents lblZipCode1 As System.Windows.Forms.Label
    Friend WithEvents lblState As System.Windows.Forms.Label
    Friend WithEvents lblState1 As System.Windows.Forms.Label
    Friend WithEvents lblCity As System.Windows.Forms.Label
    Friend WithEvents lblCity1 As System.Windows.Forms.Label
    Friend WithEvents lblAddress As System.Windows.Forms.Label
    Friend WithEvents lblAddress1 As System.Windows.Forms.Label
    Friend WithEvents lblCompanyName As System.Windows.Forms.Label
    Friend WithEvents lblCompany1 As System.Windows.Forms.Label
    Friend WithEvents lblLastName As System.Windows.Forms.Label
    Friend WithEvents lblLastName1 As System.Windows.Forms.Label
    Friend WithEvents lblFirstName As System.Windows.Forms.Label
    Friend WithEvents lblFirstName1 As System.Windows.Forms.Label
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblCopyClip As System.Windows.Forms.Label
End Class
