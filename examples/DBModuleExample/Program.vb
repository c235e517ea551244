' Example: catalogues one file for a backup set through DBModule.modDB, which opens the catalogue
' named by the client's registry settings, then asks whether the file changed since and records its
' prepared size. Arguments: file set-id.
Imports DBModule

Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: DBModuleExample <file> <set id>")
            Return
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
            Console.WriteLine("Catalogued: " & db.AppendCatalog(file, storeName, "", IO.File.GetLastAccessTime(file)))
            Console.WriteLine("Prepared size recorded: " & db.UpdateCatalogPrepSize(storeName, New IO.FileInfo(file).Length, 0))
            backUp = db.IsFileModified(file)
            Console.WriteLine("Back up again: " & backUp & If(backUp, "", " (" & db.SkipReason & ")"))
        End If
        db.CloseDB()
    End Sub
End Module
