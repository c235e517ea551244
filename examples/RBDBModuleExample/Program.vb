' Example: runs SQL texts on the catalogue database through RBDBModule.DBModule, as its COM callers
' do, and prints the rows affected and a count. Arguments: server database user password.
Imports RBDBModule

Module Program
    Sub Main(args As String())
        If args.Length < 4 Then
            Console.WriteLine("usage: RBDBModuleExample <server> <database> <user> <password>")
            Return
        End If
        Dim server = args(0), database = args(1), user = args(2), password = args(3)
        Dim db As New DBModule()
        Console.WriteLine("Inserted: " & db.InsertRecordstoDB("INSERT INTO SetNames ([Name], BUType) VALUES ('Example set', 3)", database, server, user, password))
        Console.WriteLine("Sets named 'Example set': " & db.GetScalarRecord("SELECT COUNT(*) FROM SetNames WHERE [Name] = 'Example set'", database, server, user, password))
        Console.WriteLine("Updated: " & db.UpdateRecordstoDB("UPDATE SetNames SET BUType = 1 WHERE [Name] = 'Example set'", database, server, user, password))
        Console.WriteLine("Deleted: " & db.DeleteRecordstoDB("DELETE FROM SetNames WHERE [Name] = 'Example set'", database, server, user, password))
    End Sub
End Module
