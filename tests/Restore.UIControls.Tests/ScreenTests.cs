using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using Restore.UIControls;
using TestSupport;
using Xunit;

public class ScreenTests
{
    [Fact]
    public void RestoreButtonRetriesAFailedFileAndReportsItRestored()
    {
        using (var host = new Host())
        using (var server = new BackupServerStandIn())
        {
            string stored = server.FileOf("/Q0003/LATE01.rbx");
            string source = Path.Combine(host.Folder, "late.rbx");
            long size = host.Store(source, "late.txt", "arrived for the retry");
            var ui = host.ShownControl(server, out Form form);
            var restored = new List<long>();
            int finished = 0;
            ui.FileRestoreFinished += (s, e) => restored.Add(e.FileID);
            ui.RestoreFinished += (s, e) =>
            {
                // The first pass fails: the stored copy reaches the server only for the retry.
                if (++finished == 1)
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(stored));
                    File.Copy(source, stored);
                }
            };
            ui.AddItemToRestore(Host.File(31, @"C:\Data\late.txt", "Q0003", "LATE01.rbx", size));

            Host.Click(ui, "btnRestore");
            Host.PumpUntil(() => finished >= 2);
            form.Close();

            Assert.Equal(2, finished);
            Assert.Equal("arrived for the retry", File.ReadAllText(host.Restored("Data/late.txt")));
            Assert.Contains(31L, restored);
        }
    }

    [Fact]
    public void CancellingARunningRestoreTellsTheHostItMayClose()
    {
        using (var host = new Host())
        using (var server = new BackupServerStandIn())
        {
            var ui = host.ShownControl(server, out Form form);
            bool cancelled = false, finished = false;
            ui.Cancelled += (s, e) => cancelled = true;
            ui.RestoreFinished += (s, e) => finished = true;
            ui.AddItemToRestore(Host.File(41, @"C:\Data\big.txt", "Q0004", "BIG001.rbx", 100));

            Host.Click(ui, "btnRestore");
            Manager.ProcessCancelled = true;
            Host.PumpUntil(() => cancelled);
            form.Close();

            Assert.True(cancelled);
            Assert.False(finished);
            Assert.True(Manager.CanClose);
        }
    }

    /// <summary>A mail file restored where only Exchange 2010 is installed goes to the mail restore as 2010.</summary>
    [Fact]
    public void AMailFileWhereOnlyExchange2010IsSetIsRestoredAsExchange2010()
    {
        const string plugin = @"SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server";
        using (var host = new Host())
        using (var server = new BackupServerStandIn())
        {
            using (RegistryKey exchange = Registry.LocalMachine.CreateSubKey(plugin))
            {
                exchange.SetValue("64Bit", "False");
                exchange.SetValue("exch2010", @"C:\Exchange");
            }
            long size = host.Store(server.FileOf("/Q0007/MAIL01.rbx"), "box.pst", "mailbox");
            var ui = host.ShownControl(server, out Form form);
            cRestore mail = Host.File(71, @"C:\Mail\box.pst", "Q0007", "MAIL01.rbx", size);
            mail.PlugIn = "Exchange Server";
            ui.AddItemToRestore(mail);

            Host.Click(ui, "btnRestore");
            Host.PumpUntil(() => host.Log().Contains("Error connecting to Exchange "));
            form.Close();
            Registry.LocalMachine.DeleteSubKeyTree(plugin);

            // No Exchange server is here: the login fails, and the log names the version detected.
            Assert.Contains("Error connecting to Exchange 2010:", host.Log());
        }
    }

    /// <summary>A file of no plug-in (PlugIn null) that the host's search lists is ticked into the restore list.</summary>
    [Fact]
    public void TickingASearchedFileOfNoPlugInAddsItToTheRestoreList()
    {
        using (var host = new Host())
        {
            var ui = host.ShownControl(null, out Form form);
            cRestore file = Host.File(51, @"C:\Data\plain.txt", "Q0005", "PLAIN5.rbx", 10);
            file.PlugIn = null;
            ui.AddItem(@"C:\", @"C:\Data\plain.txt", file);
            TreeNode node = Host.Control<TreeView>(ui, "tvwSelection").Nodes.Find(@"C:\Data\plain.txt\", true).Single();

            node.Checked = true;
            form.Close();

            Assert.Equal("1", Host.Control<Label>(ui, "lblFilesSelected").Text);
        }
    }
}
