/*
 * Tests the scan data model: Data saved and loaded through FileManager, SpectrumCollection placing
 * spectra on the pitch grid and slicing peak maps from it, and Spectrum's peak search. It also
 * covers the SettingInfo rules for where a probe may measure and AreaInfo editing inside its
 * region. Settings builds the shared fixture: a measure area with pitch 1000, one exclude area
 * over x and y 1000..2000 from Z 500, and direction 0. Peak maps read each stored level array
 * between a start and an end fraction of its indexes.
 */
using System;
using System.Drawing;
using System.IO;
using EmcScan;
using WM7x00Data;
using Xunit;

namespace WM7x00Data.Tests
{
    public class DataTests
    {
        /// <summary>Measure area 0..4000 x 0..3000 x 0..1000, pitch 1000, with one exclude area 1000..2000 from Z 500.</summary>
        private static SettingInfo Settings()
        {
            // Pitch 1000 on a 0..4000 x 0..3000 x 0..1000 area gives 5 x 4 x 2 grid points, as
            // PeakMapsBetweenRatios asserts.
            var s = new SettingInfo { PitchX = 1000, PitchY = 1000, PitchZ = 1000, ProbeName = "P1" };
            s.MeasureArea.SetX0Y0Z0X1Y1Z1(0, 0, 0, 4000, 3000, 1000);
            var exclude = new ExcludeAreaInfo { Measure = true };
            // Area indexes count the measure area as 0, so this exclude area is index 1 in
            // Contains and GetArea.
            exclude.SetX0Y0Z0X1Y1Z1(1000, 1000, 500, 2000, 2000, 800);
            s.ExcludeArea.Add(exclude);
            s.Direction.Add(0);
            return s;
        }

        [Fact]
        public void DataIsSavedAndLoadedBack()
        {
            var data = new Data();
            data.Information.Model = "M-1";
            data.Settings = Settings();
            // A 4 x 3 bitmap is enough to check that the image survives the file.
            data.Settings.Photo.Image = new Bitmap(4, 3);
            data.Settings.Photo.SetX0Y0X1Y1(0, 0, 4000, 3000);
            data.Settings.Band = new ClassSaParameter { FreqStart = "200", FreqStop = "300", TracePoint = "3" };
            data.Settings.ColorMeasureArea = Color.Red;
            // SetBound sizes the result grid from the settings before any Add.
            data.Result.SetBound(data.Settings);
            // With pitch 1000, x 1000 and y 2000 land in cell [1, 2].
            data.Result.Add(1000, 2000, 0, 0, new[] { -50.0, -20.0, -40.0 });
            string path = Path.GetTempFileName();
            FileManager.SaveToBinaryFile(path, data);

            // The loaded object is read completely before the temporary file is deleted.
            var back = (Data)FileManager.LoadFromBinaryFile(path);
            File.Delete(path);
            Assert.Equal("M-1", back.Information.Model);
            Assert.Equal("300", back.Settings.Band.FreqStop);
            Assert.Equal(new Size(4, 3), back.Settings.Photo.Image.Size);
            Assert.Equal(Color.Red, back.Settings.ColorMeasureArea);
            Assert.Equal(new[] { 0 }, back.Settings.Direction.ToArray());
            Assert.Equal(500, back.Settings.ExcludeArea[0].Z0);
            // The map value is the peak of the three levels, -20.
            Assert.Equal(-20.0, back.Result.XY(0, 0, 0, 1)[1, 2]);
        }

        [Fact]
        public void PeakMapsBetweenRatios()
        {
            var result = new SpectrumCollection();
            result.SetBound(Settings());
            // Per axis, extent / pitch + 1: 4000 / 1000 + 1 = 5, 3000 / 1000 + 1 = 4, and 1000 /
            // 1000 + 1 = 2.
            Assert.Equal(new[] { 5, 4, 2 }, new[] { result.CountX, result.CountY, result.CountZ });
            result.Add(0, 0, 0, 0, new[] { -10.0, -60.0, -30.0 });
            result.Add(4000, 3000, 1000, 0, new[] { -70.0, -60.0, -5.0 });
            // Direction 45 is accepted here while 30 is rejected below, and a two-level spectrum
            // is accepted too.
            result.Add(0, 0, 0, 45, new[] { 0.0, 0.0 });

            // Fractions 0.5..1 of the last index 2 cover indexes 1..2, so the first spectrum's map
            // value is max(-60, -30) = -30.
            double?[,] xy = result.XY(0, 0, 0.5, 1);
            Assert.Equal(-30.0, xy[0, 0]);
            // (4000, 3000) has data only at z 1000, so the z 0 map is empty there.
            Assert.Null(xy[4, 3]);
            Assert.Equal(-10.0, result.XY(0, 0, 0, 1)[0, 0]);
            // XZ at y 3000 is indexed [x, z], with x 4000 at 4 and z 1000 at 1; YZ at x 4000 is
            // indexed [y, z].
            Assert.Equal(-5.0, result.XZ(3000, 0, 0, 1)[4, 1]);
            Assert.Equal(-5.0, result.YZ(4000, 0, 0, 1)[3, 1]);
            Assert.Null(result.YZ(4000, 0, 0, 1)[0, 0]);

            // Rejected in turn: x 500 off the grid, y 3500 outside it, z 2000 past the area,
            // direction 30, null levels, and a one-level spectrum.
            Assert.Throws<ArgumentException>(() => result.Add(500, 0, 0, 0, new double[2]));
            Assert.Throws<ArgumentException>(() => result.Add(0, 3500, 0, 0, new double[2]));
            Assert.Throws<ArgumentException>(() => result.Add(0, 0, 2000, 0, new double[2]));
            Assert.Throws<ArgumentException>(() => result.Add(0, 0, 0, 30, new double[2]));
            Assert.Throws<ArgumentNullException>(() => result.Add(0, 0, 0, 0, null));
            Assert.Throws<ArgumentException>(() => result.Add(0, 0, 0, 0, new double[1]));
            Assert.Throws<ArgumentNullException>(() => result.SetBound(null));
            // Settings without a measure area cannot bound the grid.
            Assert.Throws<ArgumentException>(() => result.SetBound(new SettingInfo { MeasureArea = null }));
        }

        [Fact]
        public void SpectrumPeaks()
        {
            // Eleven levels, indexes 0..10; the highest, -1, is at 4.
            var s = new Spectrum(0, 0, 0, 0, new[] { -9.0, -3.0, -7.0, -3.0, -1.0, -8.0, -6.0, -2.0, -5.0, -4.0, -6.0 });
            Assert.Equal(4, s.PeakIndex());
            Assert.Equal(-1.0, s.PeakLevel());
            // -3 occurs at both 1 and 3, and the earlier index is returned.
            Assert.Equal(1, s.PeakIndex(0, 3));
            Assert.Equal(-3.0, s.PeakLevel(1, 3));
            // 0.5..1 of 10 is indexes 5..10.
            Assert.Equal(7, s.PeakIndex(0.5, 1.0));
            Assert.Equal(-2.0, s.PeakLevel(0.5, 1.0));
            // Integer bounds must lie within 0..10 and be in order: -1 and 11 fall outside, and
            // 5..4 is reversed. Fractional bounds must lie within 0..1 and be in order.
            Assert.Throws<ArgumentOutOfRangeException>(() => s.PeakIndex(-1, 3));
            Assert.Throws<ArgumentOutOfRangeException>(() => s.PeakIndex(0, 11));
            Assert.Throws<ArgumentException>(() => s.PeakIndex(5, 4));
            Assert.Throws<ArgumentOutOfRangeException>(() => s.PeakLevel(-0.1, 1.0));
            Assert.Throws<ArgumentOutOfRangeException>(() => s.PeakLevel(0.0, 1.1));
            Assert.Throws<ArgumentException>(() => s.PeakLevel(0.6, 0.5));
            // An empty spectrum has no peak.
            Assert.Throws<InvalidOperationException>(() => new Spectrum(0, 0, 0, 0, new double[0]).PeakIndex());
        }

        [Fact]
        public void SettingsDecideWhereToMeasure()
        {
            SettingInfo s = Settings();
            // (1500, 1500) is reported as the exclude area, index 1, rather than the measure area
            // around it.
            Assert.Equal(1, s.Contains(1500, 1500, 10));
            Assert.Equal(0, s.Contains(3000, 2500, 10, out Position inside));
            Assert.Equal(Position.InSideArea, inside);
            // (1005, 1995) is within 10 of the exclude area's corner (1000, 2000), which is its
            // bottom-left, so larger y is further down.
            s.Contains(1005, 1995, 10, out int index, out Position corner);
            Assert.Equal(new object[] { 1, Position.OnPointBottomLeft }, new object[] { index, corner });
            Assert.Equal(-1, s.Contains(5000, 0, 10));

            // Under the exclude area's Z0 nothing is measured; a tolerance widens the area.
            Assert.False(s.MeasureHere(1500, 1500, 0, 0));
            Assert.True(s.MeasureHere(1500, 1500, 1000, 0));
            // x 2100 is 100 outside the footprint, and a tolerance of 200 reaches it.
            Assert.True(s.MeasureHere(2100, 1500, 0, 0));
            Assert.False(s.MeasureHere(2100, 1500, 0, 200));
            // Outside the measure area nothing is measured.
            Assert.False(s.MeasureHere(5000, 1500, 1000, 0));
            s.ExcludeArea[0].Measure = false;
            // With Measure off, the exclude area also blocks z 1000.
            Assert.False(s.MeasureHere(1500, 1500, 1000, 0));
            s.ExcludeArea[0].Measure = true;

            // A probe 300 high and 200 wide reaches down past the area's edge.
            Shape probe = Shape.FromDiameter(300, 400);
            Assert.True(s.MeasureHere(2100, 1500, 300, probe));
            Assert.False(s.MeasureHere(2100, 1500, 100, probe));
            Assert.False(s.MeasureHere(1500, 1500, 400, probe));

            // The highest Z over a range is 500, the exclude area's Z0, where the range covers its
            // footprint, and 0 elsewhere.
            Assert.Equal(500, s.GetMaxZOnRange(0, 0, 1500, 1500, 0));
            Assert.Equal(0, s.GetMaxZOnRange(2500, 2500, 3000, 3000, 0));
            // 2100..2200 misses the footprint, yet with the radius-200 shape the result is 200.
            Assert.Equal(200, s.GetMaxZOnRange(2100, 2100, 2200, 2200, Shape.FromRadius(300, 200)));
            Assert.Equal(0, s.GetMaxZOnRange(2500, 2500, 3000, 3000, Shape.FromRadius(300, 200)));

            // The measure area plus one exclude area; GetArea returns null past the end.
            Assert.Equal(2, s.GetAreaCount());
            Assert.Same(s.ExcludeArea[0], s.GetArea(1));
            Assert.Null(s.GetArea(2));
            // Clearing keeps the measure area at index 0 with zero width.
            s.ClearMeasureArea();
            Assert.Equal(0, s.GetArea(0).Width);
            // Dispose empties the area list and drops the band.
            s.Dispose();
            Assert.Equal(0, s.GetAreaCount());
            Assert.Null(s.Band);
        }

        [Fact]
        public void AreasAreClampedAndEdited()
        {
            // A 1000 x 1000 region that every edit is clamped into.
            var area = new AreaInfo(0, 0, 1000, 1000);
            // The x ends are ordered to 100..800, and y -50..1200 is clamped to 0..1000.
            Assert.True(area.SetX0Y0X1Y1(800, -50, 100, 1200));
            Assert.Equal(new Rectangle(100, 0, 700, 1000), area.XYRectangle);
            // x -10 moves to 0 with width 300 kept, and y 900 + 300 is cut at 1000, leaving 100.
            Assert.True(area.SetXYWD(-10, 900, 300, 300));
            Assert.Equal(new Rectangle(0, 900, 300, 100), area.XYRectangle);
            // A zero width is refused.
            Assert.False(area.SetXYWD(0, 0, 0, 10));

            area.SetX0Y0X1Y1(100, 100, 300, 300);
            Position ps = Position.InSideArea;
            // InSideArea moves the whole 200 x 200 area: x 100 + 900 would end at 1200, so it
            // stops at 800..1000, while y moves freely to 150.
            Assert.True(area.Edit(Position.InSideArea, 900, 50, ref ps));
            Assert.Equal(new Rectangle(800, 150, 200, 200), area.XYRectangle);
            // OutsideArea edits nothing.
            Assert.False(area.Edit(Position.OutsideArea, 1, 1, ref ps));

            // Each edge moves alone and stops at the region; crossing the opposite edge turns it into that edge.
            (Position edge, int dx, int dy, Rectangle expected, Position after)[] cases =
            {
                (Position.OnLineTop, 0, -500, new Rectangle(100, 0, 200, 300), Position.OnLineTop),
                (Position.OnLineTop, 0, 300, new Rectangle(100, 300, 200, 100), Position.OnLineBottom),
                (Position.OnLineBottom, 0, 900, new Rectangle(100, 100, 200, 900), Position.OnLineBottom),
                (Position.OnLineBottom, 0, -300, new Rectangle(100, 0, 200, 100), Position.OnLineTop),
                (Position.OnLineLeft, 50, 0, new Rectangle(150, 100, 150, 200), Position.OnLineLeft),
                (Position.OnLineLeft, 300, 0, new Rectangle(300, 100, 100, 200), Position.OnLineRight),
                (Position.OnLineRight, 2000, 0, new Rectangle(100, 100, 900, 200), Position.OnLineRight),
                (Position.OnLineRight, -300, 0, new Rectangle(0, 100, 100, 200), Position.OnLineLeft),
                (Position.OnPointTopLeft, -500, -50, new Rectangle(0, 50, 300, 250), Position.OnPointTopLeft),
                (Position.OnPointTopRight, 50, 50, new Rectangle(100, 150, 250, 150), Position.OnPointTopRight),
                (Position.OnPointBottomLeft, 50, 50, new Rectangle(150, 100, 150, 250), Position.OnPointBottomLeft),
                (Position.OnPointBottomRight, 50, 2000, new Rectangle(100, 100, 250, 900), Position.OnPointBottomRight),
            };
            // For example, top moved down 300 goes from 100 to 400, past the bottom at 300, so the
            // area becomes 300..400 and the handle turns into the bottom edge.
            foreach (var c in cases)
            {
                area.SetX0Y0X1Y1(100, 100, 300, 300);
                ps = c.edge;
                // ps comes back as the handle now held, which may have flipped.
                area.Edit(c.edge, c.dx, c.dy, ref ps);
                Assert.Equal((c.expected, c.after), (area.XYRectangle, ps));
            }
            // Corners crossing over swap their sides, and the size follows the corners.
            foreach (var c in new[] { (Position.OnPointTopLeft, 300, 300, Position.OnPointBottomRight), (Position.OnPointTopRight, -300, 0, Position.OnPointTopLeft),
                                      (Position.OnPointBottomLeft, 0, -300, Position.OnPointTopLeft), (Position.OnPointBottomRight, -300, -300, Position.OnPointTopLeft) })
            {
                area.SetX0Y0X1Y1(100, 100, 300, 300);
                ps = c.Item1;
                area.Edit(c.Item1, c.Item2, c.Item3, ref ps);
                // XYRectangle must match the X0, Y0, X1, Y1 corner fields after the swap.
                Assert.Equal((c.Item4, Rectangle.FromLTRB(area.X0, area.Y0, area.X1, area.Y1)), (ps, area.XYRectangle));
            }
            // A corner dragged over the opposite sides and on out of the region stops at the region.
            foreach (var c in new[] { (Position.OnPointBottomLeft, 2000, -2000, new Rectangle(300, 0, 700, 100)), (Position.OnPointBottomRight, -2000, -2000, new Rectangle(0, 0, 100, 100)) })
            {
                area.SetX0Y0X1Y1(100, 100, 300, 300);
                ps = c.Item1;
                // Bottom-left (100, 300) moved by (2000, -2000) would reach (2100, -1700). Clamped
                // to (1000, 0) against the fixed top-right (300, 100), it leaves 300..1000 by
                // 0..100.
                area.Edit(c.Item1, c.Item2, c.Item3, ref ps);
                Assert.Equal(c.Item4, area.XYRectangle);
            }
        }

        [Fact]
        public void SizesDirectionsAndLevels()
        {
            var box = new SizeXYZ();
            // A 100 x 200 x 300 box at the origin.
            Assert.True(box.SetXYZWDH(0, 0, 0, 100, 200, 300));
            // z 5..5 is flat, so the set is refused.
            Assert.False(box.SetX0Y0Z0X1Y1Z1(0, 0, 5, 10, 10, 5));
            // x 100 is on the right edge. With tolerance 5, (3, 298) is near y 0 and z 300, the
            // bottom-left corner, and y 250 lies past 200.
            Assert.Equal(Position.OnLineRight, box.ContainsXZ(100, 150));
            Assert.Equal(Position.OnPointBottomLeft, box.ContainsYZ(3, 298, 5));
            Assert.Equal(Position.OutsideArea, box.ContainsXY(50, 250));
            Assert.True(box.IsOverlapXY(90, 190, 150, 250, 0));
            // x 110 is 10 past the right edge, so a tolerance of 20 makes them overlap.
            Assert.False(box.IsOverlapXY(110, 0, 150, 50, 0));
            Assert.True(box.IsOverlapXY(110, 0, 150, 50, 20));

            var d = new DirectionCollection();
            // The second 0 and the 30 add no entry, and 135, set first, is listed last.
            d.Set135(true); d.Add(0); d.Add(0); d.Add(30); d.Set045(true);
            Assert.Equal(new[] { 0, 45, 135 }, d.ToArray());
            d.Set045(false);
            Assert.True(d.Contains000 && d.Contains135 && !d.Contains045 && !d.Contains090);

            // 0 dBm is 1 mW, and 0.001 mW is 10 * log10(0.001) = -30 dBm, compared to 9 decimals.
            Assert.Equal(1.0, LevelCalculator.dBm_mW(0));
            Assert.Equal(-30.0, LevelCalculator.mW_dBm(0.001), 9);

            var ex = new ExcludeAreaInfo(0, 0, 10, 10) { Height = 7 };
            ex.Measure = false;
            // MeasureHeight still reports 7 with Measure off.
            Assert.Equal(7, ex.MeasureHeight);
        }
    }
}
