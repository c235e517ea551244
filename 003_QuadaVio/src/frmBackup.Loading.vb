' Builds and fills the backup-set wizard form while the form appears, using a BackgroundWorker
' plus several threads that run at once. frmBackup_Load runs on the UI thread; the worker's DoWork
' runs InitForm, which starts Init, Read_Predefined_Set and the culture, backup-set, file-set and
' temp-path loaders. Init re-enters the UI thread, then raises InitCompleted. InitHanlder starts
' Init2 only once the six loaded flags are all set. Init2 finishes the controls and calls
' EditBackupSet, and Init2Completed ends the load by hiding the progress bar.
#Region "Imports"
Imports RBackupDAL
Imports System.IO
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Net.Mail
Imports ADODB
Imports System.Resources
Imports System.Reflection
Imports VssLibrary
Imports System.data.sqlclient
Imports System.Threading
Imports System.Threading.Thread
#End Region
Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

    Private WithEvents fBackup As frmBackup

#Region "Events"

    ''' <summary>
    ''' InitHanlder
    ''' Init2Hanlder
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitHanlder() Handles Me.InitCompleted
        Try
            ' Runs on each InitCompleted, and the six flags are shared with the loader threads.
            ' While any flag is still False nothing happens, so Init2 only starts on a raise that
            ' comes after every loader has set its flag. And on Booleans evaluates all six
            ' operands.
            If (bInitLoaded And bPredefinedSetLoaded And bCultureLoaded And bBackupSetLoaded And bFileSetLoaded And bTempPathLoaded) = True Then
                ' Init2 is started off the UI thread and marshals itself onto it with Invoke.
                Dim newThread As New Thread(AddressOf Init2)
                newThread.Start()
            End If
        Catch ex As Exception
            ' Errors are swallowed here and in the other handlers; they are logged only when DLog
            ' is "True" or "DEV-SI".
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in InitHanlder() method :: " & ex.Message)
        End Try
    End Sub

    Private Sub Init2Hanlder(ByVal bCompleted As Boolean) Handles Me.Init2Completed
        Try
            ' These flags mark the end of the whole load; HideProgress then restores the idle UI
            ' state.
            bFormLoaded = True
            bClearForms = True
            HideProgress()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in Init2Hanlder() method :: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Procedures"

    ''' <summary>
    ''' Hide Loading image than close tab control bar
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub HideProgress()
        Try
            ' Called from Init2Hanlder, which can run on a non-UI thread, so it re-posts itself to
            ' the thread that owns prgLoading.
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf HideProgress))
            Else
                prgLoading.Visible = False
                timerToolTip.Enabled = True
                ' The tooltip timer is enabled only now, after loading, and the tree is collapsed
                ' once every loader has filled it.
                CollapseAllNode()
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in HideProgress() method :: " & ex.Message)
        End Try
    End Sub

    Private Sub bgrWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgrWorker.DoWork
        ' Stores the worker in objSender so code outside this handler can reach it.
        objSender = sender
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)
        InitForm(worker, e)
    End Sub
    Private Sub Init()
        Try
            ' Started by InitForm on a plain thread, so every control access is marshalled to the
            ' UI thread first.
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf Init))
            Else
                Try
                    Me.Text = clsProperty.ProductName
                    'For form header
                    Dim frmIcon As New Icon(Application.StartupPath + "\RBIcon.ico")
                    'For form icon
                    Me.Icon = frmIcon
                    ' The file stream stays open, as Image.FromStream needs for the image's
                    ' lifetime.
                    Dim img As Image = Image.FromStream(IO.File.OpenRead(System.Windows.Forms.Application.StartupPath + "\Img\Backupset.gif"))
                    'For backup set picture
                    pbBackupSet.Image = img
                    'Patch
                    nudPatchNumber.Value = 2
                    cmbPatchThreshold.SelectedIndex = 0
                    clsBackup.bFinish = False
                    ' Builds the localized step caption from strStep and strOf, e.g. "Step 1 of 3
                    ' ".
                    lblStep.Text = clsProperty.strStep & " " & "1" & " " & clsProperty.strOf & " " & "3" & " "
                    dtpStartDate.Text = FormatDateTime(Today, DateFormat.ShortDate)
                    txtUserName.Text = clsProperty.CurrentUserName
                    txtUserName.ForeColor = Color.Black
                    ' Defaults to add mode; EditBackupSet later switches to loading settings when
                    ' sets exist.
                    clsBackup.AutoMode = "Add"
                    'Purpose: To ignore the SetNameID, FileSetID for Purpose Autodetection First time Load while Backupset has contains no data ,If Backupset has data it goes to Edit
                    clsBackup.sKey = "KEY-HERE"
                    clsBackup.bSelectFileSet = False
                    pnlFinish.Enabled = False
                Catch ex As Exception
                End Try

                ' Set even if the inner block failed, because its exceptions are swallowed, so
                ' InitHanlder can still start Init2.
                bInitLoaded = True
                RaiseEvent InitCompleted()
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in Init() method :: " & ex.Message)
        End Try
    End Sub
    Private Sub InitForm(ByVal worker As BackgroundWorker, ByVal e As DoWorkEventArgs)
        ' Module name put into the failure log lines below.
        Dim mName As String = "QuadaVio.frmBackup_Load"
        Try
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Loading] Backup Set")
            rm = New ResourceManager("QuadaVio.resource", Assembly.GetExecutingAssembly)
            ' Both data layers get the same connection string and provider before any loader
            ' thread starts and queries the database.
            RDAL.ConnectionString = clsProperty.ConnectionString
            DBConnection.ConnectionString = clsProperty.ConnectionString
            RDAL.Provider = clsProperty.Provider
            DBConnection.Provider = clsProperty.Provider
            ' Progress reports reach bgrWorker_ProgressChanged, which writes them straight into
            ' prgLoading: 5 here, 10 after the first threads start.
            bgrWorker.ReportProgress(5)
            Dim thread0 As New Thread(New System.Threading.ThreadStart(AddressOf Init))
            Dim thread1 As New Thread(New System.Threading.ThreadStart(AddressOf Read_Predefined_Set))
            ' Init and Read_Predefined_Set run at the same time; Init itself marshals onto the UI
            ' thread.
            thread0.Start()
            thread1.Start()
            bgrWorker.ReportProgress(10)

            ' Wizard starts at step 1; the Next, Back and Advanced buttons move intStep and
            ' ShowPanel shows the matching panel.
            intStep = 1
            frmClient.RefreshDB()

            'Populate Culture
            threadCulture = New System.Threading.Thread(AddressOf changeCulture)

            'To load filset
            threadFileSet = New System.Threading.Thread(AddressOf PopulateFileSet)

            'To load backup set
            threadBackupSet = New System.Threading.Thread(AddressOf PopulateBackupSet)

            'To load Temp path
            Dim threadTempPath As New System.Threading.Thread(AddressOf GetTempPath)

            ' A start failure is logged here, but threads already started keep running; one that
            ' never starts leaves its loaded flag False, so InitHanlder never starts Init2.
            Try
                threadCulture.Start()
                threadBackupSet.Start()
                threadFileSet.Start()
                threadTempPath.Start()
            Catch ex As Exception
                cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & mName & " : " & ex.Message)
            End Try
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & mName & " : " & ex.Message)
        End Try
    End Sub
    Private Sub Init2()
        ' Init2 is started on a separate thread and re-runs itself on the UI thread, which owns
        ' the controls that it sets.
        If InvokeRequired Then Invoke(New MethodInvoker(AddressOf Init2)) : Exit Sub
        Try
            ' Exact string match, so only the "English US" language gets the Verdana 8.75 pt fonts
            ' on these four buttons.
            If clsProperty.Language.ToString = "English US" Then
                btnCopyToDisk.Font = New System.Drawing.Font("Verdana", 8.75, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                btnBSDelete.Font = New System.Drawing.Font("Verdana", 8.75, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                btnRunNow.Font = New System.Drawing.Font("Verdana", 8.75, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                btnRename.Font = New System.Drawing.Font("Verdana", 8.75, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            End If

            SetClientLocks()
            LoadingSet = False
            FolderViewSetup()
            CreateDtCleared()

            Dim settingsKey As RegistryKey = Nothing
            If is64BitOperatingSystem() Then
                clsProperty.Is64BitOS = True
            Else
                clsProperty.Is64BitOS = False
            End If
            ' Opened writable. If the key is absent, OpenSubKey returns Nothing and the next line
            ' throws, so the catch logs it and EditBackupSet is skipped.
            settingsKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings", True)
            ' Falls back to "10000" when the value is missing; Convert.ToInt32 turns "10000" into
            ' 10000.
            iToolTipDuration = Convert.ToInt32(settingsKey.GetValue("TooltipDuration", "10000"))
            EditBackupSet()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in Init2() method :: " & ex.Message)
        End Try
    End Sub
    Private Sub EditBackupSet()
        Try
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf EditBackupSet))
            Else
                ' Only when at least one backup set was loaded does the form switch to editing: it
                ' shows the Next panel, sets progress to 20 and loads that set's settings. With an
                ' empty list the add-mode defaults from Init stay.
                If cmbBSName.Items.Count > 0 Then
                    pnlNext.Visible = True
                    bAutoSelect = False
                    prgLoading.Visible = True
                    prgLoading.Value = 20
                    LoadSettings()
                End If
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in EditBackupSet() method :: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Progress bar
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub bgrWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bgrWorker.ProgressChanged
        ' The value must lie within the bar's Minimum and Maximum or the assignment throws.
        prgLoading.Value = e.ProgressPercentage
    End Sub

    Private Sub bgrWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles bgrWorker.RunWorkerCompleted
        prgLoading.Visible = False
    End Sub

#End Region

#Region "Form Events"

    Private Sub frmBackup_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Try
            ' MainTimer is re-enabled on every activation while bActivated is False; this handler
            ' never sets bActivated.
            If bActivated = False Then
                MainTimer.Enabled = True
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in frmBackup_Activated() method :: " & ex.Message)
        End Try
    End Sub

    Private Sub frmBackup_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' With Resume Next each cleanup step runs even if an earlier one throws, e.g. CancelAsync
        ' on a worker that does not support cancellation.
        On Error Resume Next
        bgrWorker.CancelAsync()
        lblCancel_Click(sender, e)

        ' Only the references are dropped and the connected flags cleared; no explicit disconnect
        ' call is made.
        If Not gExchSession Is Nothing Then
            gExchSession = Nothing
            gExchConnected = False
        End If

        If Not gExch2010Session Is Nothing Then
            gExch2010Session = Nothing
            gExch2010Connected = False
        End If

    End Sub

    Private Sub frmBackup_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            prgLoading.Visible = True

            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Backup Set Page Loading... ")

            'To fetch store language path in variable
            clsProperty.LanguagePath = Application.StartupPath + "\Culture\" & clsProperty.Language & "\" & clsProperty.Language & ".ini"

            'Assigning LanguagePath to variable.
            strLangPath = clsProperty.LanguagePath

            ''To bind the 0 th page of User Action wizard (backup previous try fail/success)
            BindAttemptWindow()
            ' Runs before PopulateBackupSet so that a row it inserts is already in the loaded
            ' backup sets.
            ForPersonalEdition()
            PopulateBackupSet()
            ' Under Mono the panels' windows stack in the order they were made, pnlMain over
            ' PnlStep1; showing the step-1 panel again puts it on top, as Back does.
            PnlStep1.Hide() : PnlStep1.Show()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in frmBackup_Load() method :: " & ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' To create a record if user don't have any backupset and only have My Document Backupset for Personal edition.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ForPersonalEdition()
        Try
            ' Only edition 0 gets the automatic Documents entry; other editions skip the database
            ' work entirely.
            If clsProperty.ClientEdition = 0 Then

                Dim strLocalDesktopPath As String = ""
                strLocalDesktopPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)
                strLocalDesktopPath = strLocalDesktopPath.Replace("\Desktop", "")

                'Check full data and insert in backupset according to that
                Dim strSql As String = ""
                Dim rowCount As Integer = 0

                Dim MainAdoDataReader As IDataReader = Nothing
                Dim totalCount As Integer = 0

                Dim ADOCn As ADODB.Connection = New ADODB.Connection
                ' The master database is backup.mdb in the application folder, opened via the Jet
                ' 4.0 OLE DB provider.
                Dim strMasterDatabasePath As String = AppendBS(clsProperty.AppFolder) & "backup.mdb"
                ADOCn = New ADODB.Connection
                ADOCn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Data Source=" & strMasterDatabasePath
                ADOCn.Open()

                Dim recSet As ADODB.Recordset = New ADODB.Recordset
                recSet.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                recSet.LockType = ADODB.LockTypeEnum.adLockOptimistic

                If IsVista() Then
                    ' Newer systems name the folder "Documents", older ones "My Documents"; single
                    ' quotes in the path are doubled so the SQL literal stays intact.
                    strSql = "SELECT * FROM BackupSet WHERE SetNameID = 1 And FileName = 'Documents' AND FilePath = '" & strLocalDesktopPath.Replace("'", "''") & "'"
                Else
                    strSql = "SELECT * FROM BackupSet WHERE SetNameID = 1 And FileName = 'My Documents' AND FilePath = '" & strLocalDesktopPath.Replace("'", "''") & "'"
                End If


                recSet.Open(strSql, ADOCn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                Dim adoBackupSetDataAdapter As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter
                Dim backupSetDataSet As DataSet = New DataSet
                ' Fill copies the rows into the DataSet and consumes the recordset, so it is
                ' reopened below before adding a row.
                adoBackupSetDataAdapter.Fill(backupSetDataSet, recSet, "BackupSet")

                ' Inserts the Documents row for set 1 only when none exists, so repeated loads do
                ' not duplicate it.
                If (backupSetDataSet.Tables(0).Rows.Count < 1) Then
                    recSet.Open(strSql, ADOCn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                    recSet.AddNew()
                    recSet.Fields("SetNameID").Value = 1
                    recSet.Fields("FilePath").Value = strLocalDesktopPath

                    If IsVista() Then
                        recSet.Fields("FileName").Value = "Documents"
                    Else
                        recSet.Fields("FileName").Value = "My Documents"
                    End If

                    recSet.Fields("FileExt").Value = ""
                    recSet.Fields("Type").Value = 2
                    recSet.Fields("Status").Value = 2
                    recSet.Fields("Permanent").Value = "Y"
                    recSet.Fields("Temp_Status").Value = 2
                    recSet.Update()
                End If

                ' Closing has its own Try, so a close failure is logged without reaching the outer
                ' handler.
                Try
                    recSet.Close()
                    recSet = Nothing

                    ADOCn.Close()
                    ADOCn = Nothing
                Catch ex As Exception
                    cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "Error in ForPersonalEdition() : " & ex.Message)
                End Try
            End If
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in ForPersonalEdition() method :: " & ex.Message)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim mName As String = "QuadaVio.btnCancel_Click"
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Each loader thread is aborted if still running before the form goes away, so none
            ' touches disposed controls.
            If threadPanel.IsAlive Then threadPanel.Abort()
            If threadCulture.IsAlive Then threadCulture.Abort()
            If threadSetIcons.IsAlive Then threadSetIcons.Abort()
            If threadFileSet.IsAlive Then threadFileSet.Abort()
            If threadIconIndex.IsAlive Then threadIconIndex.Abort()

            cCrypto = Nothing

            ' Control returns to the client form, whose timer is restarted, before this form is
            ' disposed and the unload is logged.
            frmClient.Timer1.Enabled = True
            frmClient.Show()

            Me.Dispose(True)

            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Unloaded] Backup Set")
        Catch ex As Exception
            cLog.WriteLog(Date.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & mName & " : " & ex.Message)
        End Try
    End Sub

#Region "Button Events"
    ''' <summary>
    ''' Go To Next Step
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Advances one wizard step; ShowPanel decides which panel to show for the new value.
        intStep = intStep + 1
        ShowPanel()
    End Sub

    ''' <summary>
    ''' Step Back to previous page
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Moves one step back, the reverse of btnNext_Click.
        intStep = intStep - 1
        ShowPanel()
    End Sub

    ''' <summary>
    ''' To launch the filter dialog box
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnAdvancedFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Moves forward one step just as Next does, so the filter step follows through ShowPanel.
        intStep = intStep + 1
        ShowPanel()
    End Sub
#End Region

#End Region

End Class
