Imports RBDBModule
Imports Xunit

Public Class INIReadWriteTests
    <Fact>
    Public Sub ReadsAndWritesKeysBySection()
        Dim path = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllLines(path, {"[First]", "; Key=commented", "Key = one", "[Second]", "key=""two"""})
            Dim ini As New clsINIReadWrite
            ' Sections and keys match without regard to case; quotes around a value are dropped.
            Assert.Equal("one", ini.INIRead(path, "first", "KEY", "none"))
            Assert.Equal("two", ini.INIRead(path, "Second", "Key", "none"))
            Assert.Equal("none", ini.INIRead(path, "Second", "Other", "none"))
            Assert.Equal("none", ini.INIRead(path & ".missing", "First", "Key", "none"))
            ' A write replaces the key in its own section, adds a missing key to it, adds a missing section.
            ini.INIWrite(path, "First", "Key", "changed")
            ini.INIWrite(path, "First", "New", "added")
            ini.INIWrite(path, "Third", "Key", "three")
            Assert.Equal("changed", ini.INIRead(path, "First", "Key"))
            Assert.Equal("added", ini.INIRead(path, "First", "New"))
            Assert.Equal("two", ini.INIRead(path, "Second", "Key"))
            Assert.Equal("three", ini.INIRead(path, "Third", "Key"))
            Assert.Equal({"[First]", "; Key=commented", "Key=changed", "New=added", "[Second]", "key=""two""", "[Third]", "Key=three"}, IO.File.ReadAllLines(path))
        Finally
            IO.File.Delete(path)
        End Try
    End Sub
End Class
