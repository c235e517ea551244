/*
 * Tests of the jalriLin delete window. Each test builds a fresh catalogue with the DeleteWindow
 * fixture and adds backed-up files, some already carrying the Delete mark. It then either drives
 * the window on its own STA thread through OnWindowThread, with a chosen answer to the resume
 * message box, or calls the silent jalriLin(true, "") directly. Afterwards it checks the catalogue
 * rows, their marks and the server's stored copies through the fixture. Every test uses the same
 * shared catalogue, so the fixture's constructor empties its tables first, and test
 * parallelization is switched off for the assembly.
 */
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using JalriLin;
using Restore.UIControls;
using Xunit;

/// <summary>The jobs of the delete window, each through the window as its COM client opens it.</summary>
public class JalriLinTests
{
    /// <summary>
    /// Must run inside OnWindowThread, where the timer that answers the message box lives.
    /// Application.DoEvents lets pending messages run before the caller looks up nodes in the tree.
    /// </summary>
    static jalriLin Open()
    {
        var window = new jalriLin();
        window.Show();
        Application.DoEvents();
        return window;
    }

    /// <summary>
    /// Fills the search box and clicks Search. The tests pass an empty string when they need every
    /// file listed.
    /// </summary>
    static void Search(jalriLin window, string text)
    {
        DeleteWindow.Find<TextBox>(window, "txtSearchString").Text = text;
        DeleteWindow.Find<Button>(window, "btnSearch").PerformClick();
    }

    [Fact]
    public void LoadOffersTheMarkedFilesAndYesListsThemChecked()
    {
        using (var store = new DeleteWindow())
        {
            // marked: true stores -1 in the row's Delete column, so loading offers this file and
            // the Yes answer keeps it checked.
            int report = store.AddFile(@"C:\Data\report.txt", "00000001.A1F", marked: true);
            store.AddFile(@"C:\Data\notes.txt", "00000002.A1F");
            DeleteWindow.OnWindowThread(() =>
            {
                var window = Open();
                Assert.True(DeleteWindow.Node(window, "report.txt").Checked);
                // notes.txt has no mark, so loading leaves it out of the tree.
                Assert.Null(DeleteWindow.Node(window, "notes.txt"));
                window.Close();
            }, DialogResult.Yes);
            // This is checked after the window has closed: answering Yes to the resume question
            // leaves the mark in the catalogue.
            Assert.True(store.Marked(report));
        }
    }

    [Fact]
    public void NoToTheResumeQuestionClearsTheMarks()
    {
        using (var store = new DeleteWindow())
        {
            int report = store.AddFile(@"C:\Data\report.txt", "00000001.A1F", marked: true);
            // No tree inspection is needed here. Opening makes the window ask the resume question,
            // and closing ends the thread.
            DeleteWindow.OnWindowThread(() => Open().Close(), DialogResult.No);
            Assert.False(store.Marked(report));
        }
    }

    [Fact]
    public void SearchListsTheMatchingFiles()
    {
        using (var store = new DeleteWindow())
        {
            store.AddFile(@"C:\Data\report.txt", "00000001.A1F");
            store.AddFile(@"C:\Data\notes.txt", "00000002.A1F");
            DeleteWindow.OnWindowThread(() =>
            {
                var window = Open();
                Search(window, "report");
                Assert.NotNull(DeleteWindow.Node(window, "report.txt"));
                // Only names that match "report" are listed.
                Assert.Null(DeleteWindow.Node(window, "notes.txt"));
                window.Close();
            });
        }
    }

    [Fact]
    public void SearchFillsInTheFileIndexOfAFileNamedLikeItsFolderAtTheLastBackslash()
    {
        using (var store = new DeleteWindow())
        {
            // The file's name equals its folder name. In "C:\Data\Data", the first "Data" starts
            // at index 3 but the last backslash is at index 7. The row is inserted without a
            // FileIndex, so the search must compute and store it.
            int data = store.AddFile(@"C:\Data\Data", "00000001.A1F");
            DeleteWindow.OnWindowThread(() =>
            {
                var window = Open();
                Search(window, "Data");
                Assert.NotNull(DeleteWindow.Node(window, "Data"));
                window.Close();
            });
            Assert.Equal(7, Convert.ToInt32(store.Sql.Scalar("SELECT FileIndex FROM [Catalog] WHERE ID = @p0", data)));
        }
    }

    [Fact]
    public void AMarkedFileNamedOnlyInTheOldLongPathTableIsOfferedOnLoad()
    {
        using (var store = new DeleteWindow())
        {
            // A row of an earlier client: no name of its own, its path in LongPaths.
            int old = store.AddFile(@"C:\Data\old.txt", "00000003.A1F", marked: true);
            // Puts the full path into LongPaths, under a folder that differs from the one given to
            // AddFile.
            store.Sql.Execute("INSERT INTO LongPaths (LongPath) VALUES (@p0)", @"C:\Data\Archive\old.txt");
            // MAX(PathID) picks the row just inserted, which depends on nothing else writing to
            // LongPaths meanwhile. The row loses its own name and its LPathID, so only LongPathID
            // leads to its path.
            store.Sql.Execute("UPDATE [Catalog] SET [Filename] = NULL, LPathID = NULL, LongPathID = (SELECT MAX(PathID) FROM LongPaths) WHERE ID = @p0", old);
            DeleteWindow.OnWindowThread(() =>
            {
                var window = Open();
                Assert.True(DeleteWindow.Node(window, "old.txt").Checked);
                // The folder node comes from the long path, C:\Data\Archive, not from the C:\Data
                // that AddFile used.
                Assert.NotNull(DeleteWindow.Node(window, @"C:\Data\Archive"));
                window.Close();
            }, DialogResult.Yes);
        }
    }

    [Fact]
    public void CheckingMarksTheFilesAndUncheckingClearsTheMark()
    {
        using (var store = new DeleteWindow())
        {
            int report = store.AddFile(@"C:\Data\report.txt", "00000001.A1F");
            int notes = store.AddFile(@"C:\Data\notes.txt", "00000002.A1F");
            DeleteWindow.OnWindowThread(() =>
            {
                var window = Open();
                Search(window, "");
                // Checking the folder writes the mark for every file under it at once, while the
                // window is still open.
                DeleteWindow.Node(window, @"C:\Data").Checked = true;
                Assert.True(store.Marked(report));
                Assert.True(store.Marked(notes));
                // Unchecking a single file clears only that row's mark.
                DeleteWindow.Node(window, "notes.txt").Checked = false;
                Assert.False(store.Marked(notes));
                window.Close();
            });
            // The mark set through the tree is still there after the window closes.
            Assert.True(store.Marked(report));
        }
    }

    [Fact]
    public void DeleteRemovesTheCheckedFilesFromTheServerAndTheCatalogueWithTheirDetails()
    {
        using (var store = new DeleteWindow())
        {
            int report = store.AddFile(@"C:\Data\report.txt", "00000001.A1F");
            int notes = store.AddFile(@"C:\Data\notes.txt", "00000002.A1F");
            DeleteWindow.OnWindowThread(() =>
            {
                var window = Open();
                Search(window, "");
                DeleteWindow.Node(window, "report.txt").Checked = true;
                // In this window, btnRestore carries out the delete of the checked files.
                DeleteWindow.Find<Button>(window, "btnRestore").PerformClick();
                // The window filled in each file's details when the control asked for them.
                var control = (RestoreUIControl)window.Controls[0];
                // The file's row arrived without full details, and the window supplied them when
                // the control raised its request.
                Assert.Equal(1, control.cRestoreList.EntryByStoreName("00000001.A1F").HasFullInformation);
                // A deleted file's node leaves the tree, while the unchecked file stays listed.
                Assert.Null(DeleteWindow.Node(window, "report.txt"));
                Assert.NotNull(DeleteWindow.Node(window, "notes.txt"));
                window.Close();
            });
            Assert.False(store.OnServer("00000001.A1F"));
            Assert.False(store.InCatalogue(report));
            Assert.True(store.OnServer("00000002.A1F"));
            Assert.True(store.InCatalogue(notes));
        }
    }

    [Fact]
    public void SilentDeleteTakesTheCopyInTheLocalStore()
    {
        using (var store = new DeleteWindow())
        {
            int report = store.AddFile(@"C:\Data\report.txt", "00000001.A1F", marked: true);
            string localCopy = store.UseLocalStore("00000001.A1F");
            // The silent constructor needs no window thread. Start_Restore runs the delete on the
            // calling thread for every marked row.
            new jalriLin(true, "").Start_Restore();
            Assert.False(File.Exists(localCopy));
            // With local transfer on, only the local copy is removed and the server copy stays.
            Assert.True(store.OnServer("00000001.A1F"));
            Assert.False(store.InCatalogue(report));
        }
    }

    [Fact]
    public void AFileGoneFromTheServerIsStillTakenOutOfTheCatalogue()
    {
        using (var store = new DeleteWindow())
        {
            int report = store.AddFile(@"C:\Data\report.txt", "00000001.A1F", marked: true);
            // The stored copy disappears before the delete runs. The row must still be removed
            // from the catalogue.
            File.Delete(store.Server.FileOf("/A1F/00000001.A1F"));
            new jalriLin(true, "").Start_Restore();
            Assert.False(store.InCatalogue(report));
        }
    }

    [Fact]
    public void AFileTheServerRefusesToDeleteKeepsItsRowAndTheSilentWindowClearsItsMark()
    {
        using (var store = new DeleteWindow())
        {
            int report = store.AddFile(@"C:\Data\report.txt", "00000001.A1F", marked: true);
            // Changing the password in Preferences makes the server login fail, so the delete is
            // refused.
            store.Sql.Execute("UPDATE Preferences SET FTPPassword = @p0", TestSupport.BackupServerStandIn.Encrypt("wrong"));
            new jalriLin(true, "").Start_Restore();
            Assert.True(store.OnServer("00000001.A1F"));
            Assert.True(store.InCatalogue(report));
            // The row is kept but loses its mark, so it is not offered again.
            Assert.False(store.Marked(report));
        }
    }

    [Fact]
    public void DeleteQueryGivesTheMarkedRows()
    {
        using (var store = new DeleteWindow())
        {
            store.AddFile(@"C:\Data\report.txt", "00000001.A1F", marked: true);
            store.AddFile(@"C:\Data\notes.txt", "00000002.A1F");
            // The first table holds only rows whose Delete column is non-zero.
            DataTable rows = new jalriLin(true, "").DeleteQuery().Tables[0];
            Assert.Single(rows.Rows);
            Assert.Equal("00000001.A1F", rows.Rows[0]["StoreName"]);
        }
    }

    [Fact]
    public void ClosingRemovesTheRestoreSettingsFileBesideTheCatalogue()
    {
        using (var store = new DeleteWindow())
        {
            // The fixture made Sql.Folder the log folder, and the window removes this file from
            // there when it closes.
            string settings = Path.Combine(store.Sql.Folder, "BCRestore.ini");
            File.WriteAllText(settings, "[Restore]");
            DeleteWindow.OnWindowThread(() => Open().Close());
            Assert.False(File.Exists(settings));
        }
    }
}
