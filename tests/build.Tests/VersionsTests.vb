Imports Xunit

Public Class VersionsTests
    <Fact>
    Public Sub ChangeLogStartsWithTheNewestReleaseAndIsBuiltAfresh()
        Dim versions As New clVersions()
        Dim first = versions.GetChangeLog()
        Dim text = first.ToString()
        Assert.StartsWith("Change Log for Release v11.17.007::", text)
        Assert.Contains("1.Fix: Issue with Portal Connector Service fixed.", text)
        ' GetChangeLog stores its result in the shared strChangeLog, and a second call builds a
        ' new object with the same text rather than reusing or appending to the first.
        Assert.Same(first, clVersions.strChangeLog)
        Assert.Equal(text, versions.GetChangeLog().ToString())
        Assert.NotSame(first, clVersions.strChangeLog)
    End Sub

    <Fact>
    Public Sub DevelopmentNotesStartWithTheirRelease()
        Dim notes = New clVersions().GetDevelopmentNotes().ToString()
        ' The notes begin with a release header, then a blank line, then a row of dashes.
        Assert.StartsWith("Change Log for Release 11.16.007::" & Environment.NewLine & Environment.NewLine & "--------", notes)
        Assert.Contains("RBS Client:", notes)
    End Sub
End Class
