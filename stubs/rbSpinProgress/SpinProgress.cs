// Stands in for the maker's rbSpinProgress.SpinProgress control: a busy spinner of segments drawn in a circle,
// turning while the control is enabled.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace rbSpinProgress
{
    public class SpinProgress : Control
    {
        private readonly Timer timer = new Timer { Interval = 100 };
        private int active;
        private const int Segments = 12;

        public SpinProgress()
        {
            SetStyle(ControlStyles.SupportsTransparentBackColor | ControlStyles.OptimizedDoubleBuffer, true);
            timer.Tick += (s, e) => { active = (active + 1) % Segments; Invalidate(); };
        }

        /// <summary>How many segments behind the active one are drawn as fading out.</summary>
        public int TransistionSegment { get; set; }

        /// <summary>Whether the segments behind the active one are drawn in the active colour.</summary>
        public bool BehindTransistionSegmentIsActive { get; set; }

        protected override void OnEnabledChanged(EventArgs e)
        {
            base.OnEnabledChanged(e);
            timer.Enabled = Enabled && Visible;
            Invalidate();
        }

        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            timer.Enabled = Enabled && Visible;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            float r = Math.Min(Width, Height) / 2f - 2;
            if (r <= 0) return;
            var c = new PointF(Width / 2f, Height / 2f);
            for (int i = 0; i < Segments; i++)
            {
                int behind = (active - i + Segments) % Segments;
                bool lit = Enabled && (behind == 0 || (behind <= TransistionSegment && BehindTransistionSegmentIsActive));
                int alpha = lit ? 255 : (Enabled && behind <= TransistionSegment ? 255 - behind * 180 / (TransistionSegment + 1) : 60);
                double a = i * 2 * Math.PI / Segments;
                using (var pen = new Pen(Color.FromArgb(alpha, ForeColor), 2))
                    e.Graphics.DrawLine(pen, c.X + (float)Math.Cos(a) * r / 2, c.Y + (float)Math.Sin(a) * r / 2,
                        c.X + (float)Math.Cos(a) * r, c.Y + (float)Math.Sin(a) * r);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) timer.Dispose();
            base.Dispose(disposing);
        }
    }
}
