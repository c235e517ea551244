/*
 * Checks that the shown restore screen ties its tree and file grid to the catalogue's Restore
 * flags. The test inserts a catalogue row in a new backup set and shows the control through Host
 * without a backup server. It searches that set, checks the folder node and reads Restore back as
 * 1. It then attaches a header checkbox to the grid the way the screen does, clears it, and
 * expects Restore back at 0.
 */
using System;
using System.Windows.Forms;
using TestSupport;
using Xunit;

public class CatalogueTests
{
    [Fact]
    public void SearchListsTheSetsFoldersAndCheckingAFolderMarksItsFilesInTheCatalogue()
    {
        using (var host = new Host())
        {
            SqlServerStandIn sql = host.Catalogue;
            sql.Execute("INSERT INTO SetNames ([Name]) VALUES ('Documents')");
            int set = Convert.ToInt32(sql.Scalar("SELECT MAX(ID) FROM SetNames"));
            // FileIndex 7 is the position of the last backslash in "C:\Docs\plan.txt", counting
            // from 0. Attributes holds the key encrypted, the same way the catalogue stores it.
            sql.Execute("INSERT INTO [Catalog] (DateStamp, SetNameID, Extension, [File], [Restore], [Status], Attributes, [Filename], StoreMethod, " +
                "StoreName, LPathID, OrigSize, PrepSize, EncryptMethod, SubFolder, Patch, Plugin, ModifiedDate, BackupLocation, FileIndex) " +
                "VALUES (@p0, @p1, 'txt', 'plan.txt', 0, 2, @p2, @p3, 1, 'DOC001.rbx', 0, 8, 8, 0, 'Q0005', 0, '', @p0, '', 7)",
                DateTime.Today, set, BackupServerStandIn.Encrypt(Host.Key), @"C:\Docs\plan.txt");
            int id = Convert.ToInt32(sql.Scalar("SELECT MAX(ID) FROM [Catalog]"));
            // With a null server, Wire answers RestoreStarted with empty login values and port 21.
            // No restore runs here, so they are never used.
            var ui = host.ShownControl(null, out Form form);
            ui.AddBackupset("All");
            ui.AddBackupset("Documents");
            Host.Control<ComboBox>(ui, "cmbBackupset").SelectedItem = "Documents";

            Host.Click(ui, "btnSearch");
            TreeNode docs = Find(Host.Control<TreeView>(ui, "tvwSelection").Nodes, "Docs");
            Assert.NotNull(docs);
            docs.Checked = true;
            // Lets the check handler's message processing finish before the catalogue is read.
            Application.DoEvents();
            Assert.Equal(1, Convert.ToInt32(sql.Scalar("SELECT [Restore] FROM [Catalog] WHERE ID = @p0", id)));

            // The grid's header checkbox, as AddCheckboxHeader makes it: clearing it clears the mark of each file listed.
            var header = new CheckBox { Name = "chkboxSelect", Checked = true };
            // Binds the control's private handler by name. Delegate.CreateDelegate throws if no
            // method of that name and signature exists.
            header.CheckedChanged += (EventHandler)Delegate.CreateDelegate(typeof(EventHandler), ui, "chkboxSelect_CheckedChanged");
            Host.Control<DataGridView>(ui, "sgFiles").Controls.Add(header);
            // Clearing the checkbox raises CheckedChanged, which clears the mark of each listed
            // file.
            header.Checked = false;
            form.Close();

            Assert.Equal(0, Convert.ToInt32(sql.Scalar("SELECT [Restore] FROM [Catalog] WHERE ID = @p0", id)));
        }
    }

    /// <summary>
    /// Depth-first, parent before children. Returns the first node whose text matches exactly, or
    /// null if none does.
    /// </summary>
    private static TreeNode Find(TreeNodeCollection nodes, string text)
    {
        foreach (TreeNode node in nodes)
        {
            if (node.Text == text) return node;
            TreeNode found = Find(node.Nodes, text);
            if (found != null) return found;
        }
        return null;
    }
}
