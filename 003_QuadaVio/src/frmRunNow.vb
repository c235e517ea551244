' Lets the user choose a backup set and start it at once. On load, the form builds the language
' INI path, labels itself, points RDAL at clsProperty's connection and provider, and lists the set
' names. Clicking run looks up the chosen set's Suspended value among the schedule rows and asks
' for confirmation when it is "True". It then launches rbclient.exe with the set name and enables
' two timers on frmClient. FormClosing sets DialogResult to OK on every close, so the caller sees
' the same result whether the user runs or declines.
Imports System.Data.SqlClient
Imports System.Resources
Imports QuadaVio.QuadaVio


Public Class frmRunNow

    Private rm As ResourceManager
    ''' <summary>
    ''' Its ConnectionString and Provider are set in Load before PopulateBackupSet queries through
    ''' it.
    ''' </summary>
    Private RDAL As New RBackupDAL.DataAccess
    Public strLangPath As String
    Private cLog As New ClientLog
    Private Sub changeCulture()
        Me.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblBackup", "Backup Set")
        btnRunNow.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnRunNow", "Backup Now")
    End Sub

    Private Sub frmRunNow_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Covers every exit, including the No branch, which closes without assigning a result
        ' itself.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub frmRunNow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        rm = New ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly())
        clsProperty.LanguagePath = (Application.StartupPath & "\Culture\" & clsProperty.Language & "\" & clsProperty.Language & ".ini")
        strLangPath = clsProperty.LanguagePath
        Call changeCulture()

        Dim fIcon As New System.Drawing.Icon(Application.StartupPath & "\RBIcon.ico")
        Me.Icon = fIcon
        RDAL.ConnectionString = clsProperty.ConnectionString
        RDAL.Provider = clsProperty.Provider
        PopulateBackupSet()
    End Sub
    Private Sub PopulateBackupSet()
        Dim drval As IDataReader = Nothing
        Dim strProcName As String = "QuadaVio.RunNow.PopulateBackupSet"
        Try
            Dim iCount As Integer = 0
            ' Each row's Name becomes one list entry. Selecting the first entry means
            ' lstBSname.Text holds a set name whenever at least one set exists.
            drval = RDAL.ExecReader_BN("Name", "SetNames", "Name")
            lstBSname.Items.Clear()
            While drval.Read()
                lstBSname.Items.Add(drval("Name"))
            End While
            If lstBSname.Items.Count > 0 Then
                lstBSname.SelectedIndex = 0
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Procedure: " & strProcName & " : " & ex.Message)
        Finally
            If Not drval Is Nothing Then
                drval.Close()
                drval.Dispose()
            End If
            ' The reader and the DAL connection are released even when the query throws. The error
            ' is logged and the list may then be empty or partial.
            RDAL.CloseConnection()
        End Try
    End Sub

    Private Sub btnRunNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRunNow.Click
        Dim strProcName As String = "QuadaVio.btnRunNow_Click"
        ' The start is logged before the suspension check, so the entry appears even if the user
        ' then declines.
        cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Backup Started] : BackupSet : " & lstBSname.Text)
        Try
            Dim drval As IDataReader = RDAL.LoadScheduleValues()
            Dim strSuspend As String
            ' Scans schedule rows until Name equals the selected text. If nothing matches,
            ' strSuspend stays Nothing, which is not "True", so the backup starts without a
            ' prompt.
            While drval.Read()
                Dim strBackupSet As String = drval("Name")
                If strBackupSet = lstBSname.Text Then
                    ' A Boolean Suspended value becomes the text "True" or "False" here, and the
                    ' check below compares that text.
                    strSuspend = Convert.ToString(drval("Suspended"))
                    Exit While
                End If
            End While
            If strSuspend = "True" Then
                If MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "Suspend", "The BackupSet selected is suspended ,Click 'Yes' to run the BackupJob and 'No' to exit the Operation"), "SimpleInterface", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
                    Call StartBackupNow()
                    ' These timers on frmClient are switched on only after the backup process has
                    ' been launched.
                    frmClient.Timer1.Enabled = True
                    frmClient.timerBackupLog.Enabled = True
                    DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                Else
                    Me.Close()
                End If
            Else
                Call StartBackupNow()
                frmClient.Timer1.Enabled = True
                frmClient.timerBackupLog.Enabled = True
                DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & strProcName & " : " & ex.Message)
        End Try

    End Sub
    Private Sub StartBackupNow()
        ' Runs rbclient.exe from AppFolder with the word runSIM and the set name. The set "Daily"
        ' gives the arguments "runSIM Daily".
        Process.Start(clsProperty.AppFolder & "\rbclient.exe", "runSIM " & lstBSname.Text)
    End Sub

    Public Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        ' Reads Key from Section of the INI file through a new clsINIReadWrite for each call.
        Return New clsINIReadWrite().INIRead(FilePath, Section, Key, DefaultValue)
    End Function
End Class
