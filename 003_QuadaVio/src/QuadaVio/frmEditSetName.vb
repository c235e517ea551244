' Runs a dialog that renames one backup set. On Load it puts BackupSetName in the text box, builds
' the language INI path and localizes the captions. Apply refuses the name if the data layer
' already finds a set by that name, or if it is one of three reserved names. Otherwise it renames
' the set BackupSetID points to, logs the change, sets changeFlag and closes through the Cancel
' handler. Both close paths turn changeFlag into the result: OK only after a successful rename,
' otherwise Cancel.
Imports System.Management
Imports Microsoft.Win32
Namespace QuadaVio
Public Class frmEditSetName
#Region "Variables"
    ''' <summary>
    ''' The name shown in the text box on Load; Apply saves the new text to the database but never
    ''' updates this field.
    ''' </summary>
    Dim _setname As String
    ''' <summary>
    ''' Identifies the set UpdateSetName renames, so the caller must set BackupSetID before the user
    ''' presses Apply.
    ''' </summary>
    Dim _setid As Integer
    Dim _ConnectionString As String
    Dim RDAL As RBackupDAL.DataAccess
    ''' <summary>
    ''' Becomes True only after UpdateSetName returns and the success message is shown; it is never
    ''' reset to False.
    ''' </summary>
    Dim changeFlag As Boolean = False
    Dim cLog As New ClientLog
    Private rm As System.Resources.ResourceManager
    ''' <summary>
    ''' Set on Load and passed to every GetLanguageValues call, so those calls need Load to have run
    ''' first or strLangPath.ToString fails on Nothing.
    ''' </summary>
    Public strLangPath As String
#End Region
#Region "Constructor"
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region
#Region "Property"
    Public Property BackupSetName() As String
        Get
            Return _setname
        End Get
        Set(ByVal Value As String)
            _setname = Value
        End Set
    End Property
    Public Property BackupSetID() As Integer
        Get
            Return _setid
        End Get
        Set(ByVal Value As Integer)
            _setid = Value
        End Set
    End Property
    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal Value As String)
            _ConnectionString = Value
        End Set
    End Property
#End Region
#Region "Methods"
#End Region
    ''' <summary>
    ''' Checks for a duplicate, then for a reserved name, and only then writes. Each refusal clears
    ''' the box and returns without touching the database.
    ''' </summary>
    Private Sub btnApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApply.Click
        Dim ModuleName As String = "QuadaVio.frmEditSetName_btnApply_Click"
        Dim rowsaffected As Integer
        Try
            ' A new data-access object is made on every click and uses the shared clsProperty
            ' connection and provider.
            RDAL = New RBackupDAL.DataAccess
            RDAL.ConnectionString = clsProperty.ConnectionString
            RDAL.Provider = clsProperty.Provider

            rowsaffected = 0
            ' The name is trimmed before the lookup. Any nonzero result counts as a clash, and
            ' zero lets the rename go on.
            rowsaffected = RDAL.GetSetID(Trim(txtSetName.Text))
            If rowsaffected <> 0 Then
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSetAlreadyExistMsg1", "A Backupset by that name already exists. Please select another name"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                txtSetName.Text = ""
                Exit Sub
            End If
            'check for special backup sets
            If txtSetName.Text.Trim.ToLower = "vmware" Then
                ' The reserved-name tests trim and lower-case the text first, so "  VMware " is
                ' refused the same as "vmware". The message joins the localized "Reserved" and
                ' "Backup Set Name" strings.
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Reserved", "Reserved") + " " + GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBSName", "Backup Set Name"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                txtSetName.Text = ""
                Exit Sub
            ElseIf txtSetName.Text.Trim.ToLower = "full image backup" Then
                ' "Full Image Backup" in any casing ends up here after lower-casing.
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Reserved", "Reserved") + " " + GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBSName", "Backup Set Name"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                txtSetName.Text = ""
                Exit Sub
            ElseIf txtSetName.Text.Trim.ToLower = "hyper-v" Then
                ' All three reserved names give the same message and clear the box in the same
                ' way.
                MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Reserved", "Reserved") + " " + GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBSName", "Backup Set Name"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK)
                txtSetName.Text = ""
                Exit Sub
            End If

            ' The text is saved trimmed, matching the form both checks used.
            RDAL.UpdateSetName(BackupSetID, Trim(txtSetName.Text))
            MessageBox.Show(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSetRenamedMsg", "Backupset Renamed Successfully"), GetLanguageValues(strLangPath.ToString, "SimpleInterface", "Information", "Information"), MessageBoxButtons.OK)
            cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "Backup Renamed Successfull")
            ' The flag must be set before the close below, because both closing handlers read it
            ' to choose OK.
            changeFlag = True
            ' Reusing the Cancel handler closes the form, and with changeFlag True it reports OK.
            btnCancel_Click(sender, e)
        Catch ex As Exception
            ' Failures are logged and shown to the user; the form stays open.
            cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " + ModuleName + " : " + ex.Message)
            ' A failed lookup or update leaves changeFlag untouched, so a later close still
            ' reports Cancel.
            MessageBox.Show(ex.Message, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "BackupSet", "Backup Set"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every close, including the title-bar button, and sets DialogResult again from
    ''' changeFlag.
    ''' </summary>
    Private Sub frmEditSetName_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing by any route sets the result from changeFlag.
        If changeFlag = True Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If changeFlag = True Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
        ' The form is closed here.
        Me.Close()
    End Sub
    ''' <summary>
    ''' Each caption is read from the "SimpleInterface" section, with an English default passed as
    ''' the last argument.
    ''' </summary>
    Private Sub ChangeCulture()
        Me.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "frmEditSetName", "Change Backup Set Name")
        lblBackupSetName.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "lblBackupSetName", "Backupset Name")
        btnApply.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnApply", "Apply")
        btnCancel.Text = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "btnCancel", "Cancel")
    End Sub

    ''' <summary>
    ''' The path must be built before ChangeCulture, because ChangeCulture reads strLangPath. For
    ''' example, Language "en" gives StartupPath\Culture\en\en.ini.
    ''' </summary>
    Private Sub frmEditSetName_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        rm = New System.Resources.ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly)
        txtSetName.Text = BackupSetName
        ' This also overwrites the shared clsProperty.LanguagePath.
        clsProperty.LanguagePath = Application.StartupPath & "\Culture\" & clsProperty.Language & "\" & clsProperty.Language & ".ini"
        strLangPath = clsProperty.LanguagePath
        ChangeCulture()
    End Sub
    ''' <summary>
    ''' Creates a new clsINIReadWrite on every call and returns whatever INIRead returns for the
    ''' file, section, key and default.
    ''' </summary>
    Public Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Dim objINIRead As clsINIReadWrite
        objINIRead = New clsINIReadWrite
        Return objINIRead.INIRead(FilePath, Section, Key, DefaultValue)
    End Function
End Class
End Namespace
