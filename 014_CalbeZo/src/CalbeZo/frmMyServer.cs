using System.Windows.Forms;

namespace CalbeZo
{
    /// <summary>
    /// The recovery's server form, as far as frmEncryptionKey reads it: the encryption method that the backups
    /// were made with, in the order of the client's encryption settings.
    /// </summary>
    public class frmMyServer : Form
    {
        public ComboBox cmbMethod;

        public frmMyServer()
        {
            cmbMethod = new ComboBox();
            cmbMethod.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbMethod.Items.AddRange(new object[] { "DES (8.2 Compatible)", "DES (8.3 Standard)", "TDES (Triple-DES)", "Blowfish (Variable-Key)", "AES 128-bit", "AES 192-bit", "AES 256-bit (Most Secure but slowest)" });
            cmbMethod.SelectedIndex = 0;
            cmbMethod.SetBounds(12, 12, 300, 21);
            Controls.Add(cmbMethod);
            Text = "Server";
        }
    }
}
