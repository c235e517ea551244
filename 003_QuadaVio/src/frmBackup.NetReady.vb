' Supports the backup form's NETReady option and the attempt-window setting. It fills drop-downs
' with localized text read from an INI file through GetLanguageValues. It switches the schedule
' controls on and off as the NETReady radio button changes. It scans the stored schedules so that
' only one backup set is marked NETReady. It also publishes the client lock flags to the shared
' clsProperty fields.
#Region "Imports"

Imports RBSysLibNet82.Delegates
Imports System.Threading
Imports System.IO.IsolatedStorage
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Text
Imports System.ComponentModel

#End Region

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form


#Region "Scope"

#End Region

#Region " Windows Forms Designer generated code "

    Public Delegate Sub Init2CompletedEventHandler(ByVal bCompleted As Boolean)
    Public Delegate Sub InitCompletedEventHandler()
    Public Delegate Sub ThreadStart()

#Region "Vars"

#End Region

#End Region

#Region "Setup Steps-Methods"

    ''' <summary>
    ''' Errors are swallowed here, and they are logged only when clsProperty.DLog is "True" or
    ''' "DEV-SI".
    ''' </summary>
    Private Sub BindAttemptWindow()

        Try
            rm = New System.Resources.ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly())
            Dim AttemptWindow As Microsoft.Win32.RegistryKey
            AttemptWindow = Nothing

            ' Opening the regkey in write mode.
            AttemptWindow = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings", True)
            Dim i As Integer
            ddlAttemptWindow.Items.Clear()
            ' The loop counts down, so index 0 is "23 Hour", index 22 is "1 Hour", and the
            ' Unlimited entry added afterwards lands at index 23.
            For i = 23 To 1 Step -1
                Dim val As String = i.ToString & " " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "ddlAttemptHour", "Hour")
                ddlAttemptWindow.Items.Add(val)
            Next
            ddlAttemptWindow.Items.Add(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "ddlUnlimited", "Unlimited"))
        Catch ex As Exception
            If QuadaVio.clsProperty.DLog = "True" Or QuadaVio.clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(DateTime.Now.ToString(), QuadaVio.clsProperty.ProductVersion, "DEV-LOG : Error in BindAttemptWindow() method :: " & ex.Message)
            End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' A new INI reader is created on every call, and DefaultValue is passed through; each caller
    ''' here supplies the English text for it.
    ''' </summary>
    Public Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Return New clsINIReadWrite().INIRead(FilePath, Section, Key, DefaultValue)
    End Function

    ''' <summary>
    ''' When the form is not loading and NETReady is chosen, the other schedule choices are cleared
    ''' and disabled, and only the finish panel stays usable. In every other case the start time,
    ''' attempt window and account controls are re-enabled, and the finish state is recomputed from
    ''' validateForms.
    ''' </summary>
    Private Sub rbNetReady_CheckedChanged(sender As Object, e As EventArgs) Handles rbNetReady.CheckedChanged
        If LoadingSet = False And rbNetReady.Checked = True Then
            UncheckAll(False)
            DisableAll(False, 1)
            ddlStartTime.Enabled = False
            ddlAttemptWindow.Enabled = False
            gbWinAccount.Enabled = False
            pnlFinish.Enabled = True
        Else
            ddlStartTime.Enabled = True
            ddlAttemptWindow.Enabled = True
            gbWinAccount.Enabled = True
            clsBackup.bFinish = validateForms()
            enableFinish()
        End If

        ' This guarantees an action is selected, with index 0 ("Prompt User") as the default.
        If cmbNetReadyAction.SelectedIndex = -1 Then
            cmbNetReadyAction.SelectedIndex = 0
        End If

        If rbNetReady.Checked = True Then
            ' If another set already holds NETReady, the user is warned and populateSchedule runs,
            ' and the action controls keep their current visibility.
            If CheckNETReadyExists() = True Then
                MsgBox(sNETReadyWarning, MsgBoxStyle.OkOnly, GetLanguageValues(strLangPath.ToString, "SimpleInterface", "NETReadyWarining", "NETReady Warning"))
                populateSchedule()
            Else
                lblNetReadyAction.Visible = True
                cmbNetReadyAction.Visible = True
            End If
        Else
            lblNetReadyAction.Visible = False
            cmbNetReadyAction.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The function returns True on the first schedule row whose Frequency is 5 and whose Name
    ''' differs from cmbBSName.Text. It also builds sNETReadyWarning naming that set. Rows with a
    ''' null Frequency are skipped, and a row for the set being edited never triggers the warning.
    ''' If an exception occurs, it returns False.
    ''' </summary>
    Private Function CheckNETReadyExists() As Boolean
        Dim bReturn As Boolean
        Try
            bReturn = False
            Dim iFrequency As Integer
            Dim rd As IDataReader
            Dim sSetName As String
            rd = RDAL.LoadScheduleValues()
            Do While rd.Read = True
                If Not IsDBNull(rd("Frequency")) Then
                    iFrequency = CInt(rd("Frequency"))
                    sSetName = CStr(rd("Name"))
                    If iFrequency = 5 And Not sSetName = cmbBSName.Text Then
                        bReturn = True
                        sNETReadyWarning = GetLanguageValues(strLangPath.ToString, "SimpleInterface", "NETReadyWarining1", "There is an existing backup set already marked as NETReady") & " - " & sSetName & ". " & GetLanguageValues(strLangPath.ToString, "SimpleInterface", "NETReadyWarining2", "You cannot have more than one set with this feature.")
                        Exit Do
                    End If
                End If
            Loop
            rd.Close()
            rd.Dispose()
            RDAL.CloseConnection()
            Return bReturn
        Catch ex As Exception
            Return bReturn
        End Try
    End Function

    ''' <summary>
    ''' The order of these items matters to the rest of the form: index 0 is Prompt User and index 1
    ''' is Auto Begin when Connected.
    ''' </summary>
    Private Sub BindNetReadyAction()
        cmbNetReadyAction.Items.Clear()
        cmbNetReadyAction.Items.Add(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "cmbNetReadyAction1", "Prompt User"))
        cmbNetReadyAction.Items.Add(GetLanguageValues(strLangPath.ToString, "SimpleInterface", "cmbNetReadyAction2", "Auto Begin when Connected"))
    End Sub

#End Region

    ''' <summary>
    ''' The lock string is read, and clsProperty.noLOCK is set only when it is exactly twenty-five
    ''' "0" characters. The string's ASCII bytes are stored in arrayLock. The character at position
    ''' sPosition is then tested: byte 48 (ASCII "0") means unlocked. For example, with "01000..."
    ''' and sPosition "1", the byte is 49, so NETReadyLOCK becomes True and the function returns
    ''' "True". Any exception, such as a non-numeric or out-of-range position, returns "False"
    ''' without touching NETReadyLOCK.
    ''' </summary>
    Public Function getLocksStatus(ByVal sPosition As String) As String
        Dim returnValue As String = ""
        Try
            returnValue = RDAL.ReadClientLocks
            If returnValue = "0000000000000000000000000" Then
                QuadaVio.clsProperty.noLOCK = True
            Else
                QuadaVio.clsProperty.noLOCK = False
            End If

            Dim objEncoder As New System.Text.ASCIIEncoding()
            QuadaVio.clsProperty.arrayLock = objEncoder.GetBytes(returnValue)

            If QuadaVio.clsProperty.arrayLock(Convert.ToInt32(sPosition)) = 48 Then
                QuadaVio.clsProperty.NETReadyLOCK = False
                Return CStr(False)
            Else
                QuadaVio.clsProperty.NETReadyLOCK = True
                Return CStr(True)
            End If

        Catch ex As Exception
            Return CStr(False)
        End Try
    End Function


End Class
