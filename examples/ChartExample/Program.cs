using System;
using System.Drawing;
using System.Windows.Forms;
using Chart2D;
using CustomControls;

namespace ChartExample
{
    /// <summary>
    /// A colour-map chart of a small field in a zoomable picture box, with an area, a cursor and a colour scale.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main()
        {
            // 20 x 10 cells of a peak in the middle; a few cells have no reading.
            double?[,] values = new double?[20, 10];
            for (int x = 0; x < 20; x++)
                for (int y = 0; y < 10; y++)
                    values[x, y] = (x + y) % 7 == 0 ? (double?)null : 100 * Math.Exp(-((x - 10) * (x - 10) + (y - 5) * (y - 5)) / 20.0);

            var form = new Form { Text = "Chart2D + PictureBoxExEx", ClientSize = new Size(520, 300) };
            var scale = new ColorScale { Dock = DockStyle.Right, Width = 70, Minimum = 0, Maximum = 100 };
            var box = new PictureBoxExEx { Dock = DockStyle.Fill, ZoomRatioVisible = true, CoordinateVisible = true };
            var cursor = new CursorDrawer(Color.Black) { Location = new Point(10000, 5000) };
            Action draw = () => box.Add(0, new ImageDrawer(Chart2DCreator.Create(scale, ChartType.Block, 400, 200, values, Color.Gray),
                Point.Empty, new Size(20000, 10000)), true);
            draw();
            box.Add(1, new AreaDrawer(new Point(6000, 2000), new Size(8000, 6000), Color.White, true, false));
            box.Add(2, cursor);
            scale.ValueChanged += delegate { draw(); };
            box.MouseClick += (s, e) => cursor.Location = new Point(box.PbXtoUserX(e.X), box.PbYtoUserY(e.Y));
            form.Controls.Add(box);
            form.Controls.Add(scale);
            Application.Run(form);
        }
    }
}
