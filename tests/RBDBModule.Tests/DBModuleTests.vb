Imports Xunit

<Collection("catalogue")>
Public Class DBModuleTests
    ''' <summary>
    ''' xUnit creates a new instance of this class for each fact, so every test gets its own
    ''' DBModule.
    ''' </summary>
    Private ReadOnly db As New RBDBModule.DBModule()
    Private ReadOnly Server As TestSupport.SqlServerStandIn
    Private ReadOnly ServerName, Database, User, Password As String

    Public Sub New(catalogue As Catalogue)
        Server = catalogue.Server
        ServerName = Server.DBServer
        Database = catalogue.Database
        User = catalogue.User
        Password = catalogue.Password
    End Sub

    ''' <summary>
    ''' Gives back what InsertRecordstoDB reports: the rows affected on success, or -1 when the
    ''' statement fails.
    ''' </summary>
    Private Function Insert(sql As String) As Integer
        Return db.InsertRecordstoDB(sql, Database, ServerName, User, Password)
    End Function

    ''' <summary>
    ''' A failed query also gives 0 here, so a 0 from a COUNT can't be told apart from a failure by
    ''' this value alone.
    ''' </summary>
    Private Function Scalar(sql As String) As Integer
        Return db.GetScalarRecord(sql, Database, ServerName, User, Password)
    End Function

    <Fact>
    Public Sub UpdateRecordstoDB_ReturnsRowsUpdated()
        Insert("INSERT INTO DBNames (DBName, SetNameID, RecordsCount) VALUES ('a', 602, 0)")
        Insert("INSERT INTO DBNames (DBName, SetNameID, RecordsCount) VALUES ('b', 602, 0)")
        ' Two rows carry SetNameID 602, so the update reports 2; the sum 9 + 9 = 18 then shows
        ' that both values really changed.
        Assert.Equal(2, db.UpdateRecordstoDB("UPDATE DBNames SET RecordsCount = 9 WHERE SetNameID = 602", Database, ServerName, User, Password))
        Assert.Equal(18, Scalar("SELECT SUM(RecordsCount) FROM DBNames WHERE SetNameID = 602"))
    End Sub

    <Fact>
    Public Sub DeleteRecordstoDB_ReturnsRowsDeleted()
        Insert("INSERT INTO DBNames (DBName, SetNameID) VALUES ('a', 603)")
        Insert("INSERT INTO DBNames (DBName, SetNameID) VALUES ('b', 603)")
        Assert.Equal(2, db.DeleteRecordstoDB("DELETE FROM DBNames WHERE SetNameID = 603", Database, ServerName, User, Password))
        Assert.Equal(0, Scalar("SELECT COUNT(*) FROM DBNames WHERE SetNameID = 603"))
    End Sub

    <Fact>
    Public Sub GetScalarRecord_ReturnsTheFirstValue()
        Insert("INSERT INTO DBNames (DBName, SetNameID, RecordsCount) VALUES ('scalar', 604, 42)")
        Assert.Equal(42, Scalar("SELECT RecordsCount FROM DBNames WHERE SetNameID = 604"))
    End Sub

    <Fact>
    Public Sub FailedStatements_ReturnTheirErrorCodes()
        ' A statement that fails gives -1 (and -429 for the catalogue backup); a failed scalar gives 0.
        Assert.Equal(-1, Insert("INSERT INTO NoSuchTable (x) VALUES (1)"))
        Assert.Equal(-1, db.DeleteRecordstoDB("DELETE FROM NoSuchTable", Database, ServerName, User, Password))
        ' SQLCatalogBackup marks a failed statement with -429, not with -1 as the other statement
        ' methods do.
        Assert.Equal(-429, db.SQLCatalogBackup("INSERT INTO NoSuchTable (x) VALUES (1)", Database, ServerName, User, Password))
        Assert.Equal(0, Scalar("SELECT x FROM NoSuchTable"))
    End Sub

    <Fact>
    Public Sub SQLCatalogBackup_ReturnsRowsCopied()
        Insert("INSERT INTO DBNames (DBName, SetNameID) VALUES ('backup', 605)")
        Assert.Equal(1, db.SQLCatalogBackup("INSERT INTO DBNames (DBName, SetNameID) SELECT DBName, 606 FROM DBNames WHERE SetNameID = 605", Database, ServerName, User, Password))
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM DBNames WHERE SetNameID = 606"))
    End Sub

    <Fact>
    Public Sub CheckIndexExists_TellsWhetherTheQueryFindsRows_AndTheNextCallStillWorks()
        Insert("INSERT INTO DBNames (DBName, SetNameID) VALUES ('IX_Test', 607)")
        ' True only says the query found rows; the query itself need not involve any index.
        Assert.True(db.CheckIndexExists("SELECT ID FROM DBNames WHERE DBName = 'IX_Test'", Database, ServerName, User, Password))
        ' CheckIndexExists leaves its connection open; the next call on the same object opens anew.
        Assert.Equal(1, Insert("INSERT INTO DBNames (DBName, SetNameID) VALUES ('after', 607)"))
        ' A query that matches no rows gives False.
        Assert.False(db.CheckIndexExists("SELECT ID FROM DBNames WHERE DBName = 'IX_None'", Database, ServerName, User, Password))
    End Sub

    <Fact>
    Public Sub UpdateIndextoDB_RunsTheQueryOfUpdateIndexIni_AndMarksItCompleted()
        ' UpdateIndextoDB reads UpdateIndex.ini from the folder of the RBDBModule assembly, so the
        ' file is written there.
        Dim ini = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(RBDBModule.DBModule).Assembly.Location), "UpdateIndex.ini")
        Insert("INSERT INTO DBNames (DBName, SetNameID, RecordsCount) VALUES ('index', 608, 0)")
        IO.File.WriteAllLines(ini, {"[INXUPDATE]", "Query=UPDATE DBNames SET RecordsCount = 5 WHERE SetNameID = 608",
            "DBUserName=" & User, "DBPassword=" & Password, "DBName=" & Database, "DBServerName=" & ServerName, "Status=Running"})
        Try
            ' The empty arguments are not used for the work; the query and connection come from
            ' the ini file. The test doesn't assume the work is finished when the call returns, so
            ' it polls Status.
            db.UpdateIndextoDB("", "", "", "", "")
            Dim ini2 As New RBDBModule.clsINIReadWrite
            ' Polls every 100 ms for up to 30 seconds; the assertions after the loop report the
            ' outcome either way.
            Dim until = Now.AddSeconds(30)
            Do While ini2.INIRead(ini, "INXUPDATE", "Status", "") <> "Completed" AndAlso Now < until
                Threading.Thread.Sleep(100)
            Loop
            Assert.Equal("Completed", ini2.INIRead(ini, "INXUPDATE", "Status", ""))
            Assert.Equal(5, Scalar("SELECT RecordsCount FROM DBNames WHERE SetNameID = 608"))
        Finally
            ' Deleting the file keeps a later run from meeting a stale Status or query.
            IO.File.Delete(ini)
        End Try
    End Sub
End Class
