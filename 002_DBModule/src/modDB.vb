' Handles database work for a file backup run. On construction it reads connection settings from
' the machine registry, builds an Access or SQL Server connection string and opens one shared ADO
' connection. While files are scanned and backed up, it decides whether each file needs backing up
' and records catalog, long-path, patch, audit and exception rows. The set ID, extension and
' counter properties are read by AppendCatalog and UpdateCatalogPrepSize when they rewrite the
' BackupAudit row, so callers set them before those calls. Errors are not thrown: each method
' stores the message in LastError and appends it to the SessionLog file through WriteLog.
Imports System.IO
Imports Microsoft.Win32
Imports System.Threading

''' <summary>
''' Most methods use the shared connection and open it on demand through bDBOpen.
''' UpdateCatalogPrepSize and WriteException instead open and close their own connection on the same
''' connection string for each call.
''' </summary>
Public Class modDB
    Private DBPath As String
    Private bDBOpen As Boolean
    ''' <summary>
    ''' Built once by Initialize; OpenDB and the per-call connections all reuse it, so changing
    ''' settings needs a new instance.
    ''' </summary>
    Private connstring As String
    Private connstringtemp As String
    Private AppFolder As String
    Private strLastErrMsg As String
    ''' <summary>
    ''' Filters every catalog, audit, patch and filter query, and is written into new Catalog rows.
    ''' </summary>
    Private lngSetID As Long
    ''' <summary>
    ''' Together with the set ID, this picks the BackupAudit row to update, and it is stored on each
    ''' new Catalog row.
    ''' </summary>
    Private strExtension As String
    Private strSecureKey As String
    Private intEncryptMethod As Integer
    Private AccessConnectTemp As String
    Private mlngfilesSelected As Long
    Private mlngBytesSelected As Long
    Private mlngFilesPrepared As Long
    Private mlngFilesNotPrepared As Long
    Private mdblTotalBytesPrepared As Long
    Private TempDBPath As String
    ''' <summary>
    ''' Result of the most recent GetLastDBModifiedDateTime call, which sets it to False at the
    ''' start of every call.
    ''' </summary>
    Private bFileReadyForBackup As Boolean
    ''' <summary>
    ''' Set only when a file is judged not ready; a ready result leaves the previous reason in
    ''' place.
    ''' </summary>
    Private strSkipReason As String
    ''' <summary>
    ''' Path of the text file that WriteLog appends to; while it is unset, log writes fail and are
    ''' silently dropped.
    ''' </summary>
    Private strSessionLog As String
    Private strVersion As String

    '*************************
    'sqlserver
    Dim db As ADODB.Connection
    ''' <summary>
    ''' Root folder that getExPluginPath removes from Exchange file paths before reading their
    ''' folder segments.
    ''' </summary>
    Private strExchTempFolder As String
    ''' <summary>
    ''' 0 selects the Access ODBC connection string; any other value selects SQL Server through
    ''' SQLOLEDB.
    ''' </summary>
    Private intDBType As Integer
    Private sDBUser As String
    Private sDBPass As String
    Private sDBServer As String
    Private sDBDatabase As String

    Public Property ExchTempFolder() As String
        Get
            Return strExchTempFolder
        End Get
        Set(ByVal Value As String)
            strExchTempFolder = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting this only changes the flag and never opens or closes the connection; setting it to
    ''' True with no live connection makes OpenDB skip opening one.
    ''' </summary>
    Public Property IsDBOpen As Boolean
        Get
            Return bDBOpen
        End Get
        Set(value As Boolean)
            bDBOpen = value
        End Set
    End Property
    Public Property Version() As String
        Get
            Return strVersion
        End Get
        Set(ByVal Value As String)
            strVersion = Value
        End Set
    End Property
    Public Property SessionLog() As String
        Get
            Return strSessionLog
        End Get
        Set(ByVal Value As String)
            strSessionLog = Value
        End Set
    End Property
    Public Property SkipReason() As String
        Get
            Return strSkipReason
        End Get
        Set(ByVal Value As String)
            strSkipReason = Value
        End Set
    End Property

    ''' <summary>
    ''' Together with FilesPrepared and FilesNotPrepared, this value is copied into the BackupAudit
    ''' row by UpdateCatalogPrepSize.
    ''' </summary>
    Public Property TotalBytesPrepared() As Long
        Get
            Return mdblTotalBytesPrepared
        End Get
        Set(ByVal Value As Long)
            mdblTotalBytesPrepared = Value
        End Set
    End Property
    Public Property FilesPrepared() As Long
        Get
            Return mlngFilesPrepared
        End Get
        Set(ByVal Value As Long)
            mlngFilesPrepared = Value
        End Set
    End Property
    Public Property FilesNotPrepared() As Long
        Get
            Return mlngFilesNotPrepared
        End Get
        Set(ByVal Value As Long)
            mlngFilesNotPrepared = Value
        End Set
    End Property
    ''' <summary>
    ''' FilesSelected and BytesSelected are copied into the BackupAudit row by each AppendCatalog
    ''' call, so they should already hold the running totals.
    ''' </summary>
    Public Property FilesSelected() As Long
        Get
            Return mlngfilesSelected
        End Get
        Set(ByVal Value As Long)
            mlngfilesSelected = Value
        End Set
    End Property
    Public Property BytesSelected() As Long
        Get
            Return mlngBytesSelected
        End Get
        Set(ByVal Value As Long)
            mlngBytesSelected = Value
        End Set
    End Property
    Public Property strDBPath() As String
        Get
            Return DBPath
        End Get
        Set(ByVal Value As String)
            DBPath = Value
        End Set
    End Property

    Public Property Extension() As String
        Get
            Return strExtension
        End Get
        Set(ByVal Value As String)
            strExtension = Value
        End Set
    End Property

    Public Property LastError() As String
        Get
            Return strLastErrMsg
        End Get
        Set(ByVal Value As String)
            strLastErrMsg = Value
        End Set
    End Property
    ''' <summary>
    ''' Written into the Attributes column of each new Catalog row.
    ''' </summary>
    Public Property SecureKey() As String
        Get
            Return strSecureKey
        End Get
        Set(ByVal Value As String)
            strSecureKey = Value
        End Set
    End Property

    Public Property SetID() As Long
        Get
            Return lngSetID
        End Get
        Set(ByVal Value As Long)
            lngSetID = Value
        End Set
    End Property

    ''' <summary>
    ''' Written into each new Catalog row; UpdateCatalogPrepSize later overwrites that column with
    ''' its own argument.
    ''' </summary>
    Public Property EncryptMethod() As Integer
        Get
            Return intEncryptMethod
        End Get
        Set(ByVal Value As Integer)
            intEncryptMethod = Value
        End Set
    End Property
    Public Function OpenDB() As Boolean
        'opens a connction to the DB which will stay open during scan or backup;
        'Client DB may be used during backup; therefore, open connection and leave it open
        Try
            ' An open connection is reused as it is. A new one is created only when the flag is
            ' False. If opening fails, the function returns its default value, False.
            If Not bDBOpen Then
                db = New ADODB.Connection
                db.ConnectionString = connstring
                db.Open()
                bDBOpen = True
            End If
            Return bDBOpen
        Catch ex As Exception
            strLastErrMsg = ex.Message + " in OpenDB()"
            WriteLog(strLastErrMsg)
            bDBOpen = False
        End Try
    End Function
    ''' <summary>
    ''' The function result is never assigned, so callers get False; check IsDBOpen for the
    ''' connection state. If Initialize failed before creating the connection, Close raises an error
    ''' here, which is caught and logged.
    ''' </summary>
    Public Function CloseDB() As Boolean
        Try
            db.Close()
            bDBOpen = False
        Catch ex As Exception
            strLastErrMsg = ex.Message + " in CloseDB()"
            WriteLog(strLastErrMsg)
        End Try
    End Function
    'creates all connection string the application needs
    Public Function Initialize()
        'get client db location from registry
        Try
            ' Reads the 64-bit registry view first, then falls back to the Wow6432Node path used
            ' by 32-bit registrations on 64-bit Windows.
            Dim key As RegistryKey = Nothing
            key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\FennoVik, Inc.\\QuadaVio\\Settings", True)
            ' maybe it's 32 bit on 64 bit
            If key Is Nothing Then
                key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Wow6432Node\\FennoVik, Inc.\\QuadaVio\\Settings", True)
            End If

            ' A missing or non-numeric DBType value, or a missing key, ends up here and selects
            ' Access (0). With a missing key, the next GetValue call then fails and the outer
            ' handler logs it.
            Try
                intDBType = key.GetValue("DBType")
            Catch ex As Exception
                intDBType = 0
            End Try

            sDBDatabase = key.GetValue("DBName")
            sDBServer = key.GetValue("DBServer")
            sDBUser = key.GetValue("DBUser")
            sDBPass = key.GetValue("DBPass")
            AppFolder = key.GetValue("ClientDB")
            ' For example, a ClientDB value of "C:\Data" gives "C:\Data\backup.mdb"; AppendBS adds
            ' the backslash only when it is absent.
            DBPath = AppendBS(AppFolder) + "backup.mdb"

            If intDBType = 0 Then
                ' The Access driver locates backup.mdb through DefaultDir, so ClientDB must be the
                ' folder and not the file.
                connstring = "Driver={Microsoft Access Driver (*.mdb)};" + "Dbq=backup.mdb;" + "DefaultDir=" + AppFolder + ";Pwd=pwd;"
            Else
                ' An empty or missing DBUser value (Nothing compares equal to "") selects Windows
                ' integrated security; otherwise a SQL login with DBPass is used.
                If sDBUser = String.Empty Or sDBUser = "" Then
                    connstring = "Provider=SQLOLEDB;Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;"
                Else
                    connstring = "Provider=SQLOLEDB;Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";UserId=" + sDBUser + ";Password=" + sDBPass + ";"

                End If
            End If

            ' The constructor therefore leaves a live connection. If opening fails, bDBOpen stays
            ' False, and OpenDB can retry later with the same connection string.
            db = New ADODB.Connection
            db.ConnectionString = connstring
            db.Open()
            bDBOpen = True
        Catch ex As Exception
            strLastErrMsg = ex.Message + " in Initialize()"
            WriteLog(strLastErrMsg)
        End Try

    End Function

    ''' <summary>
    ''' Appends one Catalog row for sfn, then rewrites the BackupAudit selected totals, and then,
    ''' for patched files, inserts or updates the Patch row. lngPhase records which stage failed in
    ''' the logged message (0 file size, 1 catalog insert, 2 audit, 3 patch lookup, 4 patch insert).
    ''' </summary>
    Public Function AppendCatalog(ByVal sfn As String, ByVal sStoreFN As String, ByVal sSubFolder As String, ByVal modDate As Date, Optional ByVal strPlugname As String = "", Optional ByVal strDepFolder As String = "", Optional ByVal strBackupStamp As String = "", Optional ByVal sBasePatch As String = "", Optional ByVal lngPatchCount As Long = 0, Optional ByVal lngBaseRes As Long = 0, Optional ByVal lngPatchResult As Long = 0, Optional ByVal sPatchName As String = "", Optional ByVal strFullPFolder As String = "Full") As Boolean
        Dim lngPhase As Integer = 0
        Dim cmd As ADODB.Command
        Dim IFL As FileInfo
        Dim lngID As Integer
        Dim lFileSize As Long
        Dim rs, rsID As ADODB.Recordset
        Dim sQuery, strPath As String
        Dim strEPath As String
        Try
            ' A missing file makes Length raise an error, so no row is written and the error is
            ' logged with phase 0.
            IFL = New FileInfo(sfn)
            lFileSize = IFL.Length
            lngPhase = 1
            If bDBOpen = False Then OpenDB()
            cmd = New ADODB.Command
            rsID = New ADODB.Recordset
            rs = New ADODB.Recordset
            ' The whole table is opened with an optimistic lock only to use AddNew and Update,
            ' which insert exactly one row.
            sQuery = "SELECT * FROM Catalog"
            'insert record into the file catalog
            rs.Open(sQuery, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            rs.AddNew()
            With rs
                .Fields("DateStamp").Value = Now
                .Fields("SetNameID").Value = lngSetID
                .Fields("Extension").Value = strExtension
                If sSubFolder <> "" Then .Fields("SubFolder").Value = sSubFolder
                'save the path to the long path file and store the long path number in the database
                If Len(sfn) > 255 Then
                    ' Paths over 255 characters are stored in LongPaths and referenced by PathID.
                    ' FileName is left unset, and so is File unless the Exchange plugin fills it.
                    .Fields("LongPathID").Value = SaveLongPath(sfn)
                    If strPlugname = "Exchange Server" Then
                        strEPath = getExPluginPath(sfn)
                        .Fields("File").Value = strEPath
                    End If
                Else
                    ' Short paths get an explicit null LongPathID so the two storage forms can be
                    ' told apart.
                    .Fields("LongPathID").Value = DBNull.Value
                    'save the short path
                    .Fields("FileName").Value = sfn
                    If strPlugname = "Exchange Server" Then
                        strEPath = getExPluginPath(sfn)
                        .Fields("File").Value = strEPath
                    Else
                        ' The uppercased path is the form GetLastDBModifiedDateTime searches for
                        ' when it looks up the previous backup of a file.
                        .Fields("File").Value = UCase(sfn)
                    End If
                End If
                .Fields("StoreMethod").Value = 1 'set storage to local storage
                .Fields("StoreName").Value = sStoreFN 'path/server name
                .Fields("Attributes").Value = strSecureKey 'cyrpto key name
                .Fields("OrigSize").Value = lFileSize
                .Fields("PrepSize").Value = 0
                .Fields("EncryptMethod").Value = intEncryptMethod
                .Fields("Patch").Value = lngPatchResult
                '4 and greater is a patch
                '0-no patch capability, 1-no patch created yet, 2-that's a patched file, 3-error with patch name
                If lngPatchResult <> 0 And lngPatchResult <> 1 Then
                    ' For example, a result of 2 stores sPatchName, while results 0 and 1 store a
                    ' single space instead of a name.
                    .Fields("PatchName").Value = sPatchName
                Else
                    .Fields("PatchName").Value = " "
                End If
                .Fields("FullPFolder").Value = strFullPFolder
                ' Plugin fields are written only when a plugin name is given; ordinary files leave
                ' them at their column defaults.
                If strPlugname <> "" Then
                    .Fields("Plugin").Value = strPlugname
                    .Fields("DependentFolder").Value = strDepFolder
                    .Fields("DependentSN").Value = strBackupStamp 'backup stamp
                End If
                ' Stored in UTC. GetLastDBModifiedDateTime compares the file's UTC time against
                ' this first.
                .Fields("ModifiedDate").Value = modDate.ToUniversalTime
                'add the record
                .Update()
            End With
            lngPhase = 2
            ' Overwrites the counts rather than adding to them, using the current property values.
            ' Single quotes in the extension are doubled so that the literal stays valid.
            sQuery = "UPDATE BackupAudit SET BackupAudit.Selected = " & mlngfilesSelected & ", BackupAudit.SelectedBytes = " & mlngBytesSelected & " WHERE (((BackupAudit.SetNameID)=" & lngSetID & ") AND ((BackupAudit.Extension)='" & Replace(strExtension, "'", "''") & "'));"
            'then update the backup Audit file
            db.Execute(sQuery)
            ' Set before the patch stage, but any error after this point still reaches the
            ' handler, which sets the result to False.
            AppendCatalog = True
            lngPhase = 3
            'update patch file if this file is patched
            If lngPatchResult <> 0 Then
                If Len(sfn) > 255 Then
                    ' For example, a 300-character path is keyed in Patch by its first 250
                    ' characters.
                    strPath = Left(sfn, 250)
                Else
                    strPath = sfn
                End If
                sQuery = "SELECT * FROM Patch WHERE (Patch.Filename = '" & Replace(strPath, "'", "''") & "' AND Patch.SetNameID = " & lngSetID & ")"
                rsID.Open(sQuery, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                ' An existing row with a patch count of 0 means a new base file, so the base name,
                ' count and status are all reset. Otherwise only the count is advanced.
                If rsID.RecordCount > 0 Then
                    ' update the patch record
                    If lngPatchCount = 0 Then
                        rsID.Fields("BasePatchName").Value = sBasePatch
                        rsID.Fields("PatchCount").Value = lngPatchCount
                        rsID.Fields("PatchStatus").Value = lngBaseRes
                    Else
                        rsID.Fields("PatchCount").Value = lngPatchCount
                    End If
                    rsID.Update()
                Else
                    lngPhase = 4
                    lngID = 0
                    ' The second value, CatalogID, is always 0.
                    sQuery = "INSERT INTO Patch (SetNameID, CatalogID, FileName, BasePatchName, PatchCount, PatchStatus) Values (" & lngSetID & "," & lngID & ",'" & Replace(strPath, "'", "''") & "','" & Replace(sBasePatch, "'", "''") & "'," & lngPatchCount & "," & lngBaseRes & ")"
                    db.Execute(sQuery)
                End If
            End If
            AppendCatalog = True
        Catch ex As Exception
            strLastErrMsg = ex.Message + " in AppendCatalog() Phase: " + Str(lngPhase)
            WriteLog(strLastErrMsg)
            AppendCatalog = False
        End Try
    End Function
    ''' <summary>
    ''' Returns the PathID for strPath. If the path is not yet in LongPaths, it inserts it and then
    ''' runs the lookup again to read the new ID. On error the result is the default 0.
    ''' </summary>
    Public Function SaveLongPath(ByVal strPath As String) As Long
        Dim AddNew As Boolean
        Dim cmd As New ADODB.Command
        Dim rs As New ADODB.Recordset
        Try
            Dim sQuery As String
            sQuery = "SELECT * FROM LongPaths WHERE ((LongPaths.LongPath) = '" & Replace(strPath, "'", "''") & "')"
            If bDBOpen = False Then OpenDB()
            rs.Open(sQuery, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            ' EOF on a freshly opened recordset means no row holds this exact path.
            If rs.EOF Then
                rs.AddNew
                rs.Fields("LongPath").Value = strPath
                AddNew = True
                rs.Update()
            Else
                AddNew = False
                SaveLongPath = rs.Fields("PathID").Value
            End If
            rs.Close()
            ' read back the id of the new record
            If AddNew Then
                sQuery = "SELECT * FROM LongPaths WHERE ((LongPaths.LongPath) = '" & Replace(strPath, "'", "''") & "')"
                If bDBOpen = False Then OpenDB()
                rs.Open(sQuery, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                SaveLongPath = rs.Fields("PathID").Value
                rs.Close()
            End If
        Catch ex As Exception
            strLastErrMsg = ex.Message + " in SaveLongPath()"
            WriteLog(strLastErrMsg)
            rs.Close()
        End Try
    End Function


    ''' <summary>
    ''' Matches Catalog only by the file-name part of sStoreName, so "D:\Store\ab12.dat" matches
    ''' StoreName "ab12.dat", the form that AppendCatalog's caller supplies.
    ''' </summary>
    Public Function UpdateCatalogPrepSize(ByVal sStoreName As String, ByVal lngPrepSize As Long, ByVal lngEncyptionMethod As Long, Optional ByVal lngResult As Long = 0) As Boolean
        Dim db1 As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim rs As New ADODB.Recordset
        '12/28/05 adding sleep and retry when DB is locked
        Dim lRetryCount As Integer = 0
DoRetry:
        Try
            Dim sFN As String
            Dim strSQL As String
            Dim sQuery As String
            sFN = System.IO.Path.GetFileName(sStoreName)
            ' Only the columns being updated are selected, which keeps the optimistic update
            ' small.
            strSQL = "Select PrepSize, PrepResult, Status, EncryptMethod, ModifiedDate from Catalog WHERE ((Catalog.StoreName) = '" & Replace(sFN, "'", "''") & "')"
            db1.ConnectionString = connstring
            ' Uses a separate connection rather than the shared one, and closes it on every exit
            ' path.
            db1.Open()
            rs.Open(strSQL, db1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

            ' Only the first matching row is updated, because the recordset stays on its first
            ' record.
            If rs.RecordCount > 0 Then
                rs.Fields("PrepSize").Value = lngPrepSize
                rs.Fields("PrepResult").Value = lngResult
                rs.Fields("Status").Value = 1
                rs.Fields("EncryptMethod").Value = lngEncyptionMethod
                rs.Update()

                'Update Backup Audit File
                sQuery = "UPDATE BackupAudit SET BackupAudit.Prepared =" & mlngFilesPrepared & ",  BackupAudit.NotStored =" & mlngFilesNotPrepared & " , BackupAudit.PreparedBytes = " & mdblTotalBytesPrepared & " WHERE (((BackupAudit.SetNameID)=" & lngSetID & ") AND ((BackupAudit.Extension)='" & Replace(strExtension, "'", "''") & "')); "
                ' Copies the prepared, not-stored and prepared-byte totals from the properties
                ' into the BackupAudit row for this set and extension.
                db1.Execute(sQuery)
                db1.Close()
                UpdateCatalogPrepSize = True
            Else
                rs.Close()
                db1.Close()
                ' No matching catalog row means nothing is changed and the function returns False.
                Return False
            End If

        Catch ex As Exception
            ' Only lock errors are retried, at most 5 times with a 500 ms pause each. That allows
            ' 6 attempts and about 2.5 s of waiting before the error is logged.
            If InStr(ex.Message, "currently locked by user") > 0 Then
                If lRetryCount < 5 Then
                    lRetryCount += 1
                    rs.Close()
                    db1.Close()
                    Thread.Sleep(500)            ' sleep half a second
                    GoTo DoRetry
                End If
            End If
            ' Reached for errors other than lock errors, or when the retries run out; the function
            ' then returns its default value, False.
            strLastErrMsg = ex.Message + " in UpdateCatalogPrepSize()"
            WriteLog(strLastErrMsg)
            rs.Close()
            db1.Close()
        End Try
    End Function

    ''' <summary>
    ''' Appends one BackupAuditLog row on its own connection. The lngSetID parameter hides the
    ''' field, so the row uses the argument and not the SetID property.
    ''' </summary>
    Public Function WriteException(ByVal lngSetID As Long, ByVal intExceptionType As Integer, ByVal sExt As String, ByVal sFileName As String, ByVal lError As Long, ByVal sException As String) As Boolean
        Dim db1 As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim rs As New ADODB.Recordset

        Dim sSQL As String
        Try
            sSQL = "SELECT * FROM BackupAuditLog"
            db1.ConnectionString = connstring
            db1.Open()
            rs.Open(sSQL, db1, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            With rs
                .AddNew()
                .Fields("DateStamp").Value = Now
                .Fields("SetNameID").Value = lngSetID
                .Fields("Extension").Value = sExt
                ' An exception type of 0 writes no file fields, so the row carries only the date,
                ' set, extension, attributes and code.
                If intExceptionType <> 0 Then
                    If Len(sFileName) > 255 Then
                        ' Long names are shortened to the first 120 characters, "......." and the
                        ' last 120 characters, which comes to 247 in total.
                        .Fields("File").Value = Left(sFileName, 120) + "......." + Right(sFileName, 120)
                        .Fields("Filename").Value = .Fields("File").Value
                    Else
                        .Fields("File").Value = sFileName
                        .Fields("Filename").Value = sFileName
                    End If
                End If
                .Fields("Attributes").Value = "0"
                .Fields("ExcepCode").Value = lError
                .Update()

            End With
            db1.Close()
        Catch ex As Exception
            strLastErrMsg = ex.Message + " in WriteException()"
            WriteLog(strLastErrMsg)
            db1.Close()
        End Try
    End Function

    'initialize conenction string
    Public Sub New()
        ' Creating an instance therefore reads the registry and opens the database at once; check
        ' LastError or IsDBOpen afterwards.
        Initialize()
    End Sub
    ''' <summary>
    ''' Returns True when the file should be backed up. It looks up the newest Catalog row for the
    ''' uppercased path in this set where TrfResult is 0. No such row means the file has never been
    ''' backed up, so it is ready.
    ''' </summary>
    Public Function GetLastDBModifiedDateTime(ByVal filename As String) As Boolean
        Dim cmd As New ADODB.Command
        Dim IFL As FileInfo
        Dim rs As New ADODB.Recordset
        Dim strSQL As String
        Dim dtModified As Date
        Try
            bFileReadyForBackup = False
            IFL = New FileInfo(filename)
            ' see if  last backup date stamp is greate than the created date of file
            ' Open cataloger file if set name same as existing file
            strSQL = "Select ModifiedDate FROM Catalog WHERE File='" + Replace(UCase(filename), "'", "''") + "' AND SetNameID = " & lngSetID & " AND TrfResult = " & 0 & " ORDER BY DateStamp DESC;"
            If bDBOpen = False Then OpenDB()
            ' Execute returns a forward-only recordset, and only its first row is read: the latest
            ' one, because the query orders by DateStamp descending.
            rs = db.Execute(strSQL)
            'does record in break contain the file name and was last backup after last file modification date ( file change date
            If Not rs.EOF Then
                ' if not, process the file because it has been modified since last backup
                'if NULL value (no last backup date back it up
                If IsDBNull(rs.Fields("ModifiedDate").Value) Then
                    'archive bit?
                    If (IFL.Attributes And FileAttributes.Archive) = FileAttributes.Archive Then
                        ' With no stored date, the archive attribute decides. A set bit means the
                        ' file is ready; a cleared bit skips it with "Archive Bit Reset".
                        bFileReadyForBackup = True
                    Else
                        bFileReadyForBackup = False
                        strSkipReason = "Archive Bit Reset"
                    End If
                Else
                    ' The file is ready only if the stored date differs from both its UTC and
                    ' local last-access times. A match with either one skips the file as "File Not
                    ' Modified".
                    dtModified = rs.Fields("ModifiedDate").Value
                    ' adjust for day light saving time??
                    ' ModifiedDate is a DATETIME, kept to 1/300 s: the file's time is compared at that precision.
                    If dtModified <> New SqlTypes.SqlDateTime(IFL.LastAccessTimeUtc).Value Then
                        If dtModified <> New SqlTypes.SqlDateTime(IFL.LastAccessTime).Value Then
                            bFileReadyForBackup = True
                        Else
                            bFileReadyForBackup = False
                            strSkipReason = "File Not Modified"
                        End If
                    Else
                        bFileReadyForBackup = False
                        strSkipReason = "File Not Modified"
                    End If
                End If
            Else
                bFileReadyForBackup = True
            End If
            Return bFileReadyForBackup
        Catch ex As Exception
            strLastErrMsg = ex.Message + " in GetLastDBModifiedDateTime()"
            WriteLog(strLastErrMsg)
            bFileReadyForBackup = False
            ' Any failure, such as an unreadable file or a query error, reports the file as not
            ' ready and sets the reason to "ERROR".
            strSkipReason = "ERROR"
            rs.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the FileName values of active (Status 1) type-2 Backupset rows for this set whose
    ''' FilePath is "WILDCARDS", sorted. If there are no rows the list is empty; on error the result
    ''' is Nothing.
    ''' </summary>
    Public Function GetGlobalFilters() As ArrayList
        Dim cmd As New ADODB.Command
        Dim list As New ArrayList
        Dim rsFilters As New ADODB.Recordset
        Try
            Dim sQuery As String
            sQuery = "SELECT ID, FilePath, FileName, FileExt, Type FROM Backupset WHERE Type = 2 AND Status = 1 AND SetNameID = " & lngSetID & " ORDER BY FilePath, FileName, FileExt"
            ' get a recordset with the records with the folder selected
            If bDBOpen = False Then OpenDB()
            rsFilters.Open(sQuery, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            If rsFilters.RecordCount > 0 Then
                rsFilters.MoveFirst()
                While Not rsFilters.EOF
                    ' Rows with an empty FileName are skipped, so only usable patterns are
                    ' returned.
                    If rsFilters.Fields("FilePath").Value = "WILDCARDS" AndAlso rsFilters.Fields("FileName").Value <> "" Then
                        list.Add(rsFilters.Fields("FileName").Value)
                    End If
                    rsFilters.MoveNext()
                End While
            End If
            rsFilters.Close()
            GetGlobalFilters = list
        Catch ex As Exception
            strLastErrMsg = ex.Message + " in GetGlobalFilters()"
            WriteLog(strLastErrMsg)
            rsFilters.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up an existing Patch row with a real catalog link for this path. RecordExists tells
    ''' callers whether the other fields were filled. On error the result is Nothing.
    ''' </summary>
    Public Function CheckPatchRecords(ByVal filename As String, ByVal setnameid As Long) As clsPatch
        Dim cmd As New ADODB.Command
        Dim rsPatch As New ADODB.Recordset
        Dim PatchObj As New clsPatch
        Try
            Dim sQuery As String
            ' The filter uses the SetID property, not the setnameid argument.
            sQuery = "SELECT CatalogID, BasePatchName, PatchCount FROM Patch WHERE FileName = '" + Replace(filename, "'", "''") + "' AND SetNameID = " & lngSetID & " AND CatalogID>0;"
            'search for record with the same name and source set
            If bDBOpen = False Then OpenDB()
            rsPatch.Open(sQuery, db, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            'found a record return the base patch name
            If rsPatch.RecordCount > 0 Then
                PatchObj.RecordExists = True
                PatchObj.BasePatchName = rsPatch.Fields("BasePatchName").Value
                PatchObj.PatchCount = rsPatch.Fields("PatchCount").Value
                PatchObj.CatalogID = rsPatch.Fields("CatalogID").Value
                CheckPatchRecords = PatchObj
            Else
                PatchObj.RecordExists = False
                CheckPatchRecords = PatchObj
            End If
        Catch ex As Exception
            strLastErrMsg = ex.Message + " in CheckPatchRecords()"
            WriteLog(strLastErrMsg)
            rsPatch.Close()
        End Try
    End Function
    Public Function IsFileModified(ByVal filename As String) As Boolean
        ' Returns the same ready-for-backup result, with the same side effects on SkipReason.
        Return GetLastDBModifiedDateTime(filename)
    End Function
    '***********************
    Public Function AppendBS(ByVal strA As String) As String
        ' For example, "C:\A" becomes "C:\A\", "C:\A\" is returned unchanged, and an empty string
        ' becomes "\".
        On Error Resume Next
        If Right(strA, 1) <> "\" Then
            AppendBS = strA & "\"
            Exit Function
        End If
        AppendBS = strA
    End Function
    ''' <summary>
    ''' Each line reads date, time, Version and the message. Failures such as a missing SessionLog
    ''' path are swallowed, so logging never raises an error to callers.
    ''' </summary>
    Public Sub WriteLog(ByVal strMessage As String)
        Dim dtTime As Date
        Try
            Dim sLogWriter As New System.IO.StreamWriter(strSessionLog, True)
            dtTime = DateTime.Now()
            sLogWriter.WriteLine(dtTime.ToShortDateString + " " + dtTime.ToLongTimeString + " " + strVersion + " " + strMessage)
            sLogWriter.Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds a path from "Exchange Server" and the folder part that starts at the first segment
    ''' named MailBoxes, Address Lists or Public Folders; a later segment with one of those names
    ''' starts the path again. Segments seen before any of those names are skipped. The last segment
    ''' (the item name) is never included, because only segments followed by a backslash are read.
    ''' </summary>
    Public Function getExPluginPath(ByVal sfile As String) As String
        On Error GoTo L1
        'check if folder was created
        Dim strSubFolder2 As String = ""
        Dim iFInd1, iFInd2 As New Integer
        iFInd1 = 0
        Dim strRelPath, strEFName, strPath As String
        ' Removes every occurrence of the temp folder with a trailing backslash, compared
        ' case-sensitively. For example, temp "C:\T" and "C:\T\MailBoxes\User\Inbox\m.eml" leave
        ' "MailBoxes\User\Inbox\m.eml".
        strRelPath = Replace(sfile, AppendBS(strExchTempFolder), "", , , CompareMethod.Binary)
        If strRelPath <> "" Then
            'locate the second BS
            iFInd2 = InStr(iFInd1 + 1, strRelPath, "\")
            ' Tracing the example: the segments MailBoxes, User and Inbox are read in turn, the
            ' loop then finds no further backslash, and the result is "Exchange
            ' Server\MailBoxes\User\Inbox".
            Do While iFInd2 <> 0
                strEFName = Mid(strRelPath, iFInd1 + 1, iFInd2 - iFInd1 - 1)
                iFInd1 = iFInd2
                If strEFName = "MailBoxes" Or strEFName = "Address Lists" Or strEFName = "Public Folders" Then
                    strSubFolder2 = strEFName
                Else
                    ' A segment other than the three names, read before any of them, ends the walk
                    ' with an empty folder part.
                    If strSubFolder2 = "" Then Exit Do
                    strSubFolder2 = strSubFolder2 + "\" + strEFName
                End If

                'find the second backslash
                iFInd2 = InStr(iFInd1 + 1, strRelPath, "\")
            Loop
        End If
L0:
        getExPluginPath = "Exchange Server" + "\" + strSubFolder2
        Exit Function
L1:
        ' On any error, the function returns whatever folder part has been collected so far.
        Resume L0
    End Function
End Class
