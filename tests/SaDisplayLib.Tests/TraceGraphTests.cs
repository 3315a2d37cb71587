/*
 * Drives TraceGraph, hosted in an SaDisplay with test parameters, as a user would, and checks the
 * Changed events it raises. Gestures invoke the private dragControl_* handlers through reflection,
 * while LeftButton sets the button state that Control.MouseButtons reports under Mono. In these
 * tests a 350 ms hold before the move gives a box zoom, and no hold gives a pan. Menu items are
 * clicked through menu_Clicked, and AcceptDialog fills and accepts the modal level or frequency
 * dialog they open.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using SaDisplayLib;
using Xunit;

namespace SaDisplayLib.Tests
{
    public class TraceGraphTests
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so this list starts empty and its indexes
        /// count only that test's events.
        /// </summary>
        private readonly List<SaDisplayEventArgs> changes = new List<SaDisplayEventArgs>();

        /// <summary>The window of Program.Main, 800 x 500, and its graph.</summary>
        private TraceGraph Display(ICommonSaParam param = null, int traces = 5)
        {
            // The default parameters span 100 MHz to 1 GHz on points 0..1000, with Ref 0 and Div
            // 10, as the asserts below work out.
            var form = new SaDisplay { Param = param ?? new TestCommonSaParam() };
            for (int i = 0; i < traces; i++) form.Add(TestCommonSaParam.CreateTestTraceParam());
            // Subscribed after the traces are added, so only gestures and menu commands are
            // recorded.
            form.traceGraph.Changed += (s, e) => changes.Add(e);
            return form.traceGraph;
        }

        /// <summary>Mono's X11 driver keeps the button state that Control.MouseButtons reads.</summary>
        private static void LeftButton(bool down)
        {
            // MouseState is a private static field of Mono's X11 driver; this works only when that
            // driver is loaded.
            typeof(Control).Assembly.GetType("System.Windows.Forms.XplatUIX11")
                .GetField("MouseState", BindingFlags.Static | BindingFlags.NonPublic)
                .SetValue(null, down ? MouseButtons.Left : MouseButtons.None);
        }

        private static void Mouse(TraceGraph graph, string handler, int x, int y)
        {
            var e = new MouseEventArgs(MouseButtons.Left, 1, x, y, 0);
            // The handlers take (sender, args): double-click gets EventArgs.Empty, and the others
            // get a Left click at (x, y).
            typeof(TraceGraph).GetMethod(handler, BindingFlags.Instance | BindingFlags.NonPublic)
                .Invoke(graph, new object[] { graph, handler.EndsWith("DoubleClick") ? EventArgs.Empty : (object)e });
        }

        private static void Drag(TraceGraph graph, Point from, Point to, int holdMs)
        {
            // The finally block releases the button even if a handler throws, so later tests never
            // start with it held. MouseUp is then sent with the button already released.
            LeftButton(true);
            try
            {
                Mouse(graph, "dragControl_MouseDown", from.X, from.Y);
                Thread.Sleep(holdMs);
                Mouse(graph, "dragControl_MouseMove", to.X, to.Y);
            }
            finally { LeftButton(false); }
            Mouse(graph, "dragControl_MouseUp", to.X, to.Y);
        }

        /// <summary>A point of the plot area at fractions of its width and height.</summary>
        private static Point At(TraceGraph graph, double fx, double fy)
        {
            Rectangle r = graph.GraphRectangle;
            // Width - 1 keeps a fraction of 1.0 on the last pixel inside the plot rather than one
            // past it.
            return new Point(r.X + (int)Math.Round((r.Width - 1) * fx), r.Y + (int)Math.Round((r.Height - 1) * fy));
        }

        private static void Menu(TraceGraph graph, ToolStripItem item)
        {
            // Passes the built menu as sender, as an ItemClicked event from it would.
            typeof(TraceGraph).GetMethod("menu_Clicked", BindingFlags.Instance | BindingFlags.NonPublic)
                .Invoke(graph, new object[] { graph.BuiltContextMenu, new ToolStripItemClickedEventArgs(item) });
        }

        private static void AcceptDialog<T>(Action<T> fill) where T : Form
        {
            // The timer is armed before the menu command opens its modal dialog, because
            // ShowDialog blocks this thread and ticks then run in the dialog's message loop. It
            // stops at the first dialog found, so fill runs once.
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += delegate
            {
                T dialog = Application.OpenForms.OfType<T>().FirstOrDefault();
                if (dialog == null) return;
                timer.Stop();
                fill(dialog);
                ((Button)dialog.AcceptButton).PerformClick();
            };
            timer.Start();
        }

        [Fact]
        public void FiveTracesAreDrawnWithTheirMarkers()
        {
            TraceGraph graph = Display();
            // Sizing the parent fixes GraphRectangle before measuring. Ref - 10 * Div is the
            // lowest division's level, and its label must fit left of the plot with the 2 px gap.
            graph.Parent.Size = new Size(800, 500);
            // The lowest level label, drawn right-aligned 2 px left of the plot area, stands whole.
            using (Graphics g = graph.CreateGraphics())
                Assert.InRange(g.MeasureString(Util.Level.GetText(graph.Ref - 10 * graph.Div, graph.LevelUnit), graph.Font).Width, 0, graph.GraphRectangle.X - 2);
            using (var bmp = new Bitmap(graph.Width, graph.Height))
            {
                graph.DrawToBitmap(bmp, new Rectangle(Point.Empty, bmp.Size));
                var colours = new HashSet<int>();
                // Collects every pixel's colour; each of the five trace colours must be among
                // them.
                for (int x = 0; x < bmp.Width; x++)
                    for (int y = 0; y < bmp.Height; y++)
                        colours.Add(bmp.GetPixel(x, y).ToArgb());
                for (int i = 0; i < 5; i++) Assert.Contains(TraceColor.Get(i).ToArgb(), colours);
            }
        }

        [Fact]
        public void BoxZoomSetsAxisAndLevels()
        {
            TraceGraph graph = Display();
            graph.Parent.Size = new Size(800, 500);
            // The 350 ms hold makes this a box zoom over 0.2..0.6 across and 0.1..0.5 down.
            Drag(graph, At(graph, 0.2, 0.1), At(graph, 0.6, 0.5), 350);
            SaDisplayEventArgs e = changes.Single();
            // 100 MHz + 0.2 and 0.6 of 900 MHz, on sweep points 200 and 600.
            Assert.Equal(new[] { 280000000L, 640000000L }, new[] { e.StartHz, e.StopHz });
            Assert.Equal(new[] { 200, 600 }, new[] { e.StartSweepPoint, e.StopSweepPoint });
            // The plot covers Ref 0 down to -100, so 0.1 of the height is -10 and 0.5 is -50; 40
            // dB over ten divisions gives Div 4.
            Assert.Equal(-10, graph.Ref);
            Assert.Equal(4, graph.Div);

            // A small box is a click: nothing changes.
            Drag(graph, At(graph, 0.5, 0.5), At(graph, 0.5, 0.5), 350);
            // The zero-size box raised no event.
            Assert.Single(changes);

            // A double-click restores the full range.
            Mouse(graph, "dragControl_DoubleClick", 0, 0);
            // The restore reports the full 100 MHz..1 GHz and resets Ref and Div.
            Assert.Equal(new[] { 100000000L, 1000000000L }, new[] { changes[1].StartHz, changes[1].StopHz });
            Assert.Equal(new[] { 0, 10 }, new[] { graph.Ref, graph.Div });
        }

        [Fact]
        public void QuickDragPansAxisAndRef()
        {
            TraceGraph graph = Display();
            graph.Parent.Size = new Size(800, 500);
            // On the 0.9 MHz point grid, 400 MHz is point 333.3 and 700 MHz is point 666.7; both
            // are snapped inward to 334 and 666.
            graph.SetFreqAxis(400000000L, 700000000L);
            // Snapped inward to sweep points 334..666.
            Drag(graph, At(graph, 0.5, 0.5), At(graph, 0.3, 0.6), 0);
            // No hold, so this pans: moving left by 0.2 of the 332-point view shifts the view
            // about 66 points up in frequency.
            SaDisplayEventArgs e = changes.Single();
            // Dragging left by a fifth of the view shows higher frequencies; the width stays.
            Assert.InRange(e.StartSweepPoint, 334 + 65, 334 + 67);
            Assert.Equal(332, e.StopSweepPoint - e.StartSweepPoint);
            // Dragging down raises Ref by a tenth of the ten divisions.
            Assert.Equal(10, graph.Ref);

            // Panning stops at the end of the range.
            Drag(graph, At(graph, 0.9, 0.5), At(graph, 0.0, 0.5), 0);
            // Dragging left by 0.9 of the view would pass the end, so the stop sits at point 1000.
            Assert.Equal(1000, changes[1].StopSweepPoint);
            Assert.Equal(1000000000L, changes[1].StopHz);
        }

        [Fact]
        public void ContextMenuSetsLevelsAndFrequencies()
        {
            TraceGraph graph = Display();
            // The dialog's first NumericUpDown takes the new Ref in the current unit.
            AcceptDialog<FormLevel>(d => d.Controls.OfType<NumericUpDown>().First().Value = -20);
            Menu(graph, graph.BuiltContextMenu.Ref);
            Assert.Equal(-20, graph.Ref);

            graph.LevelUnit = LevelUnitType.dBuV;
            AcceptDialog<FormLevel>(d => d.Controls.OfType<NumericUpDown>().First().Value = 100);
            Menu(graph, graph.BuiltContextMenu.Ref);
            // With dBuV selected, 100 entered is stored as 100 - 107 = -7; UtilTexts shows the
            // same 107 offset.
            Assert.Equal(-7, graph.Ref);

            AcceptDialog<FormLevel>(d => d.Controls.OfType<NumericUpDown>().First().Value = 5);
            Menu(graph, graph.BuiltContextMenu.Div);
            Assert.Equal(5, graph.Div);

            // Start is bounded by Param's start and the current stop.
            decimal min = 0, max = 0;
            // Records the Start box's limits before setting 460 MHz.
            AcceptDialog<FormFreq>(d =>
            {
                NumericUpDown n = d.Controls.OfType<NumericUpDown>().First();
                min = n.Minimum; max = n.Maximum; n.Value = 460000000;
            });
            Menu(graph, graph.BuiltContextMenu.Start);
            // Minimum is Param's start, and Maximum is the current stop, 1 GHz.
            Assert.Equal(new[] { 100000000m, 1000000000m }, new[] { min, max });
            // Stop is left as it was.
            Assert.Equal(new[] { 460000000L, 1000000000L }, new[] { changes.Last().StartHz, changes.Last().StopHz });

            AcceptDialog<FormFreq>(d => d.Controls.OfType<NumericUpDown>().First().Value = 550000000);
            Menu(graph, graph.BuiltContextMenu.Stop);
            Assert.Equal(new[] { 460000000L, 550000000L }, new[] { changes.Last().StartHz, changes.Last().StopHz });
        }

        [Fact]
        public void ZoneIsSetAndDraggedOverTheFullRange()
        {
            TraceGraph graph = Display();
            graph.Parent.Size = new Size(800, 500);
            // PerformClick turns the Zone item on.
            graph.BuiltContextMenu.Zone.PerformClick();
            Assert.True(graph.BuiltContextMenu.Zone.Checked);

            // In zone mode the boxed drag sets the zone to points 200..400 and leaves Ref at 0.
            Drag(graph, At(graph, 0.2, 0.1), At(graph, 0.4, 0.5), 350);
            Assert.Equal(200, changes[0].StartSweepPoint);
            Assert.InRange(changes[0].StopSweepPoint, 399, 400);
            Assert.Equal(0, graph.Ref);

            // Dragging the zone keeps its width and stops at the end of the range.
            Drag(graph, At(graph, 0.3, 0.5), At(graph, 0.6, 0.5), 0);
            // A quick drag of 0.3 of the width moves the zone with the mouse by 300 points, 200 to
            // about 500, whereas the view pan moves opposite to the mouse.
            Assert.InRange(changes[1].StartSweepPoint, 499, 501);
            int width = changes[0].StopSweepPoint - changes[0].StartSweepPoint;
            Assert.Equal(width, changes[1].StopSweepPoint - changes[1].StartSweepPoint);
            // Two drags right by half the width: the first already reaches the end, so changes[2]
            // and changes[3] both end at 1000 with the width kept.
            Drag(graph, At(graph, 0.5, 0.5), At(graph, 1.0, 0.5), 0);
            Drag(graph, At(graph, 0.5, 0.5), At(graph, 1.0, 0.5), 0);
            Assert.Equal(new[] { 1000 - width, 1000 }, new[] { changes[3].StartSweepPoint, changes[3].StopSweepPoint });

            using (var bmp = new Bitmap(graph.Width, graph.Height))
            {
                graph.DrawToBitmap(bmp, new Rectangle(Point.Empty, bmp.Size));
                // x 0.5 lies left of the zone, which now covers the last points, and must not be
                // drawn black.
                Point outside = At(graph, 0.5, 0.05);
                Assert.NotEqual(Color.Black.ToArgb(), bmp.GetPixel(outside.X, outside.Y).ToArgb());
            }
        }

        [Fact]
        public void ZeroSpanRunsOverTime()
        {
            // A start equal to the stop is a zero span: the x axis becomes time, 0..100 ms over
            // 201 points, 0.5 ms per point.
            var param = new TestCommonSaParam { StartHz = 250000000, StopHz = 250000000, SWT = 100, SweepPoints = 201 };
            TraceGraph graph = Display(param, 1);
            graph.Parent.Size = new Size(800, 500);
            // Frequency start and stop have no meaning here, so those items are hidden.
            Assert.False(graph.BuiltContextMenu.Start.Visible);
            Assert.False(graph.BuiltContextMenu.Stop.Visible);
            Drag(graph, At(graph, 0.5, 0.1), At(graph, 0.75, 0.5), 350);
            // Times come back in the StartHz and StopHz fields: 0.5..0.75 of 100 ms is 50..75,
            // allowing for rounding.
            Assert.InRange(changes[0].StartHz, 49L, 50L);
            Assert.InRange(changes[0].StopHz, 74L, 75L);
            // Panning by a fifth of the 25 ms view moves 5 ms, ten points of half a millisecond.
            Drag(graph, At(graph, 0.5, 0.5), At(graph, 0.3, 0.5), 0);
            // A fifth of the 25 ms view is 5 ms, ten points of 0.5 ms, with slack for rounding.
            Assert.InRange(changes[1].StartSweepPoint - changes[0].StartSweepPoint, 8, 12);
            Mouse(graph, "dragControl_DoubleClick", 0, 0);
            // The restore gives 0..100 again.
            Assert.Equal(new[] { 0L, 100L }, new[] { changes[2].StartHz, changes[2].StopHz });
        }

        [Fact]
        public void SetFreqAxisSnapsInwardAndChecksPoints()
        {
            // 0..1000 Hz over 11 points is 100 Hz per point, and no traces are added.
            TraceGraph graph = Display(new TestCommonSaParam { StartHz = 0, StopHz = 1000, SweepPoints = 11 }, 0);
            // A start above the stop raises no exception here.
            graph.SetFreqAxis(870L, 150L);
            graph.BuiltContextMenu.Zone.Checked = true;
            Mouse(graph, "dragControl_DoubleClick", 0, 0);
            // Even with the zone item checked, a double-click reports the full 0..1000 Hz.
            Assert.Equal(new[] { 0L, 1000L }, new[] { changes[0].StartHz, changes[0].StopHz });
            // Rejected: a negative start, a start above the stop, and 11, one past the last of 11
            // points.
            Assert.Throws<ArgumentOutOfRangeException>(() => graph.SetFreqAxis(-1, 5));
            Assert.Throws<ArgumentOutOfRangeException>(() => graph.SetFreqAxis(6, 5));
            Assert.Throws<ArgumentOutOfRangeException>(() => graph.SetFreqAxis(0, 11));
        }

        [Fact]
        public void UtilTexts()
        {
            Assert.Equal("1.5 kHz", Util.Freq.GetText(1500));
            Assert.Equal("3 GHz", Util.Freq.GetText(3000000000));
            Assert.Equal("-5 Hz", Util.Freq.GetText(-5));
            Assert.Equal("2.5 s", Util.Time.GetText(2500));
            Assert.Equal("999 ms", Util.Time.GetText(999));
            // -30 dBm is shown as 77 dBuV, an offset of 107; dBm keeps two decimals.
            Assert.Equal("77 dBuV", Util.Level.GetText(-30, LevelUnitType.dBuV));
            Assert.Equal("-30.50 dBm", Util.Level.GetText(-30.5, LevelUnitType.dBm));
            Assert.Equal("1001 pts", Util.Pts.GetText(1001));
            Assert.Equal("10 dB", Util.Att.GetText(10));
        }
    }
}
