/*
 * Shows a fixed-size, screen-centred prompt with a label, one text box and OK and Cancel buttons.
 * Callers set the prompt, caption and starting text before showing it, and read InputResponse
 * afterwards.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Restore.UIControls
{
	/// <summary>A prompt with one text box, OK and Cancel: Manager.InputBox. Cancel leaves InputResponse empty.</summary>
	public class InputBoxDialog : Form
	{
		private readonly Label lblPrompt = new Label();
		private readonly TextBox txtInput = new TextBox();
		private readonly Button btnOK = new Button();
		private readonly Button btnCancel = new Button();

		public InputBoxDialog()
		{
			lblPrompt.SetBounds(9, 9, 372, 40);
			txtInput.SetBounds(12, 52, 372, 20);
			btnOK.Text = "OK";
			btnOK.DialogResult = DialogResult.OK;
			btnOK.SetBounds(228, 82, 75, 23);
			btnCancel.Text = "Cancel";
			btnCancel.DialogResult = DialogResult.Cancel;
			btnCancel.SetBounds(309, 82, 75, 23);
			// Only this handler copies the text, so Enter (through AcceptButton) or the OK button
			// records the answer. Escape, Cancel or the close box leave InputResponse as it was.
			btnOK.Click += new EventHandler(btnOK_Click);
			Controls.AddRange(new Control[] { lblPrompt, txtInput, btnOK, btnCancel });
			ClientSize = new Size(396, 114);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterScreen;
			MinimizeBox = false;
			MaximizeBox = false;
			AcceptButton = btnOK;
			CancelButton = btnCancel;
		}

		public string FormPrompt
		{
			get { return lblPrompt.Text; }
			set { lblPrompt.Text = value; }
		}

		public string FormCaption
		{
			get { return Text; }
			set { Text = value; }
		}

		/// <summary>
		/// This reads the live text box, so after the dialog closes it returns whatever the user
		/// typed, even after Cancel.
		/// </summary>
		public string DefaultValue
		{
			get { return txtInput.Text; }
			set { txtInput.Text = value; }
		}

		public string InputResponse { get; private set; } = "";

		private void btnOK_Click(object sender, EventArgs e)
		{
			InputResponse = txtInput.Text;
			Close();
		}
	}
}
