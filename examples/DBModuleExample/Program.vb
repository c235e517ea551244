' Example: catalogues one file for a backup set through DBModule.modDB, which opens the catalogue
' named by the client's registry settings: asks whether the file changed since its last backup,
' catalogues it and records its prepared size. Arguments: file, set id, and optionally the SQL Server
' catalogue to write into those settings first, as the client's settings screen does.
Imports DBModule
Imports Microsoft.Win32

Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: DBModuleExample <file> <set id> [<server> <database> <user> <password>]")
            Return
        End If
        If args.Length >= 6 Then
            Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\FennoVik, Inc.\QuadaVio\Settings")
                key.SetValue("DBType", "1")
                key.SetValue("DBServer", args(2))
                key.SetValue("DBName", args(3))
                key.SetValue("DBUser", args(4))
                key.SetValue("DBPass", args(5))
            End Using
        End If
        Dim file = IO.Path.GetFullPath(args(0))
        Dim db As New modDB()
        If Not db.IsDBOpen Then
            Console.WriteLine("The catalogue did not open: " & db.LastError)
            Return
        End If
        db.SetID = CLng(args(1))
        db.Extension = Format(Now, "yyyyMMddHHmmss")
        Dim backUp = db.IsFileModified(file)
        Console.WriteLine("Back up " & file & ": " & backUp & If(backUp, "", " (" & db.SkipReason & ")"))
        If backUp Then
            Dim storeName = db.Extension & "_" & IO.Path.GetFileName(file)
            Dim catalogued = db.AppendCatalog(file, storeName, "", IO.File.GetLastAccessTime(file))
            Console.WriteLine("Catalogued: " & catalogued & If(catalogued, "", " (" & db.LastError & ")"))
            If catalogued Then Console.WriteLine("Prepared size recorded: " & db.UpdateCatalogPrepSize(storeName, New IO.FileInfo(file).Length, 0))
        End If
        db.CloseDB()
    End Sub
End Module
