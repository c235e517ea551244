Imports DBModule
Imports Xunit

''' <summary>
''' The xUnit collection hands every test here the same Catalogue fixture through the constructor,
''' and each test makes its own set with NewSet so that rows of different tests do not mix.
''' </summary>
<Collection("catalogue")>
Public Class ModDBTests
    Private ReadOnly catalogue As Catalogue

    Public Sub New(catalogue As Catalogue)
        Me.catalogue = catalogue
    End Sub

    ''' <summary>
    ''' Builds a modDB for one set after PointSettingsHere has aimed the settings at the catalogue.
    ''' The extension defaults to "x0001" and must match the Extension of the BackupAudit row whose
    ''' counters a test checks, as the "x0001" and "x0002" tests show.
    ''' </summary>
    Private Function Open(setId As Long, Optional extension As String = "x0001") As modDB
        catalogue.PointSettingsHere()
        Dim db As New modDB()
        db.SessionLog = IO.Path.Combine(catalogue.Folder, "session.log")
        db.SetID = setId
        db.Extension = extension
        Return db
    End Function

    ''' <summary>
    ''' AppendCatalog writes one Catalog row from the file and its arguments, and copies
    ''' FilesSelected and BytesSelected into the set's audit row; without patch arguments no Patch
    ''' row is made.
    ''' </summary>
    <Fact>
    Public Sub AppendCatalog_AddsTheRowAndTheSelectedCounters()
        Dim setId = catalogue.NewSet()
        ' The audit row must exist beforehand with its counters at zero, so the asserted 3 and 300
        ' can only come from this call.
        catalogue.Execute("INSERT INTO BackupAudit (SetNameID, Extension, Selected, SelectedBytes) VALUES (@p0, 'x0001', 0, 0)", setId)
        ' Five bytes of content, so OrigSize is expected to be 5.
        Dim file = catalogue.NewFile("append\a.txt", "12345")
        Dim db = Open(setId)
        db.SecureKey = "key1"
        db.EncryptMethod = 2
        db.FilesSelected = 3
        db.BytesSelected = 300
        Assert.True(db.AppendCatalog(file, "a.store", "sub", New Date(2024, 5, 6, 7, 8, 9)), db.LastError)
        Dim where = " FROM Catalog WHERE StoreName = 'a.store'"
        ' [File] holds the path upper-cased, while [Filename] keeps it as given.
        Assert.Equal(file.ToUpper(), catalogue.Scalar("SELECT [File]" & where))
        Assert.Equal(file, catalogue.Scalar("SELECT [Filename]" & where))
        Assert.Equal(5L, CLng(catalogue.Scalar("SELECT OrigSize" & where)))
        ' One concatenated query checks six columns: Attributes carries the SecureKey,
        ' EncryptMethod the 2 set above, StoreMethod comes out as 1, FullPFolder as "Full", and
        ' PatchName as a single space when no patch name is passed.
        Assert.Equal("sub|key1|2|1|Full| ", catalogue.Scalar("SELECT SubFolder + '|' + Attributes + '|' + CAST(EncryptMethod AS VARCHAR(9)) + '|' + CAST(StoreMethod AS VARCHAR(9)) + '|' + FullPFolder + '|' + PatchName" & where))
        ' The local time passed in is stored converted to UTC.
        Assert.Equal(New Date(2024, 5, 6, 7, 8, 9).ToUniversalTime(), CDate(catalogue.Scalar("SELECT ModifiedDate" & where)))
        Assert.Equal(CLng(setId), CLng(catalogue.Scalar("SELECT SetNameID" & where)))
        Assert.Equal(300L, CLng(catalogue.Scalar("SELECT SelectedBytes FROM BackupAudit WHERE SetNameID = @p0", setId)))
        Assert.Equal(3L, CLng(catalogue.Scalar("SELECT Selected FROM BackupAudit WHERE SetNameID = @p0", setId)))
        Assert.Equal(0, CInt(catalogue.Scalar("SELECT COUNT(*) FROM Patch WHERE SetNameID = @p0", setId)))
    End Sub

    <Fact>
    Public Sub AppendCatalog_OfAPatchedFile_AddsThenUpdatesItsPatchRecord()
        Dim setId = catalogue.NewSet()
        Dim file = catalogue.NewFile("patch\p.txt")
        Dim db = Open(setId)
        ' With lngPatchCount 0 the call counts as a new base: the Patch row takes sBasePatch as
        ' its name, lngBaseRes (4) as its status and a count of 0, and its CatalogID is left at 0.
        Assert.True(db.AppendCatalog(file, "p1.store", "", Now, sBasePatch:="base1", lngPatchCount:=0, lngBaseRes:=4, lngPatchResult:=2, sPatchName:="p1"), db.LastError)
        Assert.Equal("p1", catalogue.Scalar("SELECT PatchName FROM Catalog WHERE StoreName = 'p1.store'"))
        Assert.Equal("base1|0|4|0", catalogue.Scalar("SELECT BasePatchName + '|' + CAST(PatchCount AS VARCHAR(9)) + '|' + CAST(PatchStatus AS VARCHAR(9)) + '|' + CAST(CatalogID AS VARCHAR(9)) FROM Patch WHERE SetNameID = @p0", setId))
        ' A new base replaces name and status; a later patch only counts up.
        Assert.True(db.AppendCatalog(file, "p2.store", "", Now, sBasePatch:="base2", lngPatchCount:=0, lngBaseRes:=5, lngPatchResult:=2, sPatchName:="p2"), db.LastError)
        ' Traced: after p2 the row reads base2|0|5; p3 with count 3 turns it into base2|3|5,
        ' leaving "ignored" and 6 unused.
        Assert.True(db.AppendCatalog(file, "p3.store", "", Now, sBasePatch:="ignored", lngPatchCount:=3, lngBaseRes:=6, lngPatchResult:=2, sPatchName:="p3"), db.LastError)
        ' There is still a single Patch row for the set across all three calls.
        Assert.Equal(1, CInt(catalogue.Scalar("SELECT COUNT(*) FROM Patch WHERE SetNameID = @p0", setId)))
        Assert.Equal("base2|3|5", catalogue.Scalar("SELECT BasePatchName + '|' + CAST(PatchCount AS VARCHAR(9)) + '|' + CAST(PatchStatus AS VARCHAR(9)) FROM Patch WHERE SetNameID = @p0", setId))
    End Sub

    ''' <summary>
    ''' A file that does not exist makes AppendCatalog return False with LastError ending in "Phase:
    ''' 0" (with two spaces), and no Catalog row is written.
    ''' </summary>
    <Fact>
    Public Sub AppendCatalog_OfAMissingFile_FailsBeforeAnyRow()
        Dim db = Open(catalogue.NewSet())
        Assert.False(db.AppendCatalog(IO.Path.Combine(catalogue.Folder, "missing.txt"), "missing.store", "", Now))
        Assert.EndsWith("Phase:  0", db.LastError)
        Assert.Equal(0, CInt(catalogue.Scalar("SELECT COUNT(*) FROM Catalog WHERE StoreName = 'missing.store'")))
    End Sub

    ''' <summary>
    ''' A path longer than 255 characters goes into LongPaths; the Catalog row points at it through
    ''' LongPathID, and its [Filename] stays NULL.
    ''' </summary>
    <Fact>
    Public Sub AppendCatalog_OfALongPath_SavesItInLongPaths()
        ' The 100, 100 and 60 characters, "long.txt" and three separators already make 271 before
        ' the folder is added.
        Dim longName = String.Join("/", {New String("a"c, 100), New String("b"c, 100), New String("c"c, 60), "long.txt"})
        Dim file = catalogue.NewFile(longName)
        Assert.True(file.Length > 255)
        Dim db = Open(catalogue.NewSet())
        Assert.True(db.AppendCatalog(file, "long.store", "", Now), db.LastError)
        Dim pathId = CLng(catalogue.Scalar("SELECT LongPathID FROM Catalog WHERE StoreName = 'long.store'"))
        Assert.Equal(file, catalogue.Scalar("SELECT LongPath FROM LongPaths WHERE PathID = @p0", pathId))
        Assert.Null(catalogue.Scalar("SELECT [Filename] FROM Catalog WHERE StoreName = 'long.store'"))
        ' The same path keeps its row; another path gets one of its own.
        Assert.Equal(pathId, db.SaveLongPath(file))
        Assert.NotEqual(pathId, db.SaveLongPath(file & ".other"))
        Assert.Equal(1, CInt(catalogue.Scalar("SELECT COUNT(*) FROM LongPaths WHERE LongPath = @p0", file)))
    End Sub

    ''' <summary>
    ''' UpdateCatalogPrepSize sets PrepSize, EncryptMethod and PrepResult from its arguments and
    ''' Status to 1. It also copies FilesPrepared, FilesNotPrepared and TotalBytesPrepared into
    ''' Prepared, NotStored and PreparedBytes of the audit row with the same set and extension.
    ''' </summary>
    <Fact>
    Public Sub UpdateCatalogPrepSize_SetsTheRowAndThePreparedCounters()
        Dim setId = catalogue.NewSet()
        catalogue.Execute("INSERT INTO BackupAudit (SetNameID, Extension) VALUES (@p0, 'x0002')", setId)
        Dim db = Open(setId, "x0002")
        Assert.True(db.AppendCatalog(catalogue.NewFile("prep\a.txt"), "prep.store", "", Now), db.LastError)
        db.FilesPrepared = 1
        db.FilesNotPrepared = 2
        db.TotalBytesPrepared = 77
        ' The store name is looked up by its file name alone.
        Assert.True(db.UpdateCatalogPrepSize(IO.Path.Combine(catalogue.Folder, "store", "prep.store"), 77, 3, 9), db.LastError)
        Assert.Equal(77L, CLng(catalogue.Scalar("SELECT PrepSize FROM Catalog WHERE StoreName = 'prep.store'")))
        Assert.Equal("9|1|3", catalogue.Scalar("SELECT CAST(PrepResult AS VARCHAR(9)) + '|' + CAST(Status AS VARCHAR(9)) + '|' + CAST(EncryptMethod AS VARCHAR(9)) FROM Catalog WHERE StoreName = 'prep.store'"))
        Assert.Equal("1|2|77", catalogue.Scalar("SELECT CAST(Prepared AS VARCHAR(9)) + '|' + CAST(NotStored AS VARCHAR(9)) + '|' + CAST(PreparedBytes AS VARCHAR(9)) FROM BackupAudit WHERE SetNameID = @p0", setId))
        ' An unknown store name makes it return False.
        Assert.False(db.UpdateCatalogPrepSize("no-such.store", 1, 0))
    End Sub

    ''' <summary>
    ''' WriteException adds one BackupAuditLog row per call. A long name is cut to its first 120
    ''' characters, seven dots and its last 120, so the 307-character name becomes 247 characters in
    ''' both [File] and [Filename].
    ''' </summary>
    <Fact>
    Public Sub WriteException_AddsAnAuditLogRow()
        Dim setId = catalogue.NewSet()
        Dim db = Open(setId)
        Dim longName = "C:\" & New String("d"c, 300) & ".txt"
        ' The arguments are set, exception type, extension, file name, exception code and message;
        ' the queries below tell the two rows apart by the code.
        db.WriteException(setId, 1, "x0003", longName, 32, "locked")
        db.WriteException(setId, 0, "x0003", "C:\not-recorded.txt", 5, "other")
        Dim shortened = Left(longName, 120) & "......." & Right(longName, 120)
        Assert.Equal(shortened, catalogue.Scalar("SELECT [File] FROM BackupAuditLog WHERE SetNameID = @p0 AND ExcepCode = 32", setId))
        Assert.Equal(shortened, catalogue.Scalar("SELECT [Filename] FROM BackupAuditLog WHERE SetNameID = @p0 AND ExcepCode = 32", setId))
        ' Without an exception type no file name is recorded.
        Assert.Null(catalogue.Scalar("SELECT [File] FROM BackupAuditLog WHERE SetNameID = @p0 AND ExcepCode = 5", setId))
        Assert.Equal("x0003", catalogue.Scalar("SELECT Extension FROM BackupAuditLog WHERE SetNameID = @p0 AND ExcepCode = 5", setId))
    End Sub

    ''' <summary>
    ''' IsFileModified compares the catalogued ModifiedDate with the file's last access time, which
    ''' is the time this test moves.
    ''' </summary>
    <Fact>
    Public Sub IsFileModified_ComparesTheCatalogueWithTheFile()
        Dim setId = catalogue.NewSet()
        Dim file = catalogue.NewFile("modified\m.txt")
        ' Finer than the DATETIME column's 1/300 s, as file times are.
        Dim accessed = New Date(2024, 1, 2, 3, 4, 5, DateTimeKind.Utc).AddTicks(1234567)
        IO.File.SetLastAccessTimeUtc(file, accessed)
        Dim db = Open(setId)
        ' There is no Catalog row for the file yet, so it counts as modified.
        Assert.True(db.IsFileModified(file))
        ' This is the same instant in local time; AppendCatalog stores it as UTC, so it matches
        ' the file once rounded to the column.
        Assert.True(db.AppendCatalog(file, "m.store", "", accessed.ToLocalTime()), db.LastError)
        Assert.False(db.IsFileModified(file))
        Assert.Equal("File Not Modified", db.SkipReason)
        ' A time one minute later than the catalogued date counts as modified again.
        IO.File.SetLastAccessTimeUtc(file, accessed.AddMinutes(1))
        Assert.True(db.IsFileModified(file))
        ' Without a date the archive bit decides; here files carry none.
        catalogue.Execute("UPDATE Catalog SET ModifiedDate = NULL WHERE StoreName = 'm.store'")
        Assert.False(db.IsFileModified(file))
        Assert.Equal("Archive Bit Reset", db.SkipReason)
        ' Rows of a failed transfer do not count.
        catalogue.Execute("UPDATE Catalog SET TrfResult = 1 WHERE StoreName = 'm.store'")
        Assert.True(db.IsFileModified(file))
    End Sub

    ''' <summary>
    ''' Only rows of this set with FilePath "WILDCARDS", Type 2, Status 1 and a non-empty FileName
    ''' are returned, and they come back in name order rather than insert order.
    ''' </summary>
    <Fact>
    Public Sub GetGlobalFilters_ListsTheActiveWildcardsOfTheSet()
        Dim setId = catalogue.NewSet()
        ' Each row gives FilePath, FileName, Type and Status; the rows dropped are the empty name,
        ' the non-wildcard path, status 0 (*.bak) and type 1 (*.log).
        For Each row In {({"WILDCARDS", "*.tmp", 2, 1}), ({"WILDCARDS", "", 2, 1}), ({"C:\Data", "keep.txt", 2, 1}),
                         ({"WILDCARDS", "*.bak", 2, 0}), ({"WILDCARDS", "*.log", 1, 1}), ({"WILDCARDS", "*.old", 2, 1})}
            catalogue.Execute("INSERT INTO BackupSet (SetNameID, FilePath, FileName, FileExt, Type, Status) VALUES (@p0, @p1, @p2, '', @p3, @p4)", setId, row(0), row(1), row(2), row(3))
        Next
        ' This is a matching row of another set, which must not be listed.
        catalogue.Execute("INSERT INTO BackupSet (SetNameID, FilePath, FileName, FileExt, Type, Status) VALUES (@p0, 'WILDCARDS', '*.other', '', 2, 1)", setId + 1000)
        Dim db = Open(setId)
        Assert.Equal(New Object() {"*.old", "*.tmp"}, db.GetGlobalFilters().ToArray())
    End Sub

    ''' <summary>
    ''' CheckPatchRecords looks a record up by file name and set, and returns its base name, patch
    ''' count and CatalogID.
    ''' </summary>
    <Fact>
    Public Sub CheckPatchRecords_FindsTheBaseOfACataloguedPatch()
        Dim setId = catalogue.NewSet()
        catalogue.Execute("INSERT INTO Patch (SetNameID, CatalogID, FileName, BasePatchName, PatchCount, PatchStatus) VALUES (@p0, 7, 'C:\p.txt', 'base', 2, 4)", setId)
        ' This row has the same set and base but CatalogID 0.
        catalogue.Execute("INSERT INTO Patch (SetNameID, CatalogID, FileName, BasePatchName, PatchCount, PatchStatus) VALUES (@p0, 0, 'C:\q.txt', 'base', 2, 4)", setId)
        Dim db = Open(setId)
        Dim patch = db.CheckPatchRecords("C:\p.txt", setId)
        Assert.True(patch.RecordExists)
        Assert.Equal("base", patch.BasePatchName)
        Assert.Equal(2L, patch.PatchCount)
        Assert.Equal(7L, patch.CatalogID)
        ' A record not yet tied to a catalogue row is not found.
        Assert.False(db.CheckPatchRecords("C:\q.txt", setId).RecordExists)
    End Sub

    ''' <summary>
    ''' getExPluginPath drops ExchTempFolder and the file name and prefixes "Exchange Server\". A
    ''' mailbox path keeps "MailBoxes\User1\Inbox", a "Public Folders" folder inside a mailbox keeps
    ''' only "Public Folders\Team", and a path not starting with MailBoxes after the temp folder
    ''' gives just the prefix.
    ''' </summary>
    <Fact>
    Public Sub GetExPluginPath_MapsTheTempPathToTheExchangeFolders()
        Dim db = Open(catalogue.NewSet())
        db.ExchTempFolder = "C:\ExTmp"
        Assert.Equal("Exchange Server\MailBoxes\User1\Inbox", db.getExPluginPath("C:\ExTmp\MailBoxes\User1\Inbox\m.eml"))
        Assert.Equal("Exchange Server\Public Folders\Team", db.getExPluginPath("C:\ExTmp\MailBoxes\User1\Public Folders\Team\m.eml"))
        Assert.Equal("Exchange Server\", db.getExPluginPath("C:\ExTmp\Other\MailBoxes\m.eml"))
    End Sub

    ''' <summary>
    ''' WriteLog appends one line per call, each ending with the Version, a space and the message.
    ''' </summary>
    <Fact>
    Public Sub WriteLog_AppendsToTheSessionLog()
        Dim db = Open(catalogue.NewSet())
        ' This test gets a log of its own, so only the two lines written here are counted.
        db.SessionLog = IO.Path.Combine(catalogue.Folder, "writelog.log")
        db.Version = "9.9"
        db.WriteLog("first")
        db.WriteLog("second")
        Dim lines = IO.File.ReadAllLines(db.SessionLog)
        Assert.Equal(2, lines.Length)
        Assert.EndsWith(" 9.9 second", lines(1))
    End Sub
End Class
