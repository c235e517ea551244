/*
 * Tests drive the calbeZo restore window from the outside, mostly from a freshly built catalogue
 * (Host.Catalogue), with backup sets and file rows added before the window opens. Most open the
 * window as Open does and then act through controls fetched by name with Host.Get or through
 * non-public methods invoked with Host.Call. Results are read back from the catalogue with
 * sql.Scalar, from the selection tree and the file grid, from the texts collected by MessageBoxes,
 * or from files written under a TempFolder. Several tests set process-wide Manager fields, so they
 * put them back when done so later tests start from the same state.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Restore.UIControls;
using System.IO;
using TestSupport;
using Xunit;

namespace CalbeZo.Tests
{
    /// <summary>
    /// xUnit runs the test classes of one named collection one after another, so these window tests
    /// never run alongside the others in the "window" collection or touch the shared Manager fields
    /// at the same moment.
    /// </summary>
    [Collection("window")]
    public class RestoreWindowTests
    {
        [Fact]
        public void OpeningListsTheBackupSetsAndOffersToResumeMarkedFiles()
        {
            // The two sets give the combo box its expected items, and only the Documents file is
            // marked.
            var sql = Host.Catalogue();
            int docs = Host.AddSet(sql, "Documents");
            Host.AddSet(sql, "Mail");
            // The trailing -1 is what leaves this row marked for restore: the final assertion
            // reads its [Restore] back as 0 once the offer is declined.
            int marked = Host.AddFile(sql, docs, @"C:\Data\report.txt", "Q0001", "A1", 10, -1);

            // Every box is answered No, so the resume offer made on opening is turned down.
            using (var boxes = new MessageBoxes(DialogResult.No))
            using (var window = new calbeZo())
            {
                window.Show();
                Host.Pump();
                var sets = Host.Get<ComboBox>(Host.Get<RestoreUIControl>(window, "GarleVikUI"), "cmbBackupset");
                // "All" comes first, ahead of the sets in the order they were added.
                Assert.Equal(new[] { "All", "Documents", "Mail" }, sets.Items.Cast<object>().Select(o => o.ToString()).ToArray());
                Assert.Contains(boxes.Seen, text => text.Contains("You have some files marked for Restore"));
            }
            // Declining the offer clears the marks, so it is not made again.
            Assert.Equal(0, Convert.ToInt32(sql.Scalar("SELECT [Restore] FROM [Catalog] WHERE ID = @p0", marked)));
        }

        /// <summary>The window as the COM host opens it, over the catalogue, with no files marked.</summary>
        private static calbeZo Open()
        {
            // Pumping after Show lets the window's load work run before the caller touches any
            // control or reads a message box.
            var window = new calbeZo();
            window.Show();
            Host.Pump();
            return window;
        }

        /// <summary>
        /// The restore control is reached through its field name "GarleVikUI", as every test below
        /// does.
        /// </summary>
        private static RestoreUIControl Control(calbeZo window) => Host.Get<RestoreUIControl>(window, "GarleVikUI");

        /// <summary>
        /// Flattens the whole selection tree depth first, each node ahead of its children, so that
        /// a test can find a node by its text or FullPath at any depth.
        /// </summary>
        private static TreeNode[] Tree(RestoreUIControl control)
        {
            var nodes = new System.Collections.Generic.List<TreeNode>();
            // The local function recurses into each node's children and adds to the shared list,
            // so the result keeps the tree's top-down order.
            void Walk(TreeNodeCollection level)
            {
                foreach (TreeNode node in level)
                {
                    nodes.Add(node);
                    Walk(node.Nodes);
                }
            }
            Walk(Host.Get<TreeView>(control, "tvwSelection").Nodes);
            return nodes.ToArray();
        }

        [Fact]
        public void ASearchFillsTheTreeWithTheMatchingFilesOfTheSet()
        {
            // Two Documents files and one Mail file: the search pattern rules out budget.xls, and
            // the chosen set rules out report.pst even though its name matches.
            var sql = Host.Catalogue();
            int docs = Host.AddSet(sql, "Documents");
            Host.AddFile(sql, docs, @"C:\Data\report.txt", "Q0001", "A1", 10);
            Host.AddFile(sql, docs, @"C:\Data\budget.xls", "Q0001", "A2", 10);
            Host.AddFile(sql, Host.AddSet(sql, "Mail"), @"C:\Mail\report.pst", "Q0002", "A3", 10);

            using (var window = Open())
            {
                RestoreUIControl control = Control(window);
                Host.Get<ComboBox>(control, "cmbBackupset").SelectedItem = "Documents";
                // The search runs over the set chosen in the combo box just above, so the
                // selection must be made first.
                control.SearchFiles("report", 1);

                // Node texts are matched by prefix, because each file's text carries a " - " and
                // more after its name.
                string[] tree = Tree(control).Select(node => node.Text).ToArray();
                Assert.Contains(tree, text => text.StartsWith("report.txt - "));
                Assert.DoesNotContain(tree, text => text.StartsWith("budget.xls") || text.StartsWith("report.pst"));
            }
        }

        /// <summary>A host that clears the window's connection string: the next SQL Server connection is made from the settings.</summary>
        [Fact]
        public void ASqlServerConnectionIsMadeFromTheSettingsWhenNoConnectionStringIsSet()
        {
            // Only the catalogue is needed here; no sets or files are involved.
            Host.Catalogue();
            using (var boxes = new MessageBoxes(DialogResult.OK))
            using (var window = Open())
            {
                // Clearing the property means getSQLConnection has no string to use and must build
                // its own from the settings.
                window.ConnectionString = null;
                // The ?. makes a null return fail the equality check instead of throwing;
                // disposing the connection closes it again.
                using (var connection = (System.Data.SqlClient.SqlConnection)Host.Call(window, "getSQLConnection"))
                    Assert.Equal(System.Data.ConnectionState.Open, connection?.State);
                // No message box means the connection was made without any error being reported.
                Assert.Empty(boxes.Seen);
            }
        }

        /// <summary>The folder listing's query with only the most recent version, over all sets and then over one.</summary>
        [Fact]
        public void TheMostRecentVersionQueryReturnsTheNewestRowOfEachFile()
        {
            var sql = Host.Catalogue();
            int set = Host.AddSet(sql, "Documents");
            Host.AddFile(sql, set, @"C:\Data\report.txt", "Q0001", "A1", 10);
            // Both rows share a path: the second, from folder Q0002, is the one meant to win.
            int newest = Host.AddFile(sql, set, @"C:\Data\report.txt", "Q0002", "A2", 10);
            // Moving its DateStamp to tomorrow makes the second row the most recent by date as
            // well as by ID.
            sql.Execute("UPDATE [Catalog] SET DateStamp = @p1 WHERE ID = @p0", newest, DateTime.Today.AddDays(1));

            // The query runs twice, first with set 0 and the all-sets flag true, then with the
            // real set ID and the flag false; each pass must return exactly one row, the newest.
            using (var window = Open())
                foreach (long setId in new long[] { 0, set })
                    using (var reader = window.RestoreQuery_SQL_NewUI(setId, true, "report", DateTime.Today, DateTime.Today, setId == 0, true, "", null))
                    {
                        Assert.NotNull(reader);
                        Assert.True(reader.Read());
                        Assert.Equal(newest, Convert.ToInt32(reader["ID"]));
                        Assert.False(reader.Read());
                    }
        }

        [Fact]
        public void TickingAFileMarksItForRestoreAndUntickingClearsIt()
        {
            // A single file in a single set, unmarked to begin with.
            var sql = Host.Catalogue();
            int file = Host.AddFile(sql, Host.AddSet(sql, "Documents"), @"C:\Data\report.txt", "Q0001", "A1", 10);

            using (var window = Open())
            {
                RestoreUIControl control = Control(window);
                // OnChecked is called directly with the event data a tick raises, so no tree is
                // needed.
                Host.Call(control, "OnChecked", new FileIDEventArgs { FileID = file, Checked = true });
                // A tick writes 1 into the row's [Restore] column right away, and an untick writes
                // 0 back.
                Assert.Equal(1, Convert.ToInt32(sql.Scalar("SELECT [Restore] FROM [Catalog] WHERE ID = @p0", file)));

                Host.Call(control, "OnChecked", new FileIDEventArgs { FileID = file, Checked = false });
                Assert.Equal(0, Convert.ToInt32(sql.Scalar("SELECT [Restore] FROM [Catalog] WHERE ID = @p0", file)));
            }
        }

        /// <summary>Also when the file's dependent folder holds no copy of it.</summary>
        [Theory]
        [InlineData(null)]
        [InlineData("Q0001")]
        public void TheDetailsOfAFileOfTheSqlServerPlugInCarryTheInstanceOfItsSet(string dependentFolder)
        {
            // The instance name is stored only on the set's row in SetNames, so it can reach the
            // file's details only by way of its set.
            var sql = Host.Catalogue();
            int set = Host.AddSet(sql, "Databases");
            sql.Execute("UPDATE SetNames SET SQLInstance = 'SQLEXPRESS' WHERE ID = @p0", set);
            int file = Host.AddFile(sql, set, @"C:\SQL\sales.bak", "Q0003", "A4", 10);
            // The Plugin column turns the row into a SQL Server plug-in file; the theory's value
            // goes into its DependentFolder, null in one run.
            sql.Execute("UPDATE [Catalog] SET Plugin = 'SQL Server', DependentFolder = @p1 WHERE ID = @p0", file, dependentFolder);

            // Plug-in files show in the tree under their plug-in name, so the node is matched by
            // that prefix.
            cRestore entry = Details("Databases", "sales", "SQL Server/sales - ");
            Assert.Equal(1, entry.HasFullInformation);
            Assert.Equal("SQLEXPRESS", entry.SQLInstance);
        }

        [Fact]
        public void ASearchMarksOnlyAFileWhosePatchIsOnDiskAsHavingItsPatch()
        {
            var sql = Host.Catalogue();
            using (var work = new TempFolder())
            {
                // Patch files are looked for under the folder that PatchRefPath names.
                sql.Execute("UPDATE Preferences SET PatchRefPath = @p0", work.Path);
                // Only alpha's patch file is put on disk, in the BitBackup subfolder; Sub returns
                // a folder that already exists, so the write can go straight into it.
                File.WriteAllText(Path.Combine(work.Sub("BitBackup"), "alpha.patch"), "patch");
                int set = Host.AddSet(sql, "Documents");
                // alpha's row names the patch that was just written; beta's row names none.
                sql.Execute("UPDATE [Catalog] SET PatchName = 'alpha.patch' WHERE ID = @p0", Host.AddFile(sql, set, @"C:\Data\alpha.txt", "Q0001", "A1", 10));
                Host.AddFile(sql, set, @"C:\Data\beta.txt", "Q0001", "A2", 10);

                using (var window = Open())
                {
                    RestoreUIControl control = Control(window);
                    Host.Get<ComboBox>(control, "cmbBackupset").SelectedItem = "Documents";
                    control.SearchFiles(".txt", 1);
                    TreeNode[] tree = Tree(control);
                    // Each tree node's Tag holds the cRestore built for it, and the search sets
                    // bPatchExists on that object.
                    Assert.True(((cRestore)tree.Single(n => n.Text.StartsWith("alpha.txt - ")).Tag).bPatchExists);
                    Assert.False(((cRestore)tree.Single(n => n.Text.StartsWith("beta.txt - ")).Tag).bPatchExists);
                }
            }
        }

        /// <summary>
        /// The details of a file that a search of the set finds, as a tick asks for them: the file as the tree holds
        /// it (its node's text starting with <paramref name="node"/>), queued for restore as a tick does.
        /// </summary>
        private static cRestore Details(string set, string search, string node)
        {
            // The window is disposed before the caller checks anything, so every detail must
            // already be written into the returned entry.
            using (var window = Open())
            {
                RestoreUIControl control = Control(window);
                Host.Get<ComboBox>(control, "cmbBackupset").SelectedItem = set;
                control.SearchFiles(search, 1);
                cRestore entry = (cRestore)Tree(control).Single(n => n.Text.StartsWith(node)).Tag;
                // The entry is queued first, since the info request below is made for an entry
                // that a tick has queued.
                control.AddItemToRestore(entry);
                // The request fills in the remaining fields of this same entry object in place,
                // which is what the callers then assert on.
                Host.Call(control, "OnFileInfoRequested", new FileEventArgs(entry));
                return entry;
            }
        }

        [Fact]
        public void TheDetailsOfAPatchedFileFindItsBaseWhenALaterVersionsPatchRowFollowsItsOwn()
        {
            var sql = Host.Catalogue();
            using (var work = new TempFolder())
            {
                // The base patch file is looked for under PatchRefPath, in its BitBackup
                // subfolder.
                sql.Execute("UPDATE Preferences SET PatchRefPath = @p0", work.Path);
                // Only report.base is written to disk; later.base is left absent on purpose.
                File.WriteAllText(Path.Combine(work.Sub("BitBackup"), "report.base"), "base");
                int set = Host.AddSet(sql, "Documents");
                int file = Host.AddFile(sql, set, @"C:\Data\report.txt", "Q0001", "A1", 10);
                // Patch = 1 flags the catalogue row as patched, so its details go looking for a
                // base.
                sql.Execute("UPDATE [Catalog] SET Patch = 1 WHERE ID = @p0", file);
                // This Patch row belongs to this file's catalogue ID and names the base that
                // exists on disk.
                sql.Execute("INSERT INTO Patch (SetNameID, CatalogID, [FileName], BasePatchName, PatchStatus) VALUES (@p0, @p1, @p2, 'report.base', 0)", set, file, @"C:\Data\report.txt");
                // A second Patch row for the same file name but the next catalogue ID names a base
                // that is absent, so picking this row would leave bBaseExists false.
                sql.Execute("INSERT INTO Patch (SetNameID, CatalogID, [FileName], BasePatchName, PatchStatus) VALUES (@p0, @p1, @p2, 'later.base', 0)", set, file + 1, @"C:\Data\report.txt");

                cRestore entry = Details("Documents", "report", "report.txt - ");
                Assert.Equal(1, entry.HasFullInformation);
                Assert.True(entry.bBaseExists);
            }
        }

        /// <summary>A patch (type 2) whose name is kept by long path ID: its base is the earlier row of that ID.</summary>
        [Fact]
        public void TheDetailsOfALongPathPatchFindItsBaseByTheLongPathID()
        {
            var sql = Host.Catalogue();
            int set = Host.AddSet(sql, "Documents");
            // The earlier row, from Q0001, is the base; the later one, from Q0002, is the file
            // being restored.
            int baseId = Host.AddFile(sql, set, @"C:\Data\report.txt", "Q0001", "A1", 10);
            int file = Host.AddFile(sql, set, @"C:\Data\report.txt", "Q0002", "A2", 10);
            // The base row carries LongPathID 5, the same ID that the entry below is built with.
            sql.Execute("UPDATE [Catalog] SET LongPathID = 5, Patch = 1 WHERE ID = @p0", baseId);
            // The entry is built by hand rather than found by a search, with bPathID set and the
            // long path ID 5 as its final argument.
            var entry = new cRestore(file, @"C:\Data\report.txt", "001", "Q0002", set, DateTime.Today, "", @"C:\Data\report.txt", 1, "A2", 7, "",
                @"C:\DATA\REPORT.TXT", 10, 10, 2, "", false, "", 5) { bPathID = true, FullPFolder = "" };

            // The method is called directly, and the base it finds is given back as the returned
            // entry's bRcdID.
            using (var window = Open())
                Assert.Equal(baseId, ((cRestore)Host.Call(window, "PopulateRestore_forSQLDB_New", entry)).bRcdID);
        }

        [Fact]
        public void TheDetailsOfAFileOfADependentFolderCarryItsParentsRow()
        {
            var sql = Host.Catalogue();
            int set = Host.AddSet(sql, "Documents");
            // The parent row sits in folder Q0001.
            int parent = Host.AddFile(sql, set, @"C:\Data\report.txt", "Q0001", "A1", 10);
            int file = Host.AddFile(sql, set, @"C:\Data\report.txt", "Q0002", "A2", 10);
            // The later row names Q0001 as its dependent folder and is given tomorrow's DateStamp,
            // so it is the one whose node the search shows.
            sql.Execute("UPDATE [Catalog] SET DependentFolder = 'Q0001', DateStamp = @p1 WHERE ID = @p0", file, DateTime.Today.AddDays(1));

            cRestore entry = Details("Documents", "report", "report.txt - ");
            Assert.Equal(1, entry.HasFullInformation);
            Assert.True(entry.HasDependentFile);
            // bRcdID carries the parent row's ID, not the ID of the row that was ticked.
            Assert.Equal(parent, entry.bRcdID);
        }

        /// <summary>
        /// The user's path through the window: the Search button, a tick of a folder (its files marked and listed), a
        /// name search in the listed files, the Restore button; then a second folder and Restore again.
        /// </summary>
        [Fact]
        public void TheUsersSearchTicksNameSearchAndTwoRestoresBringTheFilesBackIntoTheChosenFolder()
        {
            var sql = Host.Catalogue();
            // All helpers are disposed in reverse order once the test ends, the server and folders
            // included.
            using (var uncaught = new UncaughtExceptions())
            using (var server = new BackupServerStandIn())
            using (var work = new TempFolder())
            using (var boxes = new MessageBoxes(DialogResult.OK))
            {
                // The catalogue is pointed at the backup server, with the reference folder placed
                // under the work folder.
                Host.UseServer(sql, server, work.Sub("ref"));
                // Restored files land in the dest folder that this setting names.
                Host.SetSetting("RestoreFolder", work.Sub("dest"));
                int docs = Host.AddSet(sql, "Documents");
                // Store returns the stored size, which becomes the row's size argument; the
                // Documents files sit in Q0001 and the Mail file in Q0002.
                Host.AddFile(sql, docs, @"C:\Data\report.txt", "Q0001", "ABC123.rbx", Host.Store(server, "/Q0001/ABC123.rbx", "report.txt", "quarterly figures"));
                Host.AddFile(sql, docs, @"C:\Data\budget.txt", "Q0001", "ABC124.rbx", Host.Store(server, "/Q0001/ABC124.rbx", "budget.txt", "next year's budget"));
                Host.AddFile(sql, Host.AddSet(sql, "Mail"), @"C:\Mail\letter.txt", "Q0002", "DEF200.rbx", Host.Store(server, "/Q0002/DEF200.rbx", "letter.txt", "dear customer"));

                using (var window = Open())
                {
                    // Unlike the earlier tests, this one goes through the buttons and the tree the
                    // way a user would.
                    RestoreUIControl control = Control(window);
                    // The tree holds the files' folders: ticking a folder marks its files and lists them.
                    SearchAndTickTheDataFolder(control);
                    // The pump lets the tick's marking and listing run before the counts are read.
                    Host.Pump();
                    // Only the two Documents files are marked; letter.txt, in the Mail set, stays
                    // unmarked.
                    Assert.Equal(2, Convert.ToInt32(sql.Scalar("SELECT COUNT(*) FROM [Catalog] WHERE [Restore] = 1")));
                    Assert.Equal(new[] { "budget.txt", "report.txt" }, Listed(control));

                    // The name search only narrows the grid: the Restore click below still brings
                    // back both marked files, budget and report alike.
                    TextBox searchFile = Host.Get<TextBox>(control, "txtSearchFile");
                    searchFile.Text = "bud";
                    // The KeyDown handler is invoked with Return, as pressing Enter in the box
                    // would do.
                    Host.Call(control, "txtSearchFile_KeyDown", searchFile, new KeyEventArgs(Keys.Return));
                    Assert.Equal(new[] { "budget.txt" }, Listed(control));

                    // The catalogue's [File] holds the path in capitals, as the backup writes it, and names the folder.
                    // The key as the client pads it takes the maker's unzip: the file comes back byte for byte.
                    Host.Get<Button>(control, "btnRestore").PerformClick();
                    // The target keeps the capitals of the [File] path: dest\DATA\REPORT.TXT.
                    string report = Path.Combine(work.Sub("dest"), "DATA", "REPORT.TXT");
                    // PumpUntil keeps the message loop going until both files are on disk, since
                    // the restore finishes outside the click.
                    Host.PumpUntil(() => File.Exists(report) && File.Exists(Path.Combine(work.Sub("dest"), "DATA", "BUDGET.TXT")));
                    Assert.Equal(System.Text.Encoding.UTF8.GetBytes("quarterly figures"), File.ReadAllBytes(report));

                    // A second folder is ticked in the same window after the first restore.
                    Tree(control).Single(node => node.FullPath == @"Data Files\C:\Mail").Checked = true;
                    // Restore is clicked again only once the button is enabled, since it is not
                    // clicked while it is disabled.
                    Host.PumpUntil(() => Host.Get<Button>(control, "btnRestore").Enabled);
                    Host.Get<Button>(control, "btnRestore").PerformClick();
                    // The Mail file lands under MAIL in capitals, just as the Documents files
                    // landed under DATA.
                    string letter = Path.Combine(work.Sub("dest"), "MAIL", "LETTER.TXT");
                    Host.PumpUntil(() => File.Exists(letter));
                    Assert.Equal("dear customer", File.ReadAllText(letter));
                }
                // Nothing thrown elsewhere during the whole path may go unhandled.
                Assert.Empty(uncaught.Seen);
            }
        }

        /// <summary>A catalogue whose rows have no FileIndex yet: the Search button fills it in, at the last backslash.</summary>
        [Fact]
        public void TheSearchButtonPutsAFileNamedLikeItsFolderInThatFolder()
        {
            var sql = Host.Catalogue();
            // The file's name, Data, is the same as its folder's name.
            int file = Host.AddFile(sql, Host.AddSet(sql, "Documents"), @"C:\Data\Data", "Q0001", "A1", 10);
            // A null FileIndex is what the Search button is expected to fill in.
            sql.Execute("UPDATE [Catalog] SET FileIndex = NULL WHERE ID = @p0", file);

            using (var window = Open())
            {
                RestoreUIControl control = Control(window);
                // The pump after the tick gives the listing time to complete.
                SearchAndTickTheDataFolder(control);
                Host.Pump();
                // In C:\Data\Data the last backslash is at index 7 (C0 :1 \2 D3 a4 t5 a6 \7), so
                // FileIndex 7 splits the path into folder C:\Data and name Data.
                Assert.Equal(7, Convert.ToInt32(sql.Scalar("SELECT FileIndex FROM [Catalog] WHERE ID = @p0", file)));
                // The grid lists the file by its name, Data, so it is shown as a file inside that
                // folder and not as a folder.
                Assert.Equal(new[] { "Data" }, Listed(control));
            }
        }

        /// <summary>The user's Search button, then a tick of the files' folder C:\Data once the tree shows it.</summary>
        private static void SearchAndTickTheDataFolder(RestoreUIControl control)
        {
            // The tree is filled outside the click, so the code waits for the C:\Data node before
            // ticking it.
            Host.Get<Button>(control, "btnSearch").PerformClick();
            Host.PumpUntil(() => Tree(control).Any(node => node.FullPath == @"Data Files\C:\Data"));
            Tree(control).Single(node => node.FullPath == @"Data Files\C:\Data").Checked = true;
        }

        /// <summary>The names of the files that the window's grid lists.</summary>
        private static string[] Listed(RestoreUIControl control) =>
            Host.Get<DataGridView>(control, "sgFiles").Rows.Cast<DataGridViewRow>().Where(row => !row.IsNewRow).Select(row => Convert.ToString(row.Cells[3].Value)).OrderBy(name => name).ToArray();

        /// <summary>"Restore All" ticked, the Search button restores what it finds, with no tree in between.</summary>
        [Fact]
        public void RestoreAllWithTheSearchButtonBringsEveryFoundFileBack()
        {
            // No tree is used here; the search alone starts the restore.
            var sql = Host.Catalogue();
            using (var server = new BackupServerStandIn())
            using (var work = new TempFolder())
            using (var boxes = new MessageBoxes(DialogResult.OK))
            {
                Host.UseServer(sql, server, work.Sub("ref"));
                Host.SetSetting("RestoreFolder", work.Sub("dest"));
                // Store gives back the stored size, which the catalogue row then records.
                long size = Host.Store(server, "/Q0001/ABC123.rbx", "report.txt", "quarterly figures");
                Host.AddFile(sql, Host.AddSet(sql, "Documents"), @"C:\Data\report.txt", "Q0001", "ABC123.rbx", size);

                using (var window = Open())
                {
                    RestoreUIControl control = Control(window);
                    Host.Get<TextBox>(control, "txtSearchString").Text = "report";
                    // With Restore All ticked, the Search button goes straight to restoring what
                    // it finds.
                    Host.Get<CheckBox>(control, "chkRestoreAll").Checked = true;
                    Host.Get<Button>(control, "btnSearch").PerformClick();

                    string restored = Path.Combine(work.Sub("dest"), "DATA", "REPORT.TXT");
                    // This wait passes 150 to PumpUntil, unlike the other waits, which pass
                    // nothing.
                    Host.PumpUntil(() => File.Exists(restored), 150);
                    // The process-wide switch stays on until the next Search button, which the other tests don't click.
                    Manager.RestoreAll = false;
                    Assert.Equal("quarterly figures", File.ReadAllText(restored));
                }
            }
        }

        /// <summary>
        /// Files ticked in the window and left unrestored are offered again when it is next opened: accepting ticks
        /// their folders, lists them, and Restore brings them back.
        /// </summary>
        [Fact]
        public void ResumingTheMarkedFilesListsThemAndRestoreBringsThemBack()
        {
            // Answering Yes to every box accepts the resume offer when the window opens the second
            // time.
            var sql = Host.Catalogue();
            using (var uncaught = new UncaughtExceptions())
            using (var server = new BackupServerStandIn())
            using (var work = new TempFolder())
            using (var boxes = new MessageBoxes(DialogResult.Yes))
            {
                Host.UseServer(sql, server, work.Sub("ref"));
                Host.SetSetting("RestoreFolder", work.Sub("dest"));
                long size = Host.Store(server, "/Q0001/ABC123.rbx", "report.txt", "quarterly figures");
                Host.AddFile(sql, Host.AddSet(sql, "Documents"), @"C:\Data\report.txt", "Q0001", "ABC123.rbx", size);
                // The first window only marks the file and closes without restoring, so the mark
                // stays in the catalogue.
                using (var window = Open())
                {
                    RestoreUIControl control = Control(window);
                    SearchAndTickTheDataFolder(control);
                    Host.Pump();
                }

                // The second window finds the mark left by the first and makes its offer while
                // opening.
                using (var window = Open())
                {
                    RestoreUIControl control = Control(window);
                    Assert.Contains(boxes.Seen, text => text.Contains("You have some files marked for Restore"));
                    // The resumed marks fill the tree after the answer: wait for it as a user would.
                    Host.PumpUntil(() => Tree(control).Any(node => node.FullPath == @"Data Files\C:\Data"));
                    // Accepting the offer ticks the folder again and lists its file in the grid.
                    Assert.True(Tree(control).Single(node => node.FullPath == @"Data Files\C:\Data").Checked);
                    Assert.Equal(new[] { "report.txt" }, Listed(control));
                    Host.Get<Button>(control, "btnRestore").PerformClick();
                    string restored = Path.Combine(work.Sub("dest"), "DATA", "REPORT.TXT");
                    Host.PumpUntil(() => File.Exists(restored));
                    Assert.Equal("quarterly figures", File.ReadAllText(restored));
                }
                Assert.Empty(uncaught.Seen);
            }
        }

        [Fact]
        public void TheWindowShowsTheTextsOfTheUsersLanguage()
        {
            // The catalogue is set up for the language "Deutsch", and the window looks up its
            // texts in Culture\Deutsch\Deutsch.ini under the catalogue's folder.
            var sql = Host.Catalogue("Deutsch");
            string folder = Path.Combine(sql.Folder, "Culture", "Deutsch");
            Directory.CreateDirectory(folder);
            // The [restore] section supplies the window title (Title) and the resume box's two
            // texts (Msg4 and Msg5).
            File.WriteAllText(Path.Combine(folder, "Deutsch.ini"), "[restore]\r\nTitle=Dateien zum Wiederherstellen\r\n" +
                "Msg4=Einige Dateien sind zum Wiederherstellen markiert. Laden?\r\nMsg5=Wiederherstellung fortsetzen\r\n");
            // A marked file (the trailing -1) is what makes the window show the resume box on
            // opening.
            Host.AddFile(sql, Host.AddSet(sql, "Dokumente"), @"C:\Daten\brief.txt", "Q0001", "A1", 10, -1);

            using (var boxes = new MessageBoxes(DialogResult.No))
            using (var window = new calbeZo())
            {
                window.Show();
                Host.Pump();
                Assert.Equal("Dateien zum Wiederherstellen", window.Text);
                // The box must show both translated texts, Msg5 and Msg4.
                Assert.Contains(boxes.Seen, text => text.Contains("Wiederherstellung fortsetzen") && text.Contains("Einige Dateien sind zum Wiederherstellen markiert. Laden?"));
            }
        }

        [Fact]
        public void TheSilentFormRestoresOnlyTheMarkedFilesFromTheServerIntoTheFolder()
        {
            var sql = Host.Catalogue();
            using (var server = new BackupServerStandIn())
            using (var work = new TempFolder())
            {
                // Only the server is set up here; no window is opened and no message box is
                // answered.
                Host.UseServer(sql, server, work.Sub("ref"));
                int docs = Host.AddSet(sql, "Documents");
                long size = Host.Store(server, "/Q0001/ABC123.rbx", "report.txt", "quarterly figures");
                // Only report.txt is marked (the trailing -1); budget.txt is stored on the server
                // but left unmarked.
                int marked = Host.AddFile(sql, docs, @"C:\Data\report.txt", "Q0001", "ABC123.rbx", size, -1);
                size = Host.Store(server, "/Q0001/ABC124.rbx", "budget.txt", "next year's budget");
                Host.AddFile(sql, docs, @"C:\Data\budget.txt", "Q0001", "ABC124.rbx", size);

                // Built with true and a target folder, the form restores straight into that folder
                // when Start_Restore is called.
                var restore = new calbeZo(true, work.Sub("dest"));
                restore.Start_Restore();

                Assert.Equal("quarterly figures", File.ReadAllText(Path.Combine(work.Sub("dest"), "Data", "report.txt")));
                // The unmarked file must not be restored at all.
                Assert.False(File.Exists(Path.Combine(work.Sub("dest"), "Data", "budget.txt")));
                // The marks are cleared once the files are back.
                Assert.Equal(0, Convert.ToInt32(sql.Scalar("SELECT [Restore] FROM [Catalog] WHERE ID = @p0", marked)));
            }
        }

        /// <summary>
        /// Restored long-path files go back into their original folder (kept, as the backup writes it, without a
        /// closing backslash); where that folder can't be made, into the temporary folder's LongFileName_Restore, where
        /// a taken name without an extension gets a number, and the next rows still move.
        /// </summary>
        [Fact]
        public void MovingToTheOriginalLocationFillsTheFolderOrNumbersATakenNameInTheTemporaryFolder()
        {
            var sql = Host.Catalogue();
            using (var work = new TempFolder())
            using (var window = Open())
            {
                // TempPath points at the work folder, under which the LongFileName_Restore
                // fallback folder lives.
                sql.Execute("UPDATE Preferences SET TempPath = @p0", work.Path);
                string fallback = work.Sub("LongFileName_Restore"), restored = work.Sub("restored");
                // An older README already in the fallback folder takes its name, so the incoming
                // one must be numbered.
                File.WriteAllText(Path.Combine(fallback, "README"), "older");
                File.WriteAllText(Path.Combine(restored, "README"), "read me");
                File.WriteAllText(Path.Combine(restored, "notes.txt"), "notes");
                File.WriteAllText(Path.Combine(restored, "plan.txt"), "plan");
                // A file where the original folder's parent should be, so that the folder can't be made.
                File.WriteAllText(Path.Combine(work.Path, "blocked"), "");
                // Each row has five columns, filled in as: an empty first value, the original
                // folder, the name, the folder holding the restored copy, and the name again.
                var rows = new System.Data.DataTable();
                for (int i = 0; i < 5; i++) rows.Columns.Add();
                foreach (string name in new[] { "README", "notes.txt" })
                    rows.Rows.Add("", Path.Combine(work.Path, "blocked", "sub"), name, restored, name);
                rows.Rows.Add("", work.Sub("original"), "plan.txt", restored, "plan.txt");
                // The rows are handed over through the process-wide Manager.objds256 and replaced
                // with an empty table right after the call.
                Manager.objds256 = rows;
                Host.Call(window, "MoveFilesToOrgLocation");
                Manager.objds256 = new System.Data.DataTable();
                // The taken name README, which has no extension, becomes README(1); notes.txt
                // keeps its own name in the fallback folder.
                Assert.Equal("read me", File.ReadAllText(Path.Combine(fallback, "README(1)")));
                Assert.Equal("notes", File.ReadAllText(Path.Combine(fallback, "notes.txt")));
                // plan.txt, which comes after the two blocked rows, still reaches its original
                // folder.
                Assert.Equal("plan", File.ReadAllText(Path.Combine(work.Path, "original", "plan.txt")));
            }
        }

        /// <summary>
        /// After a move to a changed location the restore's temporary tree is deleted from the folder that TempPath
        /// names; a temporary folder outside it is left, and so is the user's folder that its path starts with.
        /// </summary>
        [Fact]
        public void MovingToAChangedLocationDeletesNoFolderWhenTheTemporaryFolderIsNotUnderTempPath()
        {
            var sql = Host.Catalogue();
            using (var work = new TempFolder())
            using (var window = Open())
            {
                // The user's folder holds a file that must survive the move.
                string documents = work.Sub("Documents");
                File.WriteAllText(Path.Combine(documents, "letter.txt"), "keep");
                // A TempPath folder whose name is as long as the user's folder path.
                sql.Execute("UPDATE Preferences SET TempPath = @p0", @"C:\" + new string('T', documents.Length));
                // The restore's temporary folder is placed inside the user's folder, outside
                // TempPath.
                Manager.sDPathTemps = Path.Combine(documents, "Restore");
                // sDPathNew names the changed target location for the move.
                Manager.sDPathNew = work.Sub("new");
                var rows = new System.Data.DataTable();
                for (int i = 0; i < 5; i++) rows.Columns.Add();
                // A single row, with the same five columns as the original-location test.
                rows.Rows.Add("", @"C:\Data", "report.txt", "", "report.txt");
                Manager.objds256 = rows;
                // The rows are passed through Manager.objds256 and replaced with an empty table
                // once the call returns.
                Host.Call(window, "MoveFilesToOrgLocation_ChnLoc");
                Manager.objds256 = new System.Data.DataTable();
                // letter.txt still being there shows that the user's folder was not deleted.
                Assert.True(File.Exists(Path.Combine(documents, "letter.txt")));
            }
        }
    }
}
