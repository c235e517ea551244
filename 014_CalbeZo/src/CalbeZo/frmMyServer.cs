using System.Windows.Forms;

namespace CalbeZo
{
    /// <summary>
    /// The server form of the catalogue recovery, as far as frmEncryptionKey reads it (the encryption method chosen).
    /// Nothing opens either form, so this is only what frmEncryptionKey needs to compile.
    /// </summary>
    public class frmMyServer : Form
    {
        public ComboBox cmbMethod;
    }
}
