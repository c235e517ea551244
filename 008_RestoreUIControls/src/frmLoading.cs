using System.Drawing;
using System.Windows.Forms;

namespace Restore.UIControls
{
	/// <summary>The small modal window shown while the catalogue is searched or loaded.</summary>
	public class frmLoading : Form
	{
		public frmLoading()
		{
			Label lblLoading = new Label();
			lblLoading.Text = "Loading, please wait...";
			lblLoading.Dock = DockStyle.Fill;
			lblLoading.TextAlign = ContentAlignment.MiddleCenter;
			Controls.Add(lblLoading);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			ControlBox = false;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterScreen;
			ClientSize = new Size(240, 60);
			Text = "Loading";
		}
	}
}
