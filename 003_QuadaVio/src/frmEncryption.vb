Imports Microsoft.Win32
Imports System.Reflection
Public Class frmEncryption
    Dim rm As System.Resources.ResourceManager
    Private RDAL As New RBackupDAL.DataAccess   'Create a new DAL
    Private root As RegistryKey = Nothing
    Dim cCrypto As clsEncrypt
    Private rbCrypto As New RBSysLibNet82.cCryptoSys
    ''' <summary>
    ''' Once the user confirms the change prompt, it is not shown again for the life of the form.
    ''' </summary>
    Private bChangeKey As Boolean = False   'used to display warning message when click or focus in on control
    Private bEncryptionChanged As Boolean = False
    ''' <summary>
    ''' Stays 0 until a method is selected, and is not changed when the selection is cleared.
    ''' </summary>
    Private encKeyLength As Integer = 0 'used to hold encryption key length
    ''' <summary>
    ''' "Ok" means nothing is pending and the button only closes. Any other value makes the button
    ''' validate and save.
    ''' </summary>
    Private btnMode As String   'used to hold mode of button (ex. Ok or Apply)
    Private encIndex As Integer
    Private encKey As String
    Private encInHex As String

    ''' <summary>
    ''' True while the user is in the hex box. Each TextChanged handler updates the other box only
    ''' when the user is in its own box, so the two boxes never rewrite each other in a loop.
    ''' </summary>
    Private bHex As Boolean = False

    Public strLangPath As String

    Private Sub frmEncryption_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
#Region "Try / Catch"
        ' Any failure while loading is swallowed, and the dialog stays open with whatever was
        ' filled in up to that point.
        Try
            'Create the resource manager for non-English text lookup
            rm = New System.Resources.ResourceManager("QuadaVio.resource", [Assembly].GetExecutingAssembly())
            'Build the language file path from the selected language
            QuadaVio.clsProperty.LanguagePath = Application.StartupPath & "\Culture\" & QuadaVio.clsProperty.Language & "\" & QuadaVio.clsProperty.Language & ".ini"
            strLangPath = QuadaVio.clsProperty.LanguagePath
            'Change the language based on selected culture
            Call ChangeCulture()
            'Instantiate the clsEncrypt class
            cCrypto = New clsEncrypt

            ' Opened writable because NeedsKey is written later. If the key is absent, root is
            ' Nothing, and the registry steps fail into the Catch blocks.
            root = Registry.LocalMachine.OpenSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings", True)
            Dim rs As IDataReader = Nothing

            '******************************************************************
            '   Ensure our Connection String is up to date
            '******************************************************************
            RDAL.ConnectionString = QuadaVio.clsProperty.ConnectionString
            RDAL.Provider = QuadaVio.clsProperty.Provider

            '---------------------------------------------------------
            ' Query the Preferences table for the encryption
            ' method and create variables for holding the
            ' information.
            '---------------------------------------------------------

            rs = RDAL.GetReader("Select EncryptMethod, EncryptPW, TempPath, PatchRefPath From Preferences")
            ' If several Preferences rows come back, the last row read decides what the dialog
            ' shows.
            While rs.Read
                clsEscrow.EncryptMethod = rs("EncryptMethod")
                If clsEscrow.EncryptMethod <> 0 Then
                    ' Stored 0 maps to index 0, and any other stored n maps to index n-1. For
                    ' example, stored 2 selects DES (8.3) at index 1 and stored 7 selects AES 256
                    ' at index 6. This must stay the inverse of the save mapping in
                    ' SaveBackupOptions.
                    encIndex = CInt(clsEscrow.EncryptMethod) - 1
                    'set combobox selected index
                    cmbEncryptionMethod.SelectedIndex = CInt(clsEscrow.EncryptMethod) - 1
                Else
                    encIndex = clsEscrow.EncryptMethod
                    'set combobox selected index to 0
                    cmbEncryptionMethod.SelectedIndex = clsEscrow.EncryptMethod
                End If
                ' The stored key carries Chr(219) filler up to the method's length. Stripping it
                ' here means the box shows only the user's characters, and clsEscrow.EncryptPW
                ' then matches the box.
                clsEscrow.EncryptPW = RemovePadString(DESBytesNew.DecryptStringNew(rs("EncryptPW")))
                txtEncryptionKey.Text = clsEscrow.EncryptPW

                encKey = txtEncryptionKey.Text.Trim
                clsEscrow.InHexadecimal = rbCrypto.StringToHex(txtEncryptionKey.Text)

                txtInHex.Text = clsEscrow.InHexadecimal
                encInHex = txtInHex.Text
            End While

            'set mode to ok
            btnMode = "Ok"
            ' Setting SelectedIndex and the key text above fires their change handlers. Those
            ' handlers switch the button to Apply and disable the key file button, so both are put
            ' back here only after loading.
            Call ChangeButtonCaption()
            'enable create key file button
            btnCreateKeyFile.Enabled = True
        Catch ex As Exception

        End Try
#End Region
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        'close form
        Me.Close()
    End Sub

    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        Dim s As String
        'if button text is "Ok" then close form
        If btnMode = "Ok" Then
            Me.Close()
        Else
            ' SaveBackupOptions sets btnMode to "Ok" only when the save succeeds; a save that throws
            ' is reported there and leaves the button in Apply mode.
            If ValidateEncryptionKey() Then
                SaveBackupOptions()
            Else
                s = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EncryptionMsg1", "You must enter a valid ") + " " + encKeyLength.ToString + " " + GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EncryptionMsg2", "character encryption key for the") + " " + cmbEncryptionMethod.Text
                MessageBox.Show(s, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Warning", "Warning"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' A rejected key is cleared, which also clears the hex box through TextChanged.
                txtEncryptionKey.Text = ""
                Exit Sub
            End If
        End If
    End Sub

    Private Sub cmbEncryptionMethod_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbEncryptionMethod.SelectedIndexChanged
        If cmbEncryptionMethod.SelectedIndex = 0 Then
            lblStatus.Text = "* ASCII Key Must Be 8 Characters For DES (8.2 Compatible)"
            encKeyLength = 8
        ElseIf cmbEncryptionMethod.SelectedIndex = 1 Then
            lblStatus.Text = "* ASCII Key Must Be 8 Characters For DES (8.3 Compatible)"
            encKeyLength = 8
        ElseIf cmbEncryptionMethod.SelectedIndex = 2 Then
            lblStatus.Text = "* ASCII Key Must Be 24 Characters For TDES (Triple-DES)"
            encKeyLength = 24
        ElseIf cmbEncryptionMethod.SelectedIndex = 3 Then
            lblStatus.Text = "* ASCII Key Must Be (1 to 56) Characters For Blowfish"
            ' 56 is the upper limit for Blowfish, not a required length. Any length from 1 to 56
            ' is kept.
            encKeyLength = 56
        ElseIf cmbEncryptionMethod.SelectedIndex = 4 Then
            lblStatus.Text = "* ASCII Key Must Be 16 Characters For AES 128-bit"
            encKeyLength = 16
        ElseIf cmbEncryptionMethod.SelectedIndex = 5 Then
            lblStatus.Text = "* ASCII Key Must Be 24 Characters For AES 192-bit"
            encKeyLength = 24
        ElseIf cmbEncryptionMethod.SelectedIndex = 6 Then
            lblStatus.Text = "* ASCII Key Must Be 32 Characters For AES 256-bit (Most Secure But Slowest)"
            encKeyLength = 32
        Else
            lblStatus.Text = "* Select Encryption Key"
        End If

        'set the maxlength of the textbox to equal encKeyLength
        txtEncryptionKey.MaxLength = encKeyLength
        ' This leaves room for two hex digits per key character. For example, a 32-character AES
        ' 256 key allows 64 hex digits.
        txtInHex.MaxLength = encKeyLength * 2

        'set mode to apply
        btnMode = "Apply"
        Call ChangeButtonCaption()
        'disable create key file button
        btnCreateKeyFile.Enabled = False

    End Sub

    Private Sub txtEncryptionKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEncryptionKey.Click
        Dim mbres As DialogResult

        If bChangeKey Then

        Else
            'prompt user
            Dim changeKeyMsg1 As String = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "ChangeEncryptionKeyMsg1", "You are about to change your encryption key !") + " " + GetLanguageValues(strLangPath.ToString, "SimpleInterface", "ChangeEncryptionKeyMsg1", "You are about to change your encryption key !")
            Dim changeKeyMsg2 As String = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "ChangeEncryptionKeyMsg2", "Change Encryption Key")
            mbres = MessageBox.Show(changeKeyMsg1, changeKeyMsg2, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
            If mbres = DialogResult.Yes Then
                bChangeKey = True
                'set button mode to apply
                btnMode = "Apply"
                'change button caption
                Call ChangeButtonCaption()
                txtEncryptionKey.Text = ""
                txtInHex.Text = ""
                txtEncryptionKey.Focus()
            End If

            ' The mask is removed whether the user answered Yes or No.
            txtEncryptionKey.PasswordChar = Nothing
            txtInHex.PasswordChar = Nothing

        End If

    End Sub

    Private Sub txtEncryptionKey_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEncryptionKey.Enter
        bHex = False
    End Sub

    Private Sub txtEncryptionKey_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEncryptionKey.TextChanged
        If Not bHex Then txtInHex.Text = rbCrypto.StringToHex(txtEncryptionKey.Text)
        'set button mode to apply
        btnMode = "Apply"
        Call ChangeButtonCaption()
        'disable create key file button
        btnCreateKeyFile.Enabled = False

    End Sub

    Private Sub btnGenerateKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerateKey.Click
        Dim strKeyLen As String
        Dim blowfishKeyLen As Long = 0

        bHex = False

        If cmbEncryptionMethod.SelectedIndex = 0 Or cmbEncryptionMethod.SelectedIndex = 1 Then
            ' Setting Text with bHex False lets TextChanged refresh the hex box and disable the
            ' key file button.
            txtEncryptionKey.Text = RandomPassword(8, eCaseType.ecaseMixedcase)
        ElseIf cmbEncryptionMethod.SelectedIndex = 2 Then
            txtEncryptionKey.Text = RandomPassword(24, eCaseType.ecaseMixedcase)
        ElseIf cmbEncryptionMethod.SelectedIndex = 3 Then

            ' An empty answer falls back to 16. InputBox also returns an empty string on Cancel,
            ' so Cancel does the same.
            strKeyLen = InputBox(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EnterBlowfishKeyMsg", "Enter Number of Characters For Blowfish Key Generation (From 1 to 56 characters)"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EnterKeyLength", "Enter Key Length"), CStr(16))
            If strKeyLen = "" Then
                blowfishKeyLen = 16
            Else
                blowfishKeyLen = CInt(strKeyLen)
            End If

            ' The prompt repeats until the length is between 1 and 56, which also keeps the CByte
            ' conversion below in range.
            Do Until blowfishKeyLen > 0 And blowfishKeyLen < 57
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BlowfishKeyLengthMsg", "Blowfish Key must be between 1 and 56 characters in length"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "InvalidKeyLength", "Invalid Key Length"), MessageBoxButtons.OKCancel)
                strKeyLen = InputBox(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EnterBlowfishKeyMsg", "Enter Number of Characters For Blowfish Key Generation (From 1 to 56 characters)"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EnterKeyLength", "Enter Key Length"), CStr(16))
                If strKeyLen = "" Then
                    blowfishKeyLen = 16
                Else
                    blowfishKeyLen = CLng(strKeyLen)
                End If
            Loop

            txtEncryptionKey.Text = RandomPassword(CByte(blowfishKeyLen), eCaseType.ecaseMixedcase)

        ElseIf cmbEncryptionMethod.SelectedIndex = 4 Then
            txtEncryptionKey.Text = RandomPassword(16, eCaseType.ecaseMixedcase)
        ElseIf cmbEncryptionMethod.SelectedIndex = 5 Then
            txtEncryptionKey.Text = RandomPassword(24, eCaseType.ecaseMixedcase)
        ElseIf cmbEncryptionMethod.SelectedIndex = 6 Then
            txtEncryptionKey.Text = RandomPassword(32, eCaseType.ecaseMixedcase)
        End If
        'set button mode to apply
        btnMode = "Apply"
        Call ChangeButtonCaption()

    End Sub

    Private Sub btnCreateKeyFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreateKeyFile.Click
        Dim bRet As Boolean

#Region "Try / Catch"
        Try
            'put up folder browser dialog to capture where to put the key file
            folderbrowserDlg.ShowDialog()

            'Create recovery disk
            bRet = clsEscrow.CreateRecoveryDisk(folderbrowserDlg.SelectedPath.ToString)

            ' -- Display the print form unless the registry value is set to False
            If root.GetValue("ShowPrintForm", True) <> "False" Then
                clsEscrow.ShowPrintForm()
                root.SetValue("NeedsKey", "False")
            End If

        Catch ex As Exception

        End Try
#End Region

    End Sub

    Private Function PadEncryptKey() As String
        Dim strPaddedString As String = String.Empty

        If txtEncryptionKey.Text.Length < encKeyLength Then
            ' Chr(219) is the filler. Only a Blowfish key can be shorter: "abc" becomes "abc"
            ' followed by 53 filler characters.
            strPaddedString = txtEncryptionKey.Text.PadRight(encKeyLength, Chr(219))
        Else
            strPaddedString = txtEncryptionKey.Text
        End If

        Return strPaddedString
    End Function

    Private Function RemovePadString(ByVal s As String) As String
        Dim strBuff As String = String.Empty

        Dim x As Integer = 0
        '  Index of the filler character Chr(219)
        x = s.IndexOf(Chr(219))

        ' The string is cut only when the filler first appears after position 0. A string with no
        ' filler, or one that starts with filler, comes back whole. A key that contains Chr(219)
        ' itself is cut at that character.
        If x > 0 Then
            strBuff = s.Substring(0, x)
        Else
            strBuff = s
        End If

        Return strBuff

    End Function

    Private Function isEncryptionChanged() As Boolean
        Dim updatedEncryption As Integer = 0
        'this is the index of the combobox encryption option
        updatedEncryption = cmbEncryptionMethod.SelectedIndex
        If updatedEncryption > 0 Then
            updatedEncryption += 1
        End If
        '--  Check the encryption option
        If CInt(clsEscrow.EncryptMethod) <> updatedEncryption Then Return True

        If String.Compare(clsEscrow.EncryptPW, txtEncryptionKey.Text) <> 0 Then Return True

        Return False

    End Function

    Private Sub SaveBackupOptions()
        Dim nAffected As Integer
        Dim strSQL As String = String.Empty

        ' -- In this block it is assumed that the user has clicked the
        ' -- Apply or Save button so the operation should always be successful
        Try

            bEncryptionChanged = True

            ' -- Set the new values for the encrypt options and password
            clsEscrow.EncryptPW = PadEncryptKey()

            ' -- Get the combo box's index properly --
            clsEscrow.EncryptMethod = cmbEncryptionMethod.SelectedIndex

            ' Index 0 is saved as 0 and any other index k as k+1, so the value 1 is never written.
            ' For example, AES 128 at index 4 is saved as 5.
            If clsEscrow.EncryptMethod <> 0 Then
                clsEscrow.EncryptMethod = CInt(clsEscrow.EncryptMethod) + 1
            End If

            ' -- Update the schedule with the new option to try and decrypt --
            strSQL = "Update Schedule Set EncryptMethod=" & clsEscrow.EncryptMethod
            ' This applies to every Schedule row, not one schedule.
            nAffected = RDAL.UpdateCommand(strSQL)

            ' -- Commit the changes --
            strSQL = "Update Preferences Set EncryptPW='" & DESBytesNew.EncryptStringNew(clsEscrow.EncryptPW).Replace("'", "''") & "',EncryptMethod=" & clsEscrow.EncryptMethod

            '  Remove the end padding of chars used to fill out
            '   a Blowfish key to 56 chars
            clsEscrow.EncryptPW = RemovePadString(clsEscrow.EncryptPW)
            nAffected = RDAL.UpdateCommand(strSQL)

            ' The Preferences update has already run by this point. If a registry step throws, the
            ' save stays in the database, but the error is shown and the button remains in Apply mode.
            If root.GetValue("pfonly") = False Then
                If MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "EncryptionChangedMsg", "Your encryption Key or other settings have been changed.  Would you like to create an updated emergency key File?"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "CreateKeyFile", "Create Key File"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                    'put up folder browser dialog to capture where to put the key file
                    If folderbrowserDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        Dim bRet As Boolean = clsEscrow.CreateRecoveryDisk(folderbrowserDlg.SelectedPath.ToString)
                    End If
                End If
            End If

            ' -- Display the print form unless the registry value is set to False
            If root.GetValue("ShowPrintForm", True) <> "False" Then
                clsEscrow.ShowPrintForm()
                root.SetValue("NeedsKey", "False")
            End If

            'reset bEncryptionChanged to false
            bEncryptionChanged = False
            'set button mode
            btnMode = "Ok"
            'change button caption
            Call ChangeButtonCaption()
            'enable create key file button
            btnCreateKeyFile.Enabled = True

        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ChangeCulture()
        Me.gbEncryptionOptions.Text = ""

        Me.btnGenerateKey.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnGenerateKey", "Generate Key")
        Me.btnCreateKeyFile.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnCreateKeyFile", "Create Key File")
        Me.lblEncryptionMethod.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblEncMethod", "Encryption Method")
        Me.lblEncryptionKey.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblEncKey", "Encryption Key (ASCII)")
        Me.lblInHex.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblInHex", "In HEXadecimal Notation")
        Me.btnApply.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnOk", "Ok")
        Me.btnCancel.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnCancel", "Cancel")
        Me.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "gbEncryptionOptions", "Encryption Options")
        '--- Set Up the ToolTips ----
        ToolTip1.SetToolTip(Me.lblEncryptionMethod, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblEncryptionMethodToolTip", "Default Encryption Method (Default:Blowfish)"))
        ToolTip1.SetToolTip(Me.btnCreateKeyFile, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnCreateKeyFileToolTip", "Click to create key file."))
        ToolTip1.SetToolTip(Me.btnGenerateKey, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnGenerateKeyToolTip", "Click to generate key for the selected encryption method."))

    End Sub

    ''' <summary>
    ''' Any btnMode other than "Ok" gets the Apply caption.
    ''' </summary>
    Private Sub ChangeButtonCaption()
        If btnMode = "Ok" Then
            btnApply.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnOk", "Ok")
        Else
            btnApply.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnApply", "Apply")
        End If
    End Sub

    Private Sub txtInHex_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtInHex.Enter
        bHex = True
    End Sub

    Private Sub txtInHex_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtInHex.TextChanged
        If bHex Then txtEncryptionKey.Text = rbCrypto.HexToString(txtInHex.Text)
        'set button mode to apply
        btnMode = "Apply"
        Call ChangeButtonCaption()
        'disable create key file button
        btnCreateKeyFile.Enabled = False
    End Sub

    ''' <summary>
    ''' A key must be exactly encKeyLength long, but a Blowfish key may be 1 to 56 and is padded on
    ''' save. An empty key fails. MaxLength limits only typing, so text set from the hex box or
    ''' from code still needs this check.
    ''' </summary>
    Public Function ValidateEncryptionKey() As Boolean
        Dim strLength As Integer = txtEncryptionKey.Text.Length
        If strLength > 0 And (strLength = encKeyLength Or (cmbEncryptionMethod.SelectedIndex = 3 And strLength < encKeyLength)) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        'instantiate the clsINIReadWrite class
        Dim ini As New clsINIReadWrite
        Return ini.INIRead(FilePath, Section, Key, DefaultValue)
    End Function

End Class
