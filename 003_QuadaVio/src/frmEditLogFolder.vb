' Edits the LogFolder value kept in a LocalMachine registry Settings key. Load opens that key
' writable and shows any existing value, then localizes the captions from the language INI file.
' The browse button fills the text box from a folder dialog. Apply writes a non-empty path back
' through the same key handle and returns OK. The key is opened only in Load, so Apply depends on
' Load having run.
Imports System.IO
Imports System.Management
Imports Microsoft.Win32

Public Class frmEditLogFolder
    ''' <summary>
    ''' Opened writable in Load and reused by Apply for SetValue.
    ''' </summary>
    Private root As RegistryKey
    Private rm As System.Resources.ResourceManager
    Public strLangPath As String
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Close also returns OK, so the caller cannot tell from the result whether Apply saved
        ' anything.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub frmEditLogFolder_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        root = Registry.LocalMachine.OpenSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings", True)
        ' The box is filled only when LogFolder holds a value; otherwise it keeps its designer
        ' text.
        If root.GetValue("LogFolder") <> Nothing Then
            txtLogFolderPath.Text = root.GetValue("LogFolder")
        End If
        rm = New System.Resources.ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly)
        ' Same path scheme as the set-name form: StartupPath\Culture\<Language>\<Language>.ini.
        QuadaVio.clsProperty.LanguagePath = Application.StartupPath & "\Culture\" & QuadaVio.clsProperty.Language & "\" & QuadaVio.clsProperty.Language & ".ini"
        strLangPath = QuadaVio.clsProperty.LanguagePath
        ChangeCulture()
    End Sub

    Private Sub btnOpenFolderDialog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenFolderDialog.Click
        ' Only an OK from the dialog replaces the text, so cancelling keeps the previous path.
        If folderbrowserDlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtLogFolderPath.Text = folderbrowserDlg.SelectedPath.ToString
        End If
    End Sub

    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApply.Click
        ' Only an empty string is refused. Any other text, spaces included, is written to the
        ' registry unchecked.
        If txtLogFolderPath.Text <> "" Then
            root.SetValue("LogFolder", txtLogFolderPath.Text)
            MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "LogFolderPathChangedMsg", "Log Folder Path Changed !"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "LogFolder", "Log Folder"), MessageBoxButtons.OK)
            ' Setting DialogResult closes the form when it is shown modally.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "LogFolderPathWarningMsg", "LogFolder Path Cannot Be Empty, select a valid path"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "LogFolder", "Log Folder"), MessageBoxButtons.OK)
        End If
    End Sub
    Private Sub ChangeCulture()
        Me.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "frmEditLogFolder", "Log Folder Location")
        lblLogFolderPath.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblLogFolderPath", "Log Folder Path")
        btnApply.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnApply", "Apply")
        btnClose.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnClose", "Close")
    End Sub
    Public Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Dim objINIRead As clsINIReadWrite
        objINIRead = New clsINIReadWrite
        Return objINIRead.INIRead(FilePath, Section, Key, DefaultValue)
    End Function
End Class
