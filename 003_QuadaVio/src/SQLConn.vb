''' <summary>
''' Lists the user databases on the SQL Server instance named in the shared SQLInstanceName, so the
''' shared connection fields must be set before GetSQLDatabaseName runs; a successful call also
''' stores its result in SQLDB.
''' </summary>
Public Class SQLConn
    Public Shared IsNodeAdded As Boolean = False
    Public Shared SQLInstanceName, SQLUserName, SQLPassword As String
    Public Shared SQLDB() As String

    Public Shared Function GetSQLDatabaseName() As String()
        Dim dal As RBackupDAL.DataAccess
        Dim dr As IDataReader
        Dim strdb() As String = Nothing
        dal = New RBackupDAL.DataAccess
        dr = Nothing
        Dim intDBCount As Integer = 0
        Try
            dal.Provider = RBackupDAL.EnumProviders.SQL
            ' VB treats Nothing as equal to "", so a missing user name also selects Windows
            ' integrated security.
            If SQLUserName <> "" Then
                dal.ConnectionString = "Data Source=" & SQLInstanceName & ";Initial Catalog=Master;User ID=" & SQLUserName & ";Password=" & SQLPassword
            Else
                dal.ConnectionString = "Data Source=" & SQLInstanceName & ";Initial Catalog=Master;Integrated Security=SSPI"
            End If
            dr = dal.GetReader("SELECT Name FROM SYSDATABASES Where Name <> 'tempdb' AND Name <> 'master' AND Name <> 'model' AND Name <> 'RBBACKUP' AND Name <> 'msdb' order by Name")
            Do While dr.Read()
                ' The array grows one slot per row, so with no rows it stays Nothing, and Nothing
                ' is both returned and stored in SQLDB.
                ReDim Preserve strdb(intDBCount)
                strdb(intDBCount) = dr("Name")
                intDBCount = intDBCount + 1
            Loop
            dr.Close()
            SQLDB = strdb
        Catch ex As Exception
            ' Any failure returns Nothing, and SQLDB keeps its old value because it is only
            ' assigned after the loop.
            strdb = Nothing
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
        End Try
        Return strdb
    End Function
End Class
