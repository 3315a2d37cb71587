/*
 * A black control that paints a spectrum plot. The plot has a 10 by 10 grid whose level labels run
 * from Ref down in steps of Div, a settings line above it, and the start, point count and stop
 * below it. Whatever DrawTrace draws is clipped to the plot. GraphRectangle is recomputed the same
 * way by painting, GetLevel and GetFreq, so a pixel maps to the same level and frequency in each
 * of them. DrawTrace, DrawFreqAxis and the gesture handlers that WndProc calls are virtual hooks
 * for a subclass.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace SaDisplayLib
{
    /// <summary>
    /// Draws the grid, the level and frequency labels, a line of the settings and the traces of a
    /// spectrum. Ref is the top edge and ten divisions of Div go down.
    /// </summary>
    public class TraceGraphBasic : Control
    {
        /// <summary>
        /// These are the Win32 touch gesture message and the ids that WndProc dispatches: begin,
        /// end and zoom.
        /// </summary>
        private const int WM_GESTURE = 0x0119;
        private const int GID_BEGIN = 1, GID_END = 2, GID_ZOOM = 3;

        /// <summary>
        /// May be null; GetFreq, DrawFreqAxis and the settings line check it before use.
        /// </summary>
        protected ICommonSaParam _Param;
        /// <summary>
        /// Kept apart from Param.Ref so the displayed top level can be moved without changing
        /// Param. Setting Param resets it.
        /// </summary>
        protected int _Ref;
        protected int _Div = 10;
        protected readonly List<TraceParam> traceParamList = new List<TraceParam>();

        public virtual ICommonSaParam Param
        {
            get { return _Param; }
            set
            {
                _Param = value;
                // A null Param leaves the previous Ref in place.
                if (value != null) _Ref = value.Ref;
                Refresh();
            }
        }

        /// <summary>
        /// 上端の基準レベル [dBm]。
        /// </summary>
        public int Ref
        {
            get { return _Ref; }
            // Refresh repaints at once rather than waiting for the next paint message.
            set { _Ref = value; Refresh(); }
        }

        /// <summary>
        /// 1目盛りのレベル [dB]。
        /// </summary>
        public int Div
        {
            get { return _Div; }
            set { _Div = value; Refresh(); }
        }

        /// <summary>
        /// The setter does not repaint, so a new unit shows only at the next paint.
        /// </summary>
        public LevelUnitType LevelUnit { get; set; } = LevelUnitType.dBm;

        /// <summary>
        /// The context menu that TraceGraph installs.
        /// </summary>
        public BuiltContextMenu BuiltContextMenu { get { return ContextMenuStrip as BuiltContextMenu; } }

        /// <summary>
        /// The plot area: the level labels on the left, the settings above, the frequency labels below.
        /// </summary>
        public Rectangle GraphRectangle
        {
            get
            {
                // The left margin is the widest of the 11 level labels plus 4 px. The top margin
                // is 1.5 lines for the settings text, the bottom margin is 2 lines for the
                // frequency labels, and the right margin is one line. For example, with an 800x500
                // control, a Font.Height of 12 and a widest label of 40 px, the plot is (44, 18,
                // 744, 458).
                int lh = Font.Height;
                int left = 0;
                for (int i = 0; i <= 10; i++)
                    left = Math.Max(left, TextRenderer.MeasureText(Util.Level.GetText(_Ref - i * _Div, LevelUnit), Font).Width + 4);
                int top = lh * 3 / 2;
                // Width and height are kept at least 2, so the (Width - 1) and (Height - 1)
                // divisors in GetLevel, GetFreq and OnPaint never become zero.
                return new Rectangle(left, top, Math.Max(2, Width - left - lh), Math.Max(2, Height - top - lh * 2));
            }
        }

        public TraceGraphBasic()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            BackColor = Color.Black;
            ForeColor = Color.White;
        }

        public void Add(TraceParam traceParam)
        {
            // The TraceParam is kept by reference. Invalidate only queues a repaint, unlike the
            // property setters.
            traceParamList.Add(traceParam);
            Invalidate();
        }

        /// <summary>
        /// The level at a control Y coordinate.
        /// </summary>
        protected int GetLevel(int y)
        {
            Rectangle rect = GraphRectangle;
            // The top row gives Ref and the last row, Height - 1 pixels lower, gives Ref - 10 *
            // Div. The decimal cast keeps the integer division from truncating. With Ref 0, Div 10
            // and a height of 458, an offset of 114 gives -24.9, which rounds to -25. Points
            // outside the plot give levels beyond that range, since nothing clamps them.
            return (int)Math.Round(_Ref - (decimal)(y - rect.Y) * _Div * 10 / (rect.Height - 1));
        }

        /// <summary>
        /// The frequency, or the time 0..SWT in zero span, at a control X coordinate over Param's full range.
        /// </summary>
        protected virtual long GetFreq(decimal x)
        {
            if (Param == null) return 0;
            Rectangle rect = GraphRectangle;
            // The fraction is 0 at the left edge and 1 at the last pixel. It is not clamped.
            decimal percent = (x - rect.X) / (rect.Width - 1);
            if (Param.StartHz == Param.StopHz)
                return (long)(Param.SWT * percent);
            // For 100 MHz to 1 GHz on a 744 px plot, x = rect.X + 371.5 gives 550 MHz. The cast to
            // long truncates any fraction.
            return (long)(Param.StartHz + (Param.StopHz - Param.StartHz) * percent);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics g = e.Graphics;
            Rectangle rect = GraphRectangle;
            float lh = Font.Height;
            g.Clear(BackColor);
            using (Brush brush = new SolidBrush(ForeColor))
            using (Pen grid = new Pen(Color.DimGray))
            using (StringFormat right = new StringFormat { Alignment = StringAlignment.Far, LineAlignment = StringAlignment.Center })
            {
                for (int i = 0; i <= 10; i++)
                {
                    // Lines fall at tenths of Width - 1, so the eleventh line lands on the last
                    // pixel inside the plot. The label uses the same y, so each level sits on its
                    // grid line.
                    float x = rect.X + (rect.Width - 1) * i / 10f;
                    float y = rect.Y + (rect.Height - 1) * i / 10f;
                    g.DrawLine(grid, x, rect.Y, x, rect.Bottom - 1);
                    g.DrawLine(grid, rect.X, y, rect.Right - 1, y);
                    // The label is right-aligned 2 px left of the plot and vertically centred on
                    // the line.
                    g.DrawString(Util.Level.GetText(Ref - i * Div, LevelUnit), Font, brush, rect.X - 2, y, right);
                }
                DrawFreqAxis(g, brush, lh);
                if (Param != null)
                {
                    string settings = string.Format("ATT {0}   RBW {1}   VBW {2}   SWT {3}", Util.Att.GetText(Param.Att),
                        Util.Freq.GetText(Param.RBW), Util.Freq.GetText(Param.VBW), Util.Time.GetText(Param.SWT));
                    // The label is drawn at y 0, inside the 1.5-line top margin of GraphRectangle.
                    g.DrawString(settings, Font, brush, rect.X, 0);
                }
            }
            // The origin moves to the plot's corner and the clip is set to the plot's size, so
            // DrawTrace works in plot coordinates and cannot paint over the labels.
            g.TranslateTransform(rect.X, rect.Y);
            g.SetClip(new Rectangle(Point.Empty, rect.Size));
            DrawTrace(g, rect.Size);
            g.ResetClip();
            // Both are reset before base.OnPaint, so Paint event handlers receive untransformed,
            // unclipped graphics.
            g.ResetTransform();
            base.OnPaint(e);
        }

        /// <summary>
        /// Labels Param's full range under the plot.
        /// </summary>
        protected virtual void DrawFreqAxis(Graphics g, Brush brush, float lh)
        {
            if (Param == null) return;
            bool zeroSpan = Param.StartHz == Param.StopHz;
            if (zeroSpan)
                DrawFreqAxis(g, brush, lh, 0, Param.SWT, Param.SweepPoints, true);
            else
                DrawFreqAxis(g, brush, lh, Param.StartHz, Param.StopHz, Param.SweepPoints, false);
        }

        /// <summary>
        /// Start at the left, the point count in the middle, stop at the right; times in zero span.
        /// </summary>
        protected void DrawFreqAxis(Graphics g, Brush brush, float lh, long start, long stop, int points, bool zeroSpan)
        {
            Rectangle rect = GraphRectangle;
            // Times are cast to int for Util.Time, while frequencies stay long.
            Func<long, string> toText = value => zeroSpan ? Util.Time.GetText((int)value) : Util.Freq.GetText(value);
            // The labels sit a quarter line below the plot, inside the two-line bottom margin.
            float y = rect.Bottom + lh / 4;
            g.DrawString(toText(start), Font, brush, rect.X, y);
            using (StringFormat center = new StringFormat { Alignment = StringAlignment.Center })
                g.DrawString(Util.Pts.GetText(points), Font, brush, rect.X + rect.Width / 2f, y, center);
            using (StringFormat far = new StringFormat { Alignment = StringAlignment.Far })
                g.DrawString(toText(stop), Font, brush, rect.Right, y, far);
        }

        /// <summary>
        /// Empty here. A subclass draws its traces with the origin at the plot's top-left and s as
        /// the plot size.
        /// </summary>
        protected virtual void DrawTrace(Graphics g, Size s)
        {
        }

        /// <summary>
        /// A mark at the point in the trace's colour, and its level beside it.
        /// </summary>
        protected void DrawMarker(Graphics g, Size s, PointF point, double level, int traceIndex)
        {
            // double.MinValue means "no level", so no marker is drawn.
            if (level == double.MinValue) return;
            Color color = TraceColor.Get(traceIndex);
            const float r = 4;
            using (Brush brush = new SolidBrush(color))
            {
                // A triangle 8 px wide and 8 px tall, with its tip on the point.
                g.FillPolygon(brush, new[] { new PointF(point.X, point.Y), new PointF(point.X - r, point.Y - r * 2), new PointF(point.X + r, point.Y - r * 2) });
                string text = Util.Level.GetText(level, LevelUnit);
                SizeF size = g.MeasureString(text, Font);
                // Keeps the label from running past the plot's right edge.
                float x = Math.Min(point.X + r, s.Width - size.Width);
                // Even trace indexes put their label one line above the triangle and odd ones two
                // lines above, so markers of neighbouring traces at the same point do not cover
                // each other. The label is never placed above the top.
                float y = Math.Max(point.Y - r * 2 - size.Height * (traceIndex % 2 + 1), 0);
                g.DrawString(text, Font, brush, x, y);
            }
        }

        protected virtual void OnGestureBegin(GestureEventArgs e)
        {
        }

        protected virtual void OnGestureZoom(GestureEventArgs e)
        {
        }

        protected virtual void OnGestureEnd(GestureEventArgs e)
        {
        }

        /// <summary>
        /// タッチのジェスチャー (開始、ズーム、終了) を受け取ります。
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            if (m.Msg == WM_GESTURE)
            {
                // GetGestureInfo needs cbSize set to the structure's size before the call.
                GESTUREINFO info = new GESTUREINFO { cbSize = Marshal.SizeOf(typeof(GESTUREINFO)) };
                // If the call fails, the message goes on to base.WndProc.
                if (GetGestureInfo(m.LParam, ref info))
                {
                    // For a zoom gesture, ullArguments holds the distance between the two touch
                    // points.
                    GestureEventArgs e = new GestureEventArgs(info.ullArguments);
                    switch (info.dwID)
                    {
                        case GID_BEGIN: OnGestureBegin(e); break;
                        case GID_END: OnGestureEnd(e); break;
                        case GID_ZOOM: OnGestureZoom(e); break;
                    }
                    // A handled gesture closes its info handle and skips base.WndProc. An
                    // unhandled one is left to the default procedure, which releases the handle
                    // itself.
                    CloseGestureInfoHandle(m.LParam);
                    m.Result = IntPtr.Zero;
                    return;
                }
            }
            base.WndProc(ref m);
        }

        /// <summary>
        /// The field order and types must match the Win32 GESTUREINFO layout, because
        /// Marshal.SizeOf of this struct is what cbSize reports.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct GESTUREINFO
        {
            public int cbSize;
            public int dwFlags;
            public int dwID;
            public IntPtr hwndTarget;
            public short ptsLocationX;
            public short ptsLocationY;
            public int dwInstanceID;
            public int dwSequenceID;
            public ulong ullArguments;
            public int cbExtraArgs;
        }

        [DllImport("user32")]
        private static extern bool GetGestureInfo(IntPtr hGestureInfo, ref GESTUREINFO pGestureInfo);

        [DllImport("user32")]
        private static extern bool CloseGestureInfoHandle(IntPtr hGestureInfo);
    }

    /// <summary>
    /// The menu of a trace graph: Ref and Div (FormLevel), Start and Stop (FormFreq), and Zone.
    /// </summary>
    public class BuiltContextMenu : ContextMenuStrip
    {
        public readonly ToolStripMenuItem Ref = new ToolStripMenuItem("Ref");
        public readonly ToolStripMenuItem Div = new ToolStripMenuItem("Div");
        public readonly ToolStripMenuItem Start = new ToolStripMenuItem("Start");
        public readonly ToolStripMenuItem Stop = new ToolStripMenuItem("Stop");
        /// <summary>
        /// Each click flips the Zone item's Checked state.
        /// </summary>
        public readonly ToolStripMenuItem Zone = new ToolStripMenuItem("Zone") { CheckOnClick = true };

        public BuiltContextMenu()
        {
            Items.AddRange(new ToolStripItem[] { Ref, Div, Start, Stop, Zone });
        }
    }

    /// <summary>
    /// ジェスチャーの指の間隔。
    /// </summary>
    public class GestureEventArgs : EventArgs
    {
        /// <summary>
        /// The raw ullArguments of the gesture, passed through unchanged.
        /// </summary>
        public readonly ulong Distance;

        public GestureEventArgs(ulong distance)
        {
            Distance = distance;
        }
    }

    /// <summary>
    /// 1本のトレース。
    /// </summary>
    public class TraceParam
    {
        public double[] Trace { get; set; }
    }

    /// <summary>
    /// トレースごとの色。
    /// </summary>
    public static class TraceColor
    {
        /// <summary>
        /// Eight colours. Trace 8 starts again at yellow.
        /// </summary>
        private static readonly Color[] colors = { Color.Yellow, Color.Cyan, Color.Magenta, Color.Lime, Color.Orange, Color.DeepPink, Color.CornflowerBlue, Color.White };

        public static Color Get(int index)
        {
            // Math.Abs lets negative indexes wrap as well: both 9 and -1 give cyan.
            return colors[Math.Abs(index) % colors.Length];
        }
    }
}
