using System;
using System.Linq;
using System.Windows.Forms;
using Restore.UIControls;
using System.IO;
using TestSupport;
using Xunit;

namespace CalbeZo.Tests
{
    [Collection("window")]
    public class RestoreWindowTests
    {
        [Fact]
        public void OpeningListsTheBackupSetsAndOffersToResumeMarkedFiles()
        {
            var sql = Host.Catalogue();
            int docs = Host.AddSet(sql, "Documents");
            Host.AddSet(sql, "Mail");
            int marked = Host.AddFile(sql, docs, @"C:\Data\report.txt", "Q0001", "A1", 10, -1);

            using (var boxes = new MessageBoxes(DialogResult.No))
            using (var window = new calbeZo())
            {
                window.Show();
                Host.Pump();
                var sets = Host.Get<ComboBox>(Host.Get<RestoreUIControl>(window, "GarleVikUI"), "cmbBackupset");
                Assert.Equal(new[] { "All", "Documents", "Mail" }, sets.Items.Cast<object>().Select(o => o.ToString()).ToArray());
                Assert.Contains(boxes.Seen, text => text.Contains("You have some files marked for Restore"));
            }
            // Declining the offer clears the marks, so it is not made again.
            Assert.Equal(0, Convert.ToInt32(sql.Scalar("SELECT [Restore] FROM [Catalog] WHERE ID = @p0", marked)));
        }

        [Fact]
        public void TheWindowShowsTheTextsOfTheUsersLanguage()
        {
            var sql = Host.Catalogue("Deutsch");
            string folder = Path.Combine(sql.Folder, "Culture", "Deutsch");
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "Deutsch.ini"), "[restore]\r\nTitle=Dateien zum Wiederherstellen\r\n" +
                "Msg4=Einige Dateien sind zum Wiederherstellen markiert. Laden?\r\nMsg5=Wiederherstellung fortsetzen\r\n");
            Host.AddFile(sql, Host.AddSet(sql, "Dokumente"), @"C:\Daten\brief.txt", "Q0001", "A1", 10, -1);

            using (var boxes = new MessageBoxes(DialogResult.No))
            using (var window = new calbeZo())
            {
                window.Show();
                Host.Pump();
                Assert.Equal("Dateien zum Wiederherstellen", window.Text);
                Assert.Contains(boxes.Seen, text => text.Contains("Wiederherstellung fortsetzen") && text.Contains("Einige Dateien sind zum Wiederherstellen markiert. Laden?"));
            }
        }

        [Fact]
        public void TheSilentFormRestoresTheMarkedFilesFromTheServerIntoTheFolder()
        {
            var sql = Host.Catalogue();
            using (var server = new BackupServerStandIn())
            using (var work = new TempFolder())
            {
                Host.UseServer(sql, server, work.Sub("ref"));
                int docs = Host.AddSet(sql, "Documents");
                long size = Host.Store(server, "/Q0001/ABC123.rbx", "report.txt", "quarterly figures");
                int marked = Host.AddFile(sql, docs, @"C:\Data\report.txt", "Q0001", "ABC123.rbx", size, -1);

                var restore = new calbeZo(true, work.Sub("dest"));
                restore.Start_Restore();

                Assert.Equal("quarterly figures", File.ReadAllText(Path.Combine(work.Sub("dest"), "Data", "report.txt")));
                // The marks are cleared once the files are back.
                Assert.Equal(0, Convert.ToInt32(sql.Scalar("SELECT [Restore] FROM [Catalog] WHERE ID = @p0", marked)));
            }
        }
    }
}
