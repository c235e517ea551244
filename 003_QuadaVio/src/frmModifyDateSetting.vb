' Stamps one date and time as the last-write time on every file under the folder shown in
' lblSourcePath, descending into all of its subfolders. On load, the form sets its icon and builds
' the language INI path from clsProperty.Language. ChangeCulture then labels the controls through
' GetLanguageValues. ModifyDateAndTime runs on the UI thread and passes the dtModified field to
' SetLastWriteTime. If that returns True, it shows a confirmation, sets DialogResult to OK and
' closes. A file or subfolder that cannot be changed is logged through cLog and skipped, so one
' failure does not stop the walk.
Imports System.IO
Imports System.Resources
Imports QuadaVio.QuadaVio

Public Class frmModifyDateSetting
    Private cLog As New ClientLog
    ''' <summary>
    ''' Date that ModifyDateAndTime passes to SetLastWriteTime and that is applied to every file
    ''' reached.
    ''' </summary>
    Private dtModified As Date
    Private rm As ResourceManager
    Public strLangPath As String

    Public Sub New()
        InitializeComponent()
        ' Wires btnChange to btnChange_Click with AddHandler, after InitializeComponent has
        ' created the button.
        AddHandler btnChange.Click, AddressOf btnChange_Click
    End Sub

    Private Sub frmModifyDateSetting_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim fIcon As New System.Drawing.Icon(Application.StartupPath & "\RBIcon.ico")
        Me.Icon = fIcon

        ' With Language "fr" the path becomes StartupPath\Culture\fr\fr.ini. It is stored in
        ' clsProperty and copied to strLangPath, which every text lookup on this form reads.
        clsProperty.LanguagePath = (Application.StartupPath & "\Culture\" & clsProperty.Language & "\" & clsProperty.Language & ".ini")
        strLangPath = clsProperty.LanguagePath
        rm = New ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly())

        ' Must run after strLangPath is assigned, because ChangeCulture calls ToString on it.
        Call ChangeCulture()
    End Sub
    Private Sub ChangeCulture()
        Me.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "frmModifyDateSetting", "Set Modified Date Time")
        Me.lblSelectedPath.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblSelectedPath", "Selected Path")
        Me.grpChangeTo.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "grpChangeTo", "Change To")
        Me.lblDate.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblDate", "Date")
        Me.lblTime.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblTime", "Time")
        Me.btnChange.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnChange", "Change")
        Me.btnCancel.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnClose", "Close")
    End Sub

    Private Sub ModifyDateAndTime()
        If Me.InvokeRequired = True Then
            ' Re-enters this method on the UI thread, so the message box and Close never run on a
            ' worker thread.
            Me.Invoke(New MethodInvoker(AddressOf ModifyDateAndTime))
        Else
            Dim bModified As Boolean
            bModified = SetLastWriteTime(Me.lblSourcePath.Text, dtModified)
            ' Reaching this test means the top-level folder could be listed, because
            ' SetLastWriteTime returns True in every case where it does not throw.
            If bModified = True Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "DateandTimeChangeFor", "Date and Time Changed For:") & vbNewLine & _
                    Me.lblSourcePath.Text, clsProperty.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        End If
    End Sub

    Private Function SetLastWriteTime(ByVal DirPath As String, ByVal dtModified As Date) As Boolean
        Dim oDir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(DirPath)
        Dim oFile As System.IO.FileInfo
        ' The root listing sits outside any Try, so a missing or unreadable top folder throws to
        ' the caller. Failures in subfolders are caught by the loop below.
        Dim oFi As System.IO.FileInfo() = oDir.GetFiles("*.*")
        Dim oDirs As System.IO.DirectoryInfo() = oDir.GetDirectories("*.*")

        For Each oFile In oFi
            Try
                ' A read-only file has its flag cleared, gets its time written, then has its
                ' original attributes restored in Finally, even when the write fails.
                If (oFile.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    Dim faOriginal As FileAttributes = oFile.Attributes
                    Dim faCleared As FileAttributes = faOriginal And Not FileAttributes.ReadOnly
                    ' Clearing ReadOnly from ReadOnly|Archive leaves Archive. Clearing it from
                    ' ReadOnly alone leaves 0, so Normal is used instead.
                    If faCleared = 0 Then faCleared = FileAttributes.Normal
                    File.SetAttributes(oFile.FullName, faCleared)
                    Try
                        File.SetLastWriteTime(oFile.FullName, dtModified)
                    Finally
                        File.SetAttributes(oFile.FullName, faOriginal)
                    End Try
                Else
                    File.SetLastWriteTime(oFile.FullName, dtModified)
                End If
            Catch ex As Exception
                cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Procedure: SetLastWriteTime : " & ex.Message())
            End Try
        Next
        For Each oSubDir As DirectoryInfo In oDirs
            Try
                ' An error in a subfolder's own listing is logged here, and its sibling folders
                ' are still processed.
                SetLastWriteTime(oSubDir.FullName, dtModified)
            Catch ex As Exception
                cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Procedure: SetLastWriteTime : " & ex.Message())
            End Try
        Next
        ' Files that failed appear only in the log. The result stays True.
        Return True
    End Function
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Closing reports OK, just as a successful change does.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Public Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        ' Each lookup creates a new reader and reads Key from Section of the INI file at FilePath.
        Return New clsINIReadWrite().INIRead(FilePath, Section, Key, DefaultValue)
    End Function
End Class
