/*
 * Draws a vertical color legend: a ColorBar on the left, editable maximum and minimum boxes at the
 * top and bottom right, and value labels painted between them. The boxes hold the range, and their
 * ValueChanged handlers push it into the bar, repaint, and raise this control's ValueChanged, as
 * do the TickCount and ColorCount setters. Color lookups go to the bar. Each paint lays out the
 * child controls again, then draws the labels in the space between the boxes.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

namespace Chart2D
{
    public class ColorScale : Control, IChartScale
    {
        public event EventHandler ValueChanged;
        public ushort BarWidth
        {
            get
            {
                return _barWidth;
            }
            set
            {
                _barWidth = value;
                // Only repaints; a width change does not raise ValueChanged, since the range and
                // colors stay the same.
                Invalidate();
            }
        }
        public ushort TickCount
        {
            get
            {
                return _tickCount;
            }
            set
            {
                // The value must be from 2 to 256; anything else throws and leaves the old count.
                if (value < 2 || 256 < value) throw new ArgumentOutOfRangeException();
                _tickCount = value;
                Invalidate();
                ValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }
        public Color[] ColorArray
        {
            get
            {
                return bar.ColorArray;
            }
            set
            {
                bar.ColorArray = value;
            }
        }
        public ushort ColorCount
        {
            get
            {
                return bar.ColorCount;
            }
            set
            {
                bar.ColorCount = value;
                Refresh();
                ValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }
        public double Maximum
        {
            get
            {
                // The range lives in the text boxes as decimal, so these accessors convert between
                // double and decimal.
                return (Double)max.Value;
            }
            set
            {
                max.Value = (decimal)value;
            }
        }
        public double Minimum
        {
            get
            {
                return (Double)min.Value;
            }
            set
            {
                min.Value = (decimal)value;
            }
        }
        public byte Alpha
        {
            get
            {
                return bar.Alpha;
            }
            set
            {
                bar.Alpha = value;
            }
        }
        private readonly NumericTextBox min = new NumericTextBox();
        private readonly NumericTextBox max = new NumericTextBox();
        private readonly ColorBar bar = new ColorBar();
        private ushort _barWidth = 10;
        private ushort _tickCount = 7;
        /// <summary>
        /// The handlers wired below are what keep the bar's Minimum and Maximum in step with the
        /// boxes.
        /// </summary>
        public ColorScale()
        {
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            BackColor = Color.Transparent;
            bar.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left;
            max.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            min.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            max.BorderStyle = min.BorderStyle = BorderStyle.None;
            max.BackColor = min.BackColor = Color.Transparent;
            max.TextAlign = min.TextAlign = HorizontalAlignment.Right;
            Controls.Add(bar);
            Controls.Add(max);
            Controls.Add(min);
            min.ValueChanged += (sender, e) =>
            {
                bar.Minimum = (Double)min.Value;
                Invalidate();
                ValueChanged?.Invoke(this, EventArgs.Empty);
            };
            max.ValueChanged += (sender, e) =>
            {
                bar.Maximum = (Double)max.Value;
                Invalidate();
                ValueChanged?.Invoke(this, EventArgs.Empty);
            };
        }
        public Color GetColor(double value)
        {
            return bar.GetColor(value);
        }
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            Invalidate();
        }
        protected override void OnPaint(PaintEventArgs e)
        {
            ResizeChildControls();
            int tick = TickCount;
            int height = this.Height;
            int fontHeight = this.Font.Height;
            while (height < tick * fontHeight) tick /= 2;
            float barMarginTop = fontHeight / 2;
            // Space between labels. In that example it is (100 - 16) / 3 = 28, with the first at 8
            // + 28 = 36.
            float step = (float)(height - fontHeight) / tick;
            decimal min = this.min.Value;
            decimal max = this.max.Value;
            // If tick reaches 0 on a very short control, d is set to 0 and no label is drawn.
            decimal d = tick == 0 ? 0 : (max - min) / tick;
            base.OnPaint(e);
            // Only the inner labels are drawn; the ends at i = 0 and i = tick are shown by the max
            // and min boxes.
            for (int i = 1; i < tick; i++)
            {
                string text = (max - i * d).ToString("0.##");
                StringFormat sf = new StringFormat();
                sf.Alignment = StringAlignment.Far;
                sf.LineAlignment = StringAlignment.Center;// 垂直方向の中央に描画
                // Far alignment at x = Width puts each label's right edge at the control's right
                // edge, in line with the right-aligned boxes.
                e.Graphics.DrawString(text, Font, Brushes.Black, Width, barMarginTop + step * i, sf);
                sf.Dispose();
            }
            if (DesignMode) ControlPaint.DrawBorder(e.Graphics, this.ClientRectangle, SystemColors.InactiveBorder, ButtonBorderStyle.Dashed);
        }
        /// <summary>
        /// Runs on every paint, so the layout follows the current size, Font and BarWidth.
        /// </summary>
        private void ResizeChildControls()
        {
            // The bar is inset by half a font height at the top and bottom, so its ends line up
            // with the middle of the max and min text.
            bar.Location = new Point(0, Font.Height / 2);
            bar.Height = Height - Font.Height;
            bar.Width = BarWidth;
            max.Location = new Point(BarWidth, 0);
            min.Location = new Point(BarWidth, Height - min.Height);
            max.Width = min.Width = Width - bar.Width;
        }
    }
}
