' Wraps a native scheduling library so the program can create and configure scheduled tasks and
' read their status. Every task name sent to the native side gets an "rb-" prefix here, so callers
' pass the bare name. CreateWindowsTask drives the sequence: TaskCreation makes or verifies the
' task, then the executable from ApplicationExe, a "run" parameter, the schedule flags and the
' account are applied in that order. Failures are written through one shared log object, not
' returned to the caller.
Imports System.Runtime.InteropServices
Imports RBSysLibNet82.RBSysLibUtils
Imports rbCustomFunctionsNET20


Namespace QuadaVio
    Public Class TaskScheduler
        ''' <summary>
        ''' The native entry points below take strings by reference as VB-style strings, so the
        ''' native side can rewrite them. Callers treat a result of 0 as success; createTask is the
        ''' exception, handled in TaskCreation.
        ''' </summary>
        <DllImport("Schedule.dll", EntryPoint:="CreateTask", CharSet:=CharSet.Ansi, SetLastError:=True, _
               ExactSpelling:=True)> _
        Public Shared Function createTask(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef TaskName As String) As Integer
        End Function
        <DllImport("Schedule.dll", EntryPoint:="ApplicationName", CharSet:=CharSet.Ansi, SetLastError:=True, _
               ExactSpelling:=True)> _
        Public Shared Function ApplicationName(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef TaskName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Name As String) As Integer
        End Function
        <DllImport("Schedule.dll", EntryPoint:="ApplicationParameter", CharSet:=CharSet.Ansi, SetLastError:=True, _
               ExactSpelling:=True)> _
        Public Shared Function ApplicationParameter(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef TaskName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Parameter As String) As Integer
        End Function
        <DllImport("Schedule.dll", EntryPoint:="SetScheduleFlags", CharSet:=CharSet.Ansi, SetLastError:=True, _
               ExactSpelling:=True)> _
        Public Shared Function SetScheduleFlags(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef TaskName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef strFlags As String) As Integer
        End Function
        <DllImport("Schedule.dll", EntryPoint:="ChangeUser", CharSet:=CharSet.Ansi, SetLastError:=True, _
               ExactSpelling:=True)> _
        Public Shared Function ChangeUser(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef TaskName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef UserName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Password As String, ByVal iType As Integer) As Integer
        End Function
        ''' <summary>
        ''' Returns a raw status code that getTaskStatus translates into text and normalises.
        ''' </summary>
        <DllImport("Schedule.dll", EntryPoint:="TaskStatus", CharSet:=CharSet.Ansi, SetLastError:=True, _
               ExactSpelling:=True)> _
        Public Shared Function TaskStatus(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef TaskName As String) As Integer
        End Function
        ''' <summary>
        ''' Holds the executable path handed to ApplicationName in CreateWindowsTask; it is Nothing
        ''' until assigned, so set it before that call.
        ''' </summary>
        Dim _applicationExe As String
        Public Property ApplicationExe() As String
            Get
                Return _applicationExe
            End Get
            Set(ByVal Value As String)
                _applicationExe = Value
            End Set
        End Property
        ''' <summary>
        ''' One log writer per instance, used by every failure path in this class.
        ''' </summary>
        Dim cLog As New ClientLog
        ''' <summary>
        ''' Adds the "rb-" prefix, stores the raw native code in itTaskStatus and returns readable
        ''' text for codes 1 to 8. Any other code is rewritten to 1, so callers testing for 1 treat
        ''' it as a read failure: a native result of 9 leaves itTaskStatus = 1 and returns "Unknown
        ''' Status Flag".
        ''' </summary>
        Public Function getTaskStatus(ByVal strTask As String, ByRef itTaskStatus As Integer) As String
            getTaskStatus = ""
            itTaskStatus = TaskStatus("rb-" & strTask)
            If itTaskStatus = 1 Then
                getTaskStatus = "Error Reading Task Status"
            ElseIf itTaskStatus = 2 Then
                getTaskStatus = "Task Ready"
            ElseIf itTaskStatus = 3 Then
                getTaskStatus = "Task Running"
            ElseIf itTaskStatus = 4 Then
                getTaskStatus = "Task Disabled"
            ElseIf itTaskStatus = 5 Then
                getTaskStatus = "Task has not Run"
            ElseIf itTaskStatus = 6 Then
                getTaskStatus = "Task not Scheduled"
            ElseIf itTaskStatus = 7 Then
                getTaskStatus = "No More Schedules for this Task"
            ElseIf itTaskStatus = 8 Then
                getTaskStatus = "No Valid Triggers"
            Else
                itTaskStatus = 1
                getTaskStatus = "Unknown Status Flag"
            End If
        End Function
        ''' <summary>
        ''' Sets up task "rb-" + strTaskName. If setting the program fails, creation is retried with
        ''' intTaskStatus forced to 1 and the program is set again; a second failure is only logged.
        ''' Once the program is set, the parameter, flags and user steps all run even if one of them
        ''' fails, and each failure is only logged. Runtime errors jump to ErrorHandler, which logs
        ''' and returns.
        ''' </summary>
        Public Sub CreateWindowsTask(ByVal strTaskName As String, ByVal strUser As String, ByVal strPass As String, ByVal strFlags As String, Optional ByVal intTaskStatus As Integer = 0, Optional ByVal bSilent As Boolean = False)
            Const cFunctionName As String = "QuadaVio.TaskScheduler.CreateWindowsTask"
            Dim itResult As Integer
            Dim TaskName As String
            Dim Name As String
            'System error.
            On Error GoTo ErrorHandler
            Dim bSuccess As Boolean
            If TaskCreation("rb-" & strTaskName, intTaskStatus, bSilent) Then
                Name = ApplicationExe
                TaskName = "rb-" & strTaskName
                itResult = ApplicationName(TaskName, Name)
                If itResult = 0 Then
                    bSuccess = True
                ElseIf TaskCreation("rb-" & strTaskName, 1, bSilent) Then
                    TaskName = "rb-" & strTaskName
                    itResult = ApplicationName(TaskName, Name)
                    If itResult = 0 Then
                        bSuccess = True
                    Else
                        If bSilent Then
                            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & ": TaskName:rb-" & strTaskName & " " & Err.Description)
                        Else
                            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & ": TaskName:rb-" & strTaskName & " " & Err.Description)
                        End If
                    End If
                End If
                If bSuccess Then
                    'Now set the Parameter
                    Dim strParam As String
                    ' The parameter uses the bare name without the prefix, so strTaskName "Backup"
                    ' gives "run Backup".
                    strParam = "run " & strTaskName
                    ' Rebuilt before each native call because the previous ByRef call may have
                    ' written back into TaskName.
                    TaskName = "rb-" & strTaskName
                    itResult = ApplicationParameter(TaskName, strParam)
                    If itResult = 0 Then
                        bSuccess = True
                    Else
                        If bSilent Then
                            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & ": TaskName:rb-" & strTaskName & " " & Err.Description)
                        Else
                            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & ": TaskName:rb-" & strTaskName & " " & Err.Description)
                        End If
                    End If
                    'Now set the schedule flags
                    TaskName = "rb-" & strTaskName
                    itResult = SetScheduleFlags(TaskName, strFlags)
                    If itResult <> 0 Then
                        cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & ": TaskName:rb-" & strTaskName & " " & Err.Description)
                    End If
                    'Now set the User name, pass and type
                    If strUser = "" Or strPass = "" Then
                        ' If either credential is empty, fixed placeholder values are passed
                        ' instead of a partial pair. The name argument is an expression, so only a
                        ' temporary copy is passed by reference.
                        itResult = ChangeUser("rb-" & strTaskName, "P", "P", 0)
                    Else
                        itResult = ChangeUser("rb-" & strTaskName, strUser, strPass, 0)
                    End If
                    If itResult = 0 Then
                        bSuccess = True
                    Else
                        If bSilent Then
                            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & ": TaskName:rb-" & strTaskName & " " & Err.Description)
                        Else
                            cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & ": TaskName:rb-" & strTaskName & " " & Err.Description)
                        End If
                    End If
                End If

            End If
            Exit Sub
ErrorHandler:
            'System error in VB
            If bSilent Then
                cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & ": TaskName:rb-" & strTaskName & " " & Err.Description)
            Else
                cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & ": TaskName:rb-" & strTaskName & " " & Err.Description)
            End If
        End Sub
        ''' <summary>
        ''' Returns True when the task may be configured. Only intTaskStatus 0 or 1 calls
        ''' createTask; any other value skips creation and returns True. A createTask result of 1
        ''' triggers a status check, and only a status of 1 (read error or unknown code) counts as
        ''' failure. Every other createTask result counts as success. On an exception the result is
        ''' never assigned, so False is returned.
        ''' </summary>
        Public Function TaskCreation(ByVal strTaskName As String, Optional ByVal intTaskStatus As Integer = 0, Optional ByVal bSilent As Boolean = False) As Boolean
            Const cFunctionName As String = "QuadaVio.TaskScheduler.TaskCreation"
            Dim bSuccess As Boolean
            Dim itResult As Integer
            Dim itStatus As Integer
            Dim strTaskStatus As String
            Try
                bSuccess = False
                itStatus = 1 'Windows Failure
                If intTaskStatus = 0 Or intTaskStatus = 1 Then
                    itResult = createTask(strTaskName)
                    If itResult = 1 Then
                        ' strTaskName already carries "rb-", and getTaskStatus adds it again, so
                        ' Mid from position 4 strips three characters: "rb-Backup" becomes
                        ' "Backup", which is queried as "rb-Backup".
                        strTaskStatus = getTaskStatus(Mid(strTaskName, 4), itStatus)
                        If itStatus = 1 Then
                            If bSilent Then
                                cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & " : Error in creating Scheduled Task, Name: " & strTaskName)
                            Else
                                cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & " : Error in creating Scheduled Task, Name: " & strTaskName & " " & Err.Description)
                            End If
                        Else
                            'Continue with the event
                            bSuccess = True
                        End If
                    Else
                        bSuccess = True
                    End If
                Else
                    bSuccess = True
                End If
                TaskCreation = bSuccess
            Catch ex As Exception
                cLog.WriteLog(Date.Now.ToString(), clsProperty.ProductVersion, "[Failure] in Module: " & cFunctionName & " : " & ex.Message)
            End Try
        End Function
    End Class
End Namespace
