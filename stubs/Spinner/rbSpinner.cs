// Stands in for the maker's Spinner.rbSpinner control (a numeric up-down box): hands on to NumericUpDown.
using System.Windows.Forms;

namespace Spinner
{
    public class rbSpinner : NumericUpDown
    {
    }
}
