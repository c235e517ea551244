''' <summary>
''' Wraps one shared SqlConnection for running SQL Server statements and logging their failures to a
''' text file beside the application. Public wrappers such as InsertRecordstoDB, GetScalarRecord and
''' SQLCatalogBackup take query text plus server, database and login. They call DB_Open to build a
''' connection string and open DB_SQL_Connection, pass the text to one of the DB_Execute_ helpers,
''' and then usually call DB_Close. Every helper reads the DB_SQL_Connection field, so DB_Open must
''' succeed first, and DB_Begin_Transaction must come before DB_Commit or DB_RollBack. The helpers
''' catch SqlException, log the message and query through LogEntry, and return a marker value (-1,
''' -429, "Error", Nothing or False) instead of throwing. UpdateIndextoDB instead starts
''' DB_IndexUpdate on a background thread, which reads its query and login from an ini file.
''' </summary>
Public Class DBModule

#Region "Shared Helper Functions for DB interaction"

    'Purpose : Writes the line passed in sLine string to DBModule.log file.
    '************************************************
    Public Function LogEntry(ByRef sLine As String)
        ' On Error Resume Next skips any failure here, such as a locked file or missing folder,
        ' and moves to the next statement, so logging never raises an error to the caller and a
        ' failed open simply writes nothing.
        On Error Resume Next
        ' AppendBS makes sure a separator sits between the folder and the file name, so a folder
        ' ending in "bin" gives "bin\DBModule.log".
        Dim strModuleLogFile As String = AppendBS(My.Application.Info.DirectoryPath) & "DBModule.log"
        Dim sLogLine As String
        Dim strInsFileNo As String


        ' FreeFile gives the next unused file number; it is kept as a string and converted back
        ' when passed to FileOpen, PrintLine and FileClose.
        strInsFileNo = FreeFile()
        ' Dir returns an empty string when the file does not exist, so the first call creates it
        ' with Output and later calls open with Append, which keeps earlier lines.
        If Dir(strModuleLogFile) = "" Then
            FileOpen(strInsFileNo, strModuleLogFile, OpenMode.Output)
        Else
            FileOpen(strInsFileNo, strModuleLogFile, OpenMode.Append)
        End If


        ' Each line is the current date, a tab, the time, a tab, a colon, a tab, then the message,
        ' so a message "X" ends in "<tab>:<tab>X".
        sLogLine = (Today & vbTab & TimeOfDay & vbTab & ":" & vbTab) + sLine

        PrintLine(strInsFileNo, sLogLine)


        ' The file is closed after every line, which frees the file number and puts each entry on
        ' disk before the method returns.
        FileClose(strInsFileNo)
    End Function

    '****************************************************************************************************************
    ' Function Name :  DB_Execute_Non_Query                                                                      '
    ' Purpose       :  1) Runs the command text on the open database connection.                                 '
    '                  2) Returns the number of rows affected, or -1 on error.                                   '
    '****************************************************************************************************************
    Public Function DB_Execute_Non_Query(ByVal DB_SP_Name As String, ByVal DB_Total_Parameters As Integer, _
                                         ByVal DB_Error_String As String, ByVal DB_Param_Array() As SqlClient.SqlParameter) As Integer


        'Declare local variables
        Dim DB_SQL_Command As New System.Data.SqlClient.SqlCommand

        'Set the parameters to the command object.

        DB_SQL_Command.Connection = DB_SQL_Connection
        ' The command enlists mytransaction because SqlClient rejects a command on a connection
        ' with a pending local transaction unless the command carries it. While no transaction has
        ' been begun, the field is Nothing and the command runs on its own.
        DB_SQL_Command.Transaction = mytransaction
        DB_SQL_Command.CommandTimeout = 0 ''TO SET COMMAND TIME OUT TO INFINITE TIME 
        DB_SQL_Command.CommandType = CommandType.Text
        DB_SQL_Command.CommandText = DB_SP_Name
        DB_SQL_Command.Parameters.Clear()
        ' Only the first DB_Total_Parameters array elements are added. The wrappers pass 0 with a
        ' one-element array holding Nothing, so nothing is added. A count larger than the array
        ' raises IndexOutOfRangeException before the Try, so this method does not catch it.
        If DB_Total_Parameters > 0 Then
            Dim x1 As Integer

            For x1 = 0 To DB_Total_Parameters - 1
                DB_SQL_Command.Parameters.Add(DB_Param_Array(x1))
            Next
        End If

        Try
            Dim x As Integer
            ' ExecuteNonQuery returns the rows touched by INSERT, UPDATE and DELETE, and -1 for
            ' other statements, so -1 here is not always a failure.
            x = DB_SQL_Command.ExecuteNonQuery
            DB_SQL_Command.Dispose()
            DB_Error_String = ""
            Return x
        Catch ex As SqlClient.SqlException
            Dim sErrorMessage As System.String
            Dim x As Integer
            sErrorMessage = ""
            ' One block is built per SqlError, so two errors give "Index #0\nError: ...\nIndex
            ' #1\nError: ...\n".
            For x = 0 To ex.Errors.Count - 1
                sErrorMessage = sErrorMessage + "Index #" & x & "\n" & _
                "Error: " & ex.Errors(x).ToString() & "\n"
            Next x
            DB_Error_String = sErrorMessage
            x = -1
            ' Only SqlException is caught. Other exceptions, such as InvalidOperationException on
            ' a closed connection, reach the caller after the Finally runs.
            LogEntry("Error on DB_Execute_Non_Query : " + ex.Message)
            LogEntry("Error Query : " + DB_SP_Name.ToString)
            Return (x)
        Finally
            DB_SQL_Command.Dispose()
        End Try


    End Function

    '****************************************************************************************************************
    ' Function Name :  DB_Execute_Non_Query_Database                                                             '
    ' Purpose       :  1) Runs the command text on the open database connection.                                 '
    '                  2) Returns the number of rows affected, or -429 on error.                                 '
    '****************************************************************************************************************
    Public Function DB_Execute_Non_Query_Database(ByVal DB_SP_Name As String, ByVal DB_Total_Parameters As Integer, _
                                         ByVal DB_Error_String As String, ByVal DB_Param_Array() As SqlClient.SqlParameter) As Integer


        'Declare local variables
        Dim DB_SQL_Command As New System.Data.SqlClient.SqlCommand

        'Set the parameters to the command object.

        DB_SQL_Command.Connection = DB_SQL_Connection
        DB_SQL_Command.Transaction = mytransaction
        DB_SQL_Command.CommandTimeout = 0 ''TO SET COMMAND TIME OUT TO INFINITE TIME 
        DB_SQL_Command.CommandType = CommandType.Text
        DB_SQL_Command.CommandText = DB_SP_Name
        DB_SQL_Command.Parameters.Clear()
        If DB_Total_Parameters > 0 Then
            Dim x1 As Integer

            For x1 = 0 To DB_Total_Parameters - 1
                DB_SQL_Command.Parameters.Add(DB_Param_Array(x1))
            Next
        End If

        Try
            Dim x As Integer
            x = DB_SQL_Command.ExecuteNonQuery
            DB_SQL_Command.Dispose()
            DB_Error_String = ""
            Return x
        Catch ex As SqlClient.SqlException
            Dim sErrorMessage As System.String
            Dim x As Integer
            sErrorMessage = ""
            For x = 0 To ex.Errors.Count - 1
                sErrorMessage = sErrorMessage + "Index #" & x & "\n" & _
                "Error: " & ex.Errors(x).ToString() & "\n"
            Next x
            DB_Error_String = sErrorMessage
            ' This method differs from DB_Execute_Non_Query only in this failure value. -429
            ' cannot be a row count or the -1 that ExecuteNonQuery gives for statements with no
            ' row count, so SQLCatalogBackup can tell a SQL error from success.
            x = -429
            LogEntry("Error on DB_Execute_Non_Query : " + ex.Message)
            LogEntry("Error Query : " + DB_SP_Name.ToString)
            Return (x)
        Finally
            DB_SQL_Command.Dispose()
        End Try

    End Function


#End Region

#Region "Public Routines"
    ''' <summary>
    ''' Holds the last string built by DB_Open, including the password when a SQL login is used.
    ''' </summary>
    Public gConnectionString As String
    ''' <summary>
    ''' This single connection instance is used by every helper and wrapper, including the
    ''' background DB_IndexUpdate thread.
    ''' </summary>
    Public DB_SQL_Connection As New System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' Set only by DB_Begin_Transaction and Nothing until then.
    ''' </summary>
    Dim mytransaction As System.Data.SqlClient.SqlTransaction
    ''' <summary>
    ''' Result holder shared by the wrappers. Each wrapper resets it to 0 first, so 0 is what they
    ''' return when DB_Open fails or an unexpected exception occurs.
    ''' </summary>
    Private AffectedRows As Integer = 0

#Region "Registry Values Constants"
    Private Const REG_CLIENT_SETTINGS As String = "Software\FennoVik, Inc.\QuadaVio\Settings"
    Private Const REG_CLIENT_SETTINGS_64 As String = "SOFTWARE\Wow6432Node\FennoVik, Inc.\QuadaVio\Settings"
#End Region

#Region "DB Connections Functions and Procedures"

    Public Function DB_Open(ByVal DB_Error_String As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Boolean

        Try
            'to connect to DB by using UID & PWD

            If strUserName <> "" Then
                ' A non-empty user name selects a SQL login with uid and password; an empty one
                ' uses integrated Windows security (SSPI). Connection Timeout=0 makes Open wait
                ' for the server without a limit.
                gConnectionString = "Initial Catalog=" + strDBName + ";Data Source=" + strSerName + ";uid=" + strUserName + ";password=" + strPassword + ";persist security info=false;Connection Timeout=0"
            Else
                gConnectionString = "Initial Catalog=" + strDBName + ";Data Source=" + strSerName + ";integrated security=SSPI;persist security info=false;Connection Timeout=0"
            End If

            ' SqlConnection does not accept a new ConnectionString while open, so a connection
            ' left open by an earlier call is closed first. Closing it also ends any pending
            ' transaction on it.
            If DB_SQL_Connection.State = ConnectionState.Open Then
                DB_Close()
            End If
            DB_SQL_Connection.ConnectionString = Me.gConnectionString
            DB_SQL_Connection.Open()
            ' The result is True only after Open succeeds, and a SqlException gives False. Other
            ' exception types, such as ArgumentException for a malformed connection string, are
            ' not caught here and go to the caller.
            DB_Open = True
        Catch ex As SqlClient.SqlException
            Dim sErrorMessage As System.String
            Dim x As Integer
            sErrorMessage = ""
            For x = 0 To ex.Errors.Count - 1
                sErrorMessage = sErrorMessage + "Index #" & x & "\n" & _
                "Error: " & ex.Errors(x).ToString() & "\n"
            Next x
            DB_Error_String = sErrorMessage
            LogEntry("Error on DB_Open : " + ex.Message)
            DB_Open = False
        End Try

    End Function

    '****************************************************************************************************************
    ' Function Name :  DB_Close                                                                                  '
    ' Purpose       :  1) Closes the database connection.                                                        '
    '****************************************************************************************************************
    Public Sub DB_Close()
        ' Close rolls back any transaction not yet committed. Calling it on a connection that is
        ' already closed does nothing.
        DB_SQL_Connection.Close()
    End Sub

    Public Sub DB_Begin_Transaction()
        ' This needs an open connection. Only DB_Execute_Non_Query and
        ' DB_Execute_Non_Query_Database attach this transaction, so statements run through the
        ' other helpers are not part of it.
        mytransaction = DB_SQL_Connection.BeginTransaction(IsolationLevel.ReadCommitted)
    End Sub
    Public Sub DB_Commit()
        ' Must follow DB_Begin_Transaction; if that was never called, the field is Nothing and
        ' this throws NullReferenceException.
        mytransaction.Commit()
    End Sub
    Public Sub DB_RollBack()
        ' Has the same precondition as DB_Commit and undoes only work done through the helpers
        ' that enlisted mytransaction.
        mytransaction.Rollback()

    End Sub



#End Region


#End Region
    Public Function AppendBS(ByVal strA As String) As String
        On Error Resume Next
        ' This function is used to append a backslash (\) to the end of a path if
        ' it is not already there.
        If Right(strA, 1) <> "\" Then
            ' Right(strA, 1) is the last character, so "bin" becomes "bin\", "bin\" comes back
            ' unchanged, and an empty string becomes "\".
            AppendBS = strA & "\"
        Else
            AppendBS = strA
        End If


    End Function

    Public Function SQLCatalogBackup(ByVal strQuery As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Integer

        ' The result is the row count on success, -429 on a SQL error, and 0 when DB_Open fails or
        ' another exception occurs. A BACKUP-style statement has no row count, so success gives
        ' -1.
        AffectedRows = 0
        Try
            LogEntry("CatalogBackup() Query - " & strQuery)
            ' DB_Open closes any connection left open and reopens with these login values, so each
            ' call works on a freshly opened connection.
            If DB_Open("open", strDBName, strSerName, strUserName, strPassword) Then
                ' DB_Param_Array(0) is a one-element array whose entry is Nothing; because the
                ' count passed is 0, it is never read.
                Dim DB_Param_Array(0) As SqlClient.SqlParameter
                AffectedRows = DB_Execute_Non_Query_Database(strQuery, 0, "", DB_Param_Array)
                DB_Close()
            End If
            Return (AffectedRows)
        Catch ex As Exception
            Return (AffectedRows)
        End Try
    End Function

#Region "Execute Query and Scalar Functions and Procedures"

    Public Function DB_Execute_Query_Scalar(ByVal DB_SP_Name As String, ByVal DB_Total_Parameters As Integer, _
                                     ByVal DB_Error_String As String, ByVal DB_Param_Array() As SqlClient.SqlParameter) As String

        Dim DB_SQL_Command As New System.Data.SqlClient.SqlCommand
        Try
            Dim RValue As String

            Try
                'Set the parameters to the command object.

                DB_SQL_Command.Connection = DB_SQL_Connection
                DB_SQL_Command.CommandTimeout = 0 ''TO SET COMMAND TIME OUT TO INFINITE TIME 
                DB_SQL_Command.CommandType = CommandType.Text
                DB_SQL_Command.CommandText = DB_SP_Name

                If DB_Total_Parameters > 0 Then
                    Dim x1 As Integer

                    For x1 = 0 To DB_Total_Parameters - 1
                        DB_SQL_Command.Parameters.Add(DB_Param_Array(x1))
                    Next
                End If

                ' ExecuteScalar returns only the first column of the first row, converted here to
                ' String. No rows gives Nothing, which GetScalarRecord turns into 0 through CInt.
                RValue = DB_SQL_Command.ExecuteScalar
                DB_Error_String = ""
                Return (RValue)
            Catch ex As SqlClient.SqlException
                Dim sErrorMessage As System.String
                Dim x2 As Integer
                sErrorMessage = ""
                For x2 = 0 To ex.Errors.Count - 1
                    sErrorMessage = sErrorMessage + "Index #" & x2 & "\n" & _
                    "Error: " & ex.Errors(x2).ToString() & "\n"
                Next x2
                ' "Error" is the failure marker. A caller that converts the result to a number, as
                ' GetScalarRecord does, gets an InvalidCastException and falls into its own Catch.
                RValue = "Error"
                DB_Error_String = sErrorMessage
                LogEntry("Error on DB_Execute_Query_Scalar : " + ex.Message)
                LogEntry("Error Query : " + DB_SP_Name.ToString)
                Return (RValue)
            End Try
        Finally
            ' The outer Try exists so that this Finally disposes the command on every exit,
            ' including the Returns inside the inner Try.
            DB_SQL_Command.Dispose()
        End Try

    End Function

#End Region


    Public Function DB_Execute_Non_Query_Delete(ByVal DB_SP_Name As String, ByVal DB_Total_Parameters As Integer, _
                                            ByVal DB_Error_String As String, ByVal DB_Param_Array() As SqlClient.SqlParameter) As Integer

        Dim x, RowsAffected As Integer
        RowsAffected = 0
        'Declare local variables
        Dim DB_SQL_Command As New System.Data.SqlClient.SqlCommand

        'Set the parameters to the command object.

        DB_SQL_Command.Connection = DB_SQL_Connection
        DB_SQL_Command.CommandTimeout = 0 ''TO SET COMMAND TIME OUT TO INFINITE TIME 
        DB_SQL_Command.CommandType = CommandType.Text
        DB_SQL_Command.CommandText = DB_SP_Name
        If DB_Total_Parameters > 0 Then
            Dim x1 As Integer

            For x1 = 0 To DB_Total_Parameters - 1
                DB_SQL_Command.Parameters.Add(DB_Param_Array(x1))
            Next
        End If
        Try
            ' Unlike DB_Execute_Non_Query, this helper does not set Transaction, and it returns -1
            ' on any SqlException.
            RowsAffected = DB_SQL_Command.ExecuteNonQuery
            DB_SQL_Command.Dispose()
            DB_Error_String = ""
            Return (RowsAffected)
        Catch ex As SqlClient.SqlException
            Dim sErrorMessage As System.String
            sErrorMessage = ""
            For x = 0 To ex.Errors.Count - 1
                sErrorMessage = sErrorMessage + "Index #" & x & "\n" & _
                "Error: " & ex.Errors(x).ToString() & "\n"
            Next x
            DB_Error_String = sErrorMessage
            RowsAffected = -1
            ' Number 547 logs a fixed message asking for dependent rows to be removed first; every
            ' other number logs the server's own message.
            If (ex.Number = 547) Then 'constraint error
                LogEntry("Error on DB_Execute_Non_Query_Delete : Cannot delete this record." + vbCrLf + " First remove dependencies...")
            Else
                LogEntry("Error on DB_Execute_Non_Query_Delete : " + ex.Message)
            End If
            LogEntry("Error Query : " + DB_SP_Name.ToString)
            Return (RowsAffected)
        Finally
            DB_SQL_Command.Dispose()
        End Try


    End Function

    Public Function DB_Execute_Query_Reader(ByVal DB_SP_Name As String, ByVal DB_Total_Parameters As Integer, _
                                           ByVal DB_Error_String As String, ByVal DB_Param_Array() As SqlClient.SqlParameter) As SqlClient.SqlDataReader

        Dim DB_SQL_Command As New System.Data.SqlClient.SqlCommand
        Try
            Dim DR_Reader As SqlClient.SqlDataReader

            Try
                'Set the parameters to the command object.

                DB_SQL_Command.Connection = DB_SQL_Connection
                DB_SQL_Command.CommandTimeout = 0 ''TO SET COMMAND TIME OUT TO INFINITE TIME 
                ' Only this helper treats DB_SP_Name as a stored procedure name, so plain SQL text
                ' passed here fails with a SqlException.
                DB_SQL_Command.CommandType = CommandType.StoredProcedure
                DB_SQL_Command.CommandText = DB_SP_Name

                If DB_Total_Parameters > 0 Then
                    Dim x1 As Integer

                    For x1 = 0 To DB_Total_Parameters - 1
                        DB_SQL_Command.Parameters.Add(DB_Param_Array(x1))
                    Next
                End If

                ' The reader stays open on the shared connection and the caller must close it.
                ' Until then, other commands on DB_SQL_Connection fail with
                ' InvalidOperationException unless the connection allows multiple active result
                ' sets.
                DR_Reader = DB_SQL_Command.ExecuteReader(CommandBehavior.Default)
                DB_Error_String = ""
                Return (DR_Reader)
            Catch ex As SqlClient.SqlException
                Dim sErrorMessage As System.String
                Dim x2 As Integer
                sErrorMessage = ""
                For x2 = 0 To ex.Errors.Count - 1
                    sErrorMessage = sErrorMessage + "Index #" & x2 & "\n" & _
                    "Error: " & ex.Errors(x2).ToString() & "\n"
                Next x2
                ' On a SqlException the caller gets Nothing and must check for it before reading.
                DR_Reader = Nothing
                DB_Error_String = sErrorMessage
                LogEntry("Error on DB_Execute_Query_Reader : " + DB_Error_String)
                LogEntry("Error Query : " + DB_SP_Name.ToString)
                Return (DR_Reader)
            End Try
        Finally
            DB_SQL_Command.Dispose()
        End Try
    End Function

    Public Function DB_Execute_Query_Check_Index(ByVal DB_SP_Name As String, ByVal DB_Total_Parameters As Integer, _
                                            ByVal DB_Error_String As String, ByVal DB_Param_Array() As SqlClient.SqlParameter) As Boolean


        Dim DB_SQL_Command As New System.Data.SqlClient.SqlCommand
        Try
            DB_SQL_Command.Connection = DB_SQL_Connection
            DB_SQL_Command.CommandTimeout = 0
            ' CommandType stays at its default, Text, so DB_SP_Name is run as a complete SQL
            ' query, and the parameter arguments do not reach the command.
            DB_SQL_Command.CommandText = DB_SP_Name
            Dim DR_Reader As SqlClient.SqlDataReader = DB_SQL_Command.ExecuteReader()
            ' The result depends only on whether at least one row came back, not on any column
            ' value.
            If (DR_Reader.HasRows) Then
                Return (True)
            End If
            Return (False)
        Catch ex As SqlClient.SqlException
            Dim sErrorMessage As System.String
            Dim x2 As Integer
            sErrorMessage = ""
            For x2 = 0 To ex.Errors.Count - 1
                sErrorMessage = sErrorMessage + "Index #" & x2 & "\n" & _
                "Error: " & ex.Errors(x2).ToString() & "\n"
            Next x2
            DB_Error_String = sErrorMessage
            LogEntry("Error on DB_Execute_Query_Check_Index : " + DB_Error_String)
            LogEntry("Error Query : " + DB_SP_Name.ToString)
            Return (False)
        Finally
            DB_SQL_Command.Dispose()
        End Try
    End Function

    Public Function CheckIndexExists(ByVal strQuery As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Boolean

        ' Stays False when DB_Open fails or any exception is thrown.
        Dim bIndexExists As Boolean = False
        Try
            LogEntry("CheckIndexExists() Query - " & strQuery)
            If DB_Open("open", strDBName, strSerName, strUserName, strPassword) Then
                Dim DB_Param_Array(0) As SqlClient.SqlParameter
                ' Unlike the other wrappers, this one does not call DB_Close, so the connection
                ' stays open until the next DB_Open or DB_Close.
                bIndexExists = DB_Execute_Query_Check_Index(strQuery, 0, "", DB_Param_Array)
            End If
            Return (bIndexExists)
        Catch ex As Exception
            Return (bIndexExists)
        End Try
    End Function

    ''' <summary>
    ''' DB_IndexUpdate reads this ini file from the folder of the executing assembly.
    ''' </summary>
    Private Const INIUpdateIndex As String = "UpdateIndex.ini"
    Public Function UpdateIndextoDB(ByVal strQuery As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Integer
        AffectedRows = 0
        Try
            ' The update runs on a new thread and this function does not wait for it, so the value
            ' it returns says nothing about the update. The outcome appears only in DBModule.log
            ' and the ini Status key.
            Dim PostThread As New System.Threading.Thread(AddressOf DB_IndexUpdate)
            ' A background thread does not keep the process alive, so if the application exits
            ' first, the update stops unfinished.
            PostThread.IsBackground = True
            PostThread.Start()
        Catch ex As Exception
            Return (AffectedRows)
        End Try
    End Function

    Sub DB_IndexUpdate()
        Dim INIWriteRead As New clsINIReadWrite
        Dim thisAssembly As System.Reflection.Assembly
        thisAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim applicationPath = thisAssembly.Location
        Dim currentFolder As String = System.IO.Path.GetDirectoryName(applicationPath)
        ' The path is built from the executing assembly's folder, so an assembly in folder X reads
        ' X\UpdateIndex.ini.
        Dim strIniFileLoc As String = currentFolder & "\" & INIUpdateIndex
        LogEntry("DB_IndexUpdate() strIniFileLoc - " & strIniFileLoc)
        Try
            ' When the file is missing, no query runs, but the Status key is still written below.
            If System.IO.File.Exists(strIniFileLoc) Then
                Dim strINXQuery, strINXPassword, strINXDBName, strINXServerName, strINXUserName As String
                ' All values come from section INXUPDATE, with keys Query, DBUserName, DBPassword,
                ' DBName and DBServerName, each defaulting to empty. An empty DBUserName makes
                ' DB_Open use integrated security.
                strINXQuery = INIWriteRead.INIRead(strIniFileLoc, "INXUPDATE", "Query", "")
                LogEntry("DB_IndexUpdate() strINXQuery - " & strINXQuery)
                strINXUserName = INIWriteRead.INIRead(strIniFileLoc, "INXUPDATE", "DBUserName", "")
                LogEntry("DB_IndexUpdate() strINXUserName - " & strINXUserName)
                strINXPassword = INIWriteRead.INIRead(strIniFileLoc, "INXUPDATE", "DBPassword", "")
                ' The password is logged as asterisks when set and as an empty string when not, so
                ' its text does not reach the log.
                LogEntry("DB_IndexUpdate() strINXPassword - " & If(strINXPassword = "", "", "********"))
                strINXDBName = INIWriteRead.INIRead(strIniFileLoc, "INXUPDATE", "DBName", "")
                LogEntry("DB_IndexUpdate() strINXDBName - " & strINXDBName)
                strINXServerName = INIWriteRead.INIRead(strIniFileLoc, "INXUPDATE", "DBServerName", "")
                LogEntry("DB_IndexUpdate() strINXServerName - " & strINXServerName)
                If DB_Open("open", strINXDBName, strINXServerName, strINXUserName, strINXPassword) Then
                    Dim DB_Param_Array(0) As SqlClient.SqlParameter
                    ' A SQL error here stores -1 in AffectedRows and is logged by
                    ' DB_Execute_Non_Query, yet Status is still set to Completed.
                    AffectedRows = DB_Execute_Non_Query(strINXQuery, 0, "", DB_Param_Array)
                    DB_Close()
                End If
            End If
        Catch ex As Exception
            LogEntry("Error in DB_IndexUpdate() - " & ex.Message.ToString())
        End Try
        ' This runs after the Try, so Status=Completed is written whether the query succeeded,
        ' failed or was skipped. It marks that the attempt ended, not that it worked.
        INIWriteRead.INIWrite(strIniFileLoc, "INXUPDATE", "Status", "Completed")
    End Sub


    Public Function InsertRecordstoDB(ByVal strQuery As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Integer

        AffectedRows = 0
        Try
            ' The SET DATEFORMAT MDY prefix makes character date literals in the same batch parse
            ' as month, day, year, whatever the login's language default. The logged text includes
            ' the prefix.
            Dim sQuery As String = "Set DateFormat MDY; " & strQuery
            LogEntry("InsertRecordstoDB() Query - " & sQuery)
            If DB_Open("open", strDBName, strSerName, strUserName, strPassword) Then
                Dim DB_Param_Array(0) As SqlClient.SqlParameter
                ' The result is the rows affected, -1 on a SQL error, or 0 when the open fails.
                AffectedRows = DB_Execute_Non_Query(sQuery, 0, "", DB_Param_Array)
                DB_Close()
            End If
            Return (AffectedRows)
        Catch ex As Exception
            Return (AffectedRows)
        End Try
    End Function


    Public Function UpdateRecordstoDB(ByVal strQuery As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Integer

        AffectedRows = 0
        Try
            ' Follows the same prefix and result rules as InsertRecordstoDB; the two differ only
            ' in the text written to the log.
            Dim sQuery As String = "Set DateFormat MDY; " & strQuery
            LogEntry("UpdateRecordstoDB() Query - " & sQuery)
            If DB_Open("open", strDBName, strSerName, strUserName, strPassword) Then
                Dim DB_Param_Array(0) As SqlClient.SqlParameter
                AffectedRows = DB_Execute_Non_Query(sQuery, 0, "", DB_Param_Array)
                DB_Close()
            End If
            Return (AffectedRows)
        Catch ex As Exception
            Return (AffectedRows)
        End Try
    End Function


    Public Function DeleteRecordstoDB(ByVal strQuery As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Integer

        AffectedRows = 0
        Try
            Dim sQuery As String = "Set DateFormat MDY; " & strQuery
            LogEntry("DeleteRecordstoDB() Query - " & sQuery)
            If DB_Open("open", strDBName, strSerName, strUserName, strPassword) Then
                Dim DB_Param_Array(0) As SqlClient.SqlParameter
                ' Goes through DB_Execute_Non_Query_Delete, which does not enlist mytransaction
                ' and logs a dependency message for error 547. The result is rows deleted, -1 on a
                ' SQL error, or 0 if the open fails.
                AffectedRows = DB_Execute_Non_Query_Delete(sQuery, 0, "", DB_Param_Array)

                DB_Close()
            End If
            Return (AffectedRows)
        Catch ex As Exception
            Return (AffectedRows)
        End Try
    End Function

    Public Function GetScalarRecord(ByVal strQuery As String, ByVal strDBName As String, ByVal strSerName As String, ByVal strUserName As String, ByVal strPassword As String) As Integer

        AffectedRows = 0
        Try
            ' No DATEFORMAT prefix is added here, so the query runs exactly as given.
            Dim sQuery As String = (strQuery)
            LogEntry("GetScalarRecord() Query - " & sQuery)
            If DB_Open("open", strDBName, strSerName, strUserName, strPassword) Then

                Dim DB_Param_Array(0) As SqlClient.SqlParameter
                ' CInt turns "42" into 42 and Nothing into 0. "Error" or any non-numeric text
                ' throws InvalidCastException, and a value beyond Integer range throws
                ' OverflowException. In both cases the Catch returns 0 and DB_Close is skipped, so
                ' the connection stays open until the next DB_Open.
                AffectedRows = CInt(DB_Execute_Query_Scalar(sQuery, 0, "", DB_Param_Array))
                DB_Close()
            End If
            Return (AffectedRows)
        Catch ex As Exception
            Return (AffectedRows)
        End Try
    End Function

End Class
