' Wraps VMware Workstation operations from Vestris.VMWareLib: listing running machines, taking
' snapshots, cloning a fresh snapshot into a folder, and reading or rewriting .vmx settings files.
' A backup runs CreateSnapShot, then a background thread, then FullSnapshotClone, then
' EditvmxFile, and publishes its state through VMStatus, VMProgress and VMError for a caller to
' poll. The listing methods rebuild the shared DataTable dt through DynamicDataTable and return
' the shared arrMachines array. Errors are caught inside each public method, kept in strLastErrMsg
' and appended to the log by WriteLog, so callers see a False, empty or default result rather than
' an exception.
Imports System.Data
Imports System.Reflection
Imports Vestris.VMWareLib

Public Class vmwaretasks
    ''' <summary>
    ''' Host connection shared by the two listing methods; the snapshot, restore and clone methods
    ''' each create and dispose their own host instead.
    ''' </summary>
    Private virtualHost As New VMWareVirtualHost
    ''' <summary>
    ''' Log file name used by WriteLog; being relative, it resolves against the process's current
    ''' directory, not against strLogFile.
    ''' </summary>
    Public strLog As String = "VMBackup.Log"
    Private strLastErrMsg As String
    Private strSessionLog As String = ""
    Public strLogFile As String = System.AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Declared as Object, so calls on it such as Rows.Add and Columns.Add are late-bound; it is
    ''' replaced by a new table on each listing call.
    ''' </summary>
    Private dt As Object = New DataTable
    Private objDT As New DataTable
    ''' <summary>
    ''' Result array of the listing methods; it keeps its previous contents if a call fails before
    ''' it is resized.
    ''' </summary>
    Private arrMachines() As String
    ''' <summary>
    ''' VMStatus, VMError and VMProgress are written by FullSnapshotClone on the backup thread and
    ''' read by whoever polls them.
    ''' </summary>
    Private strVMStatus As String = "Ready"
    Private strVMError As String = ""
    Private intVMProgress As Integer = 0
    Private BackupThread As System.Threading.Thread
    ''' <summary>
    ''' VMware Workstation registry key, checked first; the Wow6432Node key below is the fallback.
    ''' </summary>
    Private Const REG_CLIENT_SETTINGS As String = "Software\VMware, Inc.\VMware Workstation"
    Private Const REG_CLIENT_SETTINGS_64 As String = "Software\Wow6432Node\VMware, Inc.\VMware Workstation"
    Property SessionLog() As String
        Get
            Return strSessionLog
        End Get
        Set(ByVal Value As String)
            strSessionLog = Value
        End Set
    End Property
    ''' <summary>
    ''' Ensures a trailing backslash, e.g. "C:\VMs" becomes "C:\VMs\" while "C:\VMs\" is returned
    ''' unchanged; an empty string becomes "\".
    ''' </summary>
    Public Function AppendBS(ByVal strA As String) As String
        On Error Resume Next
        If Right(strA, 1) <> "\" Then
            AppendBS = strA + "\"
        Else
            AppendBS = strA
        End If
    End Function
    ''' <summary>
    ''' Prefixes the message with the current date and time and appends it as one line, creating the
    ''' file first if needed; every error is swallowed so logging can never raise into the caller's
    ''' own catch block.
    ''' </summary>
    Public Sub WriteLog(ByVal strMessage As String)
        Try
            If strLog IsNot Nothing Then
                If Not System.IO.File.Exists(strLog) Then
                    Dim newVMBackupLog As System.IO.FileStream
                    newVMBackupLog = System.IO.File.Create(strLog)
                    newVMBackupLog.Close()
                End If
                strMessage = System.DateTime.Now.ToString & " " & strMessage
                Dim sw As System.IO.StreamWriter
                sw = New System.IO.StreamWriter(strLog, True)
                sw.WriteLine(strMessage)
                sw.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Connects through the shared host, records ID, path, running flag and memory size for each
    ''' running machine in dt, then copies the path column into arrMachines.
    ''' </summary>
    Public Function GetRunningVirtualMachines() As String()
        Dim Path As String = String.Empty
        Dim isRunning As Boolean = False
        Dim Memory As String = String.Empty
        Dim virtualMachine As VMWareVirtualMachine
        dt = Nothing
        dt = New DataTable
        If Not dt Is Nothing Then
            ' The columns must exist before any row is added, because Rows.Add maps its arguments
            ' to columns by position.
            DynamicDataTable()
        End If
        Try
            virtualHost.ConnectToVMWareWorkstation()
            Dim i As Integer = 0
            For Each virtualMachine In virtualHost.RunningVirtualMachines
                Path = virtualMachine.PathName
                isRunning = virtualMachine.IsRunning
                Memory = virtualMachine.MemorySize
                ' IDs are 1-based: the third machine found gets ID 3.
                dt.Rows.Add(i + 1, Path, isRunning, Memory)
                i += 1
            Next
            virtualHost.Disconnect()
            ' Sizes the array to the row count; with no running machines this is ReDim
            ' arrMachines(-1), an empty array.
            ReDim arrMachines(dt.Rows.Count - 1)
            If Not dt Is Nothing And dt.Rows.Count > 0 Then
                ' x runs from -1 and every index adds 1, so rows 0 to Count-1 are all copied;
                ' column 1 is PathName.
                For x As Integer = -1 To (dt.Rows.Count - 2)
                    arrMachines(x + 1) = dt.Rows(x + 1).ItemArray(1).ToString
                Next
            End If
        Catch x As Exception
            strLastErrMsg = x.Message & " in GetRunningVirtualMachines()"
            WriteLog(strLastErrMsg)
        End Try
        Return arrMachines
    End Function
    ''' <summary>
    ''' Takes one snapshot of the machine at strPathName on a private host connection; True means no
    ''' exception was raised on the way.
    ''' </summary>
    Public Function BackupVirtualMachines(ByVal strPathName As String) As Boolean
        Try
            Using virtualHost As New VMWareVirtualHost()
                virtualHost.ConnectToVMWareWorkstation()
                Using virtualMachine As VMWareVirtualMachine = virtualHost.Open(strPathName)
                    ' The snapshot name is a fixed prefix plus the current date and time, so each
                    ' call produces a new name.
                    Dim strName As String = "ObraVik_" & System.DateTime.Now.ToString
                    Dim strDescription As String = strName
                    virtualMachine.Snapshots.CreateSnapshot(strName, strDescription, 1, 120)
                    ' Disconnects inside both Using blocks, before the machine and host are
                    ' disposed.
                    virtualHost.Disconnect()
                End Using
            End Using
            Return True
        Catch x As Exception
            strLastErrMsg = x.Message & " in BackupVirtualMachines()"
            WriteLog(strLastErrMsg)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens the machine and looks up a snapshot by a fixed name, disposing it right away; True
    ''' means the open and lookup raised no exception.
    ''' </summary>
    Public Function RestoreVirtualMachines(ByVal strPathName As String) As Boolean
        Try
            Using virtualHost As VMWareVirtualHost = New VMWareVirtualHost()
                virtualHost.ConnectToVMWareWorkstation()
                Using virtualMachine As VMWareVirtualMachine = virtualHost.Open(strPathName)
                    Dim snapShotName As String = "Alex Test Snapshot"
                    Using snapShot As VMWareSnapshot = virtualMachine.Snapshots.GetNamedSnapshot(snapShotName)
                    End Using
                End Using
                virtualHost.Disconnect()
            End Using
            Return True
        Catch x As Exception
            strLastErrMsg = x.Message & " in RestoreVirtualMachines()"
            WriteLog(strLastErrMsg)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds the four columns ID, PathName, Running and MemSize to dt in the same order the listing
    ''' methods pass values to Rows.Add.
    ''' </summary>
    Private Sub DynamicDataTable()
        Dim ID As New DataColumn("ID", GetType(Integer))
        Dim PathName As New DataColumn("PathName", GetType(String))
        Dim chkRunning As New DataColumn("Running", GetType(Boolean))
        Dim intMemSize As New DataColumn("MemSize", GetType(Integer))
        dt.Columns.Add(ID)
        dt.Columns.Add(PathName)
        dt.Columns.Add(chkRunning)
        dt.Columns.Add(intMemSize)
    End Sub
    ''' <summary>
    ''' Builds the column set from the public properties of the first record's runtime type, then
    ''' adds one row per record; a Nothing or empty list gives a table with no columns.
    ''' </summary>
    Public Function IEnumerableToDataTable(Of T)(varlist As IEnumerable(Of T)) As DataTable
        ' With On Error Resume Next any failing statement is skipped and the loop continues, so a
        ' bad value leaves that cell or row incomplete instead of ending the call.
        On Error Resume Next
        Dim dtReturn As New DataTable()
        Dim oPropertyInfo() As PropertyInfo = Nothing
        If varlist Is Nothing Then Return dtReturn
        Dim newRow As DataRow = Nothing
        For Each rec As T In varlist
            If oPropertyInfo Is Nothing Then
                oPropertyInfo = rec.GetType().GetProperties()
                For Each pi As PropertyInfo In oPropertyInfo
                    Dim ColType As Type = pi.PropertyType
                    ' DataColumn cannot hold Nullable(Of X), so the column is typed as X and null
                    ' values are stored as DBNull.Value below.
                    If (ColType.IsGenericType) AndAlso (ColType.GetGenericTypeDefinition() Is GetType(Nullable(Of ))) Then
                        ColType = ColType.GetGenericArguments()(0)
                    End If
                    dtReturn.Columns.Add(New DataColumn(pi.Name, ColType))
                Next
            End If
            newRow = dtReturn.NewRow()
            For Each pi As PropertyInfo In oPropertyInfo
                newRow(pi.Name) = If(pi.GetValue(rec, Nothing) Is Nothing, DBNull.Value, pi.GetValue(rec, Nothing))
            Next
            dtReturn.Rows.Add(newRow)
        Next
        Return dtReturn
    End Function
    ''' <summary>
    ''' Returns the whole-number-and-first-decimal part of ProductVersion when it is 8 or more, e.g.
    ''' "12.5.9" becomes "12.5", while "7.1.4" gives "0"; a missing value or any error gives "".
    ''' </summary>
    Public Function VMWareVersion() As String
        Dim rk, lrk As Microsoft.Win32.RegistryKey
        Try
            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG_CLIENT_SETTINGS, False)
            If rk Is Nothing Then
                lrk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG_CLIENT_SETTINGS_64, False)
                If lrk Is Nothing Then
                    VMWareVersion = ""
                Else
                    VMWareVersion = lrk.GetValue("ProductVersion").ToString
                End If
            Else
                ' A key with no ProductVersion value makes GetValue return Nothing, so ToString
                ' throws and the catch returns "".
                VMWareVersion = rk.GetValue("ProductVersion").ToString
            End If
            If VMWareVersion <> "" Then
                ' Val reads leading digits and the first decimal point only, stopping at the
                ' second dot.
                If Val(VMWareVersion) >= 8 Then
                    VMWareVersion = Val(VMWareVersion)
                Else
                    VMWareVersion = "0"
                End If
            Else
                ' Reached only with an empty string; Val("") is 0, so both registry keys missing
                ' yields "0".
                VMWareVersion = Val(VMWareVersion)
            End If

        Catch x As Exception
            VMWareVersion = ""
            strLastErrMsg = x.Message & " in VMWareVersion()"
            WriteLog(strLastErrMsg)
        End Try
    End Function
    ''' <summary>
    ''' Same registry lookup as VMWareVersion but chooses the key by ValueCount and returns the raw
    ''' version string; a missing key makes ValueCount throw, ending in the catch and an empty
    ''' result.
    ''' </summary>
    Public Function VMWareVersion_Old() As String
        Dim rk, lrk As Microsoft.Win32.RegistryKey
        Try
            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG_CLIENT_SETTINGS, False)
            If rk.ValueCount = 0 Then
                lrk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(REG_CLIENT_SETTINGS_64, False)
                If lrk.ValueCount = 0 Then
                    VMWareVersion_Old = ""
                Else
                    VMWareVersion_Old = lrk.GetValue("ProductVersion").ToString
                End If
            Else
                VMWareVersion_Old = rk.GetValue("ProductVersion").ToString
            End If
        Catch x As Exception
            VMWareVersion_Old = ""
            strLastErrMsg = x.Message & " in VMWareVersion()"
            WriteLog(strLastErrMsg)
        End Try
    End Function
    ''' <summary>
    ''' Snapshots the machine, clones that snapshot in full into strClonePath under the source's
    ''' .vmx file name, then strips the clone prefix from the new .vmx; VMProgress moves 0, 10, 20,
    ''' 30, 40, 50, 90, 100, and any error sets status "Error", progress 0 and VMError.
    ''' </summary>
    Public Function FullSnapshotClone(ByVal strPathName As String, ByVal strClonePath As String) As Boolean
        Try
            VMStatus = "Started"
            VMProgress = 0
            Using virtualHost As New VMWareVirtualHost()
                virtualHost.ConnectToVMWareWorkstation()
                Using virtualMachine As VMWareVirtualMachine = virtualHost.Open(strPathName)
                    VMStatus = "Running"
                    VMProgress = 10

                    'Take the Snapshot
                    Dim strName As String = "ObraVik_" & System.DateTime.Now.ToString
                    Dim strDescription As String = strName
                    virtualMachine.Snapshots.CreateSnapshot(strName, strDescription, 1, 120)
                    VMStatus = "Running"
                    VMProgress = 20

                    'Create the Clone
                    System.IO.Directory.CreateDirectory(strClonePath)
                    VMStatus = "Running"
                    VMProgress = 30
                    Dim strCloneFileName As String = ""

                    ' "C:\VMs\Web\Web.vmx" gives "\Web.vmx" and then "Web.vmx"; a path with no
                    ' backslash, or one only at index 0, falls back to "Clone.vmx".
                    If strPathName.LastIndexOf("\") > 0 Then
                        strCloneFileName = strPathName.Substring(strPathName.LastIndexOf("\")).Replace("\", "")
                    Else
                        strCloneFileName = "Clone.vmx"
                    End If

                    Dim strClonePathFile As String = System.IO.Path.Combine(strClonePath, strCloneFileName)

                    VMStatus = "Running"
                    VMProgress = 40

                    Using snapShot As VMWareSnapshot = virtualMachine.Snapshots.GetNamedSnapshot(strName)
                        VMStatus = "Running"
                        VMProgress = 50
                        ' The clone is taken from the machine's current snapshot; snapShot, the
                        ' one just created by name, is disposed right after.
                        virtualMachine.Snapshots.GetCurrentSnapshot().Clone(VMWareVirtualMachineCloneType.Full, strClonePathFile, 1800)
                        snapShot.Dispose()
                        VMStatus = "Running"
                        VMProgress = 90
                    End Using
                    virtualHost.Disconnect()

                    ' Runs after Disconnect because it only rewrites the cloned .vmx file on disk.
                    EditvmxFile(strClonePathFile)
                End Using
            End Using

            VMStatus = "Completed"
            VMProgress = 100

            Return True
        Catch x As Exception
            strLastErrMsg = x.Message & " in FullSnapshotClone()"
            WriteLog(strLastErrMsg)
            VMStatus = "Error"
            VMProgress = 0
            VMError = strLastErrMsg
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Moves the .vmx to a GUID-named temp file, writes its text back to the original name with
    ''' every "Clone of " removed, then deletes the temp copy; if the file does not exist the reader
    ''' fails and the error is only logged.
    ''' </summary>
    Public Sub EditvmxFile(ByVal fileName As String)
        Try
            Dim strTempFile As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.Guid.NewGuid().ToString() + ".vmx")
            If System.IO.File.Exists(fileName) Then
                ' The move has to come first: the writer below opens in append mode, so writing
                ' over the original in place would add the text after the old contents.
                System.IO.File.Move(fileName, strTempFile)
            End If
            Dim sr As New System.IO.StreamReader(strTempFile)
            Dim _text As String = sr.ReadToEnd()
            Dim sw As New System.IO.StreamWriter(fileName, True)
            Using sw
                Dim strAltered As String = _text.Replace("Clone of ", "")
                sw.AutoFlush = True
                sw.Write(strAltered)
                sw.Close()
                sw.Dispose()
            End Using
            sr.Close()
            sr.Dispose()
            If System.IO.File.Exists(strTempFile) Then
                System.IO.File.Delete(strTempFile)
            End If
        Catch x As Exception
            strLastErrMsg = x.Message & " in EditvmxFile()"
            WriteLog(strLastErrMsg)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the value of the first line containing "displayName = " with every quote removed,
    ''' e.g. displayName = "Web Server" gives Web Server, and shows that value in a message box; no
    ''' match or an error gives "".
    ''' </summary>
    Public Function ReadvmxFile(ByVal fileName As String) As String
        Try
            ReadvmxFile = ""
            Dim list As New List(Of String)()
            Using sr As New System.IO.StreamReader(fileName)
                Dim _line As String
                _line = ""
                While ((_line IsNot Nothing))
                    _line = sr.ReadLine()
                    If (_line IsNot Nothing AndAlso _line.Contains("displayName = ")) Then
                        MsgBox(_line.Replace("displayName = ", ""))
                        ReadvmxFile = _line.Replace("displayName = ", "")
                        ReadvmxFile = ReadvmxFile.Replace("""", "")
                        Exit While
                    End If
                End While
                sr.Close()
            End Using
        Catch x As Exception
            strLastErrMsg = x.Message & " in ReadvmxFile()"
            WriteLog(strLastErrMsg)
            ReadvmxFile = ""
        End Try
    End Function
    Property VMStatus() As String
        Get
            Return strVMStatus
        End Get
        Set(ByVal Value As String)
            strVMStatus = Value
        End Set
    End Property
    Property VMError() As String
        Get
            Return strVMError
        End Get
        Set(ByVal Value As String)
            strVMError = Value
        End Set
    End Property
    Property VMProgress() As Integer
        Get
            Return intVMProgress
        End Get
        Set(ByVal Value As Integer)
            intVMProgress = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts FullSnapshotClone on a background thread and returns True once the thread starts,
    ''' long before the clone ends; progress and outcome come only from VMStatus, VMProgress and
    ''' VMError.
    ''' </summary>
    Public Function CreateSnapShot(ByVal strVMPath As String, ByVal strTempLocation As String) As Boolean
        Try
            BackupThread = New System.Threading.Thread(Sub() VMBackupThread(strVMPath, strTempLocation))
            ' A background thread does not keep the process alive, so exiting the application ends
            ' a clone in progress.
            BackupThread.IsBackground = True
            BackupThread.Start()
            Return True
        Catch ex As Exception
            strLastErrMsg = ex.Message & " in CreateSnapShot()"
            WriteLog(strLastErrMsg)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' FullSnapshotClone catches its own errors and reports them through VMStatus, so this catch
    ''' only sees errors raised outside it.
    ''' </summary>
    Private Function VMBackupThread(ByVal strVMPath As String, ByVal strTempLocation As String) As Boolean
        Try
            FullSnapshotClone(strVMPath, strTempLocation)
            Return True
        Catch x As Exception
            strLastErrMsg = x.Message & " in VMBackupThread()"
            WriteLog(strLastErrMsg)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Like ReadvmxFile without the message box, but reads a GUID-named temp copy of the .vmx
    ''' instead of the file itself; if the source is missing, no copy exists, the reader throws and
    ''' the result is "".
    ''' </summary>
    Public Function ReadvmxFileforRunningVirtualMachines(ByVal fileName As String) As String
        Try
            ReadvmxFileforRunningVirtualMachines = ""
            Dim strTempFile As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.Guid.NewGuid().ToString() + ".vmx")
            If System.IO.File.Exists(fileName) Then
                System.IO.File.Copy(fileName, strTempFile)
            End If
            Using sr As New System.IO.StreamReader(strTempFile)
                Dim _line As String
                _line = ""
                While ((_line IsNot Nothing))
                    _line = sr.ReadLine()
                    If (_line IsNot Nothing AndAlso _line.Contains("displayName = ")) Then
                        ReadvmxFileforRunningVirtualMachines = _line.Replace("displayName = ", "")
                        ReadvmxFileforRunningVirtualMachines = ReadvmxFileforRunningVirtualMachines.Replace("""", "")
                        Exit While
                    End If
                End While
                sr.Close()
            End Using
            If System.IO.File.Exists(strTempFile) Then
                System.IO.File.Delete(strTempFile)
            End If
        Catch x As Exception
            strLastErrMsg = x.Message & " in ReadvmxFileforRunningVirtualMachines()"
            WriteLog(strLastErrMsg)
            ReadvmxFileforRunningVirtualMachines = ""
        End Try
    End Function
    ''' <summary>
    ''' Same flow as GetRunningVirtualMachines, except the PathName column holds each machine's
    ''' display name read from its .vmx file, so the array contains names, not paths.
    ''' </summary>
    Public Function GetRunningVirtualMachinesDisplayName() As String()
        Dim Path As String = String.Empty
        Dim isRunning As Boolean = False
        Dim Memory As String = String.Empty
        Dim virtualMachine As VMWareVirtualMachine
        dt = Nothing
        dt = New DataTable
        If Not dt Is Nothing Then
            DynamicDataTable()
        End If
        Try
            virtualHost.ConnectToVMWareWorkstation()
            Dim i As Integer = 0
            For Each virtualMachine In virtualHost.RunningVirtualMachines
                Path = virtualMachine.PathName
                isRunning = virtualMachine.IsRunning
                Memory = virtualMachine.MemorySize
                ' A .vmx with no displayName line, or one that cannot be read, adds a row with an
                ' empty name rather than failing the whole listing.
                dt.Rows.Add(i + 1, ReadvmxFileforRunningVirtualMachines(Path), isRunning, Memory)
                i += 1
            Next
            virtualHost.Disconnect()
            ReDim arrMachines(dt.Rows.Count - 1)
            If Not dt Is Nothing And dt.Rows.Count > 0 Then
                For x As Integer = -1 To (dt.Rows.Count - 2)
                    arrMachines(x + 1) = dt.Rows(x + 1).ItemArray(1).ToString
                Next
            End If
        Catch x As Exception
            strLastErrMsg = x.Message & " in GetRunningVirtualMachinesDisplayName()"
            WriteLog(strLastErrMsg)
        End Try
        Return arrMachines
    End Function
    ''' <summary>
    ''' Appends the current DateTime ticks as a folder name, e.g. "D:\Temp" becomes "D:\Temp\" plus
    ''' the tick count, giving a new name on each call; on an error the suffix "000001" is used
    ''' instead.
    ''' </summary>
    Public Function GeneratePath(ByVal VMTempPath As String) As String
        GeneratePath = ""
        Try
            GeneratePath = AppendBS(VMTempPath) & System.DateTime.Now.Ticks.ToString
        Catch ex As Exception
            GeneratePath = AppendBS(VMTempPath) & "000001"
        End Try
    End Function
End Class
