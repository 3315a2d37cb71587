/*
 * Draws charts into bitmaps and checks single pixels, so each assertion aims at a cell centre or a
 * spot clear of grid lines. Chart2DCreator turns a double?[,] grid into a block or contour image
 * through a ColorBar. ColorScale is driven as a user would drive it, with key presses and Enter
 * sent through Call because those handlers are not public.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Chart2D;
using Xunit;

namespace Chart2D.Tests
{
    public class Chart2DTests
    {
        // Two key colours, red on top, blue at the bottom; 0..100.
        private static ColorBar RedBlue(ushort count = 3)
        {
            // The first colour is returned at 100 and the last at 0, as
            // ColorBarInterpolatesAndClamps shows. ColorCount 3 adds a middle step, so 50 comes
            // out as an even mix.
            return new ColorBar { ColorArray = new[] { Color.FromArgb(255, 0, 0), Color.FromArgb(0, 0, 255) }, ColorCount = count };
        }

        /// <summary>
        /// The first index is the column: values[1,0] is painted around (75, 25) and values[0,1]
        /// around (25, 75), each cell taking 50 x 50 px of the 100 x 100 image.
        /// </summary>
        private static double?[,] Values()
        {
            // 2 x 2 cells: high, low / missing, low.
            return new double?[,] { { 100, null }, { 0, 0 } };
        }

        private static object Call(object target, string name, params object[] args)
        {
            // Matches on name and argument count only, so the first overload with that count is
            // used. Non-public instance members are included so protected handlers such as
            // OnKeyPress can be reached.
            MethodInfo m = target.GetType().GetMethods(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public)
                .First(x => x.Name == name && x.GetParameters().Length == args.Length);
            return m.Invoke(target, args);
        }

        [Fact]
        public void BlockChartPaintsCellsInScaleColoursAndLeavesMissingCellsEmpty()
        {
            // Color.Empty asks for no grid, so the sampled centres carry only cell colours.
            var bmp = (Bitmap)Chart2DCreator.Create(RedBlue(), ChartType.Block, 100, 100, Values(), Color.Empty);
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), bmp.GetPixel(25, 25).ToArgb());   // values[0,0] = 100
            Assert.Equal(Color.FromArgb(0, 0, 255).ToArgb(), bmp.GetPixel(75, 25).ToArgb());   // values[1,0] = 0
            // A missing value leaves its cell fully transparent.
            Assert.Equal(0, bmp.GetPixel(25, 75).A);                                           // values[0,1] = null
        }

        [Fact]
        public void ContourChartAndGridLines()
        {
            var values = new double?[,] { { 100, 100, 100 }, { 100, 100, 100 }, { 100, 100, 100 } };
            // Every cell is 100, so without a grid any sampled pixel must be the top colour.
            var plain = (Bitmap)Chart2DCreator.Create(RedBlue(), ChartType.Contour, 90, 90, values, Color.Empty);
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), plain.GetPixel(20, 20).ToArgb());
            var grid = (Bitmap)Chart2DCreator.Create(RedBlue(), ChartType.Contour, 90, 90, values, Color.Lime);
            // Scans column x 20 from top to bottom; three rows of cells need at least the two
            // lines between them.
            int limeRows = Enumerable.Range(0, grid.Height).Count(y => grid.GetPixel(20, y).ToArgb() == Color.Lime.ToArgb());
            Assert.True(limeRows >= 2, "grid lines between the contour cells");

            // An axis needs two samples; more samples than pixels still fill the width asked for.
            Assert.Throws<ArgumentOutOfRangeException>(() => Chart2DCreator.CreateContour(RedBlue(), 90, 90, new double?[1, 3]));
            var many = new double?[200, 3];
            for (int x = 0; x < 200; x++) for (int y = 0; y < 3; y++) many[x, y] = 100;
            // 200 samples across 90 px: any width from 46 to 91 is accepted, and the fill must
            // still be the top colour.
            var dense = (Bitmap)Chart2DCreator.CreateContour(RedBlue(), 90, 90, many);
            Assert.InRange(dense.Width, 46, 91);
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), dense.GetPixel(20, 20).ToArgb());
        }

        [Fact]
        public void CreateRejectsBadArguments()
        {
            Assert.Throws<ArgumentNullException>(() => Chart2DCreator.Create<double>(null, ChartType.Block, 10, 10, Values(), Color.Empty));
            Assert.Throws<ArgumentOutOfRangeException>(() => Chart2DCreator.Create(RedBlue(), ChartType.Block, 0, 10, Values(), Color.Empty));
            // Height 2161 is out of range, so the accepted height stops at 2160 or below.
            Assert.Throws<ArgumentOutOfRangeException>(() => Chart2DCreator.Create(RedBlue(), ChartType.Block, 10, 2161, Values(), Color.Empty));
            // A null array gives the compiler nothing to infer the type argument from, hence
            // Create<double>.
            Assert.Throws<ArgumentNullException>(() => Chart2DCreator.Create<double>(RedBlue(), ChartType.Contour, 10, 10, null, Color.Empty));
        }

        [Fact]
        public void ColorBarInterpolatesAndClamps()
        {
            ColorBar bar = RedBlue(3);
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), bar.GetColor(100).ToArgb());
            // 50 lies halfway, so red and blue each come out at 127. OR-ing 0xFF000000 forces
            // alpha to 255, so only RGB is compared; the value needs unchecked because it exceeds
            // int.MaxValue.
            Assert.Equal(Color.FromArgb(127, 0, 127).ToArgb(), bar.GetColor(50).ToArgb() | unchecked((int)0xFF000000));
            Assert.Equal(Color.FromArgb(0, 0, 255).ToArgb(), bar.GetColor(0).ToArgb());
            // Values beyond either end take the end colours.
            Assert.Equal(bar.GetColor(100), bar.GetColor(1000));
            Assert.Equal(bar.GetColor(0), bar.GetColor(-1000));
            // ColorCount accepts only 2 to 256.
            Assert.Throws<ArgumentOutOfRangeException>(() => bar.ColorCount = 1);
            Assert.Throws<ArgumentOutOfRangeException>(() => bar.ColorCount = 257);
        }

        [Fact]
        public void ColorScaleEditedThroughItsBoxes()
        {
            var scale = new ColorScale { Size = new Size(80, 200) };
            int changed = 0;
            scale.ValueChanged += delegate { changed++; };
            // Takes the first TextBox among the children as the maximum box; the test depends on
            // that order.
            TextBox max = scale.Controls.OfType<TextBox>().First();

            // Only digits, one leading sign and one point get through.
            foreach (char c in "-1x2.5.-")
            {
                // Invoking OnKeyPress inserts no text, so accepted characters are appended by
                // hand. '-', '1' pass, 'x' is refused, '2', '.', '5' pass, and the second '.' and
                // '-' are refused, leaving -12.5.
                var e = new KeyPressEventArgs(c);
                Call(max, "OnKeyPress", e);
                if (!e.Handled) max.AppendText(c.ToString());
            }
            Assert.Equal("-12.5", max.Text);

            // Enter commits: the scale takes the value and says so.
            Assert.True((bool)Call(max, "ProcessDialogKey", Keys.Enter));
            Assert.Equal(-12.5, scale.Maximum);
            Assert.True(changed > 0);
            // -12.5 is now the maximum, so it maps to the top colour.
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), scale.GetColor(-12.5).ToArgb());

            // The value is clamped into the box's limits when it is committed.
            max.GetType().GetProperty("Minimum").SetValue(max, 0m);
            // Raising the box's decimal Minimum to 0 pushes the committed -12.5 up to 0, and the
            // scale's Maximum follows.
            Assert.Equal(0, scale.Maximum);

            // The tick labels are drawn between the two boxes.
            scale.Maximum = 60; scale.Minimum = 0; scale.TickCount = 3;
            using (var bmp = new Bitmap(80, 200))
            {
                scale.DrawToBitmap(bmp, new Rectangle(0, 0, 80, 200));
                // Rows 20 to 179 lie between the boxes; any black pixel there counts as tick-label
                // ink.
                bool ink = Enumerable.Range(20, 160).Any(y => Enumerable.Range(0, 80).Any(x => bmp.GetPixel(x, y).ToArgb() == Color.Black.ToArgb()));
                Assert.True(ink);
            }
        }
    }
}
