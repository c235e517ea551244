Imports Microsoft.Win32
Imports TestSupport
Imports Xunit

''' <summary>
''' The SQL Server stand-in with the catalogue, named by the client's registry settings; a set id of its
''' own for each test, and a folder for the files that the tests catalogue.
''' </summary>
Public Class Catalogue
    Implements IDisposable

    Public ReadOnly Server As SqlServerStandIn = SqlServerStandIn.Shared
    Public ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "DBModule.Tests-" & Guid.NewGuid().ToString("N"))).FullName
    Private lastSet As Integer = 100

    ''' <summary>
    ''' Points the client's settings at this stand-in just before a modDB reads them, as test assemblies
    ''' that run side by side each point them at their own. The key is spelled as modDB spells it, so
    ''' that Mono's registry hands both the same cached key.
    ''' </summary>
    Public Sub PointSettingsHere()
        Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\\FennoVik, Inc.\\QuadaVio\\Settings")
            key.SetValue("DBType", "1")
            key.SetValue("DBServer", Server.DBServer)
            key.SetValue("DBName", SqlServerStandIn.DBName)
            key.SetValue("DBUser", SqlServerStandIn.DBUser)
            key.SetValue("DBPass", SqlServerStandIn.DBPass)
        End Using
    End Sub

    Public Function NewSet() As Long
        Return Threading.Interlocked.Increment(lastSet)
    End Function

    Public Function NewFile(name As String, Optional content As String = "hello") As String
        Dim path = IO.Path.Combine(Folder, name.Replace("\"c, IO.Path.DirectorySeparatorChar))
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        IO.File.WriteAllText(path, content)
        Return path
    End Function

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Return Server.Scalar(sql, values)
    End Function

    Public Sub Execute(sql As String, ParamArray values() As Object)
        Server.Execute(sql, values)
    End Sub

    ' The tests of this assembly are done with the stand-in; stopping it here leaves no server behind.
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        IO.Directory.Delete(Folder, True)
    End Sub
End Class

' The tests change the process-wide registry settings, so they run one at a time.
<CollectionDefinition("catalogue")>
Public Class CatalogueCollection
    Implements ICollectionFixture(Of Catalogue)
End Class
