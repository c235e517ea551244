Imports TestSupport
Imports Xunit

''' <summary>The SQL Server stand-in with the catalogue, as DBModule's callers name it.</summary>
Public Class Catalogue
    Implements IDisposable

    Public ReadOnly Server As SqlServerStandIn = SqlServerStandIn.Shared
    Public ReadOnly Database As String = SqlServerStandIn.DBName
    Public ReadOnly User As String = SqlServerStandIn.DBUser
    Public ReadOnly Password As String = SqlServerStandIn.DBPass

    ' The tests of this assembly are done with the stand-in; stopping it here leaves no server behind.
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

<CollectionDefinition("catalogue")>
Public Class CatalogueCollection
    Implements ICollectionFixture(Of Catalogue)
End Class
