// Stands in for the maker's Spinner.rbSpinner control: a numeric up-down box on a panel that may have a
// transparent background; the box itself is a NumericUpDown.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Spinner
{
    public class rbSpinner : UserControl
    {
        private readonly NumericUpDown box = new NumericUpDown { Dock = DockStyle.Fill };

        public rbSpinner()
        {
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            Controls.Add(box);
            box.ValueChanged += (s, e) => ValueChanged?.Invoke(this, e);
        }

        public event EventHandler ValueChanged;

        public decimal Value { get => box.Value; set => box.Value = value; }
        public decimal Minimum { get => box.Minimum; set => box.Minimum = value; }
        public decimal Maximum { get => box.Maximum; set => box.Maximum = value; }
    }
}
