/*
 * Tests PictureBoxExEx, a control that keeps drawing items keyed by z-index and maps between box
 * pixels and user units, which these tests treat as micrometres. Box builds the fixture: a 400 x
 * 200 box whose base image spans 20000 x 10000 units at (1000, 2000), giving 50 units per pixel at
 * zoom 1. Panning is driven by invoking protected mouse handlers through reflection, and overlays
 * are checked with DrawToBitmap and pixel sampling. DrawingItemCollection's one-active-area rule
 * and DrawingUnit text are tested on their own.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using CustomControls;
using Xunit;

namespace CustomControls.Tests
{
    public class PictureBoxExExTests
    {
        // A 400 x 200 box showing a 200 x 100 px image that stands for 20 x 10 mm (in um) at (1000, 2000).
        private static PictureBoxExEx Box(out ImageDrawer image)
        {
            var box = new PictureBoxExEx { ClientSize = new Size(400, 200) };
            image = new ImageDrawer(new Bitmap(200, 100), new Point(1000, 2000), new Size(20000, 10000));
            // true makes this image the base, which sets the user coordinate frame.
            box.Add(0, image, true);
            return box;
        }

        private static void Mouse(Control c, string handler, MouseButtons b, int x, int y)
        {
            c.GetType().GetMethod(handler, BindingFlags.Instance | BindingFlags.NonPublic)
                .Invoke(c, new object[] { new MouseEventArgs(b, 1, x, y, 0) });
        }

        [Fact]
        public void ItemsAreKeptByZIndexReplacedAndRemoved()
        {
            PictureBoxExEx box = Box(out ImageDrawer image);
            var cursor = new CursorDrawer(Color.Red);
            box.Add(5, cursor);
            box.Add(3, new AreaDrawer(new Point(2000, 3000), new Size(5000, 2000), Color.Blue, false, false));
            box.Add(7, new CursorDrawer(Color.Green));
            // Image at 0, area at 3, cursors at 5 and 7.
            Assert.Equal(4, box.Count);
            Assert.Same(cursor, box[5]);

            var other = new CursorDrawer(Color.Black);
            // Adding at a z-index already in use replaces the item, so Count stays 4.
            box.Add(5, other);
            Assert.Same(other, box[5]);
            Assert.Equal(4, box.Count);

            box.Remove(3, 42);
            Assert.False(box.ContainsKey(3));
            // Once z 3 is gone, 0, 5 and 7 remain; RemoveFrom(5) drops 5 and 7, leaving only the
            // image.
            box.RemoveFrom(5);
            Assert.Equal(1, box.Count);
            Assert.Same(image, box[0]);
            box.Clear();
            Assert.Equal(0, box.Count);
            box.GetBaseParameters(out int x, out int y, out int w, out int h);
            // With no base image, the position falls back to short.MaxValue and the size to
            // short.MinValue.
            Assert.Equal(new[] { (int)short.MaxValue, short.MaxValue, short.MinValue, short.MinValue }, new[] { x, y, w, h });
        }

        [Fact]
        public void ZBaseImageSetsUserCoordinates()
        {
            PictureBoxExEx box = Box(out _);
            box.GetBaseParameters(out int x, out int y, out int w, out int h);
            Assert.Equal(new[] { 1000, 2000, 20000, 10000 }, new[] { x, y, w, h });
            // The image fills the box: 50 um per pixel.
            Assert.Equal(1000, box.PbXtoUserX(0));
            Assert.Equal(21000, box.PbXtoUserX(400));
            Assert.Equal(7000, box.PbYtoUserY(100));
            Assert.Equal(100, box.UserYtoPbY(7000));
            Assert.Equal(800, box.UserWtoPixel(40000));
            Assert.Equal(250, box.PbHtoUserH(5));

            // A non-base image does not change them.
            box.Add(1, new ImageDrawer(new Bitmap(10, 10), Point.Empty, Size.Empty));
            box.GetBaseParameters(out x, out _, out _, out _);
            Assert.Equal(1000, x);

            box.InvertYCoord = true;
            // Inverted, pixel row 0 is the top of the range, 2000 + 10000 = 12000, and row 200 is
            // 2000.
            Assert.Equal(12000, box.PbYtoUserY(0));
            Assert.Equal(2000, box.PbYtoUserY(200));
            Assert.Equal(0, box.UserYtoPbY(12000));
        }

        [Fact]
        public void ZoomAndPan()
        {
            PictureBoxExEx box = Box(out _);
            box.ZoomRatio = 2.0;
            // Twice as many pixels, centred: the image centre (11000) stays under the box centre.
            Assert.Equal(11000, box.PbXtoUserX(200));
            Assert.Equal(25, box.PbWtoUserW(1));

            // Dragging left by 100 px shows what lay 2500 um to the right.
            Mouse(box, "OnMouseMove", MouseButtons.Left, 300, 100);
            Mouse(box, "OnMouseMove", MouseButtons.Left, 200, 100);
            Assert.Equal(13500, box.PbXtoUserX(200));
            // With the button up the next drag starts afresh.
            Mouse(box, "OnMouseMove", MouseButtons.None, 0, 0);
            Mouse(box, "OnMouseMove", MouseButtons.Left, 300, 100);
            Assert.Equal(13500, box.PbXtoUserX(200));
            // Panning stops at the image's edge.
            box.MoveByPixel(-5000, 0);
            Assert.Equal(21000, box.PbXtoUserX(400));

            // AdjustArea fits an area into the box and centres it.
            double ratio = box.AdjustArea(1000, 2000, 10000, 5000);
            Assert.Equal(2.0, ratio, 3);
            Assert.Equal(6000, box.PbXtoUserX(200));
            // A 100 x 100 area would need zoom 100 to fill the 200 px height, but 5.0 is returned.
            Assert.Equal(5.0, box.AdjustArea(1000, 2000, 100, 100));
        }

        [Fact]
        public void OverlaysArePainted()
        {
            PictureBoxExEx box = Box(out _);
            // In pixels the area spans x 100..300 and y 50..150, so (100, 80) falls on its left
            // edge.
            box.Add(1, new AreaDrawer(new Point(6000, 4500), new Size(10000, 5000), Color.Blue, true, false));
            // (11000, 7000) maps to pixel (200, 100); the two sampled points lie on its vertical
            // and horizontal lines.
            box.Add(2, new CursorDrawer(Color.Red) { Location = new Point(11000, 7000), Width = 1 });
            using (var bmp = new Bitmap(400, 200))
            {
                box.DrawToBitmap(bmp, new Rectangle(0, 0, 400, 200));
                Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(200, 10).ToArgb());
                Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(10, 100).ToArgb());
                Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(100, 80).ToArgb());
                // Samples the bottom-right pixel before the zoom and coordinate texts are switched
                // on; it must change once they are drawn.
                Color none = bmp.GetPixel(380, 190);

                box.ZoomRatioVisible = true;
                box.CoordinateVisible = true;
                box.DrawToBitmap(bmp, new Rectangle(0, 0, 400, 200));
                Assert.NotEqual(none, bmp.GetPixel(380, 190));

                // Zoomed in so far that the area encloses the whole box, its half-blue fill still covers it.
                box.ZoomRatio = 8.0;
                box.DrawToBitmap(bmp, new Rectangle(0, 0, 400, 200));
                Color fill = bmp.GetPixel(100, 80);
                // The fill is blended with the image below, so blue need only exceed red by a
                // margin rather than be pure blue.
                Assert.True(fill.B > fill.R + 100, fill.ToString());
            }
            // 12345 um is shown in mm to one decimal; px values are printed unchanged.
            Assert.Equal("12.3mm", DrawingUnit.Format(UnitType.mm, 12345));
            Assert.Equal("12px", DrawingUnit.Format(UnitType.px, 12));
        }

        [Fact]
        public void OnlyOneAreaStaysActive()
        {
            var items = new DrawingItemCollection();
            var a = new AreaDrawer(Point.Empty, new Size(1, 1), Color.Red, true, false);
            var b = new AreaDrawer(Point.Empty, new Size(1, 1), Color.Red, true, false);
            int raised = 0;
            items.PropertyChanged += delegate { raised++; };
            items.Add(1, a);
            items.Add(2, b);
            // Adding an area does not activate it.
            Assert.False(a.Active);
            a.Active = true;
            Assert.False(b.Active);
            // Activating a deactivates b, and the collection raises PropertyChanged once.
            Assert.Equal(1, raised);
            Assert.Throws<ArgumentNullException>(() => items.Add(3, null));
            Assert.Throws<ArgumentOutOfRangeException>(() => items.Remove(9));
            // After a is removed, its activation no longer reaches b, and only b's activation is
            // counted, bringing the total to 2.
            items.Remove(1);
            b.Active = true;
            a.Active = true;
            Assert.True(b.Active);
            Assert.Equal(2, raised);
        }
    }
}
