using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Dart.PowerTCP.Ftp;

namespace Restore.UIControls
{
    /// <summary>
    /// The control as the delete window (JalriLin.jalriLin, part 011) embeds it. With DeleteMode set, a checked
    /// file is handed to the host (Checked), which marks it [Delete] in the catalogue, and the Restore button, or
    /// Delete_Start for the silent window, deletes the stored copies of the marked files from the local store or
    /// the backup server and takes their rows out of the catalogue. Search goes to the host (SearchStarted).
    /// </summary>
    public partial class RestoreUIControl : UserControl
    {
        private bool bDeleteMode;

        /// <summary>Set by the delete window, once: the control then stays a delete control.</summary>
        public bool DeleteMode
        {
            get { return bDeleteMode; }
            set
            {
                if (!value || bDeleteMode)
                    return;
                bDeleteMode = true;
                btnSearch.Click -= btnSearch_Click;
                btnSearch.Click += btnSearchDelete_Click;
                tvwSelection.AfterCheck -= tvwSelection_AfterCheck;
                tvwSelection.AfterCheck += tvwSelection_AfterCheckDelete;
                btnRestore.Click -= btnRestore_Click;
                btnRestore.Click += btnDelete_Click;
                btnRestore.Text = "Delete";
                // The search text goes to the host; Restore All has no delete counterpart.
                chkRestoreAll.Visible = false;
                lblSearch.Location = new Point(330, 46);
                txtSearchString.Location = new Point(450, 43);
                txtSearchString.Size = new Size(250, 20);
                lblSearch.Visible = txtSearchString.Visible = true;
            }
        }

        /// <summary>The host searches the catalogue (SearchStarted) and lists what it finds (DelegateAddItem).</summary>
        private void btnSearchDelete_Click(object sender, EventArgs e)
        {
            tvwSelection.Nodes.Clear();
            cRestoreList.Clear();
            SearchFiles(txtSearchString.Text, 0);
        }

        /// <summary>A checked or unchecked file goes to the host; a folder passes its check on to what it holds.</summary>
        private void tvwSelection_AfterCheckDelete(object sender, TreeViewEventArgs e)
        {
            cRestore cRest = e.Node.Tag as cRestore;
            if (cRest != null && cRest.RealRestore && cRest.FileName != null)
            {
                FileIDEventArgs args = new FileIDEventArgs();
                args.FileID = cRest.RcdID;
                args.Checked = e.Node.Checked;
                OnChecked(args);
            }
            foreach (TreeNode child in e.Node.Nodes)
            {
                if (child.Checked != e.Node.Checked)
                    child.Checked = e.Node.Checked;
            }
        }

        private void btnDelete_Click(object sender, EventArgs e)
        {
            List<TreeNode> nodes = new List<TreeNode>();
            CheckedFileNodes(tvwSelection.Nodes, nodes);
            cRestoreList.Clear();
            foreach (TreeNode node in nodes)
                cRestoreList.Add((cRestore)node.Tag);
            List<cRestore> deleted = DeleteListedFiles();
            foreach (TreeNode node in nodes)
            {
                if (deleted.Contains((cRestore)node.Tag))
                    node.Remove();
            }
        }

        private static void CheckedFileNodes(TreeNodeCollection tNodes, List<TreeNode> nodes)
        {
            foreach (TreeNode node in tNodes)
            {
                cRestore cRest = node.Tag as cRestore;
                if (node.Checked && cRest != null && cRest.RealRestore && cRest.FileName != null)
                    nodes.Add(node);
                CheckedFileNodes(node.Nodes, nodes);
            }
        }

        /// <summary>Deletes the files that the silent window queued with AddItemToRestore.</summary>
        public void Delete_Start()
        {
            Manager.WriteLog("Delete_Start()", 0);
            if (cRestoreList.Count > 0)
                DeleteListedFiles();
            else
                Manager.WriteLog("No files marked for delete, Please mark the files in the database and try the delete again", 0);
        }

        /// <summary>
        /// Asks the host for the server's login and the local store (RestoreStarted), then for each file its
        /// details (FileInfoRequested), deletes its stored copy and its catalogue row, and tells the host
        /// (FileRestoreFinished); RestoreFinished at the end. Returns the files deleted.
        /// </summary>
        private List<cRestore> DeleteListedFiles()
        {
            List<cRestore> deleted = new List<cRestore>();
            if (cRestoreList.Count == 0)
                return deleted;
            OnRestoreStarted(EventArgs.Empty);
            Ftp ftp = null;
            try
            {
                cRestore cRest;
                while ((cRest = cRestoreList.getNextFile()) != null)
                {
                    OnFileInfoRequested(new FileEventArgs(cRest));
                    AddStatus("Deleting " + cRest.FileName);
                    if (DeleteStoredCopy(cRest, ref ftp) && DeleteCatalogRow(cRest.RcdID))
                    {
                        deleted.Add(cRest);
                        FileIDEventArgs args = new FileIDEventArgs();
                        args.FileID = cRest.RcdID;
                        OnFileRestoreFinished(args);
                    }
                }
            }
            finally
            {
                if (ftp != null)
                    ftp.Dispose();
            }
            AddStatus(deleted.Count + " of " + cRestoreList.Count + " file(s) deleted");
            OnRestoreFinished();
            return deleted;
        }

        /// <summary>
        /// Deletes the file's stored copy where a restore reads it: the local store when it lies there, else the
        /// backup server (/&lt;sub folder&gt;/&lt;store name&gt;). A copy that the server no longer holds counts as deleted.
        /// </summary>
        private bool DeleteStoredCopy(cRestore cRest, ref Ftp ftp)
        {
            string sSubFolder = cRest.SubFolder ?? "";
            try
            {
                string sLocalCopy = Manager.AppendBS(cRestoreList.LocalBackupDir) + Path.Combine(sSubFolder, cRest.StoreName);
                if (cRestoreList.LocalBackup && File.Exists(sLocalCopy))
                {
                    File.Delete(sLocalCopy);
                    Manager.WriteLog("Deleted " + sLocalCopy, 0);
                    return true;
                }
                if (ftp == null)
                {
                    string sServer = CurrentServer(false) ?? "";
                    string sPort = strFTPPort;
                    if (sServer.IndexOf(":") > 0)
                    {
                        sPort = sServer.Split(':')[1];
                        sServer = sServer.Split(':')[0];
                    }
                    ftp = new Ftp();
                    ftp.Passive = true;
                    ftp.Server = sServer;
                    ftp.ServerPort = Convert.ToInt32(sPort);
                    ftp.Username = cRestoreList.FTPUser ?? "";
                    ftp.Password = cRestoreList.FTPPass ?? "";
                    ftp.Account = cRestoreList.FTPAccount ?? "";
                }
                string sSub = sSubFolder.Replace('\\', '/').Trim('/');
                string sRemote = (sSub == "" ? "/" : "/" + sSub + "/") + cRest.StoreName;
                try
                {
                    ftp.Delete(sRemote);
                    Manager.WriteLog("Deleted from the server: " + sRemote, 0);
                }
                catch (FtpProtocolException ex) when (ex.Response.Code == 550)
                {
                    Manager.WriteLog("Missing on the server, removed from the catalogue: " + sRemote, 0);
                }
                return true;
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in deleting " + cRest.FileName + " - " + ex.Message, 0);
                AddStatus("Error in deleting " + cRest.FileName + " - " + ex.Message);
                return false;
            }
        }

        private bool DeleteCatalogRow(long lngFileID)
        {
            const string sQuery = "DELETE FROM [Catalog] WHERE [ID] = ?";
            try
            {
                if (String.IsNullOrEmpty(_ConnString))
                    InitiateConnection();
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    using (OleDbConnection m_Connection = new OleDbConnection(_ConnString))
                    {
                        OleDbCommand cmd = new OleDbCommand(sQuery, m_Connection);
                        cmd.Parameters.AddWithValue("@ID", lngFileID);
                        m_Connection.Open();
                        return cmd.ExecuteNonQuery() > 0;
                    }
                }
                using (SqlConnection m_Connection = new SqlConnection(_ConnString))
                {
                    SqlCommand cmd = new SqlCommand(sQuery.Replace("?", "@ID"), m_Connection);
                    cmd.Parameters.AddWithValue("@ID", lngFileID);
                    m_Connection.Open();
                    return cmd.ExecuteNonQuery() > 0;
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(DeleteCatalogRow) - " + ex.Message, 0);
                return false;
            }
        }
    }
}
