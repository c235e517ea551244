' Holds the backup form's shared per-instance state: file and selection lists, loading and change
' flags, data-access and crypto helpers, and tooltips. It also defines the constructor and
' disposal. Every method of the class reads and writes these fields, so their starting values set
' the form's initial state.
#Region "Imports"

Imports System.ComponentModel
Imports System.Resources
Imports System.Drawing
Imports System.Data.SqlClient

Imports Microsoft.Win32

Imports RBSysLibNet82
Imports RBackupDAL

#End Region

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#Region "Events"

#End Region

#Region "Variables"

    ''' <summary>
    ''' ArrayList stores elements as Object, so callers must cast each item back to its real type.
    ''' </summary>
    Dim arrSelectedFilePath As New ArrayList
    Dim arrFileTypes As New ArrayList
    Dim arrFileTypes1 As New ArrayList
    Dim arrFileSet As New ArrayList
    Dim bFileType As Boolean = False
    Dim bOverlayFileType As Boolean = False
    Dim clsNode As New Global.QuadaVio.QuadaVio.clsProperty
    Dim lvwColumnSorter As New ListViewColumnSorter
    Dim nIndex As Integer = 0
    Dim ChildNodePath As New ArrayList
    Dim cLog As New ClientLog
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so Length is 0 and loops over it run zero
    ''' times without a null check.
    ''' </summary>
    Dim arrPreBackupSet() As String = New String() {}
    Dim bOverridePW As Boolean = False
    ''' <summary>
    ''' Declaring with upper bound 3 gives four elements, indexes 0 to 3.
    ''' </summary>
    Dim btnLocation(3) As Point
    Dim isFolderViewChecked As Boolean = False
    ''' <summary>
    ''' The initial -1 lies outside any 0-based index.
    ''' </summary>
    Dim comboPosition As Integer = -1
    Dim bHasChanged As Boolean = False
    Dim bAutoSelect As Boolean = False
    Dim isBackupSetVerfied As Boolean = False
    Dim bCheckBackupExclusion As Boolean = False
    Dim bUserDefined As Boolean = False
    Dim bFolderViewLoaded As Boolean = False
    Dim CurrPlugIn As New PlugIn
    Dim bLoading As Boolean = False
    Dim bActivated As Boolean = False
    ''' <summary>
    ''' Byte holds 0 to 255; with VB's default overflow checking, incrementing past 255 throws
    ''' OverflowException.
    ''' </summary>
    Dim tick As Byte = 0
    Dim bClearForms As Boolean = False
    Dim bShowToolTip As Boolean = True
    Dim intToolTip As Integer = 0
    Dim thIdx As Integer = 0
    Dim sNone As String = "None"
    Dim BoldList As New ArrayList

#End Region

    Public dataSet As New DataSet
    Public RDAL As New DataAccess
    Public clsBackup As New Global.QuadaVio.QuadaVio.clsProperty

    Dim cCrypto As New cCryptoSys

    Dim bFormActivated As Boolean = False
    Dim bFormLoaded As Boolean = False
    Dim ProgressValue As Integer = 0
    Dim lvFileTypesLoaded As Boolean = False
    Dim ClearAllPath As String = String.Empty

    Dim iToolTipDuration As Integer = 0

    Private scheduleToolTip As New System.Windows.Forms.ToolTip
    Private StepToolTip_1 As New System.Windows.Forms.ToolTip
    Private StepToolTip_2 As New System.Windows.Forms.ToolTip
    Private StepToolTip_3 As New System.Windows.Forms.ToolTip

    Dim bInitLoaded As Boolean = False
    Dim bPredefinedSetLoaded As Boolean = False
    Dim bCultureLoaded As Boolean = False
    Dim bBackupSetLoaded As Boolean = False
    Dim bFileSetLoaded As Boolean = False
    Dim bTempPathLoaded As Boolean = False
    Dim bBSLoaded As Boolean = False
    ''' <summary>
    ''' This flag starts True, while the other load flags above start False.
    ''' </summary>
    Dim bCmbBSName_Loading As Boolean = True

#End Region

    ''' <summary>
    ''' InitializeComponent creates the designer controls, so any code that touches them must run
    ''' after this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only when disposing is True, meaning Dispose was called
        ' explicitly rather than from the finalizer. MyBase.Dispose then runs in both cases.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
