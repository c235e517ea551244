' Declares the state of a backup form as one part of a partial class. It holds the designer
' controls, folder paths, icon indices, worker thread handles, tables and plugin collections,
' native entry points for managing scheduled tasks by name and for reading the computer name, two
' shared fields and two public events. This part contains declarations only and no logic. Every
' Schedule.dll entry point takes the task name as its first argument, so that string identifies
' one task across the create, configure, trigger, user and delete calls.
#Region " Imports "
Imports Spinner
Imports rbSpinProgress
Imports LogicNP.FolderViewControl
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Management
Imports Rb
Imports Microsoft.Win32
#End Region

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

#Region " Controls, Constants & Variables "

#Region " Controls "

    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlNext As System.Windows.Forms.Panel
    Friend WithEvents lblNext As System.Windows.Forms.Label
    Friend WithEvents pnlBack As System.Windows.Forms.Panel
    Friend WithEvents lblBack As System.Windows.Forms.Label
    Friend WithEvents pnlFinish As System.Windows.Forms.Panel
    Friend WithEvents lblFinish As System.Windows.Forms.Label
    Friend WithEvents pnlCancel As System.Windows.Forms.Panel
    Friend WithEvents lblCancel As System.Windows.Forms.Label
    Friend WithEvents timerToolTip As System.Windows.Forms.Timer
    Friend WithEvents lblBTypeMsg As System.Windows.Forms.Label
    Friend WithEvents lblStartTime24Hour As System.Windows.Forms.Label
    Friend WithEvents rbNetReady As System.Windows.Forms.RadioButton
    Friend WithEvents cmbNetReadyAction As System.Windows.Forms.ComboBox
    Friend WithEvents lblNetReadyAction As System.Windows.Forms.Label
    Friend WithEvents chksuspend As System.Windows.Forms.CheckBox

#End Region

#Region " Variables "

    Private intStep As Int32

    Private rm As Resources.ResourceManager

    Private includeIconIndex As Int32
    Private excludeIconIndex As Int32
    Private folderIconIndex As Int32
    Private strDesktopPath As String
    Private strMyDocPath As String
    Private strMyPicturePath As String
    Private strMyMediaPath As String
    Private strOutlookPath As String
    Private strOutlookExpPath As String
    Private strRegistryPath As String
    Private strFavoritesPath As String
    Private strFontPath As String
    Private strPluginsPath As String
    Private strSystemStatePath As String
    Private strActiveDirPath As String

    Private customIconIndex As Int32
    Private FInfo As IO.DirectoryInfo
    ''' <summary>
    ''' Both fields are declared on one line and share the Int32 type, so each starts at 0 until
    ''' assigned.
    ''' </summary>
    Private iIconIndex, eIconIndex As Int32
    Private intASIndex As Int32
    Private fIcon As Icon
    Private root As Microsoft.Win32.RegistryKey
    ''' <summary>
    ''' Each background job has its own Thread field, so one job can be checked or replaced without
    ''' affecting the others; every field is Nothing until a thread is assigned.
    ''' </summary>
    Private threadPanel As Thread
    Private threadCulture As Thread
    Private threadSourcePath As Thread
    Private threadRegFile As Thread
    Private threadFileSet As Thread
    Private threadBackupSet As Thread
    Private threadClearForms As Thread
    Private threadIconIndex As Thread
    Private threadSetIcons As Thread
    ''' <summary>
    ''' Typed as the base Array class, so the element type is not fixed at compile time and each
    ''' element read comes back as Object.
    ''' </summary>
    Private arrRegFileType As Array
    Private arrBackupSet As String()
    Private sBackupSet As String

    Private sFileTypesIncluded, sFileTypesExcluded As String
    Private ArchivePath As String
    Private bArchive As Boolean

    Private SetNamesTable As DataTable
    Private mcolPlugIns As Collection
    Private cPluginHandler As PluginHandler
    Private colPlugs As Collection

    ''' <summary>
    ''' Declared without a size, so it stays Nothing until it is dimensioned or assigned.
    ''' </summary>
    Private thEstimate() As Thread
#End Region

#End Region
    ''' <summary>
    ''' Because a Declare without Ansi or Unicode defaults to Ansi, each ByVal String argument here
    ''' and in the Schedule.dll declarations below is passed as an ANSI character pointer.
    ''' </summary>
    Private Declare Function createTask Lib "Schedule.dll" Alias "CreateTask" _
  (ByVal TaskName As String) As Int32

    Private Declare Function deleteTask Lib "Schedule.dll" Alias "DeleteTask" _
  (ByVal TaskName As String) As Int32

    Private Declare Function ApplicationName Lib "Schedule.dll" _
  (ByVal TaskName As String, ByVal Name As String) As Int32

    Private Declare Function ApplicationParameter Lib "Schedule.dll" _
  (ByVal TaskName As String, ByVal Parameter As String) As Int32

    Private Declare Function SetScheduleFlags Lib "Schedule.dll" _
  (ByVal TaskName As String, ByVal strFlags As String) As Int32

    Private Declare Function TaskStatus Lib "Schedule.dll" _
  (ByVal TaskName As String) As Int32

    ''' <summary>
    ''' The schedule is given as an hour and minute, frequency, day and week selections as strings,
    ''' and a start date as year, month and day integers.
    ''' </summary>
    Private Declare Function CreateTrigger Lib "Schedule.dll" _
  (ByVal TaskName As String, ByVal intHour As Int32, ByVal intMin _
  As Int32, ByVal strFreq As String, ByVal strDays As String, _
  ByVal strWeeks As String, ByVal intYear As Int32, ByVal _
  intMonth As Int32, ByVal intDate As Int32) As Int32

    Private Declare Function DeleteTrigger Lib "Schedule.dll" _
  (ByVal TaskName As String) As Int32

    Private Declare Function ChangeUser Lib "Schedule.dll" _
  (ByVal TaskName As String, ByVal UserName As String, _
  ByVal Password As String, ByVal iType As Int32) As Int32

    ''' <summary>
    ''' lpBuffer must already hold at least nSize characters; on success nSize is overwritten with
    ''' the number copied, excluding the terminator. For example, with a 16-character buffer and a
    ''' name of PC01, nSize comes back as 4, so the name is the first 4 characters.
    ''' </summary>
    Private Declare Function GetComputerName Lib "kernel32" Alias _
"GetComputerNameA" (ByVal lpBuffer As String, _
ByRef nSize As Int32) As Int32

    ''' <summary>
    ''' The string is passed as a raw Int32 address, and the result counts UTF-16 characters rather
    ''' than bytes.
    ''' </summary>
    Private Declare Function lstrlenW Lib "kernel32" _
  (ByVal lpString As Int32) As Int32

#Region " Global "

    ''' <summary>
    ''' Shared fields hold one value for all instances of the form, not one value for each instance.
    ''' </summary>
    Public Shared LoadingSet As Boolean
    Public Shared glngDisplaySetID As Integer
    Public strTaskUser As String
    Public strTaskPass As String
    Public strFlags As String
    Public fAdvanced As QuadaVio.frmAdvanced
    Public arDrives() As String
    Public strLangPath As String

#End Region

    ''' <summary>
    ''' This is the buffer size for GetComputerName: the longest name plus one character for the
    ''' terminator.
    ''' </summary>
    Public Const MAX_COMPUTERNAME As Int32 = 16
    Public Const BMR_SET_NAME As String = "Full Image Backup"

    '****************************************************************
    Private dtClearedItems As DataTable
    Private objSender As Object

    '***For Bit tool tip messages
    Private bStartBS As Boolean

    Private SystemToolTip As String
    Private StepOneToolTip As String
    Private StepTwoToolTip As String
    Private StepThreeToolTip As String

    Private sNETReadyWarning As String

#Region "Public Events"

    Public Event InitCompleted As InitCompletedEventHandler
    Public Event Init2Completed As Init2CompletedEventHandler

#End Region

End Class
