' Example: shows the client's version, its release date and the newest entries of its change log.
Imports build

Module Program
    Sub Main(args As String())
        Dim versions As New clVersions()
        Console.WriteLine("Version " & clVersions.strCurrentVersion & " of " & clVersions.strVerRelDate)
        Dim lines = versions.GetChangeLog().ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        For Each line In lines.Take(If(args.Length > 0, CInt(args(0)), 10))
            Console.WriteLine(line)
        Next
        Console.WriteLine("Development notes: " & versions.GetDevelopmentNotes().Length & " characters")
    End Sub
End Module
