using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using Restore.UIControls;
using Xunit;

namespace CalbeZo.Tests
{
    [Collection("window")]
    public class PlugInSelectionTests
    {
        private const string ExchangeKey = @"SOFTWARE\FennoVik, Inc.\QuadaVio\Plugins\Exchange Server";

        /// <summary>
        /// A ticked plug-in item decides what the Restore button asks: an Exchange mailbox the PST restore (Exchange
        /// 2010 here), a full image the VHD question, any other plug-in, with the restore redirected to a folder, the
        /// warning that plug-in files go back to their original place.
        /// </summary>
        [Fact]
        public void TickingAPlugInItemMakesTheRestoreAskItsQuestion()
        {
            var sql = Host.Catalogue();
            int set = Host.AddSet(sql, "Plug-ins");
            int mailbox = Host.AddFile(sql, set, @"Exchange Server\MailBoxes\John Smith", "Q0009", "E1", 10);
            sql.Execute("UPDATE [Catalog] SET Plugin = 'Exchange Server', [File] = [Filename] WHERE ID = @p0", mailbox);
            sql.Execute("UPDATE [Catalog] SET Plugin = 'Full Image Backup' WHERE ID = @p0", Host.AddFile(sql, set, @"Full Image Backup\Volume C", "Q0009", "E2", 10));
            sql.Execute("UPDATE [Catalog] SET Plugin = 'System State' WHERE ID = @p0", Host.AddFile(sql, set, @"C:\Windows\System32\config\SYSTEM", "Q0009", "E3", 10));
            object exch2010;
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ExchangeKey))
            {
                exch2010 = key.GetValue("exch2010");
                key.SetValue("exch2010", "true");
            }
            try
            {
                Assert.Contains(AskedOnRestore(sql, "John Smith"), text => text.StartsWith("Restore to PST file?: Exchange Server 2010 data can be restored to PST file format"));
                Assert.Contains(AskedOnRestore(sql, "VOLUME C - "), text => text.StartsWith("Full Image Backup - Restore to VHD file?: Full Image Backups can be restored to a VHD file"));
                Assert.Contains(AskedOnRestore(sql, "System State - "), text => text.StartsWith("Plugin Restore: Plugin Files(System State, Active Directory, SQL Server, Exchange Server, SharePoint) will always be restored to the Original Location."));
            }
            finally
            {
                using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ExchangeKey))
                {
                    if (exch2010 == null)
                        key.DeleteValue("exch2010", false);
                    else
                        key.SetValue("exch2010", exch2010);
                }
                // Answering No to the volume restore's format question leaves these set for the process.
                Manager.RestoreLocation = null;
                Manager.BmrRestoreLocation = null;
            }
        }

        /// <summary>A full image restored as a VHD file, with the restore already redirected, goes to the redirect folder.</summary>
        [Fact]
        public void AFullImageRestoredAsAVhdFileGoesToTheRedirectFolder()
        {
            var sql = Host.Catalogue();
            int set = Host.AddSet(sql, "Plug-ins");
            sql.Execute("UPDATE [Catalog] SET Plugin = 'Full Image Backup' WHERE ID = @p0", Host.AddFile(sql, set, @"Full Image Backup\Volume C", "Q0009", "E2", 10));
            try
            {
                Assert.Contains(AskedOnRestore(sql, "VOLUME C - ", DialogResult.Yes), text => text.StartsWith("Full Image Backup - Restore to VHD file?"));
                Assert.Equal(sql.Folder, Manager.BmrRestoreLocation);
                Assert.Equal(sql.Folder, Manager.RestoreLocation);
            }
            finally
            {
                Manager.RestoreLocation = null;
                Manager.BmrRestoreLocation = null;
                Manager.IsVhdRestore = false;
            }
        }

        /// <summary>
        /// In a window opened as the COM host opens it, over the set's files as the host's search lists them, ticks the
        /// item whose name starts with item and clicks Restore, answering No (or answer); returns the message boxes seen.
        /// </summary>
        private static List<string> AskedOnRestore(TestSupport.SqlServerStandIn sql, string item, DialogResult answer = DialogResult.No)
        {
            sql.Execute("UPDATE [Catalog] SET [Restore] = 0");
            using (var boxes = new MessageBoxes(answer))
            using (var window = new calbeZo())
            {
                window.Show();
                Host.Pump();
                RestoreUIControl control = Host.Get<RestoreUIControl>(window, "GarleVikUI");
                Host.Get<ComboBox>(control, "cmbBackupset").SelectedItem = "Plug-ins";
                control.SearchFiles("*", 1);
                Nodes(Host.Get<TreeView>(control, "tvwSelection").Nodes).Single(node => node.Text.StartsWith(item)).Checked = true;
                Host.Pump();
                Host.Get<Button>(control, "btnRestore").PerformClick();
                return boxes.Seen;
            }
        }

        private static IEnumerable<TreeNode> Nodes(TreeNodeCollection level)
        {
            foreach (TreeNode node in level)
            {
                yield return node;
                foreach (TreeNode child in Nodes(node.Nodes))
                    yield return child;
            }
        }
    }
}
