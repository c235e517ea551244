using System;
using System.Drawing;
using System.Windows.Forms;

namespace Restore.UIControls
{
	/// <summary>
	/// The SharePoint restore to a new server, asked when a SharePoint item is ticked and the user declines to
	/// overwrite the original: the new database server and its SQL login, which Manager's SharePoint restore
	/// hands to stsadm (restoremethod new). Cancel leaves bCancalled set.
	/// </summary>
	public class SpRedirectRestore : Form
	{
		private readonly TextBox txtInstance = new TextBox();
		private readonly TextBox txtUsername = new TextBox();
		private readonly TextBox txtPassword = new TextBox();
		private readonly Button btnOK = new Button();
		private readonly Button btnCancel = new Button();

		public bool bCancalled = true;

		public SpRedirectRestore()
		{
			string[] labels = { "New database server:", "SQL user name (blank: this user):", "SQL password:" };
			TextBox[] boxes = { txtInstance, txtUsername, txtPassword };
			for (int i = 0; i < boxes.Length; i++)
			{
				Label label = new Label();
				label.Text = labels[i];
				label.SetBounds(9, 12 + i * 28, 190, 20);
				boxes[i].SetBounds(200, 9 + i * 28, 184, 20);
				Controls.Add(label);
				Controls.Add(boxes[i]);
			}
			txtPassword.UseSystemPasswordChar = true;
			btnOK.Text = "OK";
			btnOK.DialogResult = DialogResult.OK;
			btnOK.SetBounds(228, 96, 75, 23);
			btnCancel.Text = "Cancel";
			btnCancel.DialogResult = DialogResult.Cancel;
			btnCancel.SetBounds(309, 96, 75, 23);
			btnOK.Click += new EventHandler(btnOK_Click);
			Controls.AddRange(new Control[] { btnOK, btnCancel });
			Text = "SharePoint Restore - New Server";
			ClientSize = new Size(396, 128);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterScreen;
			MinimizeBox = false;
			MaximizeBox = false;
			AcceptButton = btnOK;
			CancelButton = btnCancel;
		}

		private void btnOK_Click(object sender, EventArgs e)
		{
			if (txtInstance.Text.Trim() == "")
			{
				MessageBox.Show("Please enter the new database server.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				DialogResult = DialogResult.None;
				return;
			}
			Manager.SPSQLInstance = txtInstance.Text.Trim();
			Manager.SPSQLUsername = txtUsername.Text;
			Manager.SPSQLPassword = txtPassword.Text;
			Manager.SPNewRestore = true;
			bCancalled = false;
			Close();
		}
	}
}
